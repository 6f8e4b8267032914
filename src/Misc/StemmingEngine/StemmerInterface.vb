' Contract for stemmers: stemTerm maps one term to its stem string.
Namespace Misc.StemmingEngine
    Friend Interface StemmerInterface
        Function stemTerm(ByVal s As String) As String
    End Interface
End Namespace
