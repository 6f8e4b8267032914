Namespace Indexer.DocumentParsers.DecompressionTools.Zip.Compression
    ''' <summary>
    ''' The settings of DeflaterOutputStream; the deflating itself is done by
    ''' System.IO.Compression.
    ''' </summary>
    Friend Class Deflater
        Friend Const DEFLATED As Integer = 8
        Friend Const BEST_SPEED As Integer = 1
        Private level As Integer = 6
        Friend TotalIn As Integer

        Friend Sub SetLevel(ByVal level As Integer)
            Me.level = level
        End Sub

        Friend Function GetLevel() As Integer
            Return level
        End Function
    End Class
End Namespace
