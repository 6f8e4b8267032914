Namespace Indexer.DocumentParsers.DecompressionTools.Checksums
    ''' <summary>
    ''' The CRC-32 of gzip and zip (polynomial &amp;HEDB88320, reflected), as used by RFC 1952.
    ''' </summary>
    Friend NotInheritable Class Crc32
        Implements IChecksum

        ''' <summary>
        ''' Built once for the type, so entry n is the CRC of byte n after eight shift steps.
        ''' </summary>
        Private Shared ReadOnly table As UInteger() = BuildTable()
        Private crc As UInteger

        Private Shared Function BuildTable() As UInteger()
            Dim result(255) As UInteger
            For n As UInteger = 0 To 255UI
                Dim c As UInteger = n
                For k As Integer = 0 To 7
                    ' Shifts right and XORs in the reflected polynomial whenever the low bit falls
                    ' out.
                    c = If((c And 1UI) <> 0, &HEDB88320UI Xor (c >> 1), c >> 1)
                Next
                result(CInt(n)) = c
            Next
            Return result
        End Function

        Public ReadOnly Property Value() As Long Implements IChecksum.Value
            Get
                Return CLng(crc)
            End Get
        End Property

        Public Sub Reset() Implements IChecksum.Reset
            crc = 0
        End Sub

        Public Sub Update(ByVal bval As Integer) Implements IChecksum.Update
            ' The state is kept finished. Inverting before and after each byte equals starting at
            ' &HFFFFFFFF and inverting at the end, so Reset to 0 gives the CRC of no data.
            Dim c As UInteger = Not crc
            ' Only the low 8 bits of bval count.
            c = table(CInt((c Xor CUInt(bval And &HFF)) And &HFFUI)) Xor (c >> 8)
            crc = Not c
        End Sub

        Public Sub Update(ByVal buffer() As Byte) Implements IChecksum.Update
            Update(buffer, 0, buffer.Length)
        End Sub

        Public Sub Update(ByVal buf() As Byte, ByVal off As Integer, ByVal len As Integer) Implements IChecksum.Update
            ' Covers buf(off) through buf(off + len - 1), and len 0 does nothing.
            For i As Integer = off To off + len - 1
                Update(CInt(buf(i)))
            Next
        End Sub
    End Class
End Namespace
