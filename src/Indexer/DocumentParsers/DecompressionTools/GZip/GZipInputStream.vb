Option Explicit On
Option Strict On

Imports System.IO
Imports BrivoRa.NET.Indexer.DocumentParsers.DecompressionTools

Namespace Indexer.DocumentParsers.DecompressionTools.GZip
  ''' <summary>
  ''' This filter stream is used to decompress a "GZIP" format stream.
  ''' The "GZIP" format is described in RFC 1952.
  ''' </summary>
  Friend Class GZipInputStream
    Inherits Zip.Compression.Streams.InflaterInputStream

#Region "Instance Fields"
    ''' <summary>
    ''' CRC-32 value for uncompressed data
    ''' </summary>
    Protected crc As New Checksums.Crc32()

    ''' <summary>
    ''' Indicates end of stream
    ''' </summary>
    Protected eos As Boolean

    Private readGZIPHeader As Boolean
#End Region

    ''' <summary>
    ''' Reads uncompressed data into given buffer
    ''' </summary>
    ''' <param name="buf">Buffer to store data</param>
    ''' <param name="offset">Offset indicating where to start writing</param>
    ''' <param name="len">Number of bytes to read</param>
    ''' <returns>Number of bytes read</returns>
    Public Overrides Function Read(ByVal buf() As Byte, ByVal offset As Integer, ByVal len As Integer) As Integer
      ' We first have to read the GZIP header before we can read any data.
      If Not readGZIPHeader Then
        ReadHeader()
      End If
      If eos Then
        Return 0
      End If
      Dim bytesRead As Integer = MyBase.Read(buf, offset, len)
      If bytesRead > 0 Then
        crc.Update(buf, offset, bytesRead)
      End If
      If inf.IsFinished Then
        ReadFooter()
      End If
      Return bytesRead
    End Function

    Private Sub ReadHeader()
      ' 1. Check the two magic bytes
      Dim headCRC As New Checksums.Crc32()
      Dim magic As Integer = baseInputStream.ReadByte()
      If magic < 0 Then
        eos = True
        Return
      End If
      headCRC.Update(magic)
      If magic <> (GZipConstants.GZIP_MAGIC >> 8) Then
        Throw New GZipException(ᙵ.ᢊᙃ)
      End If
      magic = baseInputStream.ReadByte()
      If magic <> (GZipConstants.GZIP_MAGIC And &HFF) Then
        Throw New GZipException(ᙵ.ᢘᙃ)
      End If
      headCRC.Update(magic)

      ' 2. Check the compression type (must be deflate)
      Dim compressionType As Integer = baseInputStream.ReadByte()
      If compressionType <> Zip.Compression.Deflater.DEFLATED Then
        Throw New GZipException(ᙵ.ᢎᙃ)
      End If
      headCRC.Update(compressionType)

      ' 3. Check the flags
      Dim flags As Integer = baseInputStream.ReadByte()
      If flags < 0 Then
        Throw New GZipException(ᙵ.ᢾᙃ)
      End If
      headCRC.Update(flags)
      If (flags And &HE0) <> 0 Then
        ' Bad as per gzip specification
        Throw New GZipException(ᙵ.ᢒᙃ)
      End If

      ' 4.-6. Skip the modification time, extra flags, and OS type
      For i As Integer = 0 To 5
        Dim readByte As Integer = baseInputStream.ReadByte()
        If readByte < 0 Then
          Throw New GZipException(ᙵ.ᢔᙃ)
        End If
        headCRC.Update(readByte)
      Next

      ' 7. Read extra field
      If (flags And 4) <> 0 Then

        ' 2 bytes XLEN, low byte first
        Dim len1 As Integer = baseInputStream.ReadByte()
        Dim len2 As Integer = baseInputStream.ReadByte()
        If len1 < 0 OrElse len2 < 0 Then
          Throw New GZipException(ᙵ.ᢚᙃ)
        End If
        headCRC.Update(len1)
        headCRC.Update(len2)

        ' XLEN bytes extra field
        Dim extraLen As Integer = len1 Or (len2 << 8)
        For i As Integer = 0 To extraLen - 1
          Dim readByte As Integer = baseInputStream.ReadByte()
          If readByte < 0 Then
            Throw New GZipException(ᙵ.ᢙᙃ)
          End If
          headCRC.Update(readByte)
        Next
      End If

      ' 8. Read file name
      If (flags And 8) <> 0 Then
        Dim readByte As Integer
        Do
          readByte = baseInputStream.ReadByte()
          If readByte > 0 Then
            headCRC.Update(readByte)
          Else
            Exit Do
          End If
        Loop
        If readByte < 0 Then
          Throw New GZipException(ᙵ.ᢞᙃ)
        End If
        headCRC.Update(readByte)
      End If

      ' 9. Read comment
      If (flags And &H10) <> 0 Then
        Dim readByte As Integer
        Do
          readByte = baseInputStream.ReadByte()
          If readByte > 0 Then
            headCRC.Update(readByte)
          Else
            Exit Do
          End If
        Loop
        If readByte < 0 Then
          Throw New GZipException(ᙵ.ᢠᙃ)
        End If
        headCRC.Update(readByte)
      End If

      ' 10. Read header CRC
      If (flags And 2) <> 0 Then
        Dim tempByte As Integer
        Dim crcval As Integer = baseInputStream.ReadByte()
        If crcval < 0 Then
          Throw New GZipException(ᙵ.ᢢᙃ)
        End If
        tempByte = baseInputStream.ReadByte()
        If tempByte < 0 Then
          Throw New GZipException(ᙵ.ᢤᙃ)
        End If

        crcval = (tempByte << 8) Or crcval
        If crcval <> CInt(headCRC.Value And &HFFFFL) Then
          Throw New GZipException(ᙵ.ᢦᙃ)
        End If
      End If

      ' GZIP header has been read.
      readGZIPHeader = True
    End Sub

    Private Sub ReadFooter()
      Dim footer(7) As Byte
      Dim avail As Integer = inf.RemainingInput
      If avail > 8 Then
        avail = 8
      End If
      Array.Copy(buf, len - inf.RemainingInput, footer, 0, avail)
      Dim needed As Integer = 8 - avail
      Dim count As Integer
      Do While needed > 0
        count = baseInputStream.Read(footer, 8 - needed, needed)
        If count <= 0 Then
          Throw New GZipException(ᙵ.ᢨᙃ)
        End If
        needed -= count
      Loop

      Dim crcval As Integer = CInt(footer(0)) And &HFF Or (CInt(footer(1)) And &HFF) << 8 Or (CInt(footer(2)) And &HFF) << 16 Or CInt(footer(3)) << 24
      Dim totalout As Integer
      If (crcval And &HFFFFFFFFL) <> crc.Value Then
        Throw New GZipException(ᙵ.ᢪᙃ & (crcval And &HFFFFFFFFL) & ᙵ.rs & crc.Value)
      End If

      totalout = CInt(footer(4)) And &HFF Or (CInt(footer(5)) And &HFF) << 8 Or (CInt(footer(6)) And &HFF) << 16 Or CInt(footer(7)) << 24
      If totalout <> inf.TotalOut Then
        Throw New GZipException(ᙵ.ru)
      End If

      ' Mark end of stream
      eos = True
    End Sub
  End Class
End Namespace
