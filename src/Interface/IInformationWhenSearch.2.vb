Namespace [Interface]
    Public Interface IInformationWhenSearch

        ''' <summary>
        ''' Read-only; implementers only supply the value as a String.
        ''' </summary>
        ReadOnly Property SearchSettingsControl() As String

    End Interface
	
End Namespace
