Imports System.IO
Imports System.IO.Compression

Namespace Indexer.DocumentParsers.DecompressionTools.Zip.Compression.Streams
    ''' <summary>
    ''' Writes deflated data to a base stream, through System.IO.Compression.DeflateStream.
    ''' </summary>
    Friend Class DeflaterOutputStream
        Inherits Stream

        ''' <summary>
        ''' The stream that receives the deflated bytes. The only constructor is protected and
        ''' empty, so a subclass must set this field before the first Write.
        ''' </summary>
        Protected baseOutputStream As Stream
        ''' <summary>
        ''' Only two things are used here: the level that Write reads and the TotalIn counter that
        ''' Write increases.
        ''' </summary>
        Protected def As New Deflater()
        ''' <summary>
        ''' Stays Nothing until the first Write, so the level of def can still be changed after
        ''' construction and before any data is written.
        ''' </summary>
        Private deflate As DeflateStream

        Protected Sub New()
        End Sub

        Public Overrides Sub Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer)
            ' A level at or below Deflater.BEST_SPEED maps to CompressionLevel.Fastest, and any
            ' higher level maps to Optimal. The last argument, True, keeps baseOutputStream open
            ' when the DeflateStream is closed.
            If deflate Is Nothing Then deflate = New DeflateStream(baseOutputStream, If(def.GetLevel() <= Deflater.BEST_SPEED, CompressionLevel.Fastest, CompressionLevel.Optimal), True)
            deflate.Write(buffer, offset, count)
            ' TotalIn counts uncompressed bytes as they are handed in, not the compressed bytes
            ' written to the base stream.
            def.TotalIn += count
        End Sub

        ''' <summary>Ends the deflated data; the base stream stays open.</summary>
        Public Overridable Sub Finish()
            ' A zero-length Write creates the DeflateStream, so Close below has a stream to end
            ' even when no data was ever written.
            If deflate Is Nothing Then Write(New Byte() {}, 0, 0)
            ' Closing writes out the remaining compressed data and ends the deflate data.
            deflate.Close()
        End Sub

        ''' <summary>
        ''' The stream is write-only, so reads are refused.
        ''' </summary>
        Public Overrides ReadOnly Property CanRead() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property CanSeek() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property CanWrite() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property Length() As Long
            Get
                Throw New NotSupportedException()
            End Get
        End Property

        Public Overrides Property Position() As Long
            Get
                Throw New NotSupportedException()
            End Get
            Set(ByVal value As Long)
                Throw New NotSupportedException()
            End Set
        End Property

        ''' <summary>
        ''' Does nothing. Compressed bytes reach the base stream only as DeflateStream emits them,
        ''' and at Finish.
        ''' </summary>
        Public Overrides Sub Flush()
        End Sub

        ''' <summary>
        ''' Write-only stream, so Read always throws.
        ''' </summary>
        Public Overrides Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer
            Throw New NotSupportedException()
        End Function

        Public Overrides Function Seek(ByVal offset As Long, ByVal origin As SeekOrigin) As Long
            Throw New NotSupportedException()
        End Function

        Public Overrides Sub SetLength(ByVal value As Long)
            Throw New NotSupportedException()
        End Sub
    End Class
End Namespace
