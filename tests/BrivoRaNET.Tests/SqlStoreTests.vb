Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>The example site with its index in SQL Server (the stand-in from stubs/).</summary>
<Collection("sqlsite")>
Public Class SqlStoreTests

    ''' <summary>
    ''' Shared SQL-backed fixture of the "sqlsite" collection.
    ''' </summary>
    Private ReadOnly site As SqlSiteFixture

    Public Sub New(ByVal site As SqlSiteFixture)
        Me.site = site
    End Sub

    <Fact>
    Public Sub FirstVisitCrawlsIntoSqlAndTheSearchReadsIt()
        ' The first visit came right as the crawl began, so progress still reads 0-0.
        Assert.Contains("The site is currently being indexed. Progress: 0-0", site.FirstVisit)
        Dim answer = site.Fetch("/Search.aspx?q=anchor&type=any")
        Assert.Equal(3, answer.Count("class=""result"""))
        Assert.Contains("Ada Lovelace", answer.Body)
        ' Repeats the area, quoted-area and results-filter checks against the SQL store.
        Assert.Equal(1, site.Fetch("/Search.aspx?q=anchor&type=any&area=Company").Count("class=""result"""))
        Assert.Equal(1, site.Fetch("/Api.aspx?q=anchor&area=Company").Count("class=""api"""))
        Dim quoted = site.Fetch("/Api.aspx?q=anchor&area=Company%27+OR+%271%27%3D%271")
        Assert.Equal(200, quoted.Status)
        Assert.Equal(0, quoted.Count("class=""api"""))
        Assert.Contains("<option value=""Products"">", answer.Body)
        Dim filtered = site.Fetch("/SearchList.aspx?q=winch&type=any")
        Assert.Equal(2, filtered.Count("class=""item"""))
        Assert.DoesNotContain("guide.pdf", filtered.Body)
        Assert.Contains("guide.pdf", site.Fetch("/Search.aspx?q=winch&type=any").Body)
    End Sub

    <Fact>
    Public Sub TablePrefixNamesEveryIndexTable()
        Dim schema As String = File.ReadAllText(Path.Combine(SiteFixture.RepositoryRoot, "src", "Data", "SqlSchema.sql"))
        Using connection As New SqlClient.SqlConnection(site.SqlConnectionString)
            connection.Open()
            ' Takes the schema script up to the first line starting with "GO", then prefixes the
            ' three table names as whole words. For example, SearchIndex becomes SearchSearchIndex
            ' and Areas becomes SearchAreas.
            Using command As New SqlClient.SqlCommand(Regex.Replace(Regex.Split(schema, "^GO", RegexOptions.Multiline)(0), "\b(SearchIndex|Areas|Tracking)\b", "Search$1"), connection)
                command.ExecuteNonQuery()
            End Using
        End Using
        ' A page copy with SqlTablePrefix. Fetching it starts its own crawl into the prefixed
        ' tables, and the test then waits up to 120 seconds for 3 results.
        site.CopyPage("Search.aspx", "PrefixSearch.aspx", "FolderPath=", "SqlTablePrefix=""Search"" FolderPath=")
        site.Fetch("/PrefixSearch.aspx")
        SiteFixture.WaitFor(Function() site.Fetch("/PrefixSearch.aspx?q=anchor&type=any").Count("class=""result""") = 3, 120)
        ' The unprefixed page must still get its 3 results from the original tables.
        Assert.Equal(3, site.Fetch("/Search.aspx?q=anchor&type=any").Count("class=""result"""))
    End Sub

End Class
