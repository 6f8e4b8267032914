Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Web

''' <summary>The jobs tried as a user would, on the example site.</summary>
<Collection("site")>
Public Class SiteTests

    ''' <summary>
    ''' xUnit injects the collection's single shared fixture.
    ''' </summary>
    Private ReadOnly site As SiteFixture

    Public Sub New(ByVal site As SiteFixture)
        Me.site = site
    End Sub

    Private Function Search(ByVal query As String, Optional ByVal page As String = "/Search.aspx") As SiteFixture.Answer
        ' The query goes in raw after "?", so callers pass it already URL-encoded: "+" for a
        ' space, %22 for a quote.
        Return site.Fetch(page & "?" & query)
    End Function

    ''' <summary>The hidden fields of the page's form, with the given fields added.</summary>
    Private Shared Function PostBack(ByVal body As String, ByVal fields As String) As String
        ' The caller's fields come first. Each hidden input's value is HTML-decoded from the
        ' markup, then URL-encoded for the form. A hidden field is skipped when its name followed
        ' by "=" already appears in fields, so the caller's value wins.
        Dim form As String = fields
        ' Matches only hidden inputs whose attributes are written in name, id, value order.
        For Each m As Match In Regex.Matches(body, "<input type=""hidden"" name=""([^""]+)"" id=""[^""]*"" value=""([^""]*)""")
            If Not fields.Contains(m.Groups(1).Value & "=") Then form &= "&" & m.Groups(1).Value & "=" & HttpUtility.UrlEncode(HttpUtility.HtmlDecode(m.Groups(2).Value))
        Next
        Return form
    End Function

    <Fact>
    Public Sub FirstVisitIndexesEveryLinkedPageIntoTheXmlStore()
        ' FirstVisit was taken while the crawl was running, so it must show the indexing message
        ' and not the not-ran placeholder.
        Assert.Contains("The site is currently being indexed", site.FirstVisit)
        Assert.DoesNotContain("class=""notran""", site.FirstVisit)
        Dim index As New DataSet()
        index.ReadXml(Path.Combine(site.SiteFolder, "App_Data", "SearchIndex.xml"))
        Dim urls = index.Tables("SearchIndex").Rows.Cast(Of DataRow).Select(Function(r) r("S_fullurl").ToString().Substring(("http://127.0.0.1:" & site.Port).Length)).ToList()
        For Each url As String In {"/", "/about.aspx", "/products.aspx", "/news/network.aspx", "/docs/guide.pdf", "/docs/notes.txt"}
            Assert.Contains(url, urls)
        Next
        ' No stored URL may come from excluded words in the path, another host, mailto or
        ' javascript links.
        Assert.DoesNotContain(urls, Function(u) u.Contains("secret") OrElse u.Contains("hidden") OrElse u.Contains("other.example") OrElse u.Contains("mailto") OrElse u.Contains("javascript"))
        ' The (0) index throws if about.aspx was not indexed, which fails the test.
        Dim about As DataRow = index.Tables("SearchIndex").Select("S_fullurl LIKE '%about.aspx'")(0)
        Assert.Equal("About Harbour Tools", about("S_Title"))
        Assert.Equal("company, history, anchors", about("S_Keywords"))
        Assert.Equal("Company", about("S_Area"))
        Assert.Equal("Ada Lovelace", about("author"))
        Assert.Equal("http://127.0.0.1:" & site.Port, about("S_NonWWWUrl"))
        Assert.Equal("/about.aspx", about("S_FileName"))
        ' The Areas table must hold exactly these two names, in this order.
        Assert.Equal({"Company", "Products"}, index.Tables("Areas").Rows.Cast(Of DataRow).Select(Function(r) r("AreaName").ToString()).ToArray())
        ' Once the index is saved, a new visit no longer shows the indexing message.
        Assert.DoesNotContain("currently being indexed", site.Fetch("/Search.aspx").Body)
        ' The XML store must not have created the SQL database file.
        Assert.False(File.Exists(Path.Combine(site.SiteFolder, "App_Data", "standin.db")))
    End Sub

    <Fact>
    Public Sub SearchListsThePagesWithTheTermHighlighted()
        Dim answer = Search("q=anchor&type=any")
        Assert.Equal(3, answer.Count("class=""result"""))
        Assert.Contains("About Harbour Tools", answer.Body)
        Assert.Contains("<b>anchor</b>", answer.Body)
        Assert.Contains("Ada Lovelace", answer.Body)
        Assert.Contains("3 results for anchor", answer.Body)
        Assert.Contains("Level=EnterpriseServer", answer.Headers("X-SiteSearch-License"))
        ' A term with an unmatched parenthesis and one with encoded plus signs must each still
        ' give status 200 and at least one result.
        For Each term As String In {"guide+(PDF", "c%2B%2B+winch"}
            Dim special = Search("q=" & term & "&type=any")
            Assert.Equal(200, special.Status)
            Assert.True(special.Count("class=""result""") > 0)
        Next
        ' Inserts MatchWholeWordOnly before FolderPath in a copy of the search page. The snippet
        ' for "winch" must then open with an ellipsis and the highlighted word.
        site.CopyPage("Search.aspx", "WholeWord.aspx", "FolderPath=", "MatchWholeWordOnly=""true"" FolderPath=")
        Assert.Contains("class=""description"">...<b>winch</b> pulls", Search("q=winch&type=any", "/WholeWord.aspx").Body)
    End Sub

    <Fact>
    Public Sub SearchTypesAreasAndFiltersNarrowTheList()
        ' The same two words give 3 results with any, 1 with all and 0 as an exact phrase. A
        ' quoted phrase under type any finds 1.
        Assert.Equal(3, Search("q=anchor+steel&type=any").Count("class=""result"""))
        Assert.Equal(1, Search("q=anchor+steel&type=all").Count("class=""result"""))
        Assert.Equal(0, Search("q=anchor+steel&type=exact").Count("class=""result"""))
        Assert.Equal(1, Search("q=%22galvanised+steel%22&type=any").Count("class=""result"""))
        Dim company = Search("q=anchor&type=any&area=Company")
        Assert.Equal(1, company.Count("class=""result"""))
        Assert.Contains("About Harbour Tools", company.Body)
        ' The area list still offers Products while results are limited to Company.
        Assert.Contains("<option value=""Products"">", company.Body)
        Assert.Equal(1, site.Fetch("/Api.aspx?q=anchor&area=Company").Count("class=""api"""))
        ' An area value with quotes and an always-true OR comparison must match as a literal name:
        ' status 200 and no rows, not every row.
        Dim quoted = site.Fetch("/Api.aspx?q=anchor&area=Company%27+OR+%271%27%3D%271")
        Assert.Equal(200, quoted.Status)
        Assert.Equal(0, quoted.Count("class=""api"""))
    End Sub

    <Fact>
    Public Sub PageWithoutATypeSelectOrItsResultsControlStillAnswers()
        ' Removes the type control attribute. The page must still search and give the same 3 hits
        ' for "anchor" as type any does.
        site.CopyPage("Search.aspx", "NoType.aspx", "SearchTypeControl=""SearchType"" ", "")
        Assert.Equal(3, Search("q=anchor", "/NoType.aspx").Count("class=""result"""))
        ' NoIndex points at an empty folder with automatic indexing off. NoResults also names a
        ' results control that does not exist, and it must still answer 200.
        site.CopyPage("Search.aspx", "NoIndex.aspx", "FolderPath=""/App_Data/""", "FolderPath=""/App_Data/none/"" IndexAutomatically=""false""")
        site.CopyPage("NoIndex.aspx", "NoResults.aspx", "ResultsControl=""Results""", "ResultsControl=""Nowhere""")
        Assert.Equal(200, Search("q=anchor", "/NoResults.aspx").Status)
    End Sub

    <Fact>
    Public Sub ResultCountRendersFromAResultRowAndFromAPanelsChild()
        ' Swaps the usage percentage for two counts: one taken from the result row and one from
        ' Ran's first child. Each of the 3 rows must show "[3 of 3]".
        site.CopyPage("Search.aspx", "Counts.aspx", "(<%# Search.Render(Container, ""usage"") %>%)", "[<%# Search.Render(Container, ""hasresults"") %> of <%# Search.Render(Ran.Controls[0], ""hasresults"") %>]")
        Assert.Equal(3, Search("q=anchor&type=any", "/Counts.aspx").Count("\[3 of 3\]"))
    End Sub

    <Fact>
    Public Sub ResultsFilterRestrictsTheRows()
        Dim all = Search("q=winch&type=any")
        ' SearchList.aspx filters its rows: of the hits for "winch", 2 remain and the PDF is
        ' dropped.
        Dim filtered = Search("q=winch&type=any", "/SearchList.aspx")
        Assert.Contains("guide.pdf", all.Body)
        Assert.Equal(2, filtered.Count("class=""item"""))
        Assert.DoesNotContain("guide.pdf", filtered.Body)
    End Sub

    <Fact>
    Public Sub FolderThatCannotBeWrittenShowsItsNote()
        ' "/Default.aspx/data/" sits under a file, so no folder can be created there. The page
        ' must still answer 200 with its note.
        site.CopyPage("Search.aspx", "Unwritable.aspx", "FolderPath=""/App_Data/""", "FolderPath=""/Default.aspx/data/""")
        Dim answer = site.Fetch("/Unwritable.aspx")
        Assert.Equal(200, answer.Status)
        Assert.Contains("cannot be written", answer.Body)
    End Sub

    <Fact>
    Public Sub NoTermShowsTheNotRanPlaceholderAndATermFoundNowhereShowsZeroResults()
        ' With no q parameter, only the not-ran placeholder appears.
        Dim none = Search("x=1")
        Assert.Contains("class=""notran""", none.Body)
        Assert.DoesNotContain("class=""ran""", none.Body)
        ' A term found nowhere still counts as a search that ran, so the page shows a zero count
        ' and no placeholder.
        Dim nowhere = Search("q=zeppelinxyz&type=any")
        Assert.Contains("0 results for zeppelinxyz", nowhere.Body)
        Assert.DoesNotContain("class=""notran""", nowhere.Body)
    End Sub

    <Fact>
    Public Sub PostedTermIsRedirectedToAGetUrlAndTheGridPages()
        Dim first = Search("q=winch&type=any")
        Assert.Equal(3, first.Count("class=""result"""))
        ' Finds the page-2 pager link. The apostrophes appear HTML-encoded as &#39; in the
        ' rendered __doPostBack call, and group 1 captures the event target.
        Dim pager As Match = Regex.Match(first.Body, "__doPostBack\(&#39;([^&]+)&#39;,&#39;&#39;\)"">2</a>")
        Assert.True(pager.Success)
        ' Posts back to the same GET URL with the pager as event target and the same term fields.
        ' Page 2 must hold 1 result.
        Dim second = site.Fetch("/Search.aspx?q=winch&type=any", form:=PostBack(first.Body, "__EVENTTARGET=" & HttpUtility.UrlEncode(pager.Groups(1).Value) & "&__EVENTARGUMENT=&SearchTerm=winch&SearchType=any&SearchArea="))
        Assert.Equal(1, second.Count("class=""result"""))

        ' A postback with new fields and no event target is answered with a 302 to a GET URL built
        ' from them. The exact Location, including "?&", is checked.
        Dim posted = site.Fetch("/Search.aspx", form:=PostBack(first.Body, "SearchTerm=anchor&SearchType=all&SearchArea=Company"))
        Assert.Equal(302, posted.Status)
        Assert.Equal("/Search.aspx?&type=all&q=anchor&area=Company", posted.Headers("Location"))
    End Sub

    <Fact>
    Public Sub CodeAndApiGetTheSameResults()
        Dim answer = site.Fetch("/Api.aspx?q=winch")
        ' Api.aspx lists each result twice, once in "view" items and once in "api" items. Both
        ' lists must hold 4 entries in the same order.
        Dim view = Regex.Matches(answer.Body, "<li class=""view"">([^<]+)</li>").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToList()
        Dim api = Regex.Matches(answer.Body, "<li class=""api"">([^<]+)</li>").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToList()
        Assert.Equal(4, view.Count)
        Assert.Equal(view, api)
    End Sub

    <Fact>
    Public Sub OtherHostGetsTheLicenceMessageAndNoSearch()
        ' For another Host header the licence check fails: the page shows the message, lists no
        ' results and sends no licence header.
        Dim answer = site.Fetch("/Search.aspx?q=anchor&type=any", host:="www.harbour.example")
        Assert.Contains("not licensed for www.harbour.example", answer.Body)
        Assert.Equal(0, answer.Count("class=""result"""))
        Assert.Null(answer.Headers("X-SiteSearch-License"))
        Assert.Contains("not licensed", site.Fetch("/Api.aspx?q=anchor", host:="www.harbour.example").Body)
        ' ReIndex refuses the other host, while the local host gets the schedule check.
        Assert.Contains("Refused: BrivoRa.NET is not licensed", site.Fetch("/ReIndex.aspx?request=1", host:="www.harbour.example").Body)
        Assert.Contains("Schedule checked.", site.Fetch("/ReIndex.aspx?request=1").Body)
    End Sub

    <Fact>
    Public Sub StemmingFindsOtherFormsOfTheWord()
        ' StemSearch.aspx matches "connected" and "connection" for "connecting", while the plain
        ' search page finds nothing. Stemming therefore depends on the page's settings.
        Dim stemmed = Search("q=connecting&type=any", "/StemSearch.aspx")
        Assert.Contains("Network news", stemmed.Body)
        Assert.Contains("<b>connected</b>", stemmed.Body)
        Assert.Contains("<b>connection</b>", stemmed.Body)
        Assert.Contains("0 results", Search("q=connecting&type=any").Body)
    End Sub

    <Fact>
    Public Sub PdfAndTextDocumentsAreFoundByTheirWords()
        ' "lubricate" must match exactly 1 result, titled as the winch guide.
        Dim pdf = Search("q=lubricate&type=any")
        Assert.Equal(1, pdf.Count("class=""result"""))
        Assert.Contains("Winch maintenance guide", pdf.Body)
        ' The snippet for "grease" must open with an ellipsis before the highlighted term.
        Assert.Contains("class=""description"">...<b>grease</b>", Search("q=grease&type=any").Body)
        Dim text = Search("q=quieter&type=any")
        Assert.Contains("Release notes for the Mariner winch", text.Body)
    End Sub

End Class
