Namespace [Interface]

    ''' <summary>
    ''' The information control that asks Search.Render whether a search has run.
    ''' </summary>
    Public Enum searchState
        SearchHasntRan
        SearchHasRan
    End Enum

End Namespace
