Namespace Indexer.DocumentParsers.DecompressionTools.Checksums

    ''' <summary>
    ''' Computes Adler32 checksum for a stream of data. An Adler32
    ''' checksum is not as reliable as a CRC32 checksum, but a lot faster to
    ''' compute.
    ''' 
    ''' The specification for Adler32 may be found in RFC 1950.
    ''' ZLIB Compressed Data Format Specification version 3.3)
    ''' 
    ''' From that document:
    ''' 
    '''      "ADLER32 (Adler-32 checksum)
    '''       This contains a checksum value of the uncompressed data
    '''       (excluding any dictionary data) computed according to Adler-32
    '''       algorithm. This algorithm is a 32-bit extension and improvement
    '''       of the Fletcher algorithm, used in the ITU-T X.224 / ISO 8073
    '''       standard.
    ''' 
    '''       Adler-32 is composed of two sums accumulated per byte: s1 is
    '''       the sum of all bytes, s2 is the sum of all s1 values. Both sums
    '''       are done modulo 65521. s1 is initialized to 1, s2 to zero.  The
    '''       Adler-32 checksum is stored as s2*65536 + s1 in most-
    '''       significant-byte first (network) order."
    ''' 
    '''  "8.2. The Adler-32 algorithm
    ''' 
    '''   The Adler-32 algorithm is much faster than the CRC32 algorithm yet
    '''   still provides an extremely low probability of undetected errors.
    ''' 
    '''   The modulo on unsigned long accumulators can be delayed for 5552
    '''   bytes, so the modulo operation time is negligible."
    ''' </summary>
    Friend NotInheritable Class Adler32
        Implements IChecksum
#Region " Class Members "

        Private Shared ReadOnly BASE As UInt32 = 65521
        ' largest prime smaller than 65536 

#End Region

#Region " IChecksum "

        ''' <summary>
        ''' Returns the Adler32 data checksum computed so far.
        ''' </summary>
        Public ReadOnly Property Value() As Long Implements IChecksum.Value
            Get
                ' The checksum is 32 bits, so the Long is always between 0 and 2^32-1.
                Return CLng(checkSum)
            End Get
        End Property

        ''' <summary>
        ''' Resets the Adler32 checksum to the initial value.
        ''' </summary>
        Public Sub Reset() Implements IChecksum.Reset
            ' This gives s1 = 1 and s2 = 0, so the checksum of no data is 1.
            checkSum = CUInt(1)
        End Sub

        ''' <summary>
        ''' Updates the checksum with the byte b.
        ''' </summary>
        ''' <param name="bval"></param>
        Public Sub Update(ByVal bval As Integer) Implements IChecksum.Update
            ' We could make a length 1 byte array and call update again, but I
            ' would rather not have that overhead
            Dim s1 As UInt32 = (checkSum) And &HFFFFUI
            ' s2 is held in the high 16 bits and s1 in the low 16 bits.
            Dim s2 As UInt32 = (checkSum >> 16)

            ' Only the low byte of bval counts. For example, Update(1) after Reset gives s1 = 2,
            ' s2 = 2 and Value = 2*65536+2 = 131074.
            s1 = CUInt((CInt(s1) + (bval And &HFF))) Mod BASE
            s2 = (s1 + s2) Mod BASE

            checkSum = (s2 << 16) + s1
        End Sub

#End Region

#Region " Overloaded Update Methods "

        ''' <summary>
        ''' Updates the checksum with the bytes taken from the array.
        ''' </summary>
        ''' <param name="buffer">an array of bytes</param>
        Public Sub Update(ByVal buffer() As Byte) Implements IChecksum.Update
            ' A Nothing buffer fails here on buffer.Length, before the overload's
            ' ArgumentNullException check is reached.
            Update(buffer, 0, buffer.Length)
        End Sub

        ''' <summary>
        ''' Update the checksum with the bytes taken from the array.
        ''' </summary>
        ''' <param name="buf">an array of bytes</param>
        ''' <param name="off">the start of the data used for this update</param>
        ''' <param name="len">the number of bytes to use for this update</param>
        Public Sub Update(ByVal buf() As Byte, ByVal off As Integer, ByVal len As Integer) Implements IChecksum.Update
            If buf Is Nothing Then
                Throw New ArgumentNullException("buf")
            End If
            If off < 0 OrElse len < 0 OrElse off + len > buf.Length Then
                Throw New ArgumentOutOfRangeException()
            End If

            Dim s1 As UInt32 = checkSum And &HFFFFUI
            Dim s2 As UInt32 = checkSum >> 16

            ' A len of 0 leaves the checksum unchanged.
            While len > 0
                ' We can defer the modulo operation:
                ' s1 maximally grows from 65521 to 65521 + 255 * 3800
                ' s2 maximally grows by 3800 * median(s1) = 2090079800 < 2^31
                Dim n As Integer = 3800
                If n > len Then
                    n = len
                End If
                len -= n
                Do
                    s1 += buf(off)
                    s2 += s1
                    off += 1
                    n -= 1
                Loop While n > 0

                s1 = CUInt(s1) Mod BASE
                s2 = CUInt(s2) Mod BASE
            End While
            ' After the modulo, s1 is below 65536, so Or gives the same result as the + used in
            ' the single-byte Update.
            checkSum = (s2 << 16) Or s1
        End Sub

#End Region

#Region " Instance Fields "

        Private checkSum As UInt32

#End Region
    End Class
End Namespace
