Namespace Indexer.DocumentParsers.DecompressionTools.Zip.Compression
    ''' <summary>
    ''' The numbers match the zlib strategy constants 0, 1 and 2, so the values must stay as given.
    ''' </summary>
    Friend Enum DeflateStrategy
        ''' <summary>
        ''' The default strategy
        ''' </summary>
        [Default] = 0
        ''' <summary>
        ''' The filtered strategy is used for data produced by a filter. The
        ''' filtered data contains many small random values. Huffman encoding
        ''' performs better than the default algorithm in this case.
        ''' </summary>
        Filtered = 1
        ''' <summary>
        ''' The Huffman only strategy is used to force only Huffman encoding.
        ''' </summary>
        HuffmanOnly = 2
    End Enum
End Namespace
