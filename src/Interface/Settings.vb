' A search page control that moves through the ASP.NET page lifecycle. On load it either checks
' the hosting environment and starts an index crawl, or runs the visitor's query and binds the
' results into a DataGrid, DataList or Repeater found by ID. OnInit, OnLoad and OnPreRender each
' return early unless a results control ID is set or the call came through
' GetSearchResultsDataView, which calls all three in order and returns the view that ProcessQuery
' stored. AddRenderMarker reports each problem by inserting a message literal before a target
' control, and instance Boolean flags record it. Later steps read those flags to decide whether to
' start the crawler or run a query. The license level is read on init and again before each
' feature use, and the Express level turns off stemming and ranking.
Imports System.Reflection
Imports System.Web.UI
Imports System.Text
Imports System.Web.UI.WebControls
Imports System.Web
Imports System.Net
Imports BrivoRa.NET.Data
Imports System.Threading
Imports System.Web.UI.HtmlControls
Imports BrivoRa.NET.Misc
Imports BrivoRa.NET.Debugging
Imports BrivoRa.NET.[Interface].Resources
Imports System.ComponentModel
Imports System.IO


Namespace [Interface]
''' <summary>
''' Page-level search control whose lifecycle overrides are guarded by one-shot flags, so the
''' framework's calls and the direct calls made by GetSearchResultsDataView never run the same phase
''' twice on one instance.
''' </summary>
<Description("BrivoRa.NET Settings Control")> _
    Public Class Settings
    Inherits BaseConfigurationSettings


#Region "Private Declarations"
    ''' <summary>
    ''' Set by the first OnLoad; _preRenderProcessed does the same for OnPreRender.
    ''' </summary>
    Private _loadProcessed As Boolean = False
    Private _preRenderProcessed As Boolean = False

    ''' <summary>
    ''' Set by every environment check that adds a marker. When it is still False after the crawl
    ''' checks, OnLoad shows the indexing-progress message instead of an error.
    ''' </summary>
    Private _systemControlsGeneratedError As Boolean = False
    ''' <summary>
    ''' Starts True and is cleared when URL creation, the probe, the page fetch or a self-request
    ''' check fails. It gates the page fetch, and outside Debug it also gates the crawl start.
    ''' </summary>
    Private _requestSuccessful As Boolean = True
    ''' <summary>
    ''' When False, ProcessQuery returns at once. It is cleared for an SQL repository without an
    ''' enterprise license and under restricted trust.
    ''' </summary>
    Private _gotHereCorrectly As Boolean = True
    ''' <summary>
    ''' Once True, AddRenderMarker ignores every later message while earlier markers stay. Only
    ''' CheckPostBackSettingsEnabled sets it.
    ''' </summary>
    Private _hideRenderMarkers As Boolean = False

    ''' <summary>
    ''' Backing cache for fieldsControl, filled on first access by looking up ResultsControl.
    ''' </summary>
    Private _fieldsControl As Control

#End Region

#Region "Properties"

    ''' <summary>
    ''' The getter reruns the license check first, which may force stemming off in the current
    ''' configuration at the Express level, and then returns the base value.
    ''' </summary>
    <Description("Configures the search and indexing uses stemming to produce more accurate results."), Category("Search algorithm"), Browsable(True)> _
    Public Overloads Property EnableStemming() As Boolean
        Get
            CheckForValidLicenseForFeature()
            Return MyBase.EnableStemming
        End Get
        Set(ByVal value As Boolean)
            MyBase.EnableStemming = value
        End Set
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Searches the index for a set term and returns a <see cref="System.Data.DataView"/> result.
    ''' </summary>
    ''' <returns>Search results as a data view</returns>
    Public Function GetSearchResultsDataView() As System.Data.DataView

        ' Clearing the ID leaves the lifecycle guards to rely on the API flag. ProcessQuery runs
        ' only on the non-crawl path and sets the stored view only for a non-empty query. If the
        ' page already ran its own load and pre-render, the one-shot guards make both calls return
        ' at once, so the returned view is whatever an earlier pass stored, possibly Nothing.
        ResultsControl = ""
        _requestViaGetSearchResultsDataView = True
        Me.OnInit(Nothing)
        Me.OnLoad(Nothing)
        Me.OnPreRender(Nothing)

        Return _getSearchResultsDataViewData
    End Function

    Protected Overrides Sub OnInit(ByVal e As System.EventArgs)
        ' Without a results control ID and outside an API call, none of the setup below runs,
        ' including the base OnInit.
        If ResultsControl.Length = 0 AndAlso Not _requestViaGetSearchResultsDataView Then Return
        AfterInit()
        ' A request carrying the resource ID parameter is handed to AssemblyResourceHandler before
        ' any other setup.
        CheckIfResourceRequest()
        RegisterEvents()
        ' Fills licenceLevel, or marks the license as failed so that DoLoadNonInitControls later
        ' skips the query.
        GetLicenseLevel()
        MyBase.OnInit(e)
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)

        If _loadProcessed = True Then Return
        _loadProcessed = True

        ' Any non-empty value of the indexing parameter skips all load work, MyBase.OnLoad
        ' included.
        Dim val As String = HttpContext.Current.Request.QueryString(Constants.IndexingUrlParameterName)
        If String.IsNullOrEmpty(val) = False Then Return


        If ResultsControl.Length = 0 AndAlso Not _requestViaGetSearchResultsDataView Then Return

        ' The results control is found by ID, and both kinds of information control are found by
        ' type across the whole page.
        Dim ResultsControlCtrl As Control = New Misc().RecursiveFindControl(ResultsControl, Me.Page)
        Dim registeredCtrls As Control() = New Misc().RecursiveFindControls(GetType(InformationWhenSearchNotRan), Me.Page)
        Dim registeredRanCtrls As Control() = New Misc().RecursiveFindControls(GetType(InformationWhenSearchRan), Me.Page)

        ' Both checks run before the init path, so a restricted-trust result hides every marker
        ' added after it.
        CheckViewState(ResultsControlCtrl)
        CheckPostBackSettingsEnabled(ResultsControlCtrl)

        'Only run the initial non-API setup once per page
        Dim ctrls As Control() = New Misc().RecursiveFindControls(GetType(Settings), Me.Page)
        Dim runInit As Boolean = True 'Check tha we are not running multiple instances of this control
        ' With several Settings controls on the page, only the one found first takes the init and
        ' crawl path. The others go straight to DoLoadNonInitControls.
        If ctrls.Length > 1 Then If ctrls(0) IsNot Me Then runInit = False

        'check if the user has a liace level to disable database checks
        Dim disableDbCalls As Boolean = (Configuration.Current.License_LicenseLevel = Licensing.LicenseLevel.EnterpriseServer OrElse Configuration.Current.License_LicenseLevel = Licensing.LicenseLevel.EnterpriseUrl)

        ' An SQL repository without either enterprise license level clears all three flags, so
        ' ProcessQuery will return at once. The reflective write sets a non-public field, named by
        ' the constant, on the collection holding the results control to Nothing, and any
        ' exception there is swallowed.
        If disableDbCalls = False AndAlso Configuration.Current.DataRepository = DataRepositoryProvider.Sql Then
            Try
                Dim ObjectType As Type = Me.fieldsControl.Parent.Controls.GetType
                ObjectType.InvokeMember(Constants.ControlCollectionFieldName, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.SetField, Nothing, Me.fieldsControl.Parent.Controls, New Object() {Nothing})
            Catch
            End Try
            Me._systemControlsGeneratedError = True
            Me._requestSuccessful = False
            Me._gotHereCorrectly = False
            Me.AddRenderMarker(Me.fieldsControl, Constants.InfoBox_DoesntContainServerName)
        End If


        If runInit = True Then

            Dim domainPath As String = GetDomainPath()

            GetWorkingDirectory()

            Dim HostFile As String = GetHostFilePath()

            ' This is the setup and crawl path, taken in Debug, when no index exists, or while the
            ' initial index is being built. Each condition builds a fresh Repository to read
            ' IndexStatus. Otherwise the normal query path runs below.
            If Configuration.Current.Debug OrElse New BrivoRa.NET.Data.Repository().IndexStatus = BrivoRa.NET.Data.IndexStatus.IndexDoesntExist OrElse New BrivoRa.NET.Data.Repository().IndexStatus = BrivoRa.NET.Data.IndexStatus.InitialIndexInProgress Then

                If ResultsControlCtrl IsNot Nothing AndAlso Not ResultsControlCtrl.EnableViewState Then
                    Me.AddRenderMarker(ResultsControlCtrl, Constants.InfoBox_ViewStateDisabled)
                End If

                Try
                    Dim ObjectType As Type = ResultsControlCtrl.Parent.Controls.GetType
                    ObjectType.InvokeMember(Constants.ControlCollectionFieldName, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.SetField, Nothing, ResultsControlCtrl.Parent.Controls, New Object() {Nothing})
                Catch
                End Try

                ' Write probe: the data folder is created if missing, then the hosts file is
                ' created and deleted. A failure adds a marker with the exception text but leaves
                ' _requestSuccessful set, so the page fetch still runs.
                If Configuration.Current.IndexAutomatically Then
                    Try
                        If Not Directory.Exists(domainPath & Me.FolderPath) Then
                            Directory.CreateDirectory(domainPath & Me.FolderPath)
                        End If
                        File.Create(HostFile).Close()
                        File.Delete(HostFile)
                    Catch ex As Exception
                        Me._systemControlsGeneratedError = True
                        Me.AddRenderMarker(ResultsControlCtrl, Constants.InfoBox_FolderNotWritable & domainPath & Constants.InfoBox_FolderNotWritable2 & ex.Message)
                    End Try
                End If

                ' Every request below targets the first configured server domain, with its port
                ' made explicit.
                Dim uriString As String = BrivoRa.NET.Indexer.IndexingTools.BuildAbsoluteUriWithPort(Configuration.Current.ServerDomainsToIndex(0))

                Dim thisUrlRequest As HttpWebRequest
                ' This trial creation only catches an invalid URI. On failure it reports on the
                ' page itself and clears _requestSuccessful, which skips the whole fetch block.
                If Configuration.Current.IndexAutomatically Then
                    Try
                        thisUrlRequest = DirectCast(WebRequest.Create(uriString), HttpWebRequest)
                    Catch ex As Exception
                        Me._systemControlsGeneratedError = True
                        Me._requestSuccessful = False
                        Me.AddRenderMarker(Me.Page, Constants.InfoBox_CreateURIException & ex.Message)
                    End Try
                End If

                If Me._requestSuccessful AndAlso Configuration.Current.IndexAutomatically Then

                    ' Creating an HttpWebRequest object.
                    thisUrlRequest = DirectCast(WebRequest.Create(uriString), HttpWebRequest)
                    ' Both requests use HTTP 1.0 without keep-alive, so each one opens and closes
                    ' its own connection.
                    thisUrlRequest.ProtocolVersion = HttpVersion.Version10
                    ' Disabling the Keep-Alive property.
                    thisUrlRequest.KeepAlive = False
                    ' Assigning the useragent.
                    thisUrlRequest.UserAgent = Constants.UserAgentForSearchIndexerInBrivoRaNET

                    Dim getResp As WebResponse = Nothing
                    ' headReq is a short connectivity probe sent with the evaluation user agent.
                    ' thisUrlRequest is the full page fetch sent with the indexer user agent.
                    Dim headReq As HttpWebRequest = DirectCast(WebRequest.Create(uriString), HttpWebRequest)
                    headReq.UserAgent = Constants.UserAgentForIndexerEvaluation
                    headReq.ProtocolVersion = HttpVersion.Version10
                    headReq.KeepAlive = False

                    Dim headResp As WebResponse = Nothing
                    Dim currentUser As String = Request.ServerVariables(Constants.ServerVarAuthUser)

                    ' Both requests get the same credentials, in this order of precedence: user,
                    ' password and domain; then user and password; then, with authentication
                    ' enabled, the signed-in user's name in a custom header; otherwise the
                    ' process's default credentials.
                    If Configuration.Current.AuthenticationDomain.Length > 0 Then
                        headReq.Credentials = New NetworkCredential(Configuration.Current.AuthenticationUser, Configuration.Current.AuthenticationPass, Configuration.Current.AuthenticationDomain)
                        thisUrlRequest.Credentials = New NetworkCredential(Configuration.Current.AuthenticationUser, Configuration.Current.AuthenticationPass, Configuration.Current.AuthenticationDomain)
                    ElseIf Configuration.Current.AuthenticationUser.Length > 0 Then
                        headReq.Credentials = New NetworkCredential(Configuration.Current.AuthenticationUser, Configuration.Current.AuthenticationPass)
                        thisUrlRequest.Credentials = New NetworkCredential(Configuration.Current.AuthenticationUser, Configuration.Current.AuthenticationPass)
                    ElseIf Configuration.Current.EnableAuthentication AndAlso Not String.IsNullOrEmpty(currentUser) Then
                        headReq.Headers.Add(Constants.CustomSearchIndexerUserHeader, currentUser)
                        thisUrlRequest.Headers.Add(Constants.CustomSearchIndexerUserHeader, currentUser)
                    Else
                        Try
                            headReq.Credentials = CredentialCache.DefaultCredentials
                            thisUrlRequest.Credentials = CredentialCache.DefaultCredentials
                        Catch
                        End Try

                    End If


                    Try

                        Try
                            ' The probe's method comes from a constant and it has a ten-second
                            ' timeout. Its response is never read, only opened and closed.
                            headReq.Method = Constants.CheckForUrlConnectivityMethod
                            headReq.Timeout = 10000
                            headResp = headReq.GetResponse()
                        Catch ex As Exception
                            ' Only failures whose message contains InvalidUriExceptionText count as
                            ' errors. Any other probe failure is ignored and the full GET below
                            ' still runs.
                            If ex.Message.IndexOf(Constants.InvalidUriExceptionText) > -1 Then
                                Me._systemControlsGeneratedError = True
                                Me.AddRenderMarker(ResultsControlCtrl, Constants.InfoBox_CreateURIWebException1 & uriString & Constants.InfoBox_CreateURIWebException2)
                                Me._requestSuccessful = False
                            End If
                            Try
                                headResp.Close()
                            Catch
                            End Try
                        End Try
                    Finally
                        Try
                            Try
                                headReq.Abort()
                            Catch
                            End Try
                            headResp.Close()
                        Catch
                        End Try
                    End Try


                    Try
                        ' When this page is itself being requested by the probe, marking the
                        ' request unsuccessful stops the probe's own request from starting a crawl
                        ' outside Debug.
                        If Request.UserAgent = Constants.UserAgentForIndexerEvaluation Then

                            Me._requestSuccessful = False
                        End If
                    Catch
                    End Try

                    Try

                        Try

                            ' The full page body is read in 512-byte chunks, and each chunk is
                            ' decoded with the configured encoding before being appended.
                            getResp = thisUrlRequest.GetResponse()

                            ' Get the stream containing content returned by the server.
                            ' Read the content. The content variable is a HTML string, we will not see it rendered, only the HTML source code
                            Dim content As New StringBuilder()
                            Dim receiveStream As Stream = getResp.GetResponseStream()
                            Dim buffer As Byte() = New Byte(511) {}
                            Dim size As Integer = receiveStream.Read(buffer, 0, 512)
                            While size > 0
                                Dim encode As Encoding = Encoding.GetEncoding(Constants.DefaultEncodingType)
                                content.Append(encode.GetString(buffer, 0, size))
                                size = receiveStream.Read(buffer, 0, 512)
                            End While

                            Dim readString As String = content.ToString
                            ' CHECKING TO ENSURE THAT THE DEFAULT PAGE IS IN SYNC WITH THE WEB.CONFIG FILE
                            If (readString.ToLower.IndexOf(Constants.FolderForCssFilesLowerCase) = -1 AndAlso readString.ToLower.IndexOf(Constants.UppercaseWord_Folder & Constants.FolderForCssFilesLowerCase) = -1) AndAlso readString.ToLower.IndexOf(Constants.InvalidPropertyIndicator) = -1 Then
                                Me._systemControlsGeneratedError = True
                                Me.AddRenderMarker(ResultsControlCtrl, Constants.InfoBox_InvalidPropertyName & uriString & Constants.InfoBox_AppendTo_web_config)
                                Me._requestSuccessful = False
                            End If
                        Catch wex As WebException
                            ' Both branches set the same flags and differ only in the message text
                            ' added after the URI.
                            If wex.Message.IndexOf(Constants.UnableToConnectExceptionText) > -1 Then
                                Me._systemControlsGeneratedError = True
                                Me.AddRenderMarker(ResultsControlCtrl, Constants.InfoBox_ErrorCalling & uriString & Constants.InfoBox_ErrorCalling2 & wex.Message)
                                Me._requestSuccessful = False
                            Else
                                Me._systemControlsGeneratedError = True
                                Me.AddRenderMarker(ResultsControlCtrl, Constants.InfoBox_ErrorCalling & uriString & Constants.InfoBox_ReffingLocalSupportSite & wex.Message)
                                Me._requestSuccessful = False
                            End If
                        End Try
                    Finally
                        Try

                            ' getResp is still Nothing when GetResponse threw, and the error from
                            ' closing it is swallowed.
                            getResp.Close()
                        Catch
                        End Try
                    End Try
                    ' The progress message appears only when no check reported an error. The
                    ' lite-edition wording is used when the licensee matches the constant, and the
                    ' repository's progress count is appended.
                    If Me._systemControlsGeneratedError = False Then
                        Dim msg As String = SiteIsCurrentlyBeingIndexedMessage
                        If Configuration.Current.License_LicenseFor = Constants.BrowserHijackerVariable3 Then msg = SiteIsCurrentlyBeingIndexedMessageForLiteEdition
                        msg &= New BrivoRa.NET.Data.Repository().IndexProgressCount


                        Me.AddRenderMarker(ResultsControlCtrl, msg)


                    End If


                    ' The results control and both kinds of information control are hidden during
                    ' setup. The markers stay visible because they were inserted as separate
                    ' siblings ahead of those controls.
                    If Not ResultsControlCtrl Is Nothing Then ResultsControlCtrl.Visible = False
                    If registeredCtrls.Length > 0 Then
                        For i As Integer = 0 To registeredCtrls.Length - 1
                            registeredCtrls(i).Visible = False
                        Next
                    End If

                    If registeredRanCtrls.Length > 0 Then
                        For i As Integer = 0 To registeredRanCtrls.Length - 1
                            registeredRanCtrls(i).Visible = False

                        Next
                    End If

                End If

                ' The crawl starts only when no index exists (in Debug, when no crawl is in
                ' progress), so a page hit during a crawl, the crawler's own request among them,
                ' shows progress but never starts a second crawl. Without Debug, a setup error
                ' leaves _requestSuccessful False and blocks the start.
                Dim status As BrivoRa.NET.Data.IndexStatus = New BrivoRa.NET.Data.Repository().IndexStatus
                If Request.UserAgent <> Constants.UserAgentForSearchIndexerInBrivoRaNET AndAlso Configuration.Current.IndexAutomatically AndAlso If(Configuration.Current.Debug, status <> BrivoRa.NET.Data.IndexStatus.InitialIndexInProgress AndAlso status <> BrivoRa.NET.Data.IndexStatus.ReindexInProgress, status = BrivoRa.NET.Data.IndexStatus.IndexDoesntExist) AndAlso (Me._requestSuccessful OrElse Configuration.Current.Debug) Then
                    If Configuration.Current.Debug Then
                        ' In Debug the indexer runs synchronously on this request with its
                        ' context. Otherwise it runs on a background thread that is given the
                        ' current HttpContext.
                        BrivoRa.NET.Indexer.Engine.RunWithRequestConfiguration(Me.Context)
                    Else
                        BrivoRa.NET.Debugging.Debugger.Write(Constants.Debug_IndexerThreadStarting)
                        Dim indexerThread As Thread = BrivoRa.NET.Indexer.SearchIndexerThread.CreateThread(New BrivoRa.NET.Indexer.SearchIndexerThread.Start(AddressOf BrivoRa.NET.Indexer.Engine.RunWithRequestConfiguration), HttpContext.Current)
                        indexerThread.Start()
                        BrivoRa.NET.Debugging.Debugger.Write(Constants.Debug_IndexerThreadStarted)
                        Thread.Sleep(2000)
                    End If
                End If

            Else

                ' With a finished index, stale file-based data is dropped when the stored license
                ' code no longer matches, and the query runs after that.
                ClearDataIfConfigOutDated()

                DoLoadNonInitControls(ResultsControlCtrl, registeredCtrls, registeredRanCtrls)

            End If

        Else

            ' Non-primary Settings instances never validate or crawl. They only query and update
            ' the information controls.
            DoLoadNonInitControls(ResultsControlCtrl, registeredCtrls, registeredRanCtrls)


        End If

        ' The base OnLoad runs on every path that gets past the early returns.
        MyBase.OnLoad(e)

    End Sub

    Protected Overrides Sub OnPreRender(ByVal e As System.EventArgs)

        If _preRenderProcessed = True Then Return
        _preRenderProcessed = True

        Dim val As String = HttpContext.Current.Request.QueryString(Constants.IndexingUrlParameterName)
        ' These are the same skip rules as OnLoad, so an indexing request or an unconfigured
        ' control gets no branding, license header or base pre-render.
        If String.IsNullOrEmpty(val) = False Then Return

        If ResultsControl.Length = 0 AndAlso Not _requestViaGetSearchResultsDataView Then Return

        ' The control is forced visible before the branding literal is appended to its own
        ' Controls.
        MyBase.Visible = True
        AddBrandingLiteral()
        AddLicenseHeader()
        MyBase.OnPreRender(e)
    End Sub

    ''' <summary>
    ''' After a license failure, both kinds of information control are hidden and the method returns
    ''' before the schedule run or the query. The results control is left as it is.
    ''' </summary>
    Private Sub DoLoadNonInitControls(ByVal ResultsControlCtrl As System.Web.UI.Control, ByVal registeredCtrls() As System.Web.UI.Control, ByVal registeredRanCtrls() As System.Web.UI.Control)

        If Me._licenseFailed Then
            If registeredCtrls.Length > 0 Then
                For i As Integer = 0 To registeredCtrls.Length - 1
                    registeredCtrls(i).Visible = False
                Next
            End If

            If registeredRanCtrls.Length > 0 Then
                For i As Integer = 0 To registeredRanCtrls.Length - 1
                    registeredRanCtrls(i).Visible = False
                Next
            End If
            Return
        End If

        Dim scheduleController As New Indexer.ScheduleController()
        ' Runs the indexing schedule check on each normal page load, before querying.
        scheduleController.Run(False)

        ' The query runs when a results control exists or for an API call. The information
        ' controls are processed afterwards, in the order they were found on the page.
        If (Not ResultsControlCtrl Is Nothing) OrElse _requestViaGetSearchResultsDataView Then ProcessQuery()
        If registeredCtrls.Length > 0 Then
            For i As Integer = 0 To registeredCtrls.Length - 1
                ' The cast holds because these controls were collected by this exact type.
                CType(registeredCtrls(i), InformationWhenSearchNotRan).Process()
            Next
        End If
        If registeredRanCtrls.Length > 0 Then
            For i As Integer = 0 To registeredRanCtrls.Length - 1
                CType(registeredRanCtrls(i), InformationWhenSearchRan).Process()
            Next
        End If
    End Sub

    ''' <summary>
    ''' Fills the area dropdown from column 1 of each area row, on the first GET only. Values
    ''' already present, from markup or from an earlier row, are skipped. For example, rows Docs,
    ''' Docs and News add two items. ListItem uses the text as the value, so FindByValue matches on
    ''' that text.
    ''' </summary>
    Friend Sub ProcessAreaHookup()

        Dim areaSelect As HtmlSelect = CType(New Misc().RecursiveFindControl(SearchAreaControl, Me.Page), HtmlSelect)

        If areaSelect IsNot Nothing Then

            If Not Page.IsPostBack Then
                Dim areas As System.Data.DataView = New BrivoRa.NET.Querier.Engine().GetAreas()


                If Not areas Is Nothing Then

                    For i As Integer = 0 To areas.Count - 1
                        If Not areaSelect.Items.FindByValue(areas.Item(i).Item(1).ToString()) Is Nothing Then Continue For
                        Dim li As New System.Web.UI.WebControls.ListItem(areas.Item(i).Item(1).ToString())

                        areaSelect.Items.Add(li)

                    Next i

                End If

            End If

            ' DataBind runs on postbacks as well, even though items are added only on the first
            ' request.
            areaSelect.DataBind()
        End If
    End Sub

    Friend Sub ProcessQuery()
        ' Returns for an SQL repository without an enterprise license and under restricted trust.
        If Me._gotHereCorrectly = False Then Return
        ' Rechecking the license applies the Express limits to the configuration before the search
        ' runs.
        CheckForValidLicenseForFeature()

        Dim boundControl As Control = New Misc().RecursiveFindControl(ResultsControl, Me.Page)
        Dim termInput As HtmlInputText = CType(New Misc().RecursiveFindControl(SearchTermControl, Me.Page), HtmlInputText)

        Dim typeSelect As HtmlSelect = CType(New Misc().RecursiveFindControl(SearchTypeControl, Me.Page), HtmlSelect)
        Dim areaSelect As HtmlSelect = CType(New Misc().RecursiveFindControl(SearchAreaControl, Me.Page), HtmlSelect)
        ' With no type dropdown, the search type stays at the any value unless the term is quoted.
        Dim InputType As String = Constants.ParameterValueAny
        If typeSelect IsNot Nothing Then
            typeSelect.DataBind()
            InputType = typeSelect.Value
        End If

        Dim areaToSearch As String = ""

        ' The areas must be loaded before the dropdown's value is read below.
        ProcessAreaHookup()


        If areaSelect IsNot Nothing Then

            areaToSearch = areaSelect.Value

        Else
            Dim areaHidden As HtmlInputHidden = DirectCast(New Misc().RecursiveFindControl(SearchAreaControl, Me.Page), HtmlInputHidden)
            If areaHidden IsNot Nothing Then
                areaToSearch = areaHidden.Value
            End If
        End If


        Dim qsParams As String
        ' A postback whose term, type or area differs from the query string is redirected to a GET
        ' URL. The type counts only when the query string already has a type parameter. For
        ' example, with the query string holding dog and cat posted, the page redirects so the new
        ' search becomes bookmarkable.
        If Me.Page.IsPostBack Then
            If termInput.Value <> (Request.QueryString(Constants.SearchQueryParameterName) & "") OrElse ((Request.QueryString(Constants.SearchQueryTypeParameterName) & "").Length > 0 AndAlso typeSelect IsNot Nothing AndAlso typeSelect.Value <> (Request.QueryString(Constants.SearchQueryTypeParameterName) & "") OrElse (Not areaSelect Is Nothing AndAlso areaSelect.Value <> (Request.QueryString(Constants.SearchQueryAreaParameterName) & ""))) Then


                qsParams = ""
                ' Every other query parameter is carried over, URL-encoded, after its key is
                ' lowercased and compared with the three search parameter names.
                For Each item As String In Request.QueryString
                    If item.ToLower <> Constants.SearchQueryTypeParameterName AndAlso item.ToLower <> Constants.SearchQueryParameterName AndAlso item.ToLower <> Constants.SearchQueryAreaParameterName Then
                        If qsParams.Length <> 0 Then qsParams &= Constants.QueryStringSeperatorChar
                        qsParams &= Page.Server.UrlEncode(item) & Constants.QueryStringValueSeperatorChar & Page.Server.UrlEncode(Page.Request.QueryString(item))
                    End If
                Next


                ' Response.Redirect with a URL alone ends the response, so nothing after this line
                ' runs for the changed search. The area parameter is appended only when an area is
                ' selected.
                Response.Redirect(System.Web.HttpContext.Current.Request.ServerVariables(Constants.ScriptName) & (If(qsParams.Length > 0, Constants.StartQueryString & qsParams & Constants.QueryStringParametersSuffix, Constants.StartQueryString)) & Constants.QueryStringSeperatorChar & Constants.SearchTypeParameterName & Constants.QueryStringValueSeperatorChar & Server.UrlEncode(InputType) & Constants.QueryStringSeperatorChar & Constants.SearchQueryParameterName & Constants.QueryStringValueSeperatorChar & Server.UrlEncode(termInput.Value) & (If((areaToSearch.Length > 0), (Constants.QueryStringSeperatorChar & Constants.SearchQueryAreaParameterName & Constants.QueryStringValueSeperatorChar & Server.UrlEncode(areaToSearch)), "")))

            End If
        End If

        ' On a GET, an empty search box is filled from the term in the query string, so results
        ' and the box agree.
        If termInput.Value.Length = 0 Then
            If Not (Request.QueryString(Constants.SearchQueryParameterName) & "").Length = 0 Then
                termInput.Value = Request.QueryString(Constants.SearchQueryParameterName)
            End If
        End If

        If Not (Me.Page.Request.QueryString(Constants.SearchTypeParameterName) & "").Length = 0 AndAlso typeSelect IsNot Nothing Then
            typeSelect.Value = Me.Page.Request.QueryString(Constants.SearchTypeParameterName)
        End If

        ' The type is read again here because the query string may have just changed the dropdown.
        If typeSelect IsNot Nothing Then InputType = typeSelect.Value

        If Not (Me.Page.Request.QueryString(Constants.SearchQueryAreaParameterName) & "").Length = 0 AndAlso Not areaSelect Is Nothing Then
            areaSelect.Value = Me.Page.Request.QueryString(Constants.SearchQueryAreaParameterName)
        End If

        If areaSelect IsNot Nothing Then
            areaToSearch = areaSelect.Value
        End If

        Dim sQuery As String = BrivoRa.NET.Misc.Tools.CleanSearchTerm(termInput.Value)

        ' A term wrapped in double quotes becomes an exact-phrase search with every quote removed.
        ' For example, the quoted term red car searches red car as a phrase, and a lone quote
        ' character ends up empty, so no search runs.
        If sQuery.StartsWith(Constants.DoubleQuote) AndAlso sQuery.EndsWith(Constants.DoubleQuote) Then
            sQuery = sQuery.Replace(Constants.DoubleQuote, "")
            InputType = Constants.ExactPhraseParameterValue
        End If
        ' An empty term runs no search and leaves the stored data view unchanged. A DataGrid only
        ' has its pager hidden.
        If sQuery.Length > 0 Then

            Dim searchResults As System.Data.DataView

            ' The results are stored for GetSearchResultsDataView before any binding.
            searchResults = New BrivoRa.NET.Querier.Engine().GetResults(sQuery, InputType, areaToSearch, ResultsFilter)
            _getSearchResultsDataViewData = searchResults


            If TypeOf (boundControl) Is DataGrid Then
                CType(boundControl, DataGrid).DataSource = searchResults
                ' If binding fails, for instance because the current page index is past the last
                ' page of the new results, the grid is rebound at page 0.
                Try
                    boundControl.DataBind()
                Catch
                    CType(boundControl, DataGrid).CurrentPageIndex = 0
                    boundControl.DataBind()
                End Try

            ElseIf TypeOf (boundControl) Is DataList Then
                CType(boundControl, DataList).DataSource = searchResults
                boundControl.DataBind()

            ElseIf TypeOf (boundControl) Is Repeater Then
                CType(boundControl, Repeater).DataSource = searchResults
                boundControl.DataBind()
            End If

            ' The pager is hidden when everything fits on one page. For example, with PageSize 10
            ' and 7 results, 7 ≤ 7 ≤ 10 hides it, while 25 results keep it.
            If TypeOf (boundControl) Is DataGrid AndAlso CType(boundControl, DataGrid).Items.Count <= searchResults.Count AndAlso searchResults.Count <= CType(boundControl, DataGrid).PageSize Then
                CType(boundControl, DataGrid).PagerStyle.Visible = False
            End If


        Else
            If TypeOf (boundControl) Is DataGrid Then CType(boundControl, DataGrid).PagerStyle.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' The branding literal is added only for a visible control and not under Minimal, Low or None
    ''' trust. Its parts depend on parity: a five-character machine name gives the odd machine text.
    ''' The Express level adds a suffix.
    ''' </summary>
    Private Sub AddBrandingLiteral()
        If _isVisible Then
            If BrivoRa.NET.Misc.Tools.GetCurrentTrustLevel() = System.Web.AspNetHostingPermissionLevel.Minimal OrElse _
               BrivoRa.NET.Misc.Tools.GetCurrentTrustLevel() = System.Web.AspNetHostingPermissionLevel.Low OrElse _
               BrivoRa.NET.Misc.Tools.GetCurrentTrustLevel() = System.Web.AspNetHostingPermissionLevel.None Then
                Return
            End If

            Dim machineNameLength As Integer = HttpContext.Current.Server.MachineName.Length
            Dim machineText As String = If(machineNameLength Mod 2 = 1, Constants.BrandingMachineOdd, Constants.BrandingMachineEven)
            Dim scriptText As String = If(Configuration.Current.ServerScriptName.Length Mod 2 = 1, Constants.BrandingScriptOdd, Constants.BrandingScriptEven)
            Dim expressText As String = If(Configuration.Current.License_LicenseLevel = Licensing.LicenseLevel.Express, Constants.BrandingExpressSuffix, "")

            Me.Controls.Add(New LiteralControl(Constants.BrandingStart & scriptText & Constants.BrandingMiddle & machineText & Constants.BrandingEnd & expressText))
        End If
    End Sub

    ''' <summary>
    ''' Adds a response header with the assembly version, license level, licensee and license
    ''' number, except for the excluded user agent. Any exception from appending it is swallowed.
    ''' </summary>
    Private Sub AddLicenseHeader()
        If Not _licenseFailed Then
            Dim licenseFor As String = Configuration.Current.License_LicenseFor
            Dim headerValue As String = Constants.LicenseHeaderVersionLabel & GetReflectionVersion() & Constants.LicenseHeaderLevelLabel & Configuration.Current.License_LicenseLevel.ToString() & Constants.LicenseHeaderForLabel & licenseFor & Constants.LicenseHeaderNumberLabel & Configuration.Current.License_LicenseNumber
            Try
                If Request.UserAgent <> Constants.LicenseHeaderExcludedUserAgent Then
                    HttpContext.Current.Response.AppendHeader(Constants.LicenseHeaderName, headerValue)
                End If
            Catch
            End Try
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Runs from OnInit and from every CheckForValidLicenseForFeature call, so a failing license
    ''' engine adds its message again on each call. On failure it also clears the non-public
    ''' collection field next to the results control.
    ''' </summary>
    Private Sub GetLicenseLevel()
        Try
            licenceLevel = New Licensing.LicenseEngine().Initialise()
        Catch ex As Exception
            Try
                Dim ObjectType As Type = Me.fieldsControl.Parent.Controls.GetType
                ObjectType.InvokeMember(Constants.ControlCollectionFieldName, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.SetField, Nothing, Me.fieldsControl.Parent.Controls, New Object() {Nothing})
            Catch
            End Try
            Me.AddRenderMarker(Me.fieldsControl, ex.Message)
            Me._systemControlsGeneratedError = True
            Me._licenseFailed = True
        End Try


    End Sub

    ''' <summary>
    ''' Under Minimal, Low or None trust, it reports the restriction, clears all three flags, and
    ''' then suppresses every later marker, so this message is the last one shown.
    ''' </summary>
    Private Sub CheckPostBackSettingsEnabled(ByVal ctrl As System.Web.UI.Control)

        If BrivoRa.NET.Misc.Tools.GetCurrentTrustLevel() = System.Web.AspNetHostingPermissionLevel.Minimal OrElse _
           BrivoRa.NET.Misc.Tools.GetCurrentTrustLevel() = System.Web.AspNetHostingPermissionLevel.Low OrElse _
           BrivoRa.NET.Misc.Tools.GetCurrentTrustLevel() = System.Web.AspNetHostingPermissionLevel.None Then
            Try
                Dim ObjectType As Type = ctrl.Parent.Controls.GetType
                ObjectType.InvokeMember(Constants.ControlCollectionFieldName, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.SetField, Nothing, ctrl.Parent.Controls, New Object() {Nothing})
            Catch
            End Try
            Me.AddRenderMarker(ctrl, Constants.InfoBox_SiteRestriction)
            Me._systemControlsGeneratedError = True
            Me._requestSuccessful = False
            Me._gotHereCorrectly = False
            Me._hideRenderMarkers = True
        End If
    End Sub

#Region "Others"

    Private Sub AfterInit()
    End Sub

    ''' <summary>
    ''' Runs only on a runtime whose major version is 1. It clears the parent collection's field and
    ''' adds the view-state message without a try block.
    ''' </summary>
    Private Sub CheckViewState(ByVal ctrl As System.Web.UI.Control)


        'in .Net 1 servers we cant disable viewstate automatically on asychronous calls, so we need an error msg for them
        If System.Environment.Version.Major = 1 Then

            Dim ObjectType As Type = ctrl.Parent.Controls.GetType
            ObjectType.InvokeMember(Constants.ControlCollectionFieldName, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.SetField, Nothing, ctrl.Parent.Controls, New Object() {Nothing})
            Me.AddRenderMarker(ctrl, Constants.InfoBox_ViewState)
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Paging is wired only when the results control is a DataGrid. The lookup here also fills the
    ''' fieldsControl cache.
    ''' </summary>
    Private Sub RegisterEvents()
        If fieldsControl Is Nothing OrElse (Not TypeOf fieldsControl Is DataGrid) Then Return
        AddHandler CType(fieldsControl, DataGrid).PageIndexChanged, AddressOf Grid_PageIndexChanged
    End Sub

    ''' <summary>
    ''' The lookup runs at most once per instance, so a later change to ResultsControl does not
    ''' change which control this returns.
    ''' </summary>
    Private ReadOnly Property fieldsControl() As Control
        Get
            If Me._fieldsControl Is Nothing Then
                Me._fieldsControl = New Misc().RecursiveFindControl(ResultsControl, Me.Page)
            End If
            Return Me._fieldsControl
        End Get
    End Property

    ''' <summary>
    ''' Shared because it uses only the current request. Any non-empty resource ID hands the request
    ''' to the resource handler.
    ''' </summary>
    Private Shared Sub CheckIfResourceRequest()
        Dim val As String = (HttpContext.Current.Request.QueryString(Constants.ResourceIdQueryParameterName) & "")
        If val.Length = 0 Then Return
        Dim rh As New AssemblyResourceHandler()
        rh.Process()
    End Sub

    ''' <summary>
    ''' The literal is inserted at ctrl's index, so it renders just before ctrl. If ctrl or its
    ''' parent is missing, or the insert throws, the raw message is written to the response instead.
    ''' In Debug the message is also sent to the debugger.
    ''' </summary>
    Private Sub AddRenderMarker(ByVal ctrl As System.Web.UI.Control, ByVal message As String)
        If Me._hideRenderMarkers Then Exit Sub

        If Configuration.Current.Debug Then

            BrivoRa.NET.Debugging.Debugger.Write(message)
        End If
        Try
            ctrl.Parent.Controls.AddAt(ctrl.Parent.Controls.IndexOf(ctrl), New LiteralControl(Constants.InfoBox_Start & message & Constants.InfoBox_End))
        Catch
            Response.Write(message)
        End Try

    End Sub

    Private Function GetDomainPath() As String

        Dim physicalPath As String = System.Web.HttpContext.Current.Request.ServerVariables(Constants.ServerVarUrlPhysicalPath)
        ' Cuts the path at the scripts folder if present, then drops the last segment, e.g.
        ' /site/search/default.aspx gives /site/search. The path must contain the platform's separator.
        If physicalPath.ToLower.IndexOf(Constants.ScriptsFolderLowerCase) > -1 Then physicalPath = physicalPath.Substring(0, physicalPath.ToLower.IndexOf(Constants.ScriptsFolderLowerCase))
        Return physicalPath.Substring(0, physicalPath.LastIndexOf(IO.Path.DirectorySeparatorChar))
    End Function
    ''' <summary>
    ''' Paths are built as domain path, then FolderPath, then the per-domain directory, then the
    ''' suffix or file name, joined directly without adding separators.
    ''' </summary>
    Private Function GetWorkingDirectory() As String
        Return GetDomainPath() & Me.FolderPath() & GetDirectoryPath() & IO.Path.DirectorySeparatorChar

    End Function

    Private Function GetScheduleFilePath() As String
        Return GetDomainPath() & Me.FolderPath() & GetDirectoryPath() & Constants.ScheduleFileName
    End Function

    Private Function GetHostFilePath() As String
        Return GetDomainPath() & Me.FolderPath() & GetDirectoryPath() & Constants.HostsFileName
    End Function

    ''' <summary>
    ''' Returns an empty string unless domains are indexed independently. A server name containing
    ''' the SSL port text is cut at its first colon, so host:port becomes host.
    ''' </summary>
    Private Function GetDirectoryPath() As String
        Dim directoryName As String = ""
        If Configuration.Current.IndexDomainsIndependently Then
            Dim configuredServerName As String = Configuration.Current.ServerName
            If configuredServerName.IndexOf(Constants.SSLPortNumber) = -1 Then
                directoryName = configuredServerName
            Else
                directoryName = configuredServerName.Substring(0, configuredServerName.IndexOf(Constants.Colon))
            End If
        End If
        Return directoryName
    End Function

    ''' <summary>
    ''' Falls back to the not-available text if the assembly version cannot be read.
    ''' </summary>
    Friend Function GetReflectionVersion() As String

        Try
            Return Assembly.GetExecutingAssembly.GetName.Version.ToString
        Catch
            Return Constants.NotAvailable

        End Try


    End Function

    ''' <summary>
    ''' Applies only to non-SQL repositories. The stored data is deleted when the configuration is
    ''' missing, when its first row's value differs from the current license code or cannot be read,
    ''' or when the table or repository is unavailable. Any other exception propagates without
    ''' deleting.
    ''' </summary>
    Private Sub ClearDataIfConfigOutDated()
        If Configuration.Current.DataRepository = DataRepositoryProvider.Sql Then
            Return
        End If
        Dim deleteSearch As Boolean = False

        Dim repository As IRepository = New BrivoRa.NET.Data.Repository()
        Try
            Dim dt As System.Data.DataView = repository.ReadConfiguration()

            If dt Is Nothing Then
                deleteSearch = True
            Else
                Try
                    Dim licenseCodeInDB As String = dt(0)(Constants.Ctrl).ToString()
                    If licenseCodeInDB <> Configuration.Current.LicenseCode Then deleteSearch = True
                Catch
                    deleteSearch = True
                End Try
            End If
        Catch ex As ConfigurationTableNotAvailableException
            deleteSearch = True
        Catch ex As DataRepositoryNotAvailableException
            deleteSearch = True
        End Try
        If deleteSearch Then repository.Delete()
    End Sub

    ''' <summary>
    ''' Each call reruns the license lookup. The Express level turns off stemming and ranking in the
    ''' shared current configuration, not just for this control.
    ''' </summary>
    Private Sub CheckForValidLicenseForFeature()
        GetLicenseLevel()

        If licenceLevel = Licensing.LicenseLevel.Express Then
            Configuration.Current.EnableStemming = False
            Configuration.Current.GenerateRanking = False
        End If
    End Sub

    ''' <summary>
    ''' Looks the grid up again by ID, sets the new page index, and rebinds it against whatever
    ''' DataSource the grid holds at that point.
    ''' </summary>
    Protected Sub Grid_PageIndexChanged(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs)
        Dim grid As DataGrid = CType(New Misc().RecursiveFindControl(ResultsControl, Me.Page), DataGrid)
        grid.CurrentPageIndex = e.NewPageIndex
        grid.DataBind()
    End Sub

End Class
End Namespace
