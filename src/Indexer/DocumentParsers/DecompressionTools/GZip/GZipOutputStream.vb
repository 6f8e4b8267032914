Option Explicit On 
Option Strict On

Imports System.IO
Imports BrivoRa.NET.Indexer.DocumentParsers.DecompressionTools

Namespace Indexer.DocumentParsers.DecompressionTools.GZip
  ''' <summary>
  ''' This filter stream is used to compress a stream into a "GZIP" stream.
  ''' The "GZIP" format is described in RFC 1952.
  ''' </summary>
  Friend Class GZipOutputStream
    Inherits Zip.Compression.Streams.DeflaterOutputStream

#Region "Instance Fields"
    ''' <summary>
    ''' CRC-32 value for uncompressed data
    ''' </summary>
    Protected crc As New Checksums.Crc32()

    ''' <summary>
    ''' Set once Finish has written the footer, so that Close does not write it again
    ''' </summary>
    Private finished As Boolean

#End Region

    ''' <summary>
    ''' Writes the GZIP header to the base output stream
    ''' </summary>
    Private Sub WriteHeader()
      ' Ticks give back 100ns intervals; the header takes seconds since 1970 (UTC)
      Dim mod_time As Integer = CInt((DateTime.UtcNow.Ticks - New DateTime(1970, 1, 1).Ticks) \ 10000000L)
      Dim gzipHeader() As Byte = {CByte(GZipConstants.GZIP_MAGIC >> 8), CByte(GZipConstants.GZIP_MAGIC And &HFF), CByte(Zip.Compression.Deflater.DEFLATED), CByte(0), CByte(mod_time And &HFF), CByte((mod_time >> 8) And &HFF), CByte((mod_time >> 16) And &HFF), CByte((mod_time >> 24) And &HFF), CByte(0), CByte(255)}
      baseOutputStream.Write(gzipHeader, 0, gzipHeader.Length)
    End Sub


    ''' <summary>
    ''' Writes uncompressed data to output apropiately compressed.
    ''' </summary>
    ''' <param name="buf">
    ''' the data to write
    ''' </param>
    ''' <param name="off">
    ''' the start offset of the data
    ''' </param>
    ''' <param name="len">
    ''' the length of the data
    ''' </param>
    Public Overrides Sub Write(ByVal buf() As Byte, ByVal off As Integer, ByVal len As Integer)
      crc.Update(buf, off, len)
      MyBase.Write(buf, off, len)
    End Sub

    ''' <summary>
    ''' Closes the stream, this calls Finish() unless it ran already and closes the stream in the base class
    ''' </summary>
    ''' <seealso cref="DeflaterOutputStream.Finish">DeflaterOutputStream.Finish</seealso>
    Public Overrides Sub Close()
      If Not finished Then Finish()
      baseOutputStream.Close()
    End Sub

    Public Sub SetLevel(ByVal level As Integer)
      If level < Zip.Compression.Deflater.BEST_SPEED Then
        Throw New ArgumentOutOfRangeException(ᙵ.vf)
      End If
      def.SetLevel(level)
    End Sub

    Public Function GetLevel() As Integer
      Return def.GetLevel()
    End Function

    Public Overrides Sub Finish()
      ' Finish the deflation
      MyBase.Finish()
      finished = True

      ' Write the CRC and size
      Dim totalin As Integer = def.TotalIn
      Dim crcval As Long = crc.Value And 4294967295L
      Dim gzipFooter() As Byte = {CByte(crcval And &HFF), CByte((crcval >> 8) And &HFF), CByte((crcval >> 16) And &HFF), CByte((crcval >> 24) And &HFF), CByte(totalin And &HFF), CByte((totalin >> 8) And &HFF), CByte((totalin >> 16) And &HFF), CByte((totalin >> 24) And &HFF)}
      baseOutputStream.Write(gzipFooter, 0, gzipFooter.Length)
    End Sub

  End Class
End Namespace
