' Builds table-driven decoders for Huffman codes and uses them to read symbols from a bit stream.
' BuildTree turns per-symbol code lengths into canonical codes and stores them in one Short array.
' The first 512 slots are indexed by the next 9 input bits; codes longer than 9 bits go through
' sub-tables placed after them. Each entry packs symbol << 4 Or codeLength, and a negative entry
' points to a sub-table instead. The shared constructor builds the two fixed trees once: 288
' literal/length codes and 32 distance codes of 5 bits.
Namespace Indexer.DocumentParsers.DecompressionTools.Zip.Compression

    Partial Friend Class InflaterHuffmanTree

#Region " Fields "

        Private Shared MAX_BITLEN As Integer = 15
        Private tree() As Short

        Public Shared defLitLenTree As InflaterHuffmanTree
        Public Shared defDistTree As InflaterHuffmanTree

#End Region

#Region " Constructors "

        Shared Sub New()
            Try
                ' Lengths are 8 for symbols 0-143, 9 for 144-255, 7 for 256-279 and 8 for 280-287,
                ' which forms a complete code.
                Dim codeLengths(287) As Byte
                Dim i As Integer = 0
                While i < 144
                    codeLengths(i) = 8
                    i += 1
                End While
                While i < 256
                    codeLengths(i) = 9
                    i += 1
                End While
                While i < 280
                    codeLengths(i) = 7
                    i += 1
                End While
                While i < 288
                    codeLengths(i) = 8
                    i += 1
                End While
                defLitLenTree = New InflaterHuffmanTree(codeLengths)

                codeLengths = New Byte(31) {}
                i = 0
                While i < 32
                    codeLengths(i) = 5
                    i += 1
                End While
                defDistTree = New InflaterHuffmanTree(codeLengths)
            Catch
                ' Because this runs in a type initializer, the exception reaches callers wrapped
                ' in a TypeInitializationException the first time the class is used.
                Throw New SharpZipBaseException("The default Huffman trees could not be built.")
            End Try
        End Sub

#End Region

