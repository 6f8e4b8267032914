Option Explicit On
Option Strict On

Namespace Indexer.DocumentParsers.Decoders.PDF
  Friend Class LZWDecoder
    ''' <summary>
    ''' Holds the byte string for each code. Codes 0-255 are single bytes, 256 and 257 stay empty,
    ''' and learned strings fill slots from 258 upward.
    ''' </summary>
    Private dictionary As Byte()()
    Private sourceData As Byte()
    Private byteStream As New System.IO.MemoryStream()
    Private dictionaryLength As Integer
    Private dataLength As Integer

    ''' <summary>
    ''' nextData accumulates input bits, and nextBits counts how many of its low bits are still
    ''' unread.
    ''' </summary>
    Private nextData, nextBits As Integer
    Private bitsToGet As Integer = 9
    Private bytePointer As Integer
    ''' <summary>
    ''' Masks for code widths 9 to 12, indexed by bitsToGet - 9.
    ''' </summary>
    Private bitPatterns As Integer() = {511, 1023, 2047, 4095}

    Private Const EOD As Integer = 257
    Private Const CLEAR_TABLE As Integer = 256

    Friend Function Decode(ByVal data() As Byte) As Byte()
      ' Input starting with the bytes 0 and 1 is rejected before any decoding.
      If data(0) = 0 AndAlso data(1) = 1 Then
        Throw New System.Exception(ᙵ.ᢰᙃ)
      End If
      InitializeDictionary()
      ' Resetting all reader state here lets one instance decode several inputs in turn.
      byteStream.SetLength(0)

      sourceData = data
      bytePointer = 0
      dataLength = 0
      nextData = 0
      nextBits = 0

      Dim code As Integer, oldCode As Integer = 0
      Do
        code = GetNextCode()
        If code = EOD Then Exit Do

        If code = CLEAR_TABLE Then
          InitializeDictionary()
          ' After a clear, the first code is written directly and nothing is added, since there is
          ' no previous string to extend.
          code = GetNextCode()

          If code <> EOD Then
            WriteString(dictionary(code))
            oldCode = code
          Else
            Exit Do
          End If
        Else

          If code < dictionaryLength Then
            Dim dataArray As Byte() = dictionary(code)

            WriteString(dataArray)
            ' A known code adds the previous string plus the first byte of this one.
            AddStringToDictionary(dictionary(oldCode), dataArray(0))
            oldCode = code

          Else
            Dim dataArray As Byte() = dictionary(oldCode)

            ' A code not yet in the dictionary can only be the one about to be added, so its
            ' string is the previous string plus that string's own first byte. For example, a
            ' previous "A" gives "AA", which is written and stored.
            dataArray = AddArrays(dataArray, dataArray(0))
            WriteString(dataArray)
            AddStringToDictionary(dataArray)
            oldCode = code
          End If
        End If
      Loop

      Return byteStream.ToArray()
    End Function

    Private Sub InitializeDictionary()
      dictionary = New Byte(8191)() {}
      For x As Integer = 0 To 256 - 1
        dictionary(x) = New Byte(0) {}
        dictionary(x)(0) = CByte(x)
      Next

      dictionaryLength = 258
      bitsToGet = 9
    End Sub

    Private Sub WriteString(ByVal stringToWrite() As Byte)
      Try
        byteStream.Write(stringToWrite, 0, stringToWrite.Length)
      Catch ex As System.IO.IOException
      End Try
    End Sub

    Private Sub AddStringToDictionary(ByVal oldString() As Byte, ByVal newString As Byte)
      Dim length As Integer = oldString.Length
      Dim dataArray As Byte() = New Byte(length) {}

      Array.Copy(oldString, 0, dataArray, 0, length)
      dataArray(length) = newString
      dictionary(dictionaryLength) = dataArray
      dictionaryLength += 1

      ' Widths grow one entry before 512, 1024 and 2048, so once the dictionary reaches 511
      ' entries the next code is read with 10 bits.
      If dictionaryLength = 511 Then
        bitsToGet = 10
      ElseIf dictionaryLength = 1023 Then
        bitsToGet = 11
      ElseIf dictionaryLength = 2047 Then
        bitsToGet = 12
      End If
    End Sub

    ''' <summary>
    ''' Stores the array as given, used when AddArrays has already built the new string.
    ''' </summary>
    Private Sub AddStringToDictionary(ByVal oldString() As Byte)
      dictionary(dictionaryLength) = oldString
      dictionaryLength += 1
      If dictionaryLength = 511 Then
        bitsToGet = 10
      ElseIf dictionaryLength = 1023 Then
        bitsToGet = 11
      ElseIf dictionaryLength = 2047 Then
        bitsToGet = 12
      End If
    End Sub

    Private Function AddArrays(ByVal a1() As Byte, ByVal a2 As Byte) As Byte()
      Dim length As Integer = a1.Length
      Dim dataArray As Byte() = New Byte(length) {}

      Array.Copy(a1, 0, dataArray, 0, length)
      dataArray(length) = a2
      Return dataArray
    End Function

    Private Function GetNextCode() As Integer
      Try
        ' Each call shifts in one byte, and a second one when fewer bits than the width are
        ' buffered, then takes the top bitsToGet unread bits. Example: bytes &H80 &H00 at width 9
        ' give &H8000 >> 7 = 256, the clear code, leaving 7 bits.
        nextData = (nextData << 8) Or ((CInt(sourceData(bytePointer)) And &HFF))
        bytePointer += 1

        nextBits += 8
        If nextBits < bitsToGet Then
          nextData = (nextData << 8) Or ((CInt(sourceData(bytePointer)) And &HFF))
          bytePointer += 1
          nextBits += 8
        End If

        Dim code As Integer = (nextData >> (nextBits - bitsToGet)) And bitPatterns(bitsToGet - 9)
        nextBits -= bitsToGet

        Return code
      Catch ex As System.IndexOutOfRangeException
        ' Reading past the end of the data acts as an end-of-data code, so input without a final
        ' EOD still ends the decode loop.
        Return EOD
      End Try

    End Function

  End Class
End Namespace
