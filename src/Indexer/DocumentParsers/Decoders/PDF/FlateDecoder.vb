Option Explicit On 
Option Strict On

Imports BrivoRa.NET.Indexer.DocumentParsers.DecompressionTools
Imports BrivoRa.NET.Indexer.DocumentParsers.DecompressionTools.Zip.Compression.Streams

Namespace Indexer.DocumentParsers.Decoders.PDF
  Friend Class FlateDecoder
    ''' <summary>
    ''' Inflates zlib data by reading chunks from InflaterInputStream into buf and appending each to
    ''' newStream until Read returns 0, then returns all collected bytes.
    ''' </summary>
    Friend Function Decode(ByVal data() As Byte) As Byte()
      Dim dataStream As New System.IO.MemoryStream(data, False)
      Dim newStream As New System.IO.MemoryStream()

      'ZLIB
      Dim inStream As New InflaterInputStream(dataStream)
      Dim buf As Byte() = New Byte(CInt(dataStream.Length) - 1) {}
      Dim len As Integer

      Do
        ' The requested count equals the compressed length, which is also the size of buf.
        len = inStream.Read(buf, 0, Integer.Parse(dataStream.Length.ToString()))
        If len = 0 Then Exit Do
        newStream.Write(buf, 0, len)
      Loop

      Return newStream.ToArray()
    End Function

  End Class
End Namespace