#Region " Methods "

        Private Sub BuildTree(ByVal codeLengths() As Byte)
            ' Both arrays run from 0 to 15, so every code length must be 0 to 15; a length of 0
            ' marks an unused symbol and is skipped.
            Dim blCount(MAX_BITLEN) As Integer
            Dim nextCode(MAX_BITLEN) As Integer
            Dim i, bits As Integer

            For i = 0 To codeLengths.Length - 1
                bits = codeLengths(i)
                If bits > 0 Then
                    blCount(bits) += 1
                End If
            Next

            ' Codes are kept left-aligned in 16 bits, so each code of length L advances code by 1
            ' << (16 - L). For the distance tree, 32 codes of length 5 add 32 << 11 = 65536.
            Dim code As Integer = 0
            Dim treeSize As Integer = 512
            Dim bitLength, start, [end] As Integer
            For bitLength = 1 To MAX_BITLEN
                nextCode(bitLength) = code
                code += blCount(bitLength) << (16 - bitLength)
                ' The mask keeps the top 9 code bits plus bit 16, so a range ending at 65536 still
                ' counts. For each 9-bit prefix that codes of length L span, 1 << (L - 9)
                ' sub-table entries are reserved.
                If bitLength >= 10 Then
                    start = nextCode(bitLength) And &H1FF80
                    [end] = code And &H1FF80
                    treeSize += ([end] - start) >> (16 - bitLength)
                End If
            Next

            tree = New Short(treeSize - 1) {}
            Dim treePtr As Integer = 512
            ' Walks from the longest length down and subtracts each length's share to recover its
            ' code range. Each 9-bit prefix (a step of 128 in left-aligned form) gets a
            ' primary-slot pointer and a block of 1 << (treeBits - 9) entries.
            For treeBits As Integer = MAX_BITLEN To 10 Step -1
                Dim endPos As Integer = code And &H1FF80
                code -= blCount(treeBits) << (16 - treeBits)
                Dim startPos As Integer = code And &H1FF80
                For position As Integer = startPos To endPos - 1 Step 128
                    ' The pointer is stored negated: GetSymbol recovers the sub-table start as
                    ' -(entry >> 4) and the width from entry And 15.
                    tree(DeflaterHuffman.BitReverse(position)) = CShort(((-treePtr) << 4) Or treeBits)
                    treePtr += 1 << (treeBits - 9)
                Next
            Next

            For symbolIndex As Integer = 0 To codeLengths.Length - 1
                Dim symbolBits As Integer = codeLengths(symbolIndex)
                If symbolBits <> 0 Then
                    code = nextCode(symbolBits)
                    Dim revcode As Integer = DeflaterHuffman.BitReverse(code)
                    ' A short code fills every primary slot whose low bits equal its reversed
                    ' code. A 7-bit code, for example, fills 512 / 128 = 4 slots, so the extra
                    ' lookahead bits do not matter.
                    If symbolBits <= 9 Then
                        Do
                            tree(revcode) = CShort((symbolIndex << 4) Or symbolBits)
                            revcode += 1 << symbolBits
                        Loop While revcode < 512
                    Else
                        ' A long code finds its sub-table through its low 9 reversed bits; the
                        ' remaining high bits (revcode >> 9) index into that sub-table.
                        Dim subTree As Integer = tree(revcode And 511)
                        Dim treeLen As Integer = 1 << (subTree And 15)
                        subTree = -(subTree >> 4)
                        Do
                            tree(subTree Or (revcode >> 9)) = CShort((symbolIndex << 4) Or symbolBits)
                            revcode += 1 << symbolBits
                        Loop While revcode < treeLen
                    End If
                    ' Advances the next canonical code for this length, so the next symbol with
                    ' the same length gets the following code.
                    nextCode(symbolBits) = code + (1 << (16 - symbolBits))
                End If
            Next
        End Sub

        Public Function GetSymbol(ByVal input As Indexer.DocumentParsers.DecompressionTools.Zip.Compression.Streams.StreamManipulator) As Integer
            Dim lookahead, symbol As Integer
            ' A negative result means fewer than 9 bits are buffered; that case is handled at the
            ' end.
            lookahead = input.PeekBits(9)
            If lookahead >= 0 Then
                symbol = tree(lookahead)
                If symbol >= 0 Then
                    ' Only the matched code's own length is dropped, so the surplus lookahead bits
                    ' stay in the stream for the next symbol.
                    input.DropBits(symbol And 15)
                    Return symbol >> 4
                Else
                    Dim subtree As Integer = -(symbol >> 4)
                    Dim bitLen As Integer = symbol And 15
                    lookahead = input.PeekBits(bitLen)
                    If lookahead >= 0 Then
                        symbol = tree(subtree Or (lookahead >> 9))
                        input.DropBits(symbol And 15)
                        Return symbol >> 4
                    Else
                        ' Near the end of the input, decoding uses whatever bits remain and
                        ' accepts the result only if the code fits in them. Otherwise it returns
                        ' -1 without dropping anything, so the caller can retry once more input
                        ' arrives.
                        Dim bits As Integer = input.AvailableBits
                        lookahead = input.PeekBits(bits)
                        symbol = tree(subtree Or (lookahead >> 9))
                        If (symbol And 15) <= bits Then
                            input.DropBits(symbol And 15)
                            Return symbol >> 4
                        Else
                            Return -1
                        End If
                    End If
                End If
            Else
                Dim bits As Integer = input.AvailableBits
                lookahead = input.PeekBits(bits)
                symbol = tree(lookahead)
                ' A negative entry here is a sub-table pointer, which cannot be resolved from so
                ' few bits, so it also yields -1.
                If symbol >= 0 AndAlso (symbol And 15) <= bits Then
                    input.DropBits(symbol And 15)
                    Return symbol >> 4
                Else
                    Return -1
                End If
            End If
        End Function

#End Region

    End Class

End Namespace
