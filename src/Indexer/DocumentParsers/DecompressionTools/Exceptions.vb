Namespace Indexer.DocumentParsers.DecompressionTools

    ''' <summary>Compressed data that cannot be read.</summary>
    Friend Class SharpZipBaseException
        Inherits ApplicationException
        Friend Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    ''' <summary>A gzip header or footer that is not valid.</summary>
    Friend Class GZipException
        Inherits SharpZipBaseException
        Friend Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

End Namespace
