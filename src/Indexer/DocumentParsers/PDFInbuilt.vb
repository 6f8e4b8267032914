Option Explicit On 
Option Strict On

Imports System.Text
Imports BrivoRa.NET.Indexer.DocumentParsers.Decoders.PDF

Namespace Indexer.DocumentParsers
  ''' <summary>
  ''' Simple processor that extracts text from the content streams of PDF files
  ''' </summary>
  Friend Class PDFInbuilt
#Region "Private Variables"
    ''' <summary>
    ''' Size of the window of most recent characters that CleanPDFText keeps. RuntoEnd reads the
    ''' window's last four slots, so this must be at least 4.
    ''' </summary>
    Private spaceLength As Integer
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Finds each pair of start and end markers in turn and decodes the bytes between them
    ''' according to filter names seen just before. Each result is appended to outputData, and all
    ''' collected bytes are finally turned into text by CleanPDFText.
    ''' </summary>
    Friend Function ExtractText(ByVal pdfData() As Byte, ByVal tempFolderPath As String, ByVal documentType As DocumentTypes) As String
      Dim offset As Integer = 0
      Dim textStartLocation As Integer

      ' Make a memory stream for output data
      Dim outputData As New System.IO.MemoryStream()
      Dim outputWriter As New System.IO.BinaryWriter(outputData)

      Do
        If offset > pdfData.Length Then Exit Do

        ' Find the start of the stream
        Dim searchData() As Byte = System.Text.Encoding.UTF8.GetBytes(ᙵ.ឮᙄ)
        textStartLocation = GetByteLocation(pdfData, searchData, offset)

        If textStartLocation = -1 Then Exit Do

        ' Find the end of the stream
        Dim endSearchData() As Byte = System.Text.Encoding.UTF8.GetBytes(ᙵ.ឰᙄ)
        Dim endLocation As Integer = GetByteLocation(pdfData, endSearchData, textStartLocation)

        Dim textLength As Integer
        If endLocation = -1 Then
          Exit Do
        Else
          ' Example: a start marker at 100 and an end marker at 500 give content bytes 108 to 499
          ' (392 bytes), and the next search starts at 508. Offset stays positive, so the loop
          ' stops only when a marker is not found or offset passes the data length.
          offset = endLocation + 8
          textStartLocation += 8
          textLength = endLocation - textStartLocation
        End If

        ' Read ahead to check the filters
        Dim precedingString As String = ""
        Try
          ' The 200 bytes before the content (or the first 200 when it starts earlier) are
          ' searched for filter names. If the data is shorter than 200 bytes, GetString throws and
          ' no filter is applied.
          precedingString = Encoding.UTF8.GetString(pdfData, If(textStartLocation < 200, 0, textStartLocation - 200), 200)
        Catch
        End Try

        Dim hasFilterHex As Boolean = False
        If precedingString.IndexOf(ᙵ.ឲᙄ) > -1 Then hasFilterHex = True

        Dim hasFilterFlate As Boolean = False
        If precedingString.IndexOf(ᙵ.uk) > -1 Then hasFilterFlate = True

        Dim hasFilterLZW As Boolean = False
        If precedingString.IndexOf(ᙵ.um) > -1 Then hasFilterLZW = True

        Try
          Dim newData(textLength - 1) As Byte
          Array.Copy(pdfData, textStartLocation, newData, 0, textLength)

          ' Filters run in a fixed order, ASCII85 then Flate then LZW, each on the previous
          ' output, whatever order the names appear in.
          If hasFilterHex Then
            newData = (New ASCII85Decoder().Decode(newData))
          End If

          If hasFilterFlate Then
            ' Check for other filters
            newData = (New FlateDecoder().Decode(newData))
          End If
          If hasFilterLZW Then
            newData = (New LZWDecoder().Decode(newData))
          End If

          ' Write it to the output location.
          outputWriter.Write(newData)
        Catch
        End Try ' Just incase it breaks, this will allow the rest of the data to still be extracted.

      Loop While offset > 0

      ' GetBuffer returns the whole internal buffer, which can be longer than what was written.
      ' Its unused tail holds zero bytes.
      Dim outputBytes() As Byte = outputData.GetBuffer()

      Dim outputdoneChars(outputBytes.Length - 1) As Char

      Dim byteCount As Integer
      For byteCount = 0 To outputBytes.Length - 1
        ' Each byte becomes the character with the same code, so bytes 128-255 map one to one
        ' rather than being decoded as UTF-8.
        outputdoneChars(byteCount) = ChrW(outputBytes(byteCount))
      Next

      Dim pdfText As String = Encoding.UTF8.GetString(outputBytes)

      pdfText = CleanPDFText(outputdoneChars)

      Return pdfText
    End Function

