Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web
Imports System.Configuration
Imports BrivoRa.NET.[Interface]

Namespace [Interface]
    ''' <summary>
    ''' With both attributes False, inner markup is not parsed as properties, so non-blank inner
    ''' text reaches Controls(0) as a LiteralControl and replaces the default iframe text.
    ''' </summary>
    <PersistChildren(False), ParseChildren(False)> _
    Public Class ExpressIntegrator
        Inherits Control

#Region "Methods And Functions"
        ''' <summary>
        ''' The markup is built on load, so the submit statement is registered before the page
        ''' renders.
        ''' </summary>
        Protected Overrides Sub OnLoad(ByVal e As EventArgs)
            Call RenderIntegrator()
            MyBase.OnLoad(e)
        End Sub


#End Region


#Region "Private"

        ''' <summary>
        ''' Starts at the parent, not the control itself; returns Nothing when no HtmlForm encloses
        ''' the control.
        ''' </summary>
        Private Function GetParentForm(ByVal aControl As Control) As Control
            Dim _Parent As Control = aControl.Parent
            Do
                If TypeOf _Parent Is HtmlForm Then
                    GetParentForm = _Parent
                    Exit Function
                End If
                _Parent = _Parent.Parent
            Loop While Not (_Parent Is Nothing)
            GetParentForm = Nothing
        End Function


        Private Sub RenderIntegrator()
            Dim _Form As Control = GetParentForm(Me)
            Dim _FormID As String = ""
            ' Without an enclosing form, the configured form ID is used instead.
            If _Form Is Nothing Then
                _FormID = ProjectVariables.FormID
            Else
                _FormID = CType(_Form, HtmlForm).ClientID
            End If

            Dim s_pageUrl As String = HttpContext.Current.Request.ServerVariables("SCRIPT_NAME")
            Dim _tmp As String = ProjectVariables.Api
            _tmp += "Net/ShowSiteSearch.aspx?formID=" & _FormID & "&pageUrl=" & s_pageUrl
            Dim _html As String = ProjectVariables.IframeStartTag & _tmp

            _html += ProjectVariables.VariableStartTag
            _html += ProjectVariables.InfoStart
            ' Without a form, the form ID is written into the markup; with one, a submit script is
            ' attached to the form instead.
            If _Form Is Nothing Then
                _html += "&formID=" & _FormID & ";"
            Else
                Page.RegisterOnSubmitStatement(ProjectVariables.InfoStyle, ProjectVariables.InfoScript)
            End If

            Dim _version As String = ProjectVariables.ProductVersion
            ' A missing app setting comes back as Nothing, so Length throws and the catch keeps
            ' the product version.
            Try
                Dim wc_version As String = ConfigurationSettings.AppSettings(ProjectVariables.ExpressVer)
                If wc_version.Length > 0 Then
                    _version = wc_version
                End If
            Catch
            End Try
            _html += "&versionID=" & _version & ";"">"
            If (HasControls AndAlso TypeOf Controls(0) Is LiteralControl AndAlso CType(Controls(0), LiteralControl).Text.Trim.Length > 0) Then
                _html += CType(Controls(0), LiteralControl).Text
            Else
                _html += ProjectVariables.IframeText
            End If

            _html += ProjectVariables.IframeEndTag

            Dim content As New LiteralControl(_html)

            ' Removing the original inner literal leaves only the built markup, so the inner text
            ' is not rendered twice.
            Me.Controls.Clear()
            Me.Controls.Add(content)

        End Sub

#End Region

    End Class
End Namespace
