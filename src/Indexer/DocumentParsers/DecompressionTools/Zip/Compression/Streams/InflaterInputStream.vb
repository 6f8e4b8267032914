Imports System.IO

Namespace Indexer.DocumentParsers.DecompressionTools.Zip.Compression.Streams
    ''' <summary>
    ''' Reads the inflated data of a zlib stream (or raw deflate, for gzip) from a base stream.
    ''' </summary>
    Friend Class InflaterInputStream
        Inherits Stream

        ''' <summary>
        ''' The public constructor creates this with no argument. The protected constructor passes
        ''' True, which the class notes describe as raw deflate data for gzip.
        ''' </summary>
        Protected inf As Inflater
        ''' <summary>
        ''' The protected constructor leaves this unset. A subclass using it must assign the base
        ''' stream before the first Read.
        ''' </summary>
        Protected baseInputStream As Stream
        ''' <summary>The compressed input read from the base stream, and its length.</summary>
        Protected buf() As Byte
        ''' <summary>
        ''' The number of bytes in buf given to the inflater. It is always the full length of the
        ''' block read.
        ''' </summary>
        Protected len As Integer

        Friend Sub New(ByVal baseInputStream As Stream)
            ' The base stream is only held here. Nothing is read from it until the first Read.
            Me.baseInputStream = baseInputStream
            inf = New Inflater()
        End Sub

        ''' <summary>For gzip, which reads its own header first: raw deflate data.</summary>
        Protected Sub New()
            ' No base stream is set here. The subclass reads its own header first and then
            ' supplies the stream.
            inf = New Inflater(True)
        End Sub

        Public Overrides Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer
            ' The inflater is refilled only when it reports that it needs input. Otherwise Read
            ' decodes from what it already holds.
            If inf.IsNeedingInput Then
                Dim rest As New MemoryStream()
                ' Copies everything left in the base stream into memory at once, so one refill
                ' normally feeds the whole decode. A later refill would find the base at its end
                ' and give an empty block.
                baseInputStream.CopyTo(rest)
                buf = rest.ToArray()
                len = buf.Length
                inf.SetInput(buf, 0, len)
            End If
            ' Returns the number of bytes inflated into buffer, at most count.
            Return inf.Inflate(buffer, offset, count)
        End Function

        ''' <summary>
        ''' Read-only and forward-only: Read is the only working operation.
        ''' </summary>
        Public Overrides ReadOnly Property CanRead() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property CanSeek() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property CanWrite() As Boolean
            Get
                Return False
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
        ''' Nothing is buffered for writing, so there is nothing to flush.
        ''' </summary>
        Public Overrides Sub Flush()
        End Sub

        Public Overrides Function Seek(ByVal offset As Long, ByVal origin As SeekOrigin) As Long
            Throw New NotSupportedException()
        End Function

        Public Overrides Sub SetLength(ByVal value As Long)
            Throw New NotSupportedException()
        End Sub

        ''' <summary>
        ''' Read-only stream, so Write always throws.
        ''' </summary>
        Public Overrides Sub Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer)
            Throw New NotSupportedException()
        End Sub
    End Class
End Namespace
