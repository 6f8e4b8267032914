Namespace Indexer.DocumentParsers.DecompressionTools.Zip.Compression
    Partial Friend Class InflaterHuffmanTree
        ''' <summary>Builds the decoding table for the code lengths of each symbol.</summary>
        Friend Sub New(ByVal codeLengths() As Byte)
            BuildTree(codeLengths)
        End Sub
    End Class
End Namespace
