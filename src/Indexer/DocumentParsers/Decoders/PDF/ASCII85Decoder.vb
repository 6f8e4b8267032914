Namespace Indexer.DocumentParsers.Decoders.PDF
  Friend Class ASCII85Decoder
    Private Shared powersOf85() As Long = New Long(4) {52200625, 614125, 7225, 85, 1}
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
      Dim resp(length + extraZCount * 3) As Byte
      Dim tupleByteIndex As Integer = 0

      For i As Integer = 0 To length - 6 Step 5
        tuple = 0

        If data(i) = 122 Then
          i -= 4

          For zc As Integer = 0 To 3
            resp(respLength) = 0
            respLength += 1
          Next
        ElseIf data(i) > 32 And data(i) < 118 Then
          tupleByteIndex = 0

          Do While tupleByteIndex < 5
            tuple += (data(i + tupleByteIndex) - 33) * powersOf85(tupleByteIndex)
            tupleByteIndex += 1
          Loop

          For respByteIndex As Integer = 0 To 3
            resp(respLength) = CByte(((tuple \ byteDivisors(respByteIndex)) And &HFF))
            respLength += 1
          Next
        End If
      Next

      Dim resp2(respLength - 1) As Byte
      Array.Copy(resp, 0, resp2, 0, respLength)
      Return resp2
    End Function
  End Class
End Namespace
