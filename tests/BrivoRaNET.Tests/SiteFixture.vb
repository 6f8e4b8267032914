Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions

''' <summary>
''' Serves a fresh copy of the example site with example/start.sh (nginx and
''' fastcgi-mono-server4 on 127.0.0.1), makes the first visit to the search page and waits
''' until the crawl it starts has saved the index.
''' </summary>
Public Class SiteFixture
    Implements IDisposable

    ''' <summary>
    ''' Resolved once per test run and shared by every fixture, and also by tests that read
    ''' repository files such as the SQL schema script.
    ''' </summary>
    Public Shared ReadOnly RepositoryRoot As String = FindRoot()
    Public ReadOnly Port As Integer
    ''' <summary>
    ''' Each instance gets a new GUID-named temporary folder, so the XML and SQL fixtures never
    ''' share site files. Dispose later finds the site's processes by this path.
    ''' </summary>
    Public ReadOnly SiteFolder As String = Path.Combine(Path.GetTempPath(), "brivora-site-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Body of the first Search.aspx request. It is captured before the crawl finishes, so tests
    ''' can check the in-progress text it shows.
    ''' </summary>
    Public ReadOnly FirstVisit As String
    Public ReadOnly SqlConnectionString As String
    Private ReadOnly server As Process

    ''' <summary>
    ''' Climbs one parent folder at a time until one holds an "example" folder. The test binaries
    ''' must therefore sit somewhere below the repository root. TrimEnd makes each step drop a whole
    ''' folder name and not just a trailing separator. Example: ".../repo/tests/X/bin/" becomes
    ''' ".../repo/tests/X", then ".../repo/tests", then ".../repo".
    ''' </summary>
    Private Shared Function FindRoot() As String
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        While Not Directory.Exists(Path.Combine(folder, "example"))
            folder = Path.GetDirectoryName(folder.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Return folder
    End Function

    ''' <summary>
    ''' Port 18080 with a SQL port of 0 means nothing SQL-related is injected into Web.config, so
    ''' the index goes to the XML files in App_Data.
    ''' </summary>
    Public Sub New()
        Me.New(18080, 0)
    End Sub

    ''' <summary>With a SQL port, the site keeps its index in the SQL Server stand-in.</summary>
    Protected Sub New(ByVal port As Integer, ByVal sqlPort As Integer)
        Me.Port = port
        ' Built even when sqlPort is 0, but written into Web.config only when a SQL port is given.
        SqlConnectionString = "Server=127.0.0.1," & sqlPort & ";User Id=sa;Password=standin;Database=site"
        ' App_Data and bin are not copied, so every run starts with no saved index and the first
        ' visit has to crawl.
        CopyFolder(Path.Combine(RepositoryRoot, "example"), SiteFolder)
        Dim config As String = Path.Combine(SiteFolder, "Web.config")
        ' Inserts settings right after the opening appSettings tag. The SQL provider and
        ' connection string come first, only when a SQL port is set. Then come the base path
        ' inside the copy's legacy folder, mail settings aimed at the local machine, and a 24-hour
        ' reindex interval. Nothing is inserted if the copied Web.config does not contain that
        ' exact tag text.
        File.WriteAllText(config, File.ReadAllText(config).Replace("<appSettings>", "<appSettings>" & If(sqlPort = 0, "", "<add key=""SiteSearch_DataRepositoryProvider"" value=""Sql"" /><add key=""SiteSearch_SqlConnectionString"" value=""" & SqlConnectionString & """ />") & "<add key=""SiteSearch_BasePath"" value=""" & Path.Combine(SiteFolder, "legacy") & """ /><add key=""SiteSearch_ExceptionEmailAddress"" value=""admin@localhost"" /><add key=""SiteSearch_ExceptionEmailSmtpServer"" value=""127.0.0.1"" /><add key=""SiteSearch_HoursBeforeReindex"" value=""24"" />"))
        ' setsid runs the script in a new session, detached from the test runner. The script gets
        ' the site copy as its argument.
        Dim start As New ProcessStartInfo("setsid", "bash " & Path.Combine(RepositoryRoot, "example", "start.sh") & " " & SiteFolder)
        ' Must be False, or .NET does not apply the EnvironmentVariables set below.
        start.UseShellExecute = False
        start.EnvironmentVariables("PORT") = Port.ToString()
        start.EnvironmentVariables("RUN_DIR") = SiteFolder & "-run"
        start.EnvironmentVariables("SQL_PORT") = sqlPort.ToString()
        server = Process.Start(start)
        ' Allows up to 300 seconds for the server to come up. Connection failures while it starts
        ' throw inside Fetch, and WaitFor treats them as "not yet".
        WaitFor(Function() Fetch("/Default.aspx").Status = 200, 300)
        ' Has to run after the server answers and before waiting for the index, since the crawl
        ' waited on next is the one this visit starts.
        FirstVisit = Fetch("/Search.aspx").Body
        If sqlPort = 0 Then
            WaitFor(Function() IndexSaved(), 300)
        Else
            ' The SQL store leaves no file to watch, so the crawl counts as done once a search for
            ' "anchor" returns at least one result.
            WaitFor(Function() Fetch("/Search.aspx?q=anchor&type=any").Count("class=""result""") > 0, 300)
        End If
    End Sub

    Public Function IndexSaved() As Boolean
        ' True only when SearchIndex.xml exists and index.txt does not. The XML fixture waits on
        ' exactly this pair before any test runs.
        Return File.Exists(Path.Combine(SiteFolder, "App_Data", "SearchIndex.xml")) AndAlso Not File.Exists(Path.Combine(SiteFolder, "App_Data", "index.txt"))
    End Function

    ''' <summary>Writes a copy of one of the site's pages with one piece of its markup replaced.</summary>
    Public Sub CopyPage(ByVal source As String, ByVal target As String, ByVal find As String, ByVal replacement As String)
        ' Both names are relative to the site copy. Every occurrence of find is replaced. If find
        ' is absent, the target is an unchanged copy of the source.
        File.WriteAllText(Path.Combine(SiteFolder, target), File.ReadAllText(Path.Combine(SiteFolder, source)).Replace(find, replacement))
    End Sub

    Private Shared Sub CopyFolder(ByVal source As String, ByVal target As String)
        Directory.CreateDirectory(target)
        For Each file As String In Directory.GetFiles(source)
            ' File.Copy without overwrite throws if the file already exists. The fresh GUID folder
            ' keeps that from happening.
            IO.File.Copy(file, Path.Combine(target, Path.GetFileName(file)))
        Next
        For Each folder As String In Directory.GetDirectories(source)
            Dim name As String = Path.GetFileName(folder)
            If name <> "App_Data" AndAlso name <> "bin" Then CopyFolder(folder, Path.Combine(target, name))
        Next
    End Sub

    ''' <summary>
    ''' Checks the condition every half second until it returns True or the limit passes, and any
    ''' exception counts as not yet true. With seconds = 300 that is at most about 600 tries, fewer
    ''' when each try itself takes time.
    ''' </summary>
    Public Shared Sub WaitFor(ByVal condition As Func(Of Boolean), ByVal seconds As Integer)
        Dim limit As DateTime = DateTime.Now.AddSeconds(seconds)
        While DateTime.Now < limit
            Try
                If condition() Then Return
            Catch
            End Try
            Threading.Thread.Sleep(500)
        End While
        Throw New TimeoutException("The example site did not get there in time.")
    End Sub

    Public Class Answer
        Public Status As Integer
        Public Body As String
        Public Headers As WebHeaderCollection
        Public Function Count(ByVal pattern As String) As Integer
            ' The pattern is a regular expression, so literal brackets must be escaped, as in "\[3
            ' of 3\]".
            Return Regex.Matches(Body, pattern).Count
        End Function
    End Class

    ''' <summary>GET (or POST of form fields) without following redirects.</summary>
    Public Function Fetch(ByVal pathAndQuery As String, Optional ByVal host As String = Nothing, Optional ByVal form As String = Nothing) As Answer
        ' pathAndQuery is appended straight after the port, so it must begin with "/".
        Dim request As HttpWebRequest = CType(WebRequest.Create("http://127.0.0.1:" & Port & pathAndQuery), HttpWebRequest)
        ' Redirects are not followed, so tests can read a 302 status and its Location header.
        request.AllowAutoRedirect = False
        request.Timeout = 120000
        ' Sends another Host header while still connecting to 127.0.0.1. This is how tests pose as
        ' a different site name.
        If host IsNot Nothing Then request.Host = host
        If form IsNot Nothing Then
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"
            ' The form string is sent as given, so callers must URL-encode its values themselves.
            Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes(form)
            request.GetRequestStream().Write(bytes, 0, bytes.Length)
        End If
        Dim response As HttpWebResponse
        Try
            response = CType(request.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            response = CType(ex.Response, HttpWebResponse)
        End Try
        Using response
            ' The body is read in full before the Using block disposes the response. Only the
            ' status, headers and text leave this method.
            Return New Answer With {.Status = CInt(response.StatusCode), .Headers = response.Headers, .Body = New StreamReader(response.GetResponseStream()).ReadToEnd()}
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            ' pkill -f matches full command lines, so it ends any process whose arguments contain
            ' SiteFolder, including paths under the sibling "-run" folder. Errors are ignored.
            Process.Start("pkill", "-f " & SiteFolder).WaitForExit()
        Catch
        End Try
    End Sub

End Class

''' <summary>
''' Every test class marked Collection("site") shares one SiteFixture. The server starts once, and
''' pages copied by one test stay in place for the rest.
''' </summary>
<CollectionDefinition("site")>
Public Class SiteCollection
    Implements ICollectionFixture(Of SiteFixture)
End Class

''' <summary>The example site set to the SQL store.</summary>
Public Class SqlSiteFixture
    Inherits SiteFixture
    Public Sub New()
        ' Uses different ports from the default fixture, so both sites can run at the same time.
        MyBase.New(18090, 14390)
    End Sub
End Class

''' <summary>
''' Gives SqlStoreTests its own shared SQL-backed site, separate from the "site" collection.
''' </summary>
<CollectionDefinition("sqlsite")>
Public Class SqlSiteCollection
    Implements ICollectionFixture(Of SqlSiteFixture)
End Class
