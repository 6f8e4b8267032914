' Values are explicit so they match the method numbers that Zip headers store.
Namespace Indexer.DocumentParsers.DecompressionTools.Zip
    Friend Enum CompressionMethod
        Stored = 0
        Deflated = 8
        Deflate64 = 9
        BZip2 = 12
        WinZipAES = 99
    End Enum
End Namespace
