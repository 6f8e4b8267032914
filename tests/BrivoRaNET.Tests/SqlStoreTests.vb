''' <summary>The example site with its index in SQL Server (the stand-in from stubs/).</summary>
<Collection("sqlsite")>
Public Class SqlStoreTests

    Private ReadOnly site As SqlSiteFixture

    Public Sub New(ByVal site As SqlSiteFixture)
        Me.site = site
    End Sub

    <Fact>
    Public Sub FirstVisitCrawlsIntoSqlAndTheSearchReadsIt()
        Assert.Contains("The site is currently being indexed. Progress: 0-0", site.FirstVisit)
        Dim answer = site.Fetch("/Search.aspx?q=anchor&type=any")
        Assert.Equal(3, answer.Count("class=""result"""))
        Assert.Contains("Ada Lovelace", answer.Body)
        Assert.Equal(1, site.Fetch("/Search.aspx?q=anchor&type=any&area=Company").Count("class=""result"""))
        Assert.Contains("<option value=""Products"">", answer.Body)
        Dim filtered = site.Fetch("/SearchList.aspx?q=winch&type=any")
        Assert.Equal(2, filtered.Count("class=""item"""))
        Assert.DoesNotContain("guide.pdf", filtered.Body)
        Assert.Contains("guide.pdf", site.Fetch("/Search.aspx?q=winch&type=any").Body)
    End Sub

End Class
