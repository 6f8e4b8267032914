' On load, the control replaces its children with a single literal iframe that points at a remote
' site-search page. The iframe URL carries a form ID and the current script path. The form ID is
' the client ID of the enclosing HtmlForm, or a configured ID if there is none. With no form, the
' ID is also written into the inline variables. Otherwise an onsubmit statement is registered on
' the page. Any inner literal text becomes the iframe's fallback content.
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web
Imports System.Configuration
Imports BrivoRa.NET.[Interface]

Namespace [Interface]
    <PersistChildren(False), ParseChildren(False)> _
    Public Class ExpressIntegrator
        Inherits Control

#Region "Methods And Functions"
        Protected Overrides Sub OnLoad(ByVal e As EventArgs)
            Call RenderIntegrator()
            MyBase.OnLoad(e)
        End Sub


#End Region


#Region "Private"

        ''' <summary>
        ''' Walks up from the control's parent and returns the first HtmlForm ancestor, or Nothing
        ''' once the walk passes the root.
        ''' </summary>
        Private Function GetParentForm(ByVal aControl As Control) As Control
            Dim parent As Control = aControl.Parent
            Do
                If TypeOf parent Is HtmlForm Then
                    GetParentForm = parent
                    Exit Function
                End If
                parent = parent.Parent
            Loop While Not (parent Is Nothing)
            GetParentForm = Nothing
        End Function


        Private Sub RenderIntegrator()
            Dim form As Control = GetParentForm(Me)
            Dim formId As String = ""
            If form Is Nothing Then
                formId = ProjectVariables.FormID
            Else
                formId = CType(form, HtmlForm).ClientID
            End If

            Dim pageUrl As String = HttpContext.Current.Request.ServerVariables("SCRIPT_NAME")
            Dim iframeUrl As String = ProjectVariables.Api
            iframeUrl += "Net/ShowSiteSearch.aspx?formID=" & formId & "&pageUrl=" & pageUrl
            Dim html As String = ProjectVariables.IframeStartTag & iframeUrl

            html += ProjectVariables.VariableStartTag
            html += ProjectVariables.InfoStart
            If form Is Nothing Then
                html += "&formID=" & formId & ";"
            Else
                Page.RegisterOnSubmitStatement(ProjectVariables.SubmitStatementKey, ProjectVariables.SubmitStatement)
            End If

            Dim version As String = ProjectVariables.ProductVersion
            Try
                ' An empty app setting keeps the product version. A missing key makes Length
                ' throw, and the empty Catch absorbs that, so the product version is kept.
                Dim configuredVersion As String = ConfigurationSettings.AppSettings(ProjectVariables.ExpressVer)
                If configuredVersion.Length > 0 Then
                    version = configuredVersion
                End If
            Catch
            End Try
            html += "&versionID=" & version & ";"">"
            ' Only a first child that is non-blank literal text replaces the default iframe text.
            If (HasControls AndAlso TypeOf Controls(0) Is LiteralControl AndAlso CType(Controls(0), LiteralControl).Text.Trim.Length > 0) Then
                html += CType(Controls(0), LiteralControl).Text
            Else
                html += ProjectVariables.IframeText
            End If

            html += ProjectVariables.IframeEndTag

            Dim content As New LiteralControl(html)

            ' Clearing first leaves the generated iframe as the only child, so the original inner
            ' literal is not rendered a second time.
            Me.Controls.Clear()
            Me.Controls.Add(content)

        End Sub

#End Region

    End Class
End Namespace
