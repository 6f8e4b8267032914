Imports System.IO

''' <summary>Reindexing from code, by the schedule, in legacy mode and in Debug mode.</summary>
<Collection("site")>
Public Class ReindexTests

    Private ReadOnly site As SiteFixture

    Public Sub New(ByVal site As SiteFixture)
        Me.site = site
    End Sub

    Private ReadOnly Property IndexFile() As String
        Get
            Return Path.Combine(site.SiteFolder, "App_Data", "SearchIndex.xml")
        End Get
    End Property

    ''' <summary>
    ''' Makes the index older than the site's SiteSearch_HoursBeforeReindex (24), runs the action
    ''' and waits for the index to be written again.
    ''' </summary>
    Private Sub AssertRebuilt(ByVal action As Action)
        ' The index is set 30 hours back, past the 24 hours allowed. The check passes only once
        ' the write time is later than 20 hours after that, which is 10 hours ago, so only a fresh
        ' write counts.
        Dim old As DateTime = DateTime.Now.AddHours(-30)
        File.SetLastWriteTime(IndexFile, old)
        action()
        SiteFixture.WaitFor(Function() File.GetLastWriteTime(IndexFile) > old.AddHours(20) AndAlso site.IndexSaved(), 120)
        ' A known text of the site must be in the rewritten file, so an empty or partial index
        ' fails.
        Assert.Contains("Winch maintenance guide", File.ReadAllText(IndexFile))
    End Sub

    <Fact>
    Public Sub ReIndexSiteRebuildsTheIndexAndRefusesWhileACrawlHoldsTheLock()
        Dim progress As String = Path.Combine(site.SiteFolder, "App_Data", "index.txt")
        ' This progress file makes the site see a crawl as running. Deleting it in Finally
        ' releases that lock for the rebuild that follows.
        File.WriteAllText(progress, "Document 1 of 5")
        Try
            Assert.Contains("In progress", site.Fetch("/ReIndex.aspx").Body)
        Finally
            File.Delete(progress)
        End Try
        AssertRebuilt(Sub() Assert.Contains("Reindexing started.", site.Fetch("/ReIndex.aspx").Body))
    End Sub

    <Fact>
    Public Sub SearchPageRebuildsAnIndexOlderThanHoursBeforeReindex()
        ' The search request alone, with no call to ReIndex, must start the rebuild of the
        ' outdated index.
        AssertRebuilt(Sub() site.Fetch("/Search.aspx?q=anchor&type=any"))
    End Sub

    <Fact>
    Public Sub DebugModeShowsTheCrawlInTheResponse()
        Dim answer = site.Fetch("/ReIndex.aspx?debug=1")
        Assert.Contains("Indexing http://127.0.0.1:" & site.Port & "/about.aspx", answer.Body)
        Assert.Contains("robots.txt disallows", answer.Body)
        ' The test waits for this crawl to save the index before it edits Search.aspx, so the edit
        ' does not change a crawl that is under way.
        SiteFixture.WaitFor(Function() site.IndexSaved(), 60)

        ' In Debug the search page crawls on its request; the crawler's own request of the search
        ' page only renders.
        Dim searchPage As String = Path.Combine(site.SiteFolder, "Search.aspx")
        Dim original As String = File.ReadAllText(searchPage)
        Dim body As String = ""
        ' Debug is added by writing it in front of the FolderPath attribute. The fetch is polled
        ' because the edited page may not be served at once, and the original markup is restored
        ' in Finally.
        File.WriteAllText(searchPage, original.Replace("FolderPath=", "Debug=""true"" FolderPath="))
        Try
            SiteFixture.WaitFor(Function()
                                    body = site.Fetch("/Search.aspx").Body
                                    Return body.Contains("Licence level")
                                End Function, 60)
        Finally
            File.WriteAllText(searchPage, original)
        End Try
        Assert.Contains("Indexing http://127.0.0.1:" & site.Port & "/Search.aspx", body)
        Assert.Contains("Indexer finished", body)
        Assert.True(site.IndexSaved())
    End Sub

    <Fact>
    Public Sub DocumentsAreLeftOutWhenTheirSwitchesAreOff()
        ' The copy turns off both document switches, and its crawl writes into its own plain
        ' folder, so the main index is untouched.
        site.CopyPage("ReIndex.aspx", "ReIndexPlain.aspx", "IndexPDFs=""true"" IndexTextFiles=""true""", "IndexPDFs=""false"" IndexTextFiles=""false""")
        Dim folder As String = Path.Combine(site.SiteFolder, "plain") & Path.DirectorySeparatorChar
        Directory.CreateDirectory(Path.Combine(folder, "App_Data"))
        Dim answer = site.Fetch("/ReIndexPlain.aspx?debug=1&folder=" & Web.HttpUtility.UrlEncode(folder))
        Assert.Contains("Not indexing content type application/pdf", answer.Body)
        Dim index As String = File.ReadAllText(Path.Combine(folder, "App_Data", "SearchIndex.xml"))
        Assert.Contains("about.aspx", index)
        ' Matching the closing S_fullurl tag finds only an indexed URL of the document, not a
        ' mention of its name inside some page text.
        Assert.DoesNotContain("guide.pdf</S_fullurl>", index)
        Assert.DoesNotContain("notes.txt</S_fullurl>", index)
    End Sub

    <Fact>
    Public Sub LegacyModeIndexesThePagesOfTheFolderFromDiskButNoindexOnes()
        File.WriteAllText(Path.Combine(site.SiteFolder, "legacy", "Draft.aspx"), "<html><head><title>Draft shelf</title><meta name=""robots"" content=""noindex""></head><body><p>New lanterns.</p></body></html>")
        site.Fetch("/legacy/Search.aspx")
        ' The test polls until the Default page's result appears, which shows the legacy index has
        ' been built. The noindex Draft page must still be missing from the results.
        SiteFixture.WaitFor(Function() site.Fetch("/legacy/Search.aspx?q=lanterns&type=any").Body.Contains("Legacy shelf"), 120)
        Dim answer = site.Fetch("/legacy/Search.aspx?q=lanterns&type=any")
        Assert.Contains("/legacy/Default.aspx", answer.Body)
        Assert.DoesNotContain("Draft", answer.Body)
    End Sub

    <Fact>
    Public Sub CrawlSavesAPageWhoseTextEndsInsideALink()
        ' The page stops in the middle of an unclosed href. The crawl must still save it and
        ' follow the one complete link.
        File.WriteAllText(Path.Combine(site.SiteFolder, "start.html"), "<html><head><title>Crawl start</title></head><body><a href=""news/network.aspx"">News</a> <a href=""about.aspx")
        ' The copy starts its crawl at start.html instead of the site root.
        site.CopyPage("ReIndex.aspx", "ReIndexStart.aspx", "+ ""/"";", "+ ""/start.html"";")
        Dim folder As String = Path.Combine(site.SiteFolder, "cut") & Path.DirectorySeparatorChar
        Directory.CreateDirectory(Path.Combine(folder, "App_Data"))
        site.Fetch("/ReIndexStart.aspx?debug=1&folder=" & Web.HttpUtility.UrlEncode(folder))
        Dim index As String = File.ReadAllText(Path.Combine(folder, "App_Data", "SearchIndex.xml"))
        Assert.Contains("/start.html</S_fullurl>", index)
        Assert.Contains("/news/network.aspx</S_fullurl>", index)
    End Sub

End Class
