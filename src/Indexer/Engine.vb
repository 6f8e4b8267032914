' Crawls the configured site over HTTP and builds a DataSet of pages, which Repository then saves.
' Run is the entry point: in legacy mode it reads .aspx files straight from disk, and otherwise it
' sets a licence-based page limit and reads robots.txt into a shared list of disallowed prefixes.
' It then walks the page table, where Index fetches each queued row, extracts its text and lets
' ParseHrefs append newly found links as further rows. After the walk, unfetched rows are removed
' and URL, stemming, area and schema columns are added before one Update call. _pageCount and
' _pageLimit, shared by Index and IterateUrlsInDB, end the crawl, and Configuration.Current is
' both read and changed along the way.
Imports System.Net
Imports System.Text
Imports System.Web
Imports BrivoRa.NET.Debugging
Imports BrivoRa.NET.Licensing
Imports BrivoRa.NET.Data
Imports BrivoRa.NET.Data.SchemaInitialisers
Imports BrivoRa.NET.Misc
Imports BrivoRa.NET.Misc.Tools
Imports BrivoRa.NET.Indexer.DocumentParsers

Namespace Indexer

    ''' <summary>
    ''' Holds the state of one indexing run: the page counter, the robots.txt prefixes and the
    ''' legacy-parsing switch all live on the instance. RunWithRequestConfiguration creates a new
    ''' Engine for each run, so nothing carries over from an earlier run.
    ''' </summary>
    Friend Class Engine

        ''' <summary>
        ''' Page limits per licence level, applied by SetPageLimit. IterateUrlsInDB stops once
        ''' _pageCount reaches the chosen value, so a Shared licence fetches at most 25 counted
        ''' pages.
        ''' </summary>
        Private Const LimitShared As Integer = 25
        Private Const LimitStandard As Integer = 100
        Private Const LimitProUrl As Integer = 1000
        Private Const LimitProServer As Integer = 1000
        Private Const LimitEnterpriseUrl As Integer = 500000
        Private Const LimitEnterpriseServer As Integer = 500000
        ''' <summary>
        ''' Records the start, progress and finish of the run and writes the finished DataSet back.
        ''' Run and RunLegacyIndexing both save through this one instance.
        ''' </summary>
        Private _repository As Repository

        ''' <summary>
        ''' _pageLimit stays 0 when no licence level matches in SetPageLimit. _pageCount goes up in
        ''' Index for each fetched page and down again for pages marked noindex.
        ''' </summary>
        Private _pageLimit, _pageCount As Integer
        Private m_RobotsDisallowedUrls As System.Collections.Specialized.StringCollection
        ''' <summary>
        ''' Starts True in the constructor and is cleared only by SetPageLimit. The legacy branch of
        ''' Run returns before SetPageLimit, so there it is always True.
        ''' </summary>
        Private m_legacyIsDllModeEnabled As Boolean
        Private _configurationContainer As ConfigurationContainer

        ''' <summary>
        ''' Legacy-mode parsing (areas, bold text) is on until SetPageLimit turns it off for the
        ''' Shared and Standard levels.
        ''' </summary>
        Friend Sub New()
            _repository = New Repository()
            m_RobotsDisallowedUrls = New System.Collections.Specialized.StringCollection()
            m_legacyIsDllModeEnabled = True
        End Sub

        ''' <summary>
        ''' Strips a port suffix from the configured server name, so "host:8080" becomes "host". A
        ''' name with no colon is returned unchanged. The result is handed to HtmlTools.FixUrlFound
        ''' when links are resolved.
        ''' </summary>
        Private ReadOnly Property ServerNameWithoutPort() As String
            Get
                If Configuration.Current.ServerName.IndexOf(":") = -1 Then
                    Return Configuration.Current.ServerName
                Else
                    Return Configuration.Current.ServerName.Substring(0, Configuration.Current.ServerName.IndexOf(":"))
                End If
            End Get
        End Property

        '''<summary>
        ''' Entry point for the Indexer engine.
        ''' </summary>
        Public Sub Run()

            ' In the HTTP path the order of the steps below matters. robots.txt is read before the
            ' walk so that ValidateUrl already has its prefixes, rows are removed before
            ' ParseUrlPaths so only fetched URLs are parsed, and stemming runs after Index has
            ' filled the text fields.
            IndexingTools.AddCorrectHeadersIfDebugMode()

            ' Legacy indexing returns here, so it skips the thread priority change, the page limit
            ' and the timeout extension. It also never reaches the TrackIndexStart and
            ' TrackIndexFinish calls below.
            If (Configuration.Current.EnableLegacyIndexing) Then
                RunLegacyIndexing()
                Exit Sub
            Else
                IndexingTools.SetThreadPriorityLow()

                ' Must run before the crawl: besides setting _pageLimit, it switches off PDF,
                ' Office and text indexing in Configuration.Current for the lower licence levels,
                ' and SetDocumentTypeIfAcceptable reads those switches.
                SetPageLimit()
                Debugger.Write(My.Resources.Debug_RunningInDllMode + Configuration.Current.ServerPathTranslated)
                Debugger.Write(My.Resources.Debug_LicenseCode + Configuration.Current.LicenseCode)
                Debugger.Write(My.Resources.Debug_LicenseLevel & Configuration.Current.License_LicenseLevel.ToString())

                IndexingTools.ExtendServerScriptTimeout()

                ' Any exception in the steps below is reported and logged, and the rows gathered
                ' so far are not saved because Update is the last step inside the Try.
                ' TrackIndexFinish in the Finally still records the end time.
                Try

                    ' write start time
                    _repository.TrackIndexStart()

                    'Initialise the Schema
                    Dim dtPages As DataTable = InitDataSetSchema.Tables(My.Resources.Table_Index)

                    'Add a row to the Global table to record the License Code
                    AddGlobalRow(dtPages.DataSet)

                    ' Add base url to indexing queue
                    IndexingTools.AddBaseUrlToIndexQueue(dtPages)

                    ' Read robots.txt
                    GetRobotsTxt()

                    ' Iterate Urls in database which haven't been indexed
                    IterateUrlsInDB(dtPages)

                    'Remove the rows that are not to be indexed
                    RemoveRowsNotToIndex(dtPages)

                    'Initialise rows and values
                    ParseUrlPaths(dtPages)

                    'Add the Stemming columns to the table
                    AddStemmingColumn(dtPages)

                    'Add the table of areas found
                    AddAreasTable(dtPages)

                    ' Called with its class name because an instance method named after a schema
                    ' helper is not defined here. It adds the querier fields before
                    ' EnsureSchemaColumns renames and removes columns.
                    SchemaInitialisers.AddQuerierFields(dtPages)

                    'Ensure all columns specified in the Schema exist in the table so that
                    'queries will not fail when 0 rows (and therefore no columns) is returned
                    EnsureSchemaColumns(dtPages)

                    'Update modified rows in dataset to the database
                    Debugger.Write(My.Resources.Debug_SavingToDB)
                    ' The one write for the HTTP path. All rows, the global row and the areas
                    ' table are saved together from the same DataSet.
                    _repository.Update(dtPages.DataSet)

                Catch ex As Exception
                    Tools.SendExceptionEmail(ex)
                    Debugger.Write(My.Resources.Debug_Exception + ex.Message + My.Resources.Debug_Exception_At + ex.StackTrace + My.Resources.Debug_Exception_Source + ex.Source)
                Finally
                    ' write end time
                    _repository.TrackIndexFinish()
                End Try

            End If

            ' Reached after both the legacy and the HTTP path, so the exit message is written
            ' either way.
            Debugger.Write(My.Resources.Debug_Exiting)

            ' Any exception from the debug-mode response call is swallowed, so Run never fails at
            ' this last step.
            Try
                IndexingTools.SendResponseEndIfDebugMode()
            Catch
            End Try

        End Sub


        ''' <summary>
        ''' Walks dtPages by index rather than with For Each, because Index and ParseHrefs add rows
        ''' to the same table during the walk. The count is therefore read again on each pass, and
        ''' newly found links are reached in the order they were queued.
        ''' </summary>
        Private Sub IterateUrlsInDB(ByVal dtPages As DataTable)
            Debugger.Write(My.Resources.Debug_IterateUrlsFromDB)

            Dim row As DataRow
            Dim rowIndex As Integer = 0
            Do
                ' Ends the crawl when no queued row is left, even if the page limit has not been
                ' reached.
                If dtPages.Rows.Count <= rowIndex Then
                    Exit Sub
                End If

                row = dtPages.Rows(rowIndex)

                ' Fetches only rows that are still unfetched (IndexDocument False) and meant for
                ' the database (IndexToDB True). Index sets IndexDocument to True on success, so a
                ' row is fetched once per run.
                If Not CBool(row(DataColumnNames.IndexDocument)) AndAlso CBool(row(DataColumnNames.IndexToDB)) Then
                    ' Pauses 200 ms before each fetch, so 100 fetched pages spend at least 20
                    ' seconds sleeping.
                    Threading.Thread.Sleep(200)
                    Index(row, dtPages)
                    ' In debug mode with a live request, a browser that has disconnected stops the
                    ' crawl early. Rows gathered so far still go through the later steps in Run.
                    If (Configuration.Current.Debug) Then
                        If (Not (HttpContext.Current Is Nothing)) Then
                            If Not (HttpContext.Current.Response.IsClientConnected) Then
                                Exit Sub
                            End If
                        End If
                    End If
                End If

                ' The post-test loop condition means one row is always examined even when
                ' _pageLimit is 0, for example when no licence level matched in SetPageLimit.
                rowIndex = rowIndex + 1
            Loop While _pageCount < _pageLimit
        End Sub


        ''' <summary>
        ''' Fetches one row's URL with a HEAD request and then a GET request, decides the document
        ''' type, and follows a redirect only if its host is in the indexing list. It then extracts
        ''' text, meta data and links into the row and marks it as fetched. Any early exit leaves
        ''' IndexDocument False, so RemoveRowsNotToIndex deletes the row later.
        ''' </summary>
        Private Sub Index(ByVal row As DataRow, ByVal dtPages As DataTable)

            Dim strFullUrl As String

            ' FullUrl is read with CStr, so a DBNull value here throws out to Run's handler.
            strFullUrl = CStr(row(DataColumnNames.FullUrl))

            Debugger.Write(My.Resources.Debug_AttemptToIndex + strFullUrl)

            Try
                ' The Uri is built only to test the string. A malformed URL returns here with the
                ' row still unfetched.
                Dim pageUri As New Uri(strFullUrl)
            Catch
                'Skip the URL when it cannot be read as a Uri
                Exit Sub
            End Try

            Dim RequestHead, RequestGet As HttpWebRequest
            ' Both requests use HTTP 1.0 without keep-alive. The HEAD request carries its own user
            ' agent string, and the GET request and GetRobotsTxt share another one.
            RequestHead = CType(WebRequest.Create(strFullUrl), HttpWebRequest)
            RequestHead.ProtocolVersion = HttpVersion.Version10
            RequestHead.UserAgent = "SiteSearchCrawler"
            RequestHead.KeepAlive = False

            'Too many variables to figure out how to do this with one request
            'so this code makes 2 requests
            RequestGet = CType(WebRequest.Create(strFullUrl), HttpWebRequest)
            RequestGet.ProtocolVersion = HttpVersion.Version10
            RequestGet.UserAgent = "Mozilla/5.0 (Windows; U; Windows NT 5.2; en-US; rv:1.8.1.6) Gecko/20070725 Firefox/2.0.0.6"
            RequestGet.KeepAlive = False


            Dim responseHead As WebResponse = Nothing
            Dim responseGet As WebResponse = Nothing

            Dim failureFlag As Boolean = False

            ' Both requests get the same credentials from SetCredentials, so a protected page can
            ' be reached by either.
            SetCredentials(RequestGet)
            SetCredentials(RequestHead)
            Dim headTypeChecked As Boolean = False

            ' Html is the default, and it is kept when neither response is checked for type.
            Dim type As DocumentTypes = DocumentTypes.Html
            Dim isAlternateFormat As Boolean = False

            Try

                ' Make HEAD request first to determine document type
                RequestHead.Method = "HEAD"
                RequestHead.KeepAlive = False
                ' The 20-second timeout applies to the HEAD request only; the GET request keeps
                ' the library's default timeout.
                RequestHead.Timeout = 20000
                responseHead = RequestHead.GetResponse
                ' failureFlag is still False here, so the result is True exactly when the HEAD
                ' response's type is not accepted. type and isAlternateFormat come back through
                ' ByRef.
                failureFlag = SetDocumentTypeIfAcceptable(responseHead, failureFlag, type, strFullUrl, isAlternateFormat)
                ' Set only after a successful HEAD check. If HEAD throws, the GET response is
                ' checked for type instead.
                headTypeChecked = True

            Catch ex As Exception
                Debugger.Write(My.Resources.Debug_FirstRequestFailed + ex.Message + My.Resources.Debug_SkippingDueToError + strFullUrl)

                Try
                    ' responseHead is Nothing when GetResponse threw, and the empty Catch absorbs
                    ' that.
                    responseHead.Close()
                Catch
                End Try

            Finally

                Try
                    Try
                        ' The HEAD request is aborted and its response closed in the Finally
                        ' whatever the outcome. Each close failure, including one on a Nothing
                        ' response, is only logged.
                        RequestHead.Abort()
                    Catch ex As Exception
                        Debugger.Write(My.Resources.Debug_Exception_HEADAbortMethod + ex.Message)
                    End Try
                    responseHead.Close()
                Catch ex As Exception
                    Debugger.Write(My.Resources.Debug_Exception_RESPClose + ex.Message)
                End Try

            End Try

            If Not (failureFlag) Then
                Try
                    ' Runs only when HEAD did not reject the type. A failed HEAD leaves
                    ' failureFlag False, so the GET request is still tried.
                    responseGet = RequestGet.GetResponse()
                    If Not (headTypeChecked) Then
                        failureFlag = SetDocumentTypeIfAcceptable(responseGet, failureFlag, type, strFullUrl, isAlternateFormat)
                        ' A GET response rejected on type is closed here, because the text
                        ' extraction that would otherwise close it is skipped.
                        If failureFlag Then responseGet.Close()
                    End If
                Catch ex As WebException
                    ' Only a WebException is caught. The row is marked NotFound with the error
                    ' text, and because IndexDocument stays False it is removed before the save.
                    failureFlag = True
                    row(DataColumnNames.NotFound) = True
                    row(DataColumnNames.ResponseMessage) = My.Resources.String_ErrorRetrieving + ex.Message
                    Debugger.Write(My.Resources.Debug_SecondRequestFailed + ex.Message)

                    Try
                        responseGet.Close()
                    Catch

                    End Try
                End Try
            End If
            Dim pagePath As String = ""
            Dim requestContentType As String = ""

            If Not (failureFlag) Then

                responseGet.GetResponseStream()

                requestContentType = responseGet.ContentType

                ' The final path after any redirect. ParseHrefs passes it to FixUrlFound to
                ' resolve relative links found on this page.
                pagePath = responseGet.ResponseUri.AbsolutePath
                Dim uriOriginal As New Uri(row(DataColumnNames.NonWWWUrl).ToString)

                ' The final URL, lowercased and with its port, is compared with the row's
                ' NonWWWUrl and with its WWWUrl plus a trailing slash. If it matches neither, the
                ' page was redirected. Rows whose ErrType holds the literal in the condition skip
                ' this redirect handling.
                Dim RedirectURL As String = IndexingTools.BuildAbsoluteUriWithPort(responseGet.ResponseUri).ToLower

                'If the url was redirected outside of the server domain, skip it
                'If the final url is not the same as the original URL before redirection
                If ((RedirectURL <> CStr(row(DataColumnNames.NonWWWUrl)).ToLower) AndAlso (RedirectURL <> CStr(row(DataColumnNames.WWWUrl)).ToLower & "/")) AndAlso (CStr(row(DataColumnNames.ErrType)) <> "ESITEMISS") Then

                    'Check whether the new redirected url already exists in the table
                    Dim myView As New DataView(dtPages)
                    ' The URL is escaped before it is placed inside the quoted filter, so a quote
                    ' in a URL cannot break the RowFilter expression.
                    myView.RowFilter = "S_fullurl='" + EscapeDataColumnExpression(RedirectURL) + "'"

                    ' The redirect target is already queued, so this row keeps IndexDocument
                    ' False, is not counted, and is deleted later by RemoveRowsNotToIndex.
                    If myView.Count > 0 Then
                        ' The redirect target is already a row of its own, so this row is dropped
                        ' without counting a page.
                        Debugger.Write(My.Resources.DebugRedirectUrlAlreadyInProject + CStr(row("S_fullurl")) + " to " + responseGet.ResponseUri.AbsoluteUri.ToLower + My.Resources.DebugRedirectUrlAlreadyInProjectEnd)
                        Try
                            responseGet.Close()
                        Catch
                        End Try
                        Exit Sub
                    Else


                        ' A redirect to a host outside the indexing list is not followed, and the
                        ' row stays unfetched.
                        If Not (IndexingTools.HostInIndexList(responseGet.ResponseUri)) Then

                            'Redirect URL host isn't in the indexing list

                            Debugger.Write(My.Resources.Debug_RedirURLHostNotFound + responseGet.ResponseUri.Host.ToLower + My.Resources.Debug_SkippingURLCrawling)
                            Try
                                responseGet.Close()
                            Catch
                            End Try
                            Exit Sub
                        Else
                            'Redirect url host is in the indexing list
                            'Process the redirected url instead
                            Debugger.Write(My.Resources.Debug_RedirURLHostFound + CStr(row(DataColumnNames.FullUrl)) + My.Resources.Debug_RedirURLHostFoundThen + responseGet.ResponseUri.AbsoluteUri)
                            ' The row takes over the redirect target as its FullUrl. The file name
                            ' and the base for new links further down then come from the final
                            ' address.
                            strFullUrl = IndexingTools.BuildAbsoluteUriWithPort(responseGet.ResponseUri)
                            row(DataColumnNames.FullUrl) = strFullUrl
                        End If
                    End If
                End If

                ' A page counts toward the limit only after the redirect checks pass. It is
                ' uncounted again further down if its robots meta tag says noindex.
                _pageCount += 1
                Debugger.Write(My.Resources.Debug_URLCount & _pageCount)
                ' Progress is reported as pages counted against the rows known so far; the second
                ' number grows as links are queued.
                _repository.TrackIndexProgress(_pageCount, dtPages.Rows.Count)

                Dim isPdf As Boolean = False

                Dim extractedTitle As String = ""

                ' Reads and closes the GET response. When extraction fails it returns a message
                ' text instead of throwing, and that text is then treated as page text.
                Dim pageText As String = ExtractTextUsingHttpRequest(responseGet, type, isPdf, isAlternateFormat, extractedTitle)

                If (pageText.Length = 0) Then
                    ' An empty extraction is replaced by a single dash, so the length test below
                    ' sees one character.
                    pageText = "-"
                End If

                Dim requestContentLength As Long = responseGet.ContentLength

                Try
                    ' ContentLength in bytes becomes whole thousands: 2500 becomes 2, and 999
                    ' becomes 0 and then 1 below. A length of -1, which the library reports when
                    ' none is known, is not above 0 and not 0, so it is stored as -1.
                    If (requestContentLength > 0) Then
                        requestContentLength = requestContentLength \ 1000
                    End If

                Catch
                End Try
                If (requestContentLength = 0) Then
                    requestContentLength = 1
                End If
                row(DataColumnNames.FileSize) = CInt(requestContentLength)

                row(DataColumnNames.ContentType) = requestContentType
                ' The row records the detected DocumentTypes name, which can differ from the raw
                ' Content-Type header when the URL extension decided the type.
                row(DataColumnNames.MapType) = type.ToString

                If pageText.Length > 0 Then

                    pageText = HtmlTools.InitiallyCleanText(pageText)

                    ' initially remove <i> elements
                    pageText = RegexReplace(pageText, "<i.*?>(?<term>.*?)</i>", "")

                    ' convert to lowercase
                    Dim pageTextLower As String = pageText.ToLower

                    'Parse title
                    HtmlTools.ParseTitle(row, pageText, pageTextLower, type, extractedTitle, Configuration.Current.EnablePdfTitleParsingFromMetadata)

                    ' Only HTML pages get meta, area and custom meta parsing and link extraction.
                    ' Other types only have their robots meta tag checked.
                    If type = DocumentTypes.Html Then

                        ' search for meta tags
                        HtmlTools.ParseMetaInformation(row, pageText, pageTextLower)

                        ' look for areas
                        If m_legacyIsDllModeEnabled Then
                            HtmlTools.ParseAreaInformation(row, pageText, pageTextLower)
                        End If

                        ' look for custom meta data
                        HtmlTools.ParseCustomMetaData(row, pageText, pageTextLower)

                        ' change bool value here. they are passed byref
                        Dim isIndexed As Boolean
                        Dim followLink As Boolean

                        ' isIndexed and followLink are filled ByRef from the page's robots meta
                        ' tag. SetIndexAndFollowLink can then only clear them, using the
                        ' robots.txt prefixes and the .zip rule.
                        HtmlTools.ParseRobotsMetaInformation(pageText, pageTextLower, isIndexed, followLink)

                        SetIndexAndFollowLink(row, isIndexed, followLink)

                        If Not (isIndexed) Then
                            ' A noindex page gives back its count, so it does not use up the
                            ' licence page limit. Its links are still followed if followLink is
                            ' True.
                            _pageCount = _pageCount - 1
                        End If

                        Dim foundMatch As Boolean = False
                        Dim prev As Integer = 0

                        ' Three passes over the same text: hrefs after a "pdf:href=" marker, after
                        ' a "body:href=" marker, and plain "href=" attributes. prev and foundMatch
                        ' are ByRef and are reset to start each pass from the beginning.
                        ParseHrefs(dtPages, row, pagePath, pageText, pageTextLower, followLink, prev, foundMatch, "pdf")

                        prev = 0
                        foundMatch = False

                        ParseHrefs(dtPages, row, pagePath, pageText, pageTextLower, followLink, prev, foundMatch, "body")

                        prev = 0
                        foundMatch = False

                        ParseHrefs(dtPages, row, pagePath, pageText, pageTextLower, followLink, prev, foundMatch, "html")

                    Else

                        ' type is non-html
                        ' Check for robots tag

                        ' change bool value here. they are passed byref
                        Dim isIndexed As Boolean
                        Dim followLink As Boolean

                        HtmlTools.ParseRobotsMetaInformation(pageText, pageTextLower, isIndexed, followLink)

                        SetIndexAndFollowLink(row, isIndexed, followLink)

                        If Not (isIndexed) Then
                            _pageCount = _pageCount - 1
                        End If

                    End If

                ElseIf (pageText.Length = 0) Then
                    _pageCount -= 1

                End If

                'Put the page text into the text or bodytext field

                ' check the data type
                If ((type = DocumentTypes.Html) OrElse (type = DocumentTypes.Text)) Then
                    ' HTML and plain text go to the Text field. Every other type goes to BodyText,
                    ' and only non-PDF text, or PDF text from the fallback extractor, goes through
                    ' SafeguardText.
                    row(DataColumnNames.Text) = HtmlTools.CleanText(pageText, Configuration.Current.IndexAnchorTagText)
                Else
                    If isPdf Then
                        row(DataColumnNames.BodyText) = HtmlTools.CleanText(pageText, Configuration.Current.IndexAnchorTagText)
                    Else
                        ' here we only safeguard text for those files
                        ' where the newlines are not already cleaned out
                        row(DataColumnNames.BodyText) = HtmlTools.SafeguardText(HtmlTools.CleanText(pageText, Configuration.Current.IndexAnchorTagText))
                    End If
                End If

                ' Uses FullUrl as it now stands after any redirect. A path and query longer than
                ' 35 characters keeps only its last 35, after "...", with each slash padded by
                ' spaces.
                Dim fileNameOnly As String = New Uri(row(DataColumnNames.FullUrl).ToString).PathAndQuery
                If fileNameOnly.Length > 35 Then
                    fileNameOnly = "..." + fileNameOnly.Substring(fileNameOnly.Length - 35)
                    fileNameOnly = fileNameOnly.Replace("/", " / ")
                End If
                row(DataColumnNames.FileName) = fileNameOnly

                ' Marks the row as fetched so IterateUrlsInDB does not visit it again and
                ' RemoveRowsNotToIndex keeps it.
                row(DataColumnNames.IndexDocument) = True

            End If

        End Sub


        ''' <summary>
        ''' Copies a clone of the calling request's ConfigurationContainer into the thread store and
        ''' into the current HttpContext, each only when the key is missing, and then runs a new
        ''' Engine. The argument must be an HttpContext holding that container. Each step has its
        ''' own Try, so a failure in one is reported and the next still runs.
        ''' </summary>
        Friend Shared Sub RunWithRequestConfiguration(ByVal httpContext As Object)

            ' Copy the configuration of the calling request into the thread store
            ' and into the current context, so that the engine uses it

            Try

                ' An existing entry in the thread store is kept. The caller's container is cloned
                ' only when none is present yet.
                If Not ThreadContextStore.Items.Contains("ConfigurationContainer") Then
                    ThreadContextStore.Items.Add("ConfigurationContainer", CType(CType(httpContext, System.Web.HttpContext).Items.Item("ConfigurationContainer"), ConfigurationContainer).Clone())
                End If

            Catch ex As Exception
                Tools.SendExceptionEmail(ex)
                Debugger.Write("Exception Shortcut Parser 1 " + ex.Message + " :: Shortcut Parser 1 " + ex.StackTrace + " :: Shortcut Parser 1 " + ex.Source)
            End Try


            Try

                ' Skipped when no HttpContext exists on this thread, for example on a worker
                ' thread.
                If (Not (System.Web.HttpContext.Current Is Nothing)) AndAlso Not System.Web.HttpContext.Current.Items.Contains("ConfigurationContainer") Then
                    System.Web.HttpContext.Current.Items.Add("ConfigurationContainer", CType(CType(httpContext, System.Web.HttpContext).Items.Item("ConfigurationContainer"), ConfigurationContainer).Clone())
                End If

            Catch ex As Exception
                Tools.SendExceptionEmail(ex)
                Debugger.Write("Exception Shortcut Parser " + ex.Message + " :: Shortcut Parser 2 " + ex.StackTrace + " :: Shortcut Parser 2 " + ex.Source)
            End Try


            Try
                ' A new Engine for each call, so page counts, robots prefixes and the legacy flag
                ' start fresh.
                Call New Engine().Run()

            Catch ex As Exception
                Tools.SendExceptionEmail(ex)
                Debugger.Write("Exception Shortcut " + ex.Message + " :: Shortcut  " + ex.StackTrace + " :: Shortcut  " + ex.Source)
            End Try

        End Sub

        ''' <summary>
        ''' Reads the .aspx files in BasePath straight from disk, with no HTTP, robots.txt or page
        ''' limit; a page whose robots meta tag says noindex is left out. Each row URL is the
        ''' script's folder plus the file name, for example "/search/" plus "about.aspx".
        ''' </summary>
        Private Sub RunLegacyIndexing()
            ' Exceptions from the folder listing or the save are only logged. An error in one file
            ' is caught inside the loop, and the other files are still processed.
            Try

                Dim folderPath = Configuration.Current.ServerPathTranslated
                folderPath = folderPath.Substring(0, folderPath.LastIndexOf(IO.Path.DirectorySeparatorChar))

                Dim dstUrls As DataSet = SchemaInitialisers.InitDataSetSchema
                AddGlobalRow(dstUrls)
                Dim dtUrls As DataTable = dstUrls.Tables(My.Resources.Table_Index)
                ' The script's virtual folder with a trailing slash: "/search/default.aspx" gives
                ' "/search/", which prefixes each file name.
                Dim urlBase As String = Configuration.Current.ServerScriptName.Substring(0, Configuration.Current.ServerScriptName.LastIndexOf("/")) & "/"

                ' Directory.GetFiles lists only the top level of BasePath, so .aspx files in
                ' subfolders are not read. The extension test ignores case.
                For Each pth As String In System.IO.Directory.GetFiles(Configuration.Current.BasePath)
                    If pth.ToLower.EndsWith(".aspx") Then
                        Try
                            Debugger.Write(My.Resources.Debug_IsDLL_FileFound + pth)
                            Dim sPage As String = ReadFile(pth)
                            Dim row As DataRow = dtUrls.NewRow

                            ' initially remove all script tags
                            sPage = RegexReplace(sPage, "<script.*?script>", "")

                            Dim index As Boolean, follow As Boolean

                            ' The robots meta tag fills index and follow. Only index is used; a
                            ' False value makes RemoveRowsNotToIndex drop the row.
                            HtmlTools.ParseRobotsMetaInformation(sPage, sPage.ToLower, index, follow)

                            row(DataColumnNames.IndexDocument) = index

                            ' parse out regions if necessary
                            If m_legacyIsDllModeEnabled Then
                                HtmlTools.ParseAreaInformation(row, sPage, sPage.ToLower)
                            End If
                            ' parse out custom meta data
                            HtmlTools.ParseCustomMetaData(row, sPage, sPage.ToLower)
                            row(DataColumnNames.FullUrl) = urlBase & New System.IO.FileInfo(pth).Name
                            ' Every file row is meant for the database. IndexDocument alone, taken
                            ' from the robots tag, decides whether it stays.
                            row(DataColumnNames.IndexToDB) = True
                            row(DataColumnNames.ContentType) = ""
                            row(DataColumnNames.Text) = HtmlTools.CleanText(sPage, Configuration.Current.IndexAnchorTagText)
                            HtmlTools.ParseMetaInformation(row, sPage, sPage.ToLower)
                            HtmlTools.ParseTitle(row, sPage, sPage.ToLower, DocumentTypes.Html, "", Configuration.Current.EnablePdfTitleParsingFromMetadata)

                            Dim fileNameOnly As String = row(DataColumnNames.FullUrl).ToString

                            If fileNameOnly.Length > 35 Then
                                fileNameOnly = "..." + fileNameOnly.Substring(fileNameOnly.Length - 35)
                                fileNameOnly = fileNameOnly.Replace("/", " / ")
                            End If
                            row(DataColumnNames.FileName) = fileNameOnly

                            ' Bytes on disk become whole thousands as in Index: 2500 becomes 2 and
                            ' 400 becomes 1.
                            Dim fileSize As Long = (New System.IO.FileInfo(pth)).Length
                            Try
                                If (fileSize > 0) Then
                                    fileSize = fileSize \ 1000
                                End If

                            Catch
                            End Try
                            If (fileSize = 0) Then
                                fileSize = 1
                            End If

                            row(DataColumnNames.FileSize) = fileSize
                            row(DataColumnNames.IndexDocument) = index

                            dtUrls.Rows.Add(row)
                        Catch ex As Exception
                            Debugger.Write(My.Resources.EngineExceptionWhenParsingFiles + ex.Message)

                        End Try
                    End If
                Next

                ' Same removal, stemming and areas steps as the HTTP path, but without
                ' ParseUrlPaths, AddQuerierFields and EnsureSchemaColumns.
                RemoveRowsNotToIndex(dtUrls)
                AddStemmingColumn(dtUrls)
                AddAreasTable(dtUrls)

                _repository.Update(dtUrls.DataSet)

                ' In debug mode the response is ended after the save. An exception from that call
                ' is swallowed.
                If (Configuration.Current.Debug) Then
                    Try
                        HttpContext.Current.Response.End()
                    Catch
                    End Try
                End If

            Catch ex As Exception
                Debugger.Write(My.Resources.Debug_Exception + ex.Message + My.Resources.Debug_Exception_At + ex.StackTrace + My.Resources.Debug_Exception_Source + ex.Source)
            End Try

        End Sub


        ''' <summary>
        ''' Chooses _pageLimit from the licence level and changes the shared configuration for the
        ''' lower levels. Shared and Standard lose PDF, Office and text indexing and legacy area
        ''' parsing, and Shared also loses stemming. A level not listed here leaves _pageLimit at 0.
        ''' </summary>
        Private Sub SetPageLimit()

            If (Configuration.Current.License_LicenseLevel = LicenseLevel.Shared) Then
                _pageLimit = LimitShared
                Configuration.Current.IndexOfficeFiles = False
                Configuration.Current.IndexPDFs = False
                Configuration.Current.IndexTextFiles = False

                ' Only Configuration.Current.EnableStemming is changed here. AddStemmingColumn in
                ' this class still runs for every level.
                Configuration.Current.EnableStemming = False
                m_legacyIsDllModeEnabled = False

            ElseIf (Configuration.Current.License_LicenseLevel = LicenseLevel.Standard) Then
                _pageLimit = LimitStandard
                Configuration.Current.IndexOfficeFiles = False
                Configuration.Current.IndexPDFs = False
                Configuration.Current.IndexTextFiles = False
                m_legacyIsDllModeEnabled = False

            ElseIf (Configuration.Current.License_LicenseLevel = LicenseLevel.ProUrl) Then
                _pageLimit = LimitProUrl
            ElseIf (Configuration.Current.License_LicenseLevel = LicenseLevel.ProServer) Then
                _pageLimit = LimitProServer
            ElseIf (Configuration.Current.License_LicenseLevel = LicenseLevel.EnterpriseUrl) Then
                _pageLimit = LimitEnterpriseUrl
            ElseIf (Configuration.Current.License_LicenseLevel = LicenseLevel.EnterpriseServer) Then
                _pageLimit = LimitEnterpriseServer

            End If

        End Sub

        ''' <summary>
        ''' Fetches robots.txt from each domain to index and collects Disallow paths from the
        ''' "User-agent: *" groups as absolute lowercase prefixes. It adds nothing when
        ''' IgnoreRobotsTxt is set.
        ''' </summary>
        Private Sub GetRobotsTxt()

            If (Configuration.Current.IgnoreRobotsTxt) Then
                Exit Sub
            End If

            For Each stringDomain As Uri In Configuration.Current.ServerDomainsToIndex

                Dim uriDomain As String

                uriDomain = stringDomain.Scheme & "://" & stringDomain.Host & ":" & stringDomain.Port & "/robots.txt"

                Debugger.Write(My.Resources.Debug_RobotsFound + uriDomain)

                Dim RequestGet As HttpWebRequest
                RequestGet = CType(WebRequest.Create(uriDomain), HttpWebRequest)
                RequestGet.ProtocolVersion = HttpVersion.Version10
                RequestGet.UserAgent = "Mozilla/5.0 (Windows; U; Windows NT 5.2; en-US; rv:1.8.1.6) Gecko/20070725 Firefox/2.0.0.6"
                RequestGet.KeepAlive = False

                SetCredentials(RequestGet)

                Dim sbContent As New System.Text.StringBuilder
                Dim responseGet As WebResponse = Nothing
                Try
                    ' A WebException, such as a missing robots.txt, is caught without action, and
                    ' that domain adds no prefixes. Any other exception leaves this method and
                    ' ends the run in Run's handler.
                    responseGet = RequestGet.GetResponse()
                    Dim stream As System.IO.Stream = responseGet.GetResponseStream()
                    Dim read(511) As Byte
                    ' Reads the body in 512-byte chunks until Read returns 0. Each chunk is
                    ' decoded as UTF-8 and appended.
                    Dim count As Integer = stream.Read(read, 0, 512)

                    While count > 0

                        Dim enc As Text.Encoding = System.Text.Encoding.GetEncoding("utf-8")
                        sbContent.Append(enc.GetString(read, 0, count))
                        count = stream.Read(read, 0, 512)
                    End While

                    'Search for User Agent and Disallow tags
                    Dim robotsText As String = sbContent.ToString.Replace(vbCr, "")
                    ' Carriage returns are removed first, so splitting on line feeds handles both
                    ' CRLF and LF files.
                    Dim robotsLines As String() = robotsText.Split(vbLf.ToCharArray)
                    Dim userAgentFound As Boolean = False
                    For j As Integer = 0 To robotsLines.Length - 1

                        Dim line As String = robotsLines(j).ToLower.Trim

                        ' Text from "#" onward is dropped, so "Disallow: /tmp # old" keeps only
                        ' "disallow: /tmp".
                        If (line.IndexOf("#") > -1) Then
                            line = line.Substring(0, line.IndexOf("#"))
                        End If

                        ' Lines are already lowercased and trimmed. A "user-agent: *" line opens a
                        ' group whose Disallow lines apply, and any other user-agent line closes
                        ' it.
                        If (line.StartsWith("user-agent: *")) Then

                            userAgentFound = True

                        ElseIf (line.StartsWith("user-agent:")) Then

                            userAgentFound = False

                        ElseIf (line.StartsWith("disallow:")) Then

                            'only process the disallow lines when the appropriate user agent is set
                            If (userAgentFound) AndAlso (line.Substring(9).Trim.Length > 0) Then

                                Dim newDisallowedUrl As String = stringDomain.Scheme & "://" & stringDomain.Host & ":" & stringDomain.Port & line.Substring(9).Trim
                                m_RobotsDisallowedUrls.Add(newDisallowedUrl)
                                Debugger.Write(My.Resources.Debug_RobotsDisallowedPattern + newDisallowedUrl)
                            End If
                        End If
                    Next

                Catch wex As WebException

                Finally
                    Try
                        ' responseGet is Nothing when the request failed, and the empty
                        ' Catch absorbs that.
                        responseGet.Close()
                    Catch

                    End Try
                End Try

            Next

        End Sub


        ''' <summary>
        ''' Adds one row to the global table with the licence code. Both Run and RunLegacyIndexing
        ''' call it once per DataSet.
        ''' </summary>
        Private Sub AddGlobalRow(ByVal dst As DataSet)

            Dim dtGlobal As DataTable = dst.Tables(My.Resources.Table_Global)
            Dim rowGlobal As DataRow = dtGlobal.NewRow

            rowGlobal(DataColumnNames.LicenceCode) = Configuration.Current.LicenseCode
            dtGlobal.Rows.Add(rowGlobal)

        End Sub


        ''' <summary>
        ''' Renames each column marked with the CoreIndexer property by adding the legacy suffix,
        ''' and adds a column of the old name and type that holds the value as a string. Columns
        ''' marked for removal are then dropped. The empty table still carries every column, so
        ''' queries on zero rows do not fail.
        ''' </summary>
        Private Sub EnsureSchemaColumns(ByVal dtUrls As DataTable)

            ' The count is taken before the loop, so replacement columns added inside it are not
            ' visited and copied a second time.
            Dim totalColumns As Integer = dtUrls.Columns.Count

            For icol As Integer = 0 To totalColumns - 1

                Dim dc As DataColumn = dtUrls.Columns(icol)

                If dc.ExtendedProperties.ContainsKey(My.Resources.CoreIndexer) Then

                    ' They have a slightly different name
                    Dim originalName As String = dc.ColumnName

                    dc.ColumnName = dc.ColumnName & My.Resources.IndexerLegacySuffix
                    dc.ExtendedProperties.Add(My.Resources.IndexerLegacyDirect, "")

                    Dim ncReplacement As New DataColumn(originalName, dc.DataType)
                    ncReplacement.ExtendedProperties.Add(My.Resources.IndexerLegacyIndirect, "")
                    dtUrls.Columns.Add(ncReplacement)

                    For Each dr As DataRow In dtUrls.Rows
                        ' Values are copied with ToString, so a DBNull cell becomes an empty
                        ' string in the replacement column.
                        dr(ncReplacement) = dr(dc).ToString
                    Next

                End If

            Next

            ' The count is read again because the first loop added columns.
            totalColumns = dtUrls.Columns.Count

            Dim removeIndex As Integer = 0
            Do While removeIndex < totalColumns

                Dim dc As DataColumn = dtUrls.Columns(removeIndex)

                ' Remove defunct datacolumns
                If dc.ExtendedProperties.ContainsKey(My.Resources.SiteSearchRemoveCol) Then

                    dtUrls.Columns.Remove(dc)

                    ' Removing a column shifts the later ones down one place. Stepping the index
                    ' and total back keeps the next column from being skipped.
                    removeIndex -= 1
                    totalColumns -= 1

                End If

                removeIndex += 1
            Loop

        End Sub

        ''' <summary>
        ''' Adds a stemmed copy of six text fields to every row through ParseAllWords.
        ''' </summary>
        Private Sub AddStemmingColumn(ByVal dtUrls As DataTable)

            Debugger.Write(My.Resources.Debug_AddingStemming)

            ' One Try covers all rows, so an exception stops stemming for the remaining rows. The
            ' rows are still saved by the caller.
            Try
                Dim stemmedFields As String()
                For Each row As DataRow In dtUrls.Rows
                    stemmedFields = New String() {DataColumnNames.Title, DataColumnNames.Description, DataColumnNames.Keywords, DataColumnNames.Text, DataColumnNames.BodyText, DataColumnNames.ExtremeBold}
                    For Each field As String In stemmedFields
                        ParseAllWords(field, row)
                    Next
                Next
            Catch ex As Exception
                Debugger.Write(My.Resources.Debug_StemmingException + ex.Message + My.Resources.Debug_StemmingExceptionEnd)
            End Try

            Debugger.Write(My.Resources.Debug_StemmingComplete)

        End Sub

        ''' <summary>
        ''' Builds the areas table with an auto-increment id and each distinct area name found in
        ''' the rows. It must be called once per DataSet, because adding a second table of the same
        ''' name throws.
        ''' </summary>
        Private Sub AddAreasTable(ByVal dtUrls As DataTable)

            Dim dtAreas As DataTable = dtUrls.DataSet.Tables.Add(My.Resources.Table_Areas)
            Dim idColumn As New DataColumn(DataColumnNames.AreaId)
            idColumn.AutoIncrement = True
            dtAreas.Columns.Add(idColumn)
            dtAreas.Columns.Add(DataColumnNames.AreaName, GetType(String))

            ' Collect each distinct area name once
            Dim areaNames As New ArrayList
            Dim areaName As String
            For Each row As DataRow In dtUrls.Rows
                areaName = row(DataColumnNames.Area).ToString.Trim
                ' Names are trimmed and empty ones are skipped. The ArrayList comparison is
                ' case-sensitive, so "News" and " News " make one entry but "news" makes another.
                If Not areaNames.Contains(areaName) AndAlso areaName.Length > 0 Then
                    areaNames.Add(areaName)
                End If
            Next

            Dim areaRow As DataRow
            For Each name As String In areaNames
                areaRow = dtAreas.NewRow
                areaRow(DataColumnNames.AreaName) = name
                dtAreas.Rows.Add(areaRow)
            Next

        End Sub

        ''' <summary>
        ''' new Uri throws for a malformed FullUrl. This runs after RemoveRowsNotToIndex, so
        ''' unfetched rows are already gone.
        ''' </summary>
        Private Sub ParseUrlPaths(ByVal dtUrls As DataTable)
            'This method parses the page/filename from the URl and puts it in the filename field of the datatable that gets imported into the database
            Debugger.Write(My.Resources.Debug_PopulatingURIFields)
            Dim thisUri As Uri
            Dim fileNameOnly As String

            For Each thisRow As DataRow In dtUrls.Rows
                thisUri = New Uri(thisRow(DataColumnNames.FullUrl).ToString)
                thisRow(DataColumnNames.NonWWWUrl) = thisUri.Scheme & "://" & thisUri.Host & If((thisUri.Port = 80), "", ":" & thisUri.Port.ToString)
                thisRow(DataColumnNames.FullUrlPathAndQuery) = thisUri.PathAndQuery

                Try
                    fileNameOnly = thisUri.PathAndQuery
                    If fileNameOnly.Length > 35 Then
                        fileNameOnly = "..." + fileNameOnly.Substring(fileNameOnly.Length - 35)
                        fileNameOnly = fileNameOnly.Replace("/", " / ")
                    End If
                    ' Same 35-character trimming as the FileName field in Index. Any failure here
                    ' is logged and the field is left unset.
                    thisRow(DataColumnNames.FullUrlTrimmed) = fileNameOnly
                Catch
                    Debugger.Write(My.Resources.Debug_UniqueURI + thisUri.PathAndQuery)
                End Try
            Next
        End Sub

        ''' <summary>
        ''' Deletes rows that are unfetched, not meant for the database, lacking a URL or with a
        ''' TitleType of 0. It then removes three working columns that are used only during the
        ''' crawl.
        ''' </summary>
        Private Sub RemoveRowsNotToIndex(ByVal dtUrls As DataTable)

            Debugger.Write(My.Resources.Debug_RemovingNonIndexDocRows)

            Dim rowcount As Integer = 0
            Do While rowcount < dtUrls.Rows.Count
                ' The condition casts IndexDocument, IndexToDB and TitleType directly, so each
                ' must hold a value in every row that reaches this test.
                Dim thisrow As DataRow = dtUrls.Rows(rowcount)

                'Delete all non-indexable rows from the table
                'They shouldn't be there in the first place, but just in case a previous indexer didn't clear them
                If ((Not CBool(thisrow(DataColumnNames.IndexDocument))) OrElse (Not CBool(thisrow(DataColumnNames.IndexToDB))) OrElse (thisrow(DataColumnNames.FullUrl) Is System.DBNull.Value) OrElse (CInt(thisrow(DataColumnNames.TitleType)) = 0)) Then
                    If thisrow(DataColumnNames.IndexToDB) Is System.DBNull.Value OrElse (CInt(thisrow(DataColumnNames.TitleType)) = 0) Then
                        Debugger.Write(My.Resources.Debug_DeletingNonIndexDocRows & thisrow(DataColumnNames.NonWWWUrl))
                    End If

                    If Not (CBool(thisrow(DataColumnNames.IndexDocument))) Then
                        Debugger.Write(My.Resources.Debug_DeletingNonIndexDocRows & thisrow(DataColumnNames.FullUrlTrimmed))
                    End If

                    If Not CBool(thisrow(DataColumnNames.IndexToDB)) Then
                        Debugger.Write(My.Resources.Debug_DeletingNonIndexToDBRows & thisrow(DataColumnNames.Text))
                    End If

                    thisrow.Delete()
                    ' When Delete removes an added row from Rows, the next row moves into this
                    ' index. Stepping back makes the loop look at it.
                    rowcount -= 1
                End If

                rowcount += 1
            Loop
            ' Columns are removed only after every row has been checked.
            dtUrls.Columns.Remove(DataColumnNames.ToBeIndexedNext)
            dtUrls.Columns.Remove(DataColumnNames.PageTextUponFail)
            dtUrls.Columns.Remove(DataColumnNames.MarkedAsFinished)


        End Sub

        ''' <summary>
        ''' Returns True when the response is rejected. Otherwise it returns rejected as
        ''' passed in. The Content-Type header is tried first, and the URL extension is used only
        ''' when it gives no accepted type. PDF, text and Office types are accepted only when their
        ''' configuration switch is on.
        ''' </summary>
        Private Function SetDocumentTypeIfAcceptable(ByRef resp As WebResponse, ByVal rejected As Boolean, ByRef type As DocumentTypes, ByVal strScriptPath As String, ByRef isAlternateFormat As Boolean) As Boolean
            ' HTML is always accepted. Text, PDF and the three Office types are accepted only when
            ' their switch in Configuration.Current is on, and SetPageLimit may have turned those
            ' switches off.
            Dim responseType As String = resp.ContentType.ToLower

            Dim blnMatch As Boolean = False

            If (resp IsNot Nothing) Then

                ' StartsWith ignores parameters such as "; charset=utf-8", so "text/html;
                ' charset=utf-8" counts as HTML.
                If (responseType.StartsWith("text/html") = True) Then
                    type = DocumentTypes.Html
                    blnMatch = True

                ElseIf (responseType.StartsWith("text/plain") = True) Then

                    If (Configuration.Current.IndexTextFiles) Then
                        type = DocumentTypes.Text
                        blnMatch = True

                    End If

                ElseIf (responseType.StartsWith("application/pdf")) Then
                    If (Configuration.Current.IndexPDFs) Then
                        type = DocumentTypes.PDF
                        blnMatch = True

                    End If
                ElseIf (responseType.StartsWith("application/msword")) Then

                    If (Configuration.Current.IndexOfficeFiles) Then
                        type = DocumentTypes.Word
                        blnMatch = True

                    End If
                ElseIf (responseType.StartsWith("application/vnd.ms-powerpoint")) Then

                    If (Configuration.Current.IndexOfficeFiles) Then
                        type = DocumentTypes.PowerPoint
                        blnMatch = True

                    End If

                ElseIf (responseType.StartsWith("application/vnd.ms-excel")) Then

                    If (Configuration.Current.IndexOfficeFiles) Then
                        type = DocumentTypes.Excel
                        blnMatch = True

                    End If

                End If

                ' Only when the header gave no accepted type is the URL extension tried, for
                ' example a PDF sent as "application/octet-stream" from a URL ending in ".pdf".
                If Not (blnMatch) Then
                    Dim strExtension As String = strScriptPath.ToLower

                    ' The extension runs from the last dot to the end. With no dot at all, the
                    ' whole lowercased URL is compared and matches no case.
                    If (strExtension.LastIndexOf(".") > -1) Then
                        strExtension = strExtension.Substring(strExtension.LastIndexOf(".")).ToLower
                    End If
                    Select Case strExtension
                        Case ".htm", ".html", ".asp", ".aspx"
                            type = DocumentTypes.Html
                            blnMatch = True
                        Case ".pdf"
                            If (Configuration.Current.IndexPDFs) Then
                                type = DocumentTypes.PDF
                                blnMatch = True
                            End If
                        Case ".txt"
                            If (Configuration.Current.IndexTextFiles) Then
                                type = DocumentTypes.Text
                                blnMatch = True
                            End If
                        ' .rtf, .csv and .pps map to Word, Excel and PowerPoint and also set
                        ' isAlternateFormat.
                        Case ".doc", ".rtf"
                            If (Configuration.Current.IndexOfficeFiles) Then
                                type = DocumentTypes.Word
                                blnMatch = True

                                ' isAlternateFormat is set for .rtf, .csv and .pps, and is
                                ' passed on to Office.ExtractText.
                                If (strExtension = ".rtf") Then
                                    isAlternateFormat = True
                                End If
                            End If
                        Case ".xls", ".csv"
                            If (Configuration.Current.IndexOfficeFiles) Then
                                type = DocumentTypes.Excel
                                blnMatch = True

                                If (strExtension = ".csv") Then
                                    isAlternateFormat = True
                                End If

                            End If

                        Case ".ppt", ".pps"
                            If Configuration.Current.IndexOfficeFiles Then
                                type = DocumentTypes.PowerPoint
                                blnMatch = True

                                If (strExtension = ".pps") Then
                                    isAlternateFormat = True
                                End If
                            End If
                    End Select

                End If

            End If

            ' A rejected type is logged with the response's Content-Type.
            If Not (blnMatch) Then
                rejected = True

                Debugger.Write(My.Resources.Debug_NotIndexingContentType + responseType)
            End If

            Return rejected

        End Function

        ''' <summary>
        ''' Rewrites one field as a space-separated list of its lead punctuation, stemmed word and
        ''' trail punctuation for each space-separated token, stored in the field name plus
        ''' "_PorterStemmed". For example a token "(running)," adds the lead punctuation, the stem
        ''' of "running" and the trail punctuation as three entries.
        ''' </summary>
        Private Sub ParseAllWords(ByVal strField As String, ByVal row As DataRow)
            Dim ocStemmer As New StemmingEngine.PorterStemmer
            Dim fieldText As String = CleanNewlinesFromText(row(strField).ToString.ToLower)

            ' Create collection for entire fullword and stemmed word forms
            Dim scWordForms As New System.Collections.Specialized.StringCollection

            ' Only single spaces split tokens; newlines are removed first by
            ' CleanNewlinesFromText.
            For Each word As String In fieldText.Split(New Char() {" "c})

                'Extract the word part of the word, excluding punctuation
                Dim strFirstPunctuation As String = Nothing
                Dim strWordOnly As String = Nothing
                Dim strLastPunctuation As String = Nothing
                ' Each of the three outputs stays Nothing when a token has no part of that kind,
                ' and the checks below skip those parts.
                ExtractWordAndPunctuation(word, strFirstPunctuation, strWordOnly, strLastPunctuation)

                'Add the Lead punctuation to the collection
                If Not (strFirstPunctuation Is Nothing) Then
                    scWordForms.Add(strFirstPunctuation)
                End If

                'Stem the word and add it to the collection
                If Not (strWordOnly Is Nothing) Then
                    scWordForms.Add(ocStemmer.stemTerm(strWordOnly))
                End If

                'Add the Trail punctuation to the collection
                If Not (strLastPunctuation Is Nothing) Then
                    scWordForms.Add(strLastPunctuation)
                End If
            Next

            ' With no word forms the array has zero length and String.Join returns an empty
            ' string.
            Dim scResult(scWordForms.Count - 1) As String
            scWordForms.CopyTo(scResult, 0)

            ' Create the PorterStemmed column for the field
            CheckAndAddColumn(row, strField & "_PorterStemmed", GetType(String))

            ' The column is added before the empty check, so every row gets it. A row with no
            ' output keeps DBNull there.
            Dim AllWordsOutput As String = String.Join(" ", scResult)

            ' The stemmed text is wrapped in the same literal marker at both ends.
            If (AllWordsOutput.Length > 0) Then
                ' Add the data
                row(strField & "_PorterStemmed") = "zzzzsymbreakzzzzzz" + AllWordsOutput + "zzzzsymbreakzzzzzz"
            End If

        End Sub

        ''' <summary>
        ''' Adds the column to the row's table only if it is missing, so the first row creates it
        ''' and later rows reuse it.
        ''' </summary>
        Private Sub CheckAndAddColumn(ByVal row As DataRow, ByVal columnName As String, ByVal type As Type)

            Dim parentTable As DataTable = row.Table
            If Not parentTable.Columns.Contains(columnName) Then parentTable.Columns.Add(columnName, type)

        End Sub


        ''' <summary>
        ''' Copies the whole response into memory, closes the response, and turns the bytes into
        ''' text by type: UTF-8 decoding for HTML and text, PDF for PDFs with PDFInbuilt as
        ''' fallback, and Office for the rest. isPdf and extractedTitle come back ByRef. On any
        ''' error it returns a resource message instead of throwing.
        ''' </summary>
        Private Function ExtractTextUsingHttpRequest(ByVal resp As WebResponse, ByVal type As DocumentTypes, ByRef isPdf As Boolean, ByVal isAlternateFormat As Boolean, ByRef extractedTitle As String) As String

            Try

                'Extract the page / pdf / word / excel from the Server into a MemoryStream
                Dim stream As IO.Stream = resp.GetResponseStream()

                Dim memoryStream As New IO.MemoryStream
                Dim buffer(255) As Byte
                ' Reads in 256-byte chunks. The last Write, with a count of 0, adds nothing.
                Dim count As Integer = stream.Read(buffer, 0, 256)
                memoryStream.Write(buffer, 0, count)
                While count > 0
                    count = stream.Read(buffer, 0, 256)
                    memoryStream.Write(buffer, 0, count)
                End While

                Try
                    stream.Close()
                    resp.Close()
                    memoryStream.Close()
                Catch
                End Try

                ' The bytes are taken after the MemoryStream is closed; MemoryStream.ToArray still
                ' returns its contents after Close.
                Dim bytes As Byte() = memoryStream.ToArray

                ' The extractors get the folder of the translated script path plus the configured
                ' FolderPath.
                Dim scriptPath As String = Configuration.Current.ServerPathTranslated
                scriptPath = scriptPath.Substring(0, scriptPath.LastIndexOf(IO.Path.DirectorySeparatorChar))
                Dim retrievedFilesPath = scriptPath & Configuration.Current.FolderPath

                ' HTML and text are always decoded as UTF-8, whatever charset the Content-Type
                ' header names.
                If (type = DocumentTypes.Html) OrElse (type = DocumentTypes.Text) Then
                    ' Return the page as a string
                    Return System.Text.Encoding.UTF8.GetString(bytes)

                ElseIf (type = DocumentTypes.PDF) Then

                    Try
                        isPdf = True
                        ' isPdf is set before the call, so it stays True when the primary
                        ' extractor succeeds.
                        Return (New PDF).ExtractText(bytes, retrievedFilesPath, type, extractedTitle)
                    Catch ex As Exception

                        ' PDFs that the primary extractor rejects with a "Version error:" message
                        ' are passed to PDFInbuilt. isPdf is cleared so the text is stored
                        ' through SafeguardText. Any other PDF error falls through to the outer
                        ' handler.
                        If (ex.Message.StartsWith("Version error:")) Then
                            Debugger.Write(My.Resources.PdfVersion5CannotBeProcessed)
                            isPdf = False
                            Return (New PDFInbuilt).ExtractText(bytes, retrievedFilesPath, type)

                        Else
                            ' Any other PDF error reaches the outer Catch, which returns the error
                            ' message as the page text.
                            Throw ex
                        End If
                    End Try
                Else
                    ' Extract the text from the word/ppt/excel and add to page text

                    Return (New Office).ExtractText(bytes, retrievedFilesPath, type, isAlternateFormat)

                End If

            Catch ex As Exception

                ' A read that failed leaves the response open; closing it again is harmless.
                Try
                    resp.Close()
                Catch
                End Try
                Debugger.Write(My.Resources.Debug_InaccessibleFile + ex.Message + My.Resources.Debug_Exception_At + ex.StackTrace + My.Resources.Debug_Exception_Source + ex.Source)
                ' The message becomes page text in Index, so a failed read is stored like a page
                ' and still counts toward the limit.
                Return My.Resources.DebugStreamReadError

            End Try

        End Function


        ''' <summary>
        ''' Applies the first credential source that is configured: user with domain, user alone,
        ''' the raw authentication header when authentication is enabled, or else the process
        ''' default credentials.
        ''' </summary>
        Private Sub SetCredentials(ByVal req As HttpWebRequest)

            ' A non-empty domain picks the three-part credential even when the user name is empty.
            If (Configuration.Current.AuthenticationDomain.Length > 0) Then
                req.Credentials = New NetworkCredential(Configuration.Current.AuthenticationUser, Configuration.Current.AuthenticationPass, Configuration.Current.AuthenticationDomain)
            ElseIf (Configuration.Current.AuthenticationUser.Length > 0) Then
                req.Credentials = New NetworkCredential(Configuration.Current.AuthenticationUser, Configuration.Current.AuthenticationPass)
            ElseIf (Configuration.Current.EnableAuthentication) AndAlso (Not Configuration.Current.HttpAuthRaw Is Nothing) AndAlso (Configuration.Current.HttpAuthRaw.Length > 0) Then

                ' this is where you can supply the cookie directly
                ' it can be sourced from the config file SiteSearch.config

                req.Headers.Add("AUTH_COOKIE", Configuration.Current.HttpAuthRaw)
                Debugger.Write(My.Resources.Debug_SiteSearchConfigFieldAuthCookie)

            Else

                Try

                    ' Default credentials are the fallback when nothing is configured. A failure
                    ' setting them is ignored and the request goes without credentials.
                    req.Credentials = CredentialCache.DefaultCredentials

                Catch

                End Try

            End If

        End Sub

        ''' <summary>
        ''' Scans the page text for links of one marker kind and queues each new in-scope link as an
        ''' unfetched row. For a link already queued, it appends the link text to that row's Text.
        ''' prev and boolExitLoop carry the position and the stop signal between passes.
        ''' </summary>
        Private Sub ParseHrefs(ByVal tableOrView As DataTable, ByVal row As DataRow, ByVal pagePath As String, ByVal searchText As String, ByVal searchTextLowerCase As String, ByVal followLink As Boolean, ByRef prev As Integer, ByRef boolExitLoop As Boolean, ByVal mode As String)

            ' A page whose follow permission was cleared by its robots meta tag, robots.txt or the
            ' .zip rule adds no links.
            If Not (followLink) Then
                Exit Sub
            End If

            ' Each pass finds the next marker after prev, extracts one href and leaves prev just
            ' past it. The loop ends when IndexOf returns -1 or the text ends inside an href. prev
            ' and boolExitLoop are ByRef, so the caller must reset them before each mode.
            Do
                If (mode = "pdf") Then
                    ' Look for href in AllText field
                    prev = searchTextLowerCase.IndexOf("pdf:href=", prev)

                    If (prev > -1) Then
                        prev = searchTextLowerCase.IndexOf("http://", prev)

                    End If


                ElseIf (mode = "body") Then

                    ' Look for href in BodyText field
                    prev = searchTextLowerCase.IndexOf("body:href=", prev)

                    If (prev > -1) Then
                        prev = searchTextLowerCase.IndexOf("http://", prev)
                    End If


                Else

                    ' Look for href in HTML field
                    prev = searchTextLowerCase.IndexOf("href=", prev)

                End If

                ' No further marker ends this mode's scan.
                If prev = -1 Then
                    boolExitLoop = True
                Else
                    ' In "href=" mode this skips the five characters of the marker, so prev lands
                    ' on the first character of the value, for example on the quote in href="/a".
                    prev = prev + 5

                    ' adjust for quote at beginning of href if it is there
                    Dim strCheckFirstQuote As String = searchText.Substring(prev, 1)

                    ' An opening double or single quote is skipped, so startHrefPos points at the
                    ' link's first character.
                    If strCheckFirstQuote = """" OrElse strCheckFirstQuote = "'" Then
                        prev = prev + 1
                    End If

                    Dim startHrefPos As Integer = prev

                    Dim boolSpaceFound As Boolean = False
                    Do
                        ' prev is advanced before the first test, so the href's own first
                        ' character is never taken as a terminator.
                        prev = prev + 1
                        ' Text that ends inside the href ends the search.
                        If prev >= searchText.Length Then
                            boolExitLoop = True
                            Exit Do
                        End If

                        Dim nextChar As String = searchText.Substring(prev, 1)
                        ' A space, double quote, single quote or ">" ends the link. For
                        ' href="/about.aspx" the link is "/about.aspx".
                        If (nextChar = " " OrElse nextChar = """" OrElse nextChar = ">" OrElse nextChar = "'") Then

                            boolSpaceFound = True

                            ' The text is taken from searchText, not from the lowercase copy, so
                            ' the link keeps its case.
                            Dim href As String = searchText.Substring(startHrefPos, prev - startHrefPos)

                            ' Fragment-only, mailto and javascript links are ignored, and the scan
                            ' moves on.
                            If (href.StartsWith("#")) OrElse (href.ToLower.StartsWith("mailto")) OrElse (href.ToLower.StartsWith("javascript")) Then
                                ' Do nothing
                            Else


                                ' Fix the URL 
                                href = HtmlTools.FixUrlFound(pagePath, href, ServerNameWithoutPort, Configuration.Current.AutomaticallyFixUrls, Configuration.Current.EnableHttpsIndexing)

                                Dim pageUri As Uri = New Uri(row(DataColumnNames.FullUrl).ToString)
                                Dim newLink As String = pageUri.Scheme & "://" & pageUri.Host & ":" & pageUri.Port & FORWARD_SLASH & href

                                Dim linkOutsideIndexingList As Boolean = False
                                ' A link is kept out if its host is not in the indexing list or if
                                ' ValidateUrl rejects it for a robots.txt prefix or a .zip ending.
                                If Not (IndexingTools.StartsWithHostInIndexList(newLink)) Then
                                    linkOutsideIndexingList = True
                                End If

                                Dim isAllowed As Boolean = True
                                If Not (ValidateUrl(newLink, isAllowed, isAllowed)) Then
                                    linkOutsideIndexingList = True
                                End If

                                ' The link text is read from the lowercase text at the position
                                ' where the href ended.
                                Dim linkText As String = HtmlTools.ExtractLinkText(searchTextLowerCase, prev)

                                Dim dtView As New DataView(tableOrView)
                                ' An existing row with the same FullUrl decides between adding a
                                ' new row and merging its link text.
                                dtView.RowFilter = "S_fullurl =  '" + EscapeDataColumnExpression(newLink) + "'"

                                If (Not linkOutsideIndexingList) AndAlso (dtView.Count = 0) Then

                                    ' New rows start unfetched, so IterateUrlsInDB fetches them on
                                    ' a later pass while the page limit allows.
                                    Dim dr As DataRow = tableOrView.NewRow
                                    dr(DataColumnNames.FullUrl) = newLink
                                    dr(DataColumnNames.NonWWWUrl) = newLink
                                    dr(DataColumnNames.Text) = linkText
                                    dr(DataColumnNames.IndexDocument) = False
                                    dr(DataColumnNames.ContentType) = ""

                                    If (m_legacyIsDllModeEnabled) Then
                                        ' In legacy mode the new row's ExtremeBold takes the
                                        ' current row's W1 value.
                                        dr(DataColumnNames.ExtremeBold) = row(DataColumnNames.W1).ToString
                                    End If
                                    Debugger.Write(My.Resources.Debug_URL_Added + newLink)

                                    tableOrView.Rows.Add(dr)

                                Else

                                    ' An excluded link adds no text. A known link adds its text
                                    ' only if it is not already there, ignoring case: "Home" plus
                                    ' "About" gives "Home About", and "home" is not added again.
                                    If (linkText.Length > 0) AndAlso dtView.Count > 0 Then
                                        Dim currentLinkText As String = dtView(0).Item(DataColumnNames.Text).ToString

                                        ' If the link text doesn't already exist in the S_Text field
                                        If currentLinkText.ToLower.IndexOf(linkText.ToLower) = -1 Then
                                            dtView(0).Item(DataColumnNames.Text) = dtView(0).Item(DataColumnNames.Text).ToString + If(currentLinkText.Length > 0, " ", "") + linkText
                                        End If

                                    Else
                                        ' Do nothing if HREF already indexed
                                    End If

                                End If
                            End If
                        End If

                    Loop Until (boolSpaceFound)

                End If
            Loop Until (boolExitLoop)

        End Sub

        ''' <summary>
        ''' Only ever clears the flags and never sets them. If nothing matches, it returns
        ''' allowIndex as it was passed in. The prohibited prefixes are lowercase, so the link is
        ''' lowercased before comparing.
        ''' </summary>
        Private Function ValidateUrl(ByVal url As String, ByRef allowIndex As Boolean, ByRef allowFollow As Boolean) As Boolean
            ' Lowercased so it matches the lowercase robots prefixes. A link equal to a prefix, or
            ' longer than it, is blocked.
            Dim uriComparison As String = url.ToLower

            For Each disallowedUrl As String In m_RobotsDisallowedUrls
                If uriComparison.StartsWith(disallowedUrl) Then
                    allowIndex = False
                    allowFollow = False
                End If
            Next

            'Prevents the archival of compressed file documents
            If (uriComparison.EndsWith(".zip")) Then
                ' Any URL ending in ".zip" is neither indexed nor followed.
                allowIndex = False
                allowFollow = False

            End If

            Return allowIndex
        End Function

        ''' <summary>
        ''' Lets the robots.txt prefixes and the .zip rule override the page's robots meta values,
        ''' then stores the final pair in IsRobots and ContinueRecursion. Because the flags are
        ''' ByRef, Index's isIndexed and followLink also change.
        ''' </summary>
        Private Sub SetIndexAndFollowLink(ByVal row As DataRow, ByRef isIndexed As Boolean, ByRef followLink As Boolean)

            'run full length validation 

            ValidateUrl((CType(row(DataColumnNames.FullUrl), String)).ToLower, isIndexed, followLink)

            ' Then whatever else we get, go with final indexed and followLinks values
            row(DataColumnNames.IsRobots) = isIndexed
            ' The row stores the followLink value as it stands after validation; Index passes the
            ' same value to ParseHrefs.
            row(DataColumnNames.ContinueRecursion) = followLink

        End Sub

    End Class

End Namespace
