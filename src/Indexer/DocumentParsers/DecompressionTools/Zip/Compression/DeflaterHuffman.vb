Namespace Indexer.DocumentParsers.DecompressionTools.Zip.Compression
    Friend NotInheritable Class DeflaterHuffman
        ''' <summary>
        ''' Reverses the 16 bits of a code, so that a left-aligned code becomes the LSB-first order
        ''' in which deflate packs it.
        ''' </summary>
        Friend Shared Function BitReverse(ByVal toReverse As Integer) As Integer
            Dim result As Integer = 0
            For i As Integer = 0 To 15
                result = (result << 1) Or ((toReverse >> i) And 1)
            Next
            Return result
        End Function
    End Class
End Namespace