#End Region

#Region "Private methods"
    ''' <summary>
    ''' Returns the first index at or after startIndex where searchFor occurs in searchIn, or -1.
    ''' After a mismatch the scan restarts one byte past the candidate start. Example: "ab" in "aab"
    ''' fails at 0 and is found at 1.
    ''' </summary>
    Private Function GetByteLocation(ByVal searchIn() As Byte, ByVal searchFor() As Byte, ByVal startIndex As Integer) As Integer
      Dim index As Integer = startIndex
      Dim matchedPosition As Integer = 0

      Dim searchInLength As Integer = searchIn.Length
      Dim searchForLength As Integer = searchFor.Length

      Dim foundLocation As Integer = -1

      ' Starting positions past this limit cannot hold the whole pattern, so the search ends
      ' there.
      Dim seachLimit As Integer = searchInLength - searchForLength

      Do While index <= seachLimit AndAlso foundLocation = -1
        foundLocation = index
        Dim byteCompare As Byte
        Dim comparePosition As Integer
        Do
          If matchedPosition >= searchForLength Then Exit Do
          byteCompare = searchIn(index)
          index += 1
          comparePosition = matchedPosition
          matchedPosition += 1
        Loop While byteCompare = searchFor(comparePosition)

        If matchedPosition <> searchForLength OrElse byteCompare <> searchFor(comparePosition) Then
          matchedPosition = 0
          index = foundLocation + 1
          foundLocation = -1
        End If
      Loop

      Return foundLocation
    End Function


    ''' <summary>
    ''' Walks back from the last character, collecting digits and the other accepted characters
    ''' until one fits none, then parses them as a Single. If nothing is collected or the parse
    ''' fails, the result is 0. Example: "a12" gives 12.
    ''' </summary>
    Private Function GetNumber(ByVal text As String, ByVal isFloat As Boolean) As Single
      Dim stubString As String = ""
      Dim index As Integer = text.Length - 1

      Dim dataOkay As Boolean = False
      Do
        dataOkay = False
        Dim tempChar As String = text.Substring(index, 1)
        If tempChar = ᙵ.uo AndAlso isFloat Then
          stubString = tempChar & stubString
          dataOkay = True
        ElseIf tempChar = ᙵ.uq Then
          stubString = tempChar & stubString
          dataOkay = True
        Else
          Try
            ' A successful Integer.Parse of one character serves as the digit test.
            Integer.Parse(tempChar)

            stubString = tempChar & stubString
            dataOkay = True
          Catch
            dataOkay = False
          End Try
        End If

        ' This character is passed over while nothing has been collected yet.
        If stubString.Length = 0 AndAlso tempChar = ᙵ.us Then dataOkay = True

        index -= 1
      Loop While dataOkay

      Try
        Return Single.Parse(stubString)
      Catch
        Return 0
      End Try
    End Function

    Private Function GetNumber(ByVal text As Char(), ByVal length As Integer) As Single
      ' Scans the whole window from its end as an integer, since isFloat is False.
      Return GetNumber(New String(text), False)
    End Function

    ''' <summary>
    ''' True when the window ends with whitespace, the two characters of byteStub, then whitespace,
    ''' so the token stands alone. Space, CR and LF count as whitespace. Example: a window ending in
    ''' " ab " matches the stub "ab".
    ''' </summary>
    Private Function RuntoEnd(ByVal byteStub() As Char, ByVal byteArray() As Char) As Boolean
      If byteArray(spaceLength - 3) = byteStub(0) AndAlso byteArray(spaceLength - 2) = byteStub(1) Then
        If byteArray(spaceLength - 1) = " "c OrElse byteArray(spaceLength - 1) = ControlChars.Cr OrElse byteArray(spaceLength - 1) = ControlChars.Lf Then
          If byteArray(spaceLength - 4) = " "c OrElse byteArray(spaceLength - 4) = ControlChars.Cr OrElse byteArray(spaceLength - 4) = ControlChars.Lf Then
            Return True
          End If
        End If
      End If

      Return False
    End Function


    ' Clean up the messy text extracted from the PDF File
    Private Function CleanPDFText(ByVal dirtyText As Char()) As String
      ' Keeps a sliding window of recent characters in matchEnd. One token switches doubleBreak
      ' on; while it is on, text in parentheses is copied out with breaks and gaps chosen from
      ' nearby numbers, until another token switches it off with a line break.
      Dim result As New StringBuilder()
      Dim matchEnd() As Char
      Dim charCount As Integer
      Dim progress As Integer

      ' Make the array of chars the same length as the chars to look for
      matchEnd = New Char(spaceLength - 1) {}

      For charCount = 0 To spaceLength - 1
        matchEnd(charCount) = " "c
      Next

      Dim doubleBreak As Boolean = False
      Dim precedingChars As Integer = 0
      Dim bracketmode As Integer = 0

      For i As Integer = 0 To dirtyText.Length - 1
        Dim tchar As Char = dirtyText(i)

        If doubleBreak Then
          ' Outside parentheses, each of these three tokens adds a line break when the number read
          ' from the window is above 1 and a tab when it is below 1. Exactly 1 adds nothing.
          If bracketmode = 0 AndAlso (RuntoEnd(ᙵ.uu.ToCharArray(), matchEnd) OrElse RuntoEnd(ᙵ.uw.ToCharArray(), matchEnd) OrElse RuntoEnd(ᙵ.uy.ToCharArray(), matchEnd)) Then
            Dim nums As Single = GetNumber(matchEnd, spaceLength - 5)
            If nums > 1 Then
              result.Append(ControlChars.CrLf)
            End If
            If nums < 1 Then result.Append(ControlChars.Tab)
          End If

          If bracketmode = 0 AndAlso RuntoEnd(ᙵ.va.ToCharArray(), matchEnd) Then
            doubleBreak = False
            result.Append(ControlChars.CrLf)
          ElseIf tchar = "("c AndAlso bracketmode = 0 AndAlso (Not (precedingChars > 0)) Then
            bracketmode = 1
            Dim marker As Integer = CInt(Math.Truncate(GetNumber(matchEnd, spaceLength - 1)))

            If marker > 0 Then
              If marker > 1000 Then
                result.Append(ControlChars.Tab)
              ElseIf marker > 100 Then
                result.Append(" "c)
              End If
            End If
          ElseIf tchar = ")"c AndAlso bracketmode = 1 AndAlso (Not (precedingChars > 0)) Then
            bracketmode = 0
          ElseIf bracketmode = 1 Then

            ' A backslash that is not itself escaped is dropped and makes the next character be
            ' copied as text, so "\)" yields ")" and "\\" yields "\".
            If tchar = "\"c AndAlso (Not (precedingChars > 0)) Then
              precedingChars = 1
            Else
              precedingChars = 0
              ' Printable ASCII from space to "~" and codes 128 to 254 are kept. Control
              ' characters, 127 and 255 are dropped.
              If (tchar >= " "c AndAlso tchar <= "~"c) OrElse (tchar >= ChrW(128) AndAlso tchar < ChrW(255)) Then
                result.Append(tchar)
              End If
            End If
          End If
        End If

        ' Shifts the window left by one and puts tchar in the last slot.
        For progress = 0 To spaceLength - 2
          matchEnd(progress) = matchEnd(progress + 1)
        Next

        matchEnd(spaceLength - 1) = tchar

        ' Checked after the window update, so the character completing this token is not itself
        ' handled as text.
        If (doubleBreak = False AndAlso RuntoEnd(ᙵ.vc.ToCharArray(), matchEnd) = True) Then
          doubleBreak = True
        End If

      Next

      ' Removes every occurrence of a fixed string from the result.
      Return result.ToString().Replace(ᙵ.vd, "")
    End Function
#End Region

  End Class
End Namespace
