Namespace Indexer.DocumentParsers.Decoders.PDF
  Friend Class ASCII85Decoder
    ''' <summary>
    ''' Weights 85^4 down to 85^0 for the five base-85 digits of a group, most significant first.
    ''' </summary>
    Private Shared powersOf85() As Long = New Long(4) {52200625, 614125, 7225, 85, 1}
    ''' <summary>
    ''' Divisors 2^24, 2^16, 2^8 and 1 that split the 32-bit group value into four big-endian bytes.
    ''' </summary>
    Private Shared byteDivisors() As Long = New Long(3) {16777216, 65536, 256, 1}

    Friend Function Decode(ByVal data() As Byte) As Byte()
      Dim length As Integer = data.Length
      Dim extraZCount As Integer = 0

      For i As Integer = 0 To length - 1
        If data(i) = 122 Then
          extraZCount += 1
        End If
      Next

      Dim respLength As Integer = 0
      Dim tuple As Long = 0
      ' Each "z" (byte 122) turns one input byte into four zero bytes, so the buffer gets three
      ' extra bytes per "z". Other groups give at most four bytes from five characters.
      Dim resp(length + extraZCount * 3) As Byte
      Dim tupleByteIndex As Integer = 0

      For i As Integer = 0 To length - 1 Step 5
        tuple = 0

        If data(i) = 122 Then
          ' Lowering i by 4 makes the Step 5 advance by only one, so the next group starts right
          ' after the "z".
          i -= 4

          For zc As Integer = 0 To 3
            resp(respLength) = 0
            respLength += 1
          Next
        ElseIf data(i) > 32 And data(i) < 118 Then
          tupleByteIndex = 0

          ' A last group cut short by the end marker "~" or by the end of the data is padded
          ' with "u" and gives one byte less than it has characters.
          Dim groupLength As Integer = 0
          Do While groupLength < 5 AndAlso i + groupLength < length AndAlso data(i + groupLength) <> 126
            groupLength += 1
          Loop

          Do While tupleByteIndex < 5
            ' Each digit is its byte minus 33, times its weight. For example, "!!!!!" sums to 0
            ' and gives four zero bytes.
            tuple += (If(tupleByteIndex < groupLength, data(i + tupleByteIndex), CByte(117)) - 33) * powersOf85(tupleByteIndex)
            tupleByteIndex += 1
          Loop

          ' A single leftover character makes the upper bound -1, so it writes nothing.
          For respByteIndex As Integer = 0 To If(groupLength = 5, 3, groupLength - 2)
            ' Example: a tuple of &H01020304 divided by 65536 is &H0102, and masking with &HFF
            ' leaves 2.
            resp(respLength) = CByte(((tuple \ byteDivisors(respByteIndex)) And &HFF))
            respLength += 1
          Next
        End If
      Next

      ' Trims the oversized buffer to the bytes actually written.
      Dim resp2(respLength - 1) As Byte
      Array.Copy(resp, 0, resp2, 0, respLength)
      Return resp2
    End Function
  End Class
End Namespace
