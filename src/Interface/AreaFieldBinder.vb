Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports BrivoRa.NET.Querier

Namespace [Interface]

    ''' <summary>Binds the search areas to a select control on the page.</summary>
    Public Class AreaFieldBinder : Inherits BaseConfigurationSettings

        ''' <summary>
        ''' ID of the HtmlSelect, searched for recursively through the page.
        ''' </summary>
        Public SearchAreaControl As String

        Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)

            ' make sure we bind all our required objects.

            BindAreasList()
            MyBase.OnLoad(e)

        End Sub

        ' bind possible control overrides.
        Friend Sub Process()

            BindAreasList()

        End Sub

        Private Sub BindAreasList()

            '' Find the control in the page.
            Dim searchAreas As HtmlSelect = CType(New Misc().RecursiveFindControl(SearchAreaControl, Page), HtmlSelect)

            If searchAreas Is Nothing Then

                ' No matching control is not an error; binding is skipped.
                Return

            End If

            ' Items are added only on the first load; postbacks keep the list from view state.
            If Not Page.IsPostBack Then

                '' Bind values to the controls on the page.
                Dim areas As DataView = New Engine().GetAreas()

                ' loop through and add things in case we've missed anything.
                Dim listItem As ListItem

                For n As Integer = 0 To areas.Count - 1

                    ' Column 1 serves as both text and value. Existing values are skipped so items
                    ' declared in markup aren't duplicated.
                    If searchAreas.Items.FindByValue(areas(n).Item(1).ToString) Is Nothing Then

                        listItem = New ListItem(areas(n).Item(1).ToString)

                        searchAreas.Items.Add(listItem)

                    End If

                Next

            End If

            ' Runs on every load, postbacks included.
            searchAreas.DataBind()

        End Sub

    End Class

End Namespace
