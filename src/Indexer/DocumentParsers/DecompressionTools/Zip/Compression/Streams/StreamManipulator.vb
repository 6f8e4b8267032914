Namespace Indexer.DocumentParsers.DecompressionTools.Zip.Compression.Streams
    ''' <summary>
    ''' Reads the input of the inflater bit by bit, least significant bit first, as deflate
    ''' packs it.
    ''' </summary>
    Friend Class StreamManipulator
        Private window() As Byte
        Private windowStart, windowEnd As Integer
        Private buffer As UInteger
        Private bitsInBuffer As Integer

        Friend Sub SetInput(ByVal buf() As Byte, ByVal off As Integer, ByVal len As Integer)
            window = buf
            windowStart = off
            windowEnd = off + len
        End Sub

        ''' <summary>The next n bits, or -1 when fewer are left; no bit is used up.</summary>
        Friend Function PeekBits(ByVal n As Integer) As Integer
            While bitsInBuffer < n
                If windowStart >= windowEnd Then Return -1
                buffer = buffer Or (CUInt(window(windowStart)) << bitsInBuffer)
                windowStart += 1
                bitsInBuffer += 8
            End While
            Return CInt(buffer And ((1UI << n) - 1UI))
        End Function

        Friend Sub DropBits(ByVal n As Integer)
            buffer >>= n
            bitsInBuffer -= n
        End Sub

        ''' <summary>The bits already taken from the input and not yet used.</summary>
        Friend ReadOnly Property AvailableBits() As Integer
            Get
                Return bitsInBuffer
            End Get
        End Property

        ''' <summary>The whole bytes not yet used.</summary>
        Friend ReadOnly Property AvailableBytes() As Integer
            Get
                Return windowEnd - windowStart + (bitsInBuffer >> 3)
            End Get
        End Property

        Friend Sub SkipToByteBoundary()
            DropBits(bitsInBuffer And 7)
        End Sub
    End Class
End Namespace
