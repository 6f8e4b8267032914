Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>Web resources, the Express integrator and the exception e-mail.</summary>
<Collection("site")>
Public Class IntegrationTests

    Private ReadOnly site As SiteFixture

    Public Sub New(ByVal site As SiteFixture)
        Me.site = site
    End Sub

    <Fact>
    Public Sub ResourceRequestIsAnsweredWithoutTheSearchPage()
        Dim url As String = [Interface].Resources.AssemblyResourceHandler.CreateWebResourceUrl("/Search.aspx", "missing.css", "")
        ' The resource name goes into the sitesearchresource query of the page's own URL, so the
        ' page's handler must answer it.
        Assert.Equal("/Search.aspx?sitesearchresource=missing.css", url)
        Dim answer = site.Fetch(url)
        Assert.Equal(404, answer.Status)
        ' A 404 with no form in it shows that the missing resource was answered before the search
        ' page rendered.
        Assert.DoesNotContain("<form", answer.Body)
    End Sub

    <Fact>
    Public Sub ExpressIntegratorWritesTheIframeInsideAndOutsideAForm()
        Dim body As String = site.Fetch("/Express.aspx").Body
        Assert.Contains("ShowSiteSearch.aspx?formID=searchForm&pageUrl=/Express.aspx&amp;vars=", body)
        Assert.Contains("&versionID=1.0;", body)
        Assert.Contains("&formID=form1;&versionID", body)
        ' This swaps the self-closing integrator tag for one that holds inner text, so both forms
        ' of the control are checked.
        site.CopyPage("Express.aspx", "ExpressText.aspx", "runat=""server"" />", "runat=""server"">Frames are needed here</Search:ExpressIntegrator>")
        Dim withText As String = site.Fetch("/ExpressText.aspx").Body
        For Each markup As String In {body, withText}
            Assert.Equal(2, Regex.Matches(markup, "<iframe ").Count)
            ' Each iframe must hold only plain text between its tags, so the inner text ends up as
            ' the iframe's own content and not beside it.
            Assert.Equal(2, Regex.Matches(markup, "<iframe [^>]*src=""[^""<>]*"">[^<]*</iframe>").Count)
        Next
        Assert.Contains(""">Frames are needed here</iframe>", withText)
    End Sub

    <Fact>
    Public Sub FailedCrawlIsMailedToTheConfiguredAddress()
        Dim smtp As New ProcessStartInfo("python3", "-u -m smtpd -n -c DebuggingServer 127.0.0.1:25")
        smtp.UseShellExecute = False
        smtp.RedirectStandardOutput = True
        Dim mail As New Text.StringBuilder()
        Using server As Process = Process.Start(smtp)
            ' Output lines arrive on another thread, so each append is locked on the same builder
            ' that the assertions read.
            AddHandler server.OutputDataReceived, Sub(sender, e)
                                                      SyncLock mail
                                                          mail.AppendLine(e.Data)
                                                      End SyncLock
                                                  End Sub
            server.BeginOutputReadLine()
            Threading.Thread.Sleep(1000)
            Try
                ' A folder that does not exist makes the crawl fail, and that failure is what
                ' should produce the mail to the configured address.
                site.Fetch("/ReIndex.aspx?debug=1&folder=" & Web.HttpUtility.UrlEncode("/nonexistent/site/"))
                SiteFixture.WaitFor(Function() mail.ToString().Contains("Site search exception"), 30)
                Assert.Contains("admin@localhost", mail.ToString())
                Assert.Contains("nonexistent", mail.ToString())
            Finally
                ' Killing the server in Finally stops it even when an assertion fails, so no later
                ' run finds port 25 taken.
                server.Kill()
            End Try
        End Using
    End Sub

End Class
