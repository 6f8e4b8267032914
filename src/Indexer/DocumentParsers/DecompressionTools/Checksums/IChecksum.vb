Namespace Indexer.DocumentParsers.DecompressionTools.Checksums
	''' <summary>
	''' A running checksum where Update calls accumulate into Value until Reset. Value is a Long,
	''' which leaves room for an unsigned 32-bit result.
	''' </summary>
	Interface IChecksum
		''' <summary>
		''' Returns the current checksum value.
		''' </summary>
		ReadOnly Property Value() As Long
		''' <summary>
		''' Resets the data of the checksum algorithm.
		''' </summary>
		Sub Reset()
		''' <summary>
		''' Adds one byte to the checksum.
		''' </summary>
		''' <param name="bval"></param>
        Sub Update(ByVal bval As Integer)
		''' <summary>
		''' Adds the byte array to the data checksum.
		''' </summary>
		''' <param name="buffer"></param>
        Sub Update(ByVal buffer() As Byte)
		''' <summary>
		''' Adds the specified byte segment to the checksum.
		''' </summary>
		''' <param name="buf"></param>
		''' <param name="off">Indicates at wich offset the data should be added.</param>
		''' <param name="len">Indicates up to which length the data should be added with respect to the offset.</param>
        Sub Update(ByVal buf() As Byte, ByVal off As Integer, ByVal len As Integer)
	End Interface
End Namespace
