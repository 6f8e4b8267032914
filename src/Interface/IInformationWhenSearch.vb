' Two placeholders that show content before or after a search. In Process, each one passes its own
' search state to Search.Render and sets Visible from the result; the not-ran panel inverts that
' result. Both carry a SearchSettingsControl string through the shared interface.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace [Interface]

	Public Interface IInformationWhenSearch

		ReadOnly Property SearchSettingsControl() As String

	End Interface

	Public Class InformationWhenSearchNotRan

		Inherits PlaceHolder
		Implements IInformationWhenSearch

		Dim _searchSettingsControl As String

		Public Property SearchSettingsControl() As String Implements IInformationWhenSearch.SearchSettingsControl
            Get
                Return _searchSettingsControl
            End Get
            Set(ByVal value As String)
                _searchSettingsControl = value
            End Set
        End Property

		Friend Sub Process()

			' The panel is shown when CBool of the render result is False. DataBind runs only on a
			' visible panel, so hidden content is never bound.
			Visible = Not CBool(Search.Render(Page, searchState.SearchHasntRan))

			If Visible Then
				DataBind()
			End If

		End Sub

	End Class

	''' <summary>
	''' INamingContainer gives this panel's children their own ID scope, unlike the not-ran panel.
	''' </summary>
	Public Class InformationWhenSearchRan

		Inherits PlaceHolder
		Implements IInformationWhenSearch, INamingContainer

		Dim _searchSettingsControl As String

		Public Property SearchSettingsControl() As String Implements IInformationWhenSearch.SearchSettingsControl
            Get
                Return _searchSettingsControl
            End Get
            Set(ByVal value As String)
                _searchSettingsControl = value
            End Set
        End Property

        Friend Sub Process()

			Visible = CBool(Search.Render(Page, searchState.SearchHasRan))

			If Visible Then
				DataBind()
			End If

		End Sub

	End Class

End Namespace
