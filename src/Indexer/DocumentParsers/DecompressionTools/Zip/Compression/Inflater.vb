Imports BrivoRa.NET.Indexer.DocumentParsers.DecompressionTools.Checksums
Imports BrivoRa.NET.Indexer.DocumentParsers.DecompressionTools.Zip.Compression.Streams

Namespace Indexer.DocumentParsers.DecompressionTools.Zip.Compression
    ''' <summary>
    ''' Inflates deflate data (RFC 1951): stored, fixed and dynamic Huffman blocks, with the zlib
    ''' header and Adler-32 check of RFC 1950 unless it is made without them. The whole input is
    ''' given at once; the output is then handed out in parts.
    ''' </summary>
    Friend Class Inflater

        ''' <summary>
        ''' Lengths for symbols 257 to 285, with the extra bits to add on the next line. Symbol 285
        ''' stands for 258 with no extra bits.
        ''' </summary>
        Private Shared ReadOnly LengthBase As Integer() = {3, 4, 5, 6, 7, 8, 9, 10, 11, 13, 15, 17, 19, 23, 27, 31, 35, 43, 51, 59, 67, 83, 99, 115, 131, 163, 195, 227, 258}
        Private Shared ReadOnly LengthExtra As Integer() = {0, 0, 0, 0, 0, 0, 0, 0, 1, 1, 1, 1, 2, 2, 2, 2, 3, 3, 3, 3, 4, 4, 4, 4, 5, 5, 5, 5, 0}
        ''' <summary>
        ''' Distances for codes 0 to 29, with their extra bits on the next line.
        ''' </summary>
        Private Shared ReadOnly DistanceBase As Integer() = {1, 2, 3, 4, 5, 7, 9, 13, 17, 25, 33, 49, 65, 97, 129, 193, 257, 385, 513, 769, 1025, 1537, 2049, 3073, 4097, 6145, 8193, 12289, 16385, 24577}
        Private Shared ReadOnly DistanceExtra As Integer() = {0, 0, 0, 0, 1, 1, 2, 2, 3, 3, 4, 4, 5, 5, 6, 6, 7, 7, 8, 8, 9, 9, 10, 10, 11, 11, 12, 12, 13, 13}
        ''' <summary>
        ''' The order in which a dynamic block sends the 3-bit lengths of its code length alphabet.
        ''' </summary>
        Private Shared ReadOnly CodeLengthOrder As Integer() = {16, 17, 18, 0, 8, 7, 9, 6, 10, 5, 11, 4, 12, 3, 13, 2, 14, 1, 15}

        Private ReadOnly noHeader As Boolean
        Private ReadOnly input As New StreamManipulator()
        ''' <summary>
        ''' Holds the whole inflated data. Back references copy from it, and Inflate hands it out
        ''' from outputPosition.
        ''' </summary>
        Private output As New System.IO.MemoryStream()
        Private hasInput, finished As Boolean
        Private outputPosition As Integer

        Friend Sub New()
            Me.New(False)
        End Sub

        ''' <summary>With noHeader set the data is raw deflate, as inside gzip.</summary>
        Friend Sub New(ByVal noHeader As Boolean)
            Me.noHeader = noHeader
        End Sub

        Friend Sub SetInput(ByVal buf() As Byte, ByVal off As Integer, ByVal len As Integer)
            input.SetInput(buf, off, len)
            hasInput = True
        End Sub

        ''' <summary>
        ''' True only until the first SetInput call, and reading input does not make it true again.
        ''' </summary>
        Friend ReadOnly Property IsNeedingInput() As Boolean
            Get
                Return Not hasInput
            End Get
        End Property

        ''' <summary>All the data is inflated and handed out.</summary>
        Friend ReadOnly Property IsFinished() As Boolean
            Get
                ' Decoding being done is not enough, because the caller must also have taken every
                ' inflated byte.
                Return finished AndAlso outputPosition = output.Length
            End Get
        End Property

        Friend ReadOnly Property RemainingInput() As Integer
            Get
                Return input.AvailableBytes
            End Get
        End Property

        Friend ReadOnly Property TotalOut() As Integer
            Get
                Return outputPosition
            End Get
        End Property

        ''' <summary>Copies up to len inflated bytes into buf and gives their number.</summary>
        Friend Function Inflate(ByVal buf() As Byte, ByVal off As Integer, ByVal len As Integer) As Integer
            If Not finished Then
                If Not hasInput Then Return 0
                ' The whole stream is decoded on the first call that has input, and later calls
                ' only copy.
                Decode()
            End If
            ' For example, 10000 inflated bytes and len 4096 give 4096, 4096 and then 1808 over
            ' three calls, and then 0.
            Dim count As Integer = CInt(Math.Min(len, output.Length - outputPosition))
            Array.Copy(output.GetBuffer(), outputPosition, buf, off, count)
            outputPosition += count
            Return count
        End Function

        Private Sub Decode()
            If Not noHeader Then
                ' CMF is the high byte and FLG the low byte. RFC 1950 needs CMF*256+FLG to be a
                ' multiple of 31 and the low four bits of CMF to name deflate.
                Dim header As Integer = (GetBits(8) << 8) Or GetBits(8)
                If header Mod 31 <> 0 OrElse (header >> 8 And 15) <> CompressionMethod.Deflated Then Throw New SharpZipBaseException("Not a zlib header.")
                ' Bit &H20 of FLG is FDICT.
                If (header And &H20) <> 0 Then Throw New SharpZipBaseException("A preset dictionary is not supported.")
            End If

            Dim lastBlock As Boolean
            Do
                lastBlock = GetBits(1) = 1
                Select Case GetBits(2)
                    Case 0
                        ' A stored block starts on a byte boundary with LEN and its one's
                        ' complement NLEN, so NLEN XOR &HFFFF must give LEN back.
                        input.SkipToByteBoundary()
                        Dim length As Integer = GetBits(16)
                        If (GetBits(16) Xor &HFFFF) <> length Then Throw New SharpZipBaseException("Stored block length is broken.")
                        For i As Integer = 1 To length
                            output.WriteByte(CByte(GetBits(8)))
                        Next
                    Case 1
                        DecodeBlock(InflaterHuffmanTree.defLitLenTree, InflaterHuffmanTree.defDistTree)
                    Case 2
                        DecodeDynamicBlock()
                    Case Else
                        Throw New SharpZipBaseException("Unknown block type.")
                End Select
            Loop Until lastBlock

            If Not noHeader Then
                input.SkipToByteBoundary()
                ' The Adler-32 after the last block is stored most significant byte first, so it
                ' is read as four 8-bit values shifted by hand.
                Dim expected As Long = (CLng(GetBits(8)) << 24) Or (GetBits(8) << 16) Or (GetBits(8) << 8) Or GetBits(8)
                Dim adler As New Adler32()
                adler.Reset()
                adler.Update(output.GetBuffer(), 0, CInt(output.Length))
                If adler.Value <> expected Then Throw New SharpZipBaseException("Adler-32 check failed.")
            End If
            finished = True
        End Sub

        ''' <summary>The code lengths of a dynamic block, then the block.</summary>
        Private Sub DecodeDynamicBlock()
            ' HLIT, HDIST and HCLEN give 257 to 288 literal/length codes, 1 to 32 distance codes
            ' and 4 to 19 code length codes.
            Dim literalCount As Integer = GetBits(5) + 257
            Dim distanceCount As Integer = GetBits(5) + 1
            Dim codeLengthCount As Integer = GetBits(4) + 4
            ' Lengths of the code length alphabet that are not sent stay 0, which means the symbol
            ' is unused.
            Dim codeLengthLengths(18) As Byte
            For i As Integer = 0 To codeLengthCount - 1
                codeLengthLengths(CodeLengthOrder(i)) = CByte(GetBits(3))
            Next
            Dim codeLengthTree As New InflaterHuffmanTree(codeLengthLengths)

            ' Literal and distance lengths are read as one run, so a repeat may cross from one set
            ' into the other.
            Dim lengths(literalCount + distanceCount - 1) As Byte
            Dim n As Integer = 0
            While n < lengths.Length
                Dim symbol As Integer = GetSymbol(codeLengthTree)
                Dim repeat As Integer
                Dim value As Byte = 0
                Select Case symbol
                    Case Is < 16
                        lengths(n) = CByte(symbol)
                        n += 1
                        Continue While
                    ' 16 repeats the previous length 3 to 6 times, 17 writes 3 to 10 zeros, and 18
                    ' writes 11 to 138 zeros. The value starts at 0 for the last two.
                    Case 16
                        If n = 0 Then Throw New SharpZipBaseException("Nothing to repeat.")
                        value = lengths(n - 1)
                        repeat = 3 + GetBits(2)
                    Case 17
                        repeat = 3 + GetBits(3)
                    Case Else
                        repeat = 11 + GetBits(7)
                End Select
                ' A repeat that would run past HLIT + HDIST lengths is rejected before anything is
                ' written.
                If n + repeat > lengths.Length Then Throw New SharpZipBaseException("Too many code lengths.")
                For i As Integer = 1 To repeat
                    lengths(n) = value
                    n += 1
                Next
            End While

            Dim literalLengths(literalCount - 1) As Byte
            Dim distanceLengths(distanceCount - 1) As Byte
            Array.Copy(lengths, 0, literalLengths, 0, literalCount)
            Array.Copy(lengths, literalCount, distanceLengths, 0, distanceCount)
            DecodeBlock(New InflaterHuffmanTree(literalLengths), New InflaterHuffmanTree(distanceLengths))
        End Sub

        Private Sub DecodeBlock(ByVal literalTree As InflaterHuffmanTree, ByVal distanceTree As InflaterHuffmanTree)
            Do
                Dim symbol As Integer = GetSymbol(literalTree)
                If symbol < 256 Then
                    output.WriteByte(CByte(symbol))
                ElseIf symbol = 256 Then
                    Return
                Else
                    ' For example, symbol 266 is index 9: base 13 plus 1 extra bit gives length 13
                    ' or 14. Symbols 286 and 287 fail the next check.
                    symbol -= 257
                    If symbol >= LengthBase.Length Then Throw New SharpZipBaseException("Bad length code.")
                    Dim length As Integer = LengthBase(symbol) + GetBits(LengthExtra(symbol))
                    Dim distanceCode As Integer = GetSymbol(distanceTree)
                    ' A dynamic block may declare up to 32 distance codes, but only codes 0 to 29
                    ' have a base.
                    If distanceCode >= DistanceBase.Length Then Throw New SharpZipBaseException("Bad distance code.")
                    Dim distance As Integer = DistanceBase(distanceCode) + GetBits(DistanceExtra(distanceCode))
                    ' For example, distance 4 at output length 100 copies from offset 96. A
                    ' distance that reaches back before the start of the output fails.
                    Dim start As Long = output.Length - distance
                    If start < 0 Then Throw New SharpZipBaseException("Distance too far back.")
                    ' Copying one byte at a time lets length exceed distance, so distance 1 with
                    ' length 5 writes the last byte five times. GetBuffer is fetched anew each
                    ' time because WriteByte may reallocate the buffer.
                    For i As Integer = 0 To length - 1
                        output.WriteByte(output.GetBuffer()(CInt(start + i)))
                    Next
                End If
            Loop
        End Sub

        ''' <summary>
        ''' The tree gives a negative symbol when the input runs out, which becomes an exception
        ''' here.
        ''' </summary>
        Private Function GetSymbol(ByVal tree As InflaterHuffmanTree) As Integer
            Dim symbol As Integer = tree.GetSymbol(input)
            If symbol < 0 Then Throw New SharpZipBaseException("Unexpected end of compressed data.")
            Return symbol
        End Function

        Private Function GetBits(ByVal n As Integer) As Integer
            ' Zero-bit reads are common, as with LengthExtra entries of 0, and must not touch the
            ' input.
            If n = 0 Then Return 0
            Dim bits As Integer = input.PeekBits(n)
            ' A negative peek means fewer than n bits remain. Bits are dropped only after a
            ' successful peek.
            If bits < 0 Then Throw New SharpZipBaseException("Unexpected end of compressed data.")
            input.DropBits(n)
            Return bits
        End Function

    End Class
End Namespace
