' Holds every search and indexing setting in one serializable object. The constructor writes
' built-in defaults and then overwrites each field whose appSettings key is present, so a
' web.config value replaces the default. Most properties simply wrap a field.
' ServerPathTranslated, ServerScriptName, ServerName and HttpAuthRaw fill an empty field from the
' current request's server variables on first read and keep that value. ServerDomainToIndex builds
' a default crawl root from those request values, and ServerDomainsToIndex splits the
' comma-separated domain string into Uri objects. Clone makes a shallow copy, so copies share one
' LocalizationSettings instance.
Imports BrivoRa.NET.Indexer
Imports BrivoRa.NET.Licensing
Imports System.Web

''' <summary>
''' This class represents a container for all configuration values
''' </summary>
<Serializable()> _
Friend Class ConfigurationContainer
    Implements ICloneable

    ''' <summary>
    ''' MemberwiseClone copies each field as it stands. Strings are immutable, so that is enough for
    ''' them, but the clone refers to the same LocalizationSettings object. Any server value a lazy
    ''' getter has already cached is copied into the clone as well.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Return Me.MemberwiseClone()
    End Function

    ''' <summary>
    ''' Backing fields. The constructor gives some of them defaults, and ApplyAppSettings may
    ''' overwrite them. Fields given no default start as Nothing, False or 0.
    ''' </summary>
    Private _generateSmartSummary As Boolean
    Private _searchPageTitles As Boolean
    Private _searchPageText As Boolean
    Private _searchPageArea As Boolean
    Private _searchMetaKeywords As Boolean
    Private _searchMetaDescription As Boolean
    Private _serverDomainToIndex As String
    Private _folderPath As String
    Private _indexDomainsIndependently As Boolean
    Private _debug As Boolean
    ''' <summary>
    ''' _hoursBeforeReindex is read and written by both HoursBeforeReindex and IndexAfterHours, so
    ''' those two properties always hold the same number.
    ''' </summary>
    Private _hoursBeforeReindex As Integer
    Private _indexAutomatically As Boolean
    Private _dataRepository As DataRepositoryProvider
    Private _serverDomainToIndexSetting As String
    Private _sqlConnectionString As String
    Private _hoursBetweenAutomaticReindex As Integer
    Private _sqlTablePrefix As String
    Private _sqlSprocPrefix As String
    Private _serverPathTranslated As String
    Private _serverScriptName As String
    Private _serverName As String
    Private _enableAuthentication As Boolean
    Private _automaticallyFixUrls As Boolean
    Private _indexAnchorTagText As Boolean
    Private _enableHttpsIndexing As Boolean
    Private _enablePdfTitleParsingFromMetadata As Boolean
    Private _indexPDFs As Boolean
    Private _indexOfficeFiles As Boolean
    Private _indexTextFiles As Boolean
    Private _basePath As String
    Private _enableStemming As Boolean
    Private _enableLegacyIndexing As Boolean
    Private _authenticationUser As String
    Private _authenticationPass As String
    Private _authenticationDomain As String
    Private _highlightFoundTermSuffix As String
    Private _highlightFoundTermPrefix As String
    Private _ignoreRobotsTxt As Boolean
    Private _licenseCode As String
    Private _apiUrlToBeginIndexingAt As String
    Private _apiDataFolderLocation As String
    Private _apiRun As Boolean
    Private _exceptionEmailAddress As String
    Private _exceptionEmailSmtpServer As String
    ''' <summary>
    ''' Cache for HttpAuthRaw, filled from the request the first time that property is read while
    ''' the field is still empty.
    ''' </summary>
    Private _authenticationHttpAuth As String
    Private _generateRanking As Boolean


    ''' <summary>
    ''' Email address to send exception report to
    ''' </summary>
    Public Property ExceptionEmailAddress() As String
        Get
            Return _exceptionEmailAddress
        End Get
        Set(ByVal value As String)

            _exceptionEmailAddress = value

        End Set
    End Property

    ''' <summary>
    ''' SMTP server used to send exception reports
    ''' </summary>
    Public Property ExceptionEmailSmtpServer() As String
        Get
            Return _exceptionEmailSmtpServer
        End Get
        Set(ByVal value As String)

            _exceptionEmailSmtpServer = value

        End Set
    End Property


    ''' <summary>
    ''' The domain name we want to index. Allows multiple, comma-deliminated values.
    ''' </summary>
    Public Property ServerDomainToIndex() As String
        Get

            ' In VB, Nothing and "" both count as empty here. When no domain was configured, a
            ' default root is derived from the request and stored in the field, and later calls
            ' return that stored value.
            If String.IsNullOrEmpty(_serverDomainToIndex) Then
                Dim url As String

                ' The scheme comes from this instance's EnableHttpsIndexing flag.
                If EnableHttpsIndexing Then
                    url = Constants.HttpsPrefix
                Else
                    url = Constants.HttpPrefix
                End If

                ' The server name and script name are read from Configuration.Current, not from
                ' this instance. The script name is cut just before its last ForwardSlash and a
                ' ForwardSlash is appended, which leaves its folder. For a script of the form
                ' folder + ForwardSlash + page, the result is prefix + server name + folder +
                ' ForwardSlash. If the script name contains no ForwardSlash, LastIndexOf gives -1
                ' and Substring throws.
                url = url & Configuration.Current.ServerName & Configuration.Current.ServerScriptName.Substring(0, Configuration.Current.ServerScriptName.LastIndexOf(Constants.ForwardSlash)) & Constants.ForwardSlash
                ' The Uri is passed through IndexingTools.BuildAbsoluteUriWithPort and lowercased
                ' before it is cached, so every later read returns that lowercase root.
                _serverDomainToIndex = IndexingTools.BuildAbsoluteUriWithPort(New Uri(url)).ToLower
            End If

            Return _serverDomainToIndex

        End Get
        Set(ByVal value As String)
            ' Assigning Nothing or "" makes the next read derive the default root from the request
            ' again.
            _serverDomainToIndex = value
        End Set
    End Property

    ''' <summary>
    ''' The domains we want to index. Allows for multiple domains on 1 server.
    ''' </summary>
    Friend ReadOnly Property ServerDomainsToIndex() As Uri()
        Get
            ' Spaces are removed everywhere in the string, not only at the ends, and the result is
            ' split on commas. For example, "siteA, siteB" gives the two entries "siteA" and
            ' "siteB". The array is rebuilt on every read.
            Dim s() As String = ServerDomainToIndex.Replace(Constants.Space, "").Split(","c)

            Dim domains As ArrayList = New ArrayList(s.Length)

            For Each item As String In s

                ' The StartsWith check runs on a lowercased copy, so an upper-case scheme is still
                ' recognized. An entry without ProtocolDeliniator gets HttpPrefix, even when
                ' EnableHttpsIndexing is True. An entry that already has a scheme is passed to Uri
                ' unchanged.
                If Not item.ToLower.StartsWith(Constants.ProtocolDeliniator) Then
                    domains.Add(New Uri(Constants.HttpPrefix & item.Trim()))
                Else
                    domains.Add(New Uri(item.Trim))
                End If

            Next

            ' The Uris keep the order they had in the comma list, and duplicates are kept.
            Return domains.ToArray(GetType(Uri))

        End Get
    End Property

    ''' <summary>
    ''' The local path to store the search index files
    ''' </summary>
    Public Property FolderPath() As String
        Get
            Return _folderPath
        End Get
        Set(ByVal value As String)
            _folderPath = value
        End Set
    End Property


    ''' <summary>
    ''' If set to true, each domain will have its own unique search index
    ''' </summary>
    Public Property IndexDomainsIndependently() As Boolean
        Get
            Return _indexDomainsIndependently
        End Get
        Set(ByVal value As Boolean)
            _indexDomainsIndependently = value
        End Set
    End Property


    ''' <summary>
    ''' This indicates debug mode
    ''' </summary>
    Public Property Debug() As Boolean
        Get
            Return _debug
        End Get
        Set(ByVal value As Boolean)
            _debug = value
        End Set
    End Property


    ''' <summary>
    ''' The time delay between index operations. This is only evaluated if automatic indexing has been enabled,
    ''' and the index operation was triggered from a search request.
    ''' </summary>
    Public Property HoursBeforeReindex() As Integer
        Get
            Return _hoursBeforeReindex
        End Get
        Set(ByVal value As Integer)
            _hoursBeforeReindex = value
        End Set
    End Property


    ''' <summary>
    ''' This indicates that automatic indexing should occur.
    ''' </summary>
    Public Property IndexAutomatically() As Boolean
        Get
            Return _indexAutomatically
        End Get
        Set(ByVal value As Boolean)
            _indexAutomatically = value
        End Set
    End Property


    ''' <summary>
    ''' This represents how the data is persisted.
    ''' </summary>
    Public Property DataRepository() As DataRepositoryProvider
        Get
            Return _dataRepository
        End Get
        Set(ByVal value As DataRepositoryProvider)
            _dataRepository = value
        End Set
    End Property

    ''' <summary>
    ''' Sproc prefix for the Sql Repository
    ''' </summary>
    Public Property SqlSprocPrefix() As String
        Get
            Return _sqlSprocPrefix
        End Get
        Set(ByVal value As String)
            _sqlSprocPrefix = value
        End Set
    End Property

    ''' <summary>
    ''' Connection string that represents where the DB lives
    ''' </summary>
    Public Property SqlConnectionString() As String
        Get
            Return _sqlConnectionString
        End Get
        Set(ByVal value As String)
            _sqlConnectionString = value
        End Set
    End Property

    ''' <summary>
    ''' Table prefix that will be used when communicating with the database.
    ''' </summary>
    Public Property SqlTablePrefix() As String
        Get
            Return _sqlTablePrefix
        End Get
        Set(ByVal value As String)
            _sqlTablePrefix = value
        End Set
    End Property

    ''' <summary>
    ''' This is the physical location the web server has this site stored at
    ''' </summary>
    Public Property ServerPathTranslated() As String
        Get
            ' Nothing also compares equal to String.Empty here. Any failure is swallowed, such as
            ' having no HttpContext outside a request, and the field stays empty, so the lookup is
            ' tried again on the next read. A non-empty result is kept for the life of the object.
            If _serverPathTranslated = String.Empty Then
                Try
                    _serverPathTranslated = HttpContext.Current.Request.ServerVariables.Item(Constants.CurrentPhysicalPath)
                    ' The match is found on a lowercased copy. Everything from the first
                    ' HttpScheme onward is dropped, and the original casing of the remaining path
                    ' is kept.
                    If _serverPathTranslated.ToLower.IndexOf(Constants.HttpScheme) > -1 Then
                        _serverPathTranslated = _serverPathTranslated.Substring(0, _serverPathTranslated.ToLower.IndexOf(Constants.HttpScheme))
                    End If
                Catch
                End Try
            End If
            Return _serverPathTranslated
        End Get
        Set(ByVal value As String)
            _serverPathTranslated = value
        End Set
    End Property

    ''' <summary>
    ''' This is the script name that is currently running
    ''' </summary>
    Public Property ServerScriptName() As String
        Get
            ' Same rule as ServerPathTranslated: Nothing or "" triggers a lookup from the
            ' current request, and failures are swallowed. The getter can therefore return
            ' Nothing.
            If _serverScriptName = String.Empty Then
                Try
                    _serverScriptName = HttpContext.Current.Request.ServerVariables.Item(Constants.ScriptName)
                    ' Only the part before the first QuestionMark is kept. For a value of the form
                    ' page + QuestionMark + extra text, the result is just page.
                    If _serverScriptName.ToLower.IndexOf(Constants.QuestionMark) > -1 Then
                        _serverScriptName = _serverScriptName.Substring(0, _serverScriptName.ToLower.IndexOf(Constants.QuestionMark))
                    End If
                Catch
                End Try
            End If
            Return _serverScriptName
        End Get
        Set(ByVal value As String)
            _serverScriptName = value
        End Set
    End Property

    ''' <summary>
    ''' This is the name of the server
    ''' </summary>
    Public Property ServerName() As String
        Get

            ' The port stays 80 when the ServerPort variable is missing, cannot be parsed, or when
            ' there is no request, because the Parse exception is swallowed.
            If _serverName = String.Empty Then
                'first check the port number
                Dim port As Integer = 80

                Try
                    port = Integer.Parse(HttpContext.Current.Request.ServerVariables.Item(Constants.ServerPort))
                Catch
                End Try

                Try
                    ' The suffix is "443" whenever EnableHttpsIndexing is True, whatever the real
                    ' port is; otherwise it is the parsed port. For example, server "host" on port
                    ' 8080 gives "host:8080", or "host:443" with HTTPS indexing on. The result is
                    ' cached like the other server values.
                    _serverName = HttpContext.Current.Request.ServerVariables.Item(Constants.ServerName) & Constants.Colon & If(EnableHttpsIndexing, "443", port.ToString)
                Catch
                End Try
            End If

            Return _serverName
        End Get
        Set(ByVal value As String)
            _serverName = value
        End Set
    End Property

    ''' <summary>
    ''' This indicates whether authentication is enabled.
    ''' </summary>
    Public Property EnableAuthentication() As Boolean

        Get
            ' A non-empty AuthenticationUser forces False whatever flag was stored, and the stored
            ' flag counts only when the user is empty. AuthenticationUser must not be Nothing
            ' here, or .Length throws. The constructor starts it as "", and ApplyAppSettings only
            ' assigns it non-Nothing values.
            If AuthenticationUser.Length > 0 Then
                Return False
            Else
                Return _enableAuthentication
            End If
        End Get
        Set(ByVal value As Boolean)
            _enableAuthentication = value
        End Set
    End Property

    ''' <summary>
    ''' This indicates whether we should parse the links with outdated URLs.
    ''' Note that this hurts performance, as it requires additional HTTP requests.
    ''' </summary>
    Public Property AutomaticallyFixUrls() As Boolean
        Get
            Return _automaticallyFixUrls
        End Get
        Set(ByVal value As Boolean)
            _automaticallyFixUrls = value
        End Set
    End Property

    ''' <summary>
    ''' If true, anchor tag text will be indexed
    ''' </summary>
    Public Property IndexAnchorTagText() As Boolean
        Get
            Return _indexAnchorTagText
        End Get
        Set(ByVal value As Boolean)
            _indexAnchorTagText = value
        End Set
    End Property

    ''' <summary>
    ''' Indicates we should index SSL sites
    ''' </summary>
    Public Property EnableHttpsIndexing() As Boolean
        Get
            Return _enableHttpsIndexing
        End Get
        Set(ByVal value As Boolean)
            _enableHttpsIndexing = value
        End Set
    End Property

    ''' <summary>
    ''' Indicates that title tags should be parsed from pdf metadata
    ''' </summary>
    Public Property EnablePdfTitleParsingFromMetadata() As Boolean
        Get
            Return _enablePdfTitleParsingFromMetadata
        End Get
        Set(ByVal value As Boolean)
            _enablePdfTitleParsingFromMetadata = value
        End Set
    End Property

    ''' <summary>
    ''' Indicates that pdfs should be indexed
    ''' </summary>
    Public Property IndexPDFs() As Boolean
        Get
            Return _indexPDFs
        End Get
        Set(ByVal value As Boolean)
            _indexPDFs = value
        End Set
    End Property

    ''' <summary>
    ''' Indicates that office files should be indexed
    ''' </summary>
    Public Property IndexOfficeFiles() As Boolean
        Get
            Return _indexOfficeFiles
        End Get
        Set(ByVal value As Boolean)
            _indexOfficeFiles = value
        End Set
    End Property

    ''' <summary>
    ''' Indicates that text files should be indexed
    ''' </summary>
    Public Property IndexTextFiles() As Boolean
        Get
            Return _indexTextFiles
        End Get
        Set(ByVal value As Boolean)
            _indexTextFiles = value
        End Set
    End Property

    ''' <summary>
    ''' The base path in IIS root
    ''' </summary>
    Public Property BasePath() As String
        Get
            Return _basePath
        End Get
        Set(ByVal value As String)
            _basePath = value
        End Set
    End Property

    ''' <summary>
    ''' Indicates if the indexer should stem words
    ''' </summary>
    Public Property EnableStemming() As Boolean
        Get
            Return _enableStemming
        End Get
        Set(ByVal value As Boolean)
            _enableStemming = value
        End Set
    End Property

    ''' <summary>
    ''' Set to true to use old-school indexing/searching style
    ''' </summary>
    Public Property EnableLegacyIndexing() As Boolean
        Get
            Return _enableLegacyIndexing
        End Get
        Set(ByVal value As Boolean)
            _enableLegacyIndexing = value
        End Set
    End Property


    Public Property AuthenticationUser() As String
        Get
            Return _authenticationUser
        End Get
        Set(ByVal value As String)
            _authenticationUser = value
        End Set
    End Property


    Public Property AuthenticationPass() As String
        Get
            Return _authenticationPass
        End Get
        Set(ByVal value As String)
            _authenticationPass = value
        End Set
    End Property


    Public Property AuthenticationDomain() As String
        Get
            Return _authenticationDomain
        End Get
        Set(ByVal value As String)
            _authenticationDomain = value
        End Set
    End Property

    ''' <summary>
    ''' This indicates whether robots.txt should be ignored.
    ''' </summary>
    Public Property IgnoreRobotsTxt() As Boolean
        Get
            Return _ignoreRobotsTxt
        End Get
        Set(ByVal value As Boolean)
            _ignoreRobotsTxt = value
        End Set
    End Property


    ''' <summary>
    ''' The Developer License Code
    ''' </summary>
    Public Property LicenseCode() As String
        Get
            Return _licenseCode
        End Get
        Set(ByVal value As String)
            _licenseCode = value
        End Set
    End Property

    ''' <summary>
    ''' The URL to begin indexing at when using the API
    ''' </summary>
    Public Property ApiUrlToBeginIndexingAt() As String
        Get
            Return _apiUrlToBeginIndexingAt
        End Get
        Set(ByVal value As String)
            _apiUrlToBeginIndexingAt = value
        End Set
    End Property

    ''' <summary>
    ''' The location of the data folder.  Necessary to save the index or configuration file to disk.
    ''' </summary>
    Public Property ApiDataFolderLocation() As String
        Get
            Return _apiDataFolderLocation
        End Get
        Set(ByVal value As String)
            _apiDataFolderLocation = value
        End Set
    End Property

    ''' <summary>
    ''' Controls whether or not the API should run
    ''' </summary>
    Public Property ApiRun() As Boolean
        Get
            Return _apiRun
        End Get
        Set(ByVal value As Boolean)
            _apiRun = value
        End Set
    End Property

    ''' <summary>
    ''' This represents the raw value of the http_auth
    ''' </summary>
    Public Property HttpAuthRaw() As String
        Get
            ' Same lazy pattern as the other server properties. An empty or Nothing field triggers
            ' a read of the HttpAuthHeader server variable, and failures are swallowed. Whatever
            ' comes back is kept, including Nothing, which means the lookup runs again on the next
            ' read.
            If _authenticationHttpAuth = String.Empty Then
                Try
                    _authenticationHttpAuth = HttpContext.Current.Request.ServerVariables.Item(Constants.HttpAuthHeader)
                Catch
                End Try
            End If

            Return _authenticationHttpAuth
        End Get
        Set(ByVal value As String)
            _authenticationHttpAuth = value
        End Set
    End Property

    ''' <summary>
    ''' Generates a ranking number that determines how accurately the page matched the user's request.
    ''' </summary>
    Public Property GenerateRanking() As Boolean

        Get
            Return _generateRanking
        End Get
        Set(ByVal value As Boolean)

            _generateRanking = value
        End Set

    End Property

    ''' <summary>
    ''' If no search request has been received in this many hours, then an automatic index
    ''' </summary>
    Public Property IndexAfterHours() As Integer
        Get
            ' This property shares _hoursBeforeReindex with HoursBeforeReindex, so setting either
            ' one changes both.
            Return _hoursBeforeReindex
        End Get
        Set(ByVal value As Integer)
            _hoursBeforeReindex = value
        End Set
    End Property

    ''' <summary>
    ''' The constructor never sets this field, so it defaults to False unless MatchWholeWordOnly
    ''' appears in appSettings.
    ''' </summary>
    Private _matchWholeWordOnlyProperty As Boolean

    ''' <summary>
    ''' Don't let the search engine match partial words
    ''' </summary>
    Public Property MatchWholeWordOnly() As Boolean

        Get
            Return _matchWholeWordOnlyProperty
        End Get
        Set(ByVal value As Boolean)
            _matchWholeWordOnlyProperty = value
        End Set

    End Property

    Public Property GenerateSmartSummary() As Boolean
        Get
            Return _generateSmartSummary
        End Get
        Set(ByVal value As Boolean)
            _generateSmartSummary = value
        End Set
    End Property

    ''' <summary>
    ''' This indicates whether the page titles should be searched.
    ''' </summary>
    Public Property SearchPageTitles() As Boolean
        Get
            Return _searchPageTitles
        End Get
        Set(ByVal value As Boolean)
            _searchPageTitles = value
        End Set
    End Property

    ''' <summary>
    ''' This indicates whether the contents of the pages should be searched.
    ''' </summary>
    Public Property SearchPageText() As Boolean
        Get
            Return _searchPageText
        End Get
        Set(ByVal value As Boolean)
            _searchPageText = value
        End Set
    End Property

    ''' <summary>
    ''' This indicates whether the page area should be searched.
    ''' </summary>
    Public Property SearchPageArea() As Boolean
        Get
            Return _searchPageArea
        End Get
        Set(ByVal value As Boolean)
            _searchPageArea = value
        End Set
    End Property

    ''' <summary>
    ''' This indicates whether the meta keywords should be searched.
    ''' </summary>
    Public Property SearchMetaKeywords() As Boolean
        Get
            Return _searchMetaKeywords
        End Get
        Set(ByVal value As Boolean)
            _searchMetaKeywords = value
        End Set
    End Property

    ''' <summary>
    ''' This indicates whether the meta description should be searched.
    ''' </summary>
    Public Property SearchMetaDescription() As Boolean
        Get
            Return _searchMetaDescription
        End Get
        Set(ByVal value As Boolean)
            _searchMetaDescription = value
        End Set
    End Property

    ''' <summary>
    ''' Text placed after a found term
    ''' </summary>
    Public Property HighlightFoundTermSuffix() As String
        Get
            Return _highlightFoundTermSuffix
        End Get
        Set(ByVal value As String)
            _highlightFoundTermSuffix = value
        End Set
    End Property

    ''' <summary>
    ''' Text placed before a found term
    ''' </summary>
    Public Property HighlightFoundTermPrefix() As String
        Get
            Return _highlightFoundTermPrefix
        End Get
        Set(ByVal value As String)
            _highlightFoundTermPrefix = value
        End Set
    End Property

    ''' <summary>
    ''' Writes the fields directly, so no property getter runs and no request lookup is triggered. A
    ''' key that is absent (Nothing) leaves the current value alone. A present but malformed value
    ''' throws: Integer.Parse and Boolean.Parse raise FormatException, and Enum.Parse raises
    ''' ArgumentException. Any of these makes the constructor fail. Boolean.Parse accepts "true" or
    ''' "false" in any letter case.
    ''' </summary>
    Private Sub ApplyAppSettings()

        Dim apiKey As String = GetAppSetting(Constants.api_key)

        If apiKey IsNot Nothing Then _licenseCode = apiKey

        ' When both key names are present, SiteSearch_ApiKey wins because it is applied second.
        apiKey = GetAppSetting(Constants.SiteSearch_ApiKey)

        If apiKey IsNot Nothing Then _licenseCode = apiKey

        Dim dataRepositoryProvider As String = GetAppSetting(Constants.SiteSearch_DataRepositoryProvider)

        ' This Enum.Parse overload is case-sensitive. It accepts a member name or a numeric
        ' string.
        If dataRepositoryProvider IsNot Nothing Then _dataRepository = CType([Enum].Parse(GetType(DataRepositoryProvider), dataRepositoryProvider), DataRepositoryProvider)

        Dim serverName As String = GetAppSetting(Constants.SiteSearch_ServerName)

        ' A configured server name, script name or path makes the matching getter skip its request
        ' lookup, because the field is no longer empty. A configured "" still lets the lookup run.
        If serverName IsNot Nothing Then _serverName = serverName

        Dim serverScriptName As String = GetAppSetting(Constants.SiteSearch_ServerScriptName)

        If serverScriptName IsNot Nothing Then _serverScriptName = serverScriptName

        Dim serverPathTranslated As String = GetAppSetting(Constants.SiteSearch_ServerPathTranslated)

        If serverPathTranslated IsNot Nothing Then _serverPathTranslated = serverPathTranslated

        Dim folderPath As String = GetAppSetting(Constants.SiteSearch_FolderPath)

        If folderPath IsNot Nothing Then _folderPath = folderPath

        Dim hoursBeforeReindex As String = GetAppSetting(Constants.SiteSearch_HoursBeforeReindex)

        ' Three keys write _hoursBeforeReindex, in this order: HoursBeforeReindex,
        ' IndexAfterHours, then IndexAfterHoursLegacy. The last one present wins. For example,
        ' HoursBeforeReindex=24 with IndexAfterHoursLegacy=48 ends at 48.
        If hoursBeforeReindex IsNot Nothing Then _hoursBeforeReindex = Integer.Parse(hoursBeforeReindex)

        Dim sqlConnectionString As String = GetAppSetting(Constants.SiteSearch_SqlConnectionString)

        If sqlConnectionString IsNot Nothing Then _sqlConnectionString = sqlConnectionString

        Dim sqlSprocPrefix As String = GetAppSetting(Constants.SiteSearch_SqlSprocPrefix)

        If sqlSprocPrefix IsNot Nothing Then _sqlSprocPrefix = sqlSprocPrefix

        Dim serverDomainToIndex As String = GetAppSetting(Constants.SiteSearch_ServerDomainToIndex)

        ' If ServerDomainToIndexAlternate is also present, it is applied later and replaces this
        ' value.
        If serverDomainToIndex IsNot Nothing Then _serverDomainToIndex = serverDomainToIndex

        Dim debug As String = GetAppSetting(Constants.SiteSearch_Debug)

        If debug IsNot Nothing Then
            _debug = Boolean.Parse(debug)
        End If

        Dim indexAfterHours As String = GetAppSetting(Constants.SiteSearch_IndexAfterHours)

        If indexAfterHours IsNot Nothing Then _hoursBeforeReindex = Integer.Parse(indexAfterHours)

        Dim indexAfterHoursLegacy As String = GetAppSetting(Constants.SiteSearch_IndexAfterHoursLegacy)

        If indexAfterHoursLegacy IsNot Nothing Then _hoursBeforeReindex = Integer.Parse(indexAfterHoursLegacy)

        Dim indexDomainsIndependently As String = GetAppSetting(Constants.SiteSearch_IndexDomainsIndependently)

        If indexDomainsIndependently IsNot Nothing Then
            _indexDomainsIndependently = Boolean.Parse(indexDomainsIndependently)
        End If

        Dim serverDomainToIndexAlternate As String = GetAppSetting(Constants.SiteSearch_ServerDomainToIndexAlternate)

        ' Applied after SiteSearch_ServerDomainToIndex, so this key takes precedence when both
        ' exist.
        If serverDomainToIndexAlternate IsNot Nothing Then _serverDomainToIndex = serverDomainToIndexAlternate

        Dim sqlTablePrefix As String = GetAppSetting(Constants.SiteSearch_SqlTablePrefix)

        If sqlTablePrefix IsNot Nothing Then _sqlTablePrefix = sqlTablePrefix

        Dim enableAuthentication As String = GetAppSetting(Constants.SiteSearch_EnableAuthentication)

        If enableAuthentication IsNot Nothing Then
            _enableAuthentication = Boolean.Parse(enableAuthentication)
        End If

        Dim automaticallyFixUrls As String = GetAppSetting(Constants.SiteSearch_AutomaticallyFixUrls)

        If automaticallyFixUrls IsNot Nothing Then
            _automaticallyFixUrls = Boolean.Parse(automaticallyFixUrls)
        End If

        Dim indexAnchorTagText As String = GetAppSetting(Constants.SiteSearch_IndexAnchorTagText)

        If indexAnchorTagText IsNot Nothing Then
            _indexAnchorTagText = Boolean.Parse(indexAnchorTagText)
        End If

        Dim enableHttpsIndexing As String = GetAppSetting(Constants.SiteSearch_EnableHttpsIndexing)

        ' ServerName and ServerDomainToIndex read this flag when they are called, so its position
        ' in this sequence does not affect them.
        If enableHttpsIndexing IsNot Nothing Then _enableHttpsIndexing = Boolean.Parse(enableHttpsIndexing)

        Dim enablePdfTitleParsing As String = GetAppSetting(Constants.SiteSearch_EnablePdfTitleParsing)

        If enablePdfTitleParsing IsNot Nothing Then
            _enablePdfTitleParsingFromMetadata = Boolean.Parse(enablePdfTitleParsing)
        End If

        Dim indexPdfs As String = GetAppSetting(Constants.SiteSearch_IndexPDFs)

        If indexPdfs IsNot Nothing Then _indexPDFs = Boolean.Parse(indexPdfs)

        Dim indexOfficeFiles As String = GetAppSetting(Constants.SiteSearch_IndexOfficeFiles)

        If indexOfficeFiles IsNot Nothing Then
            _indexOfficeFiles = Boolean.Parse(indexOfficeFiles)
        End If

        Dim indexTextFiles As String = GetAppSetting(Constants.SiteSearch_IndexTextFiles)

        If indexTextFiles IsNot Nothing Then
            _indexTextFiles = Boolean.Parse(indexTextFiles)
        End If

        Dim basePath As String = GetAppSetting(Constants.SiteSearch_BasePath)

        If basePath IsNot Nothing Then _basePath = basePath

        Dim enableStemming As String = GetAppSetting(Constants.SiteSearch_EnableStemming)

        If enableStemming IsNot Nothing Then
            _enableStemming = Boolean.Parse(enableStemming)
        End If

        Dim enableLegacyIndexing As String = GetAppSetting(Constants.SiteSearch_EnableLegacyIndexing)

        If enableLegacyIndexing IsNot Nothing Then
            _enableLegacyIndexing = Boolean.Parse(enableLegacyIndexing)
        End If

        ' The three credential strings are copied exactly as given. A non-empty user from here
        ' makes EnableAuthentication return False.
        Dim authenticationUser As String = GetAppSetting(Constants.SiteSearch_AuthenticationUser)

        If authenticationUser IsNot Nothing Then
            _authenticationUser = authenticationUser
        End If

        Dim authenticationPassword As String = GetAppSetting(Constants.SiteSearch_AuthenticationPassword)

        If authenticationPassword IsNot Nothing Then
            _authenticationPass = authenticationPassword
        End If

        Dim authenticationDomain As String = GetAppSetting(Constants.SiteSearch_AuthenticationDomain)

        If authenticationDomain IsNot Nothing Then
            _authenticationDomain = authenticationDomain
        End If

        Dim highlightFoundTermSuffix As String = GetAppSetting(Constants.SiteSearch_HighlightFoundTermSuffix)

        If highlightFoundTermSuffix IsNot Nothing Then
            _highlightFoundTermSuffix = highlightFoundTermSuffix
        End If

        Dim highlightFoundTermPrefix As String = GetAppSetting(Constants.SiteSearch_HighlightFoundTermPrefix)

        If highlightFoundTermPrefix IsNot Nothing Then
            _highlightFoundTermPrefix = highlightFoundTermPrefix
        End If

        Dim ignoreRobotsTxt As String = GetAppSetting(Constants.SiteSearch_IgnoreRobotsTxt)

        If ignoreRobotsTxt IsNot Nothing Then
            _ignoreRobotsTxt = Boolean.Parse(ignoreRobotsTxt)
        End If

        Dim generateRanking As String = GetAppSetting(Constants.SiteSearch_GenerateRanking)

        If generateRanking IsNot Nothing Then
            _generateRanking = Boolean.Parse(generateRanking)
        End If

        Dim enableAutoIndex As String = GetAppSetting(Constants.SiteSearch_EnableAutoIndex)

        ' The key name is SiteSearch_EnableAutoIndex, but it drives the IndexAutomatically
        ' property.
        If enableAutoIndex IsNot Nothing Then _indexAutomatically = Boolean.Parse(enableAutoIndex)

        Dim generateSmartSummary As String = GetAppSetting(Constants.SiteSearch_GenerateSmartSummary)

        If generateSmartSummary IsNot Nothing Then _generateSmartSummary = Boolean.Parse(generateSmartSummary)

        Dim searchPageTitles As String = GetAppSetting(Constants.SiteSearch_SearchPageTitles)

        If searchPageTitles IsNot Nothing Then _searchPageTitles = Boolean.Parse(searchPageTitles)

        Dim searchPageText As String = GetAppSetting(Constants.SiteSearch_SearchPageText)

        If searchPageText IsNot Nothing Then _searchPageText = Boolean.Parse(searchPageText)

        Dim searchPageArea As String = GetAppSetting(Constants.SiteSearch_SearchPageArea)

        If searchPageArea IsNot Nothing Then _searchPageArea = Boolean.Parse(searchPageArea)

        Dim searchMetaKeywords As String = GetAppSetting(Constants.SiteSearch_SearchMetaKeywords)

        If searchMetaKeywords IsNot Nothing Then
            _searchMetaKeywords = Boolean.Parse(searchMetaKeywords)
        End If

        Dim searchMetaDescription As String = GetAppSetting(Constants.SiteSearch_SearchMetaDescription)

        If searchMetaDescription IsNot Nothing Then
            _searchMetaDescription = Boolean.Parse(searchMetaDescription)
        End If

        Dim matchWholeWordOnly As String = GetAppSetting(Constants.SiteSearch_MatchWholeWordOnly)

        If matchWholeWordOnly IsNot Nothing Then
            _matchWholeWordOnlyProperty = Boolean.Parse(matchWholeWordOnly)
        End If

        Dim exceptionEmailAddress As String = GetAppSetting(Constants.SiteSearch_ExceptionEmailAddress)

        If exceptionEmailAddress IsNot Nothing Then _exceptionEmailAddress = exceptionEmailAddress

        Dim exceptionEmailSmtpServer As String = GetAppSetting(Constants.SiteSearch_ExceptionEmailSmtpServer)

        If exceptionEmailSmtpServer IsNot Nothing Then _exceptionEmailSmtpServer = exceptionEmailSmtpServer

    End Sub

    ''' <summary>
    ''' Gets the value from the AppSettings
    ''' </summary>
    ''' <param name="key">the web.config key</param>
    ''' <returns>the value of the key</returns>
    Private Shared Function GetAppSetting(ByVal key As String) As String
        ' A missing key yields Nothing, which every caller treats as "no override".
        Return System.Configuration.ConfigurationSettings.AppSettings(key)
    End Function

    ''' <summary>
    ''' The defaults of the property descriptions, then the appSettings overrides.
    ''' </summary>
    Friend Sub New()
        ' Defaults are assigned first and ApplyAppSettings runs last, so appSettings values
        ' replace the defaults. Calling it earlier would let these defaults overwrite the
        ' configured values. FolderPath starts as separator + "App_Data" + separator, for example
        ' "\App_Data\" on Windows.
        _folderPath = System.IO.Path.DirectorySeparatorChar & "App_Data" & System.IO.Path.DirectorySeparatorChar
        ' 168 hours is 7 × 24, one week.
        _hoursBeforeReindex = 168
        _indexAutomatically = True
        _indexAnchorTagText = True
        _searchPageTitles = True
        _searchPageText = True
        _searchPageArea = True
        _searchMetaKeywords = True
        _searchMetaDescription = True
        _generateSmartSummary = True
        _generateRanking = True
        ' These strings start as "" rather than Nothing, so EnableAuthentication can read
        ' AuthenticationUser.Length safely. The server-derived fields stay Nothing, which their
        ' lazy getters treat the same as empty.
        _sqlTablePrefix = ""
        _sqlSprocPrefix = ""
        _sqlConnectionString = ""
        _basePath = ""
        _authenticationUser = ""
        _authenticationPass = ""
        _authenticationDomain = ""
        _highlightFoundTermPrefix = ""
        _highlightFoundTermSuffix = ""
        _licenseCode = ""
        _exceptionEmailAddress = ""
        _exceptionEmailSmtpServer = ""
        ' Must remain the last step of construction so that configured values override everything
        ' set above.
        ApplyAppSettings()
    End Sub

    ''' <summary>Labels of the debug lines that Search writes.</summary>
    Friend ReadOnly Property LocalizationSettings() As New LocalizationSettings

    ''' <summary>
    ''' No code in this class assigns these license fields, so they hold Nothing, False or the
    ''' enum's zero value until code elsewhere sets them. Clone copies whatever they hold.
    ''' </summary>
    Friend License_LicenseFor As String
    Public License_LicenseLevel As LicenseLevel

    Friend License_LicenseNumber As String
    Friend License_IsValid As Boolean

End Class

''' <summary>
''' Marked Serializable because ConfigurationContainer is Serializable and holds an instance of it,
''' and serializing the container requires every field's type to be serializable.
''' </summary>
<Serializable()> _
Friend Class LocalizationSettings
    ''' <summary>
    ''' Each label is a ReadOnly field set by its initializer, so every instance carries the same
    ''' text. Labels ending in ": " are prefixes for a value written after them, and the last two
    ''' are complete messages.
    ''' </summary>
    Friend ReadOnly Text_TermStartsAtTextEndsAtText As String = "Term starts at, ends at: "
    Friend ReadOnly Text_FirstBreakLocationText As String = "First break at: "
    Friend ReadOnly Text_FirstBreakPriorToText As String = "First break before: "
    Friend ReadOnly Text_FirstBreakAfterText As String = "First break after: "
    Friend ReadOnly Text_LastBreakAtLocationText As String = "Last break at: "
    Friend ReadOnly Text_LastBreakAdjustedToLocationText As String = "Last break moved to: "
    Friend ReadOnly Text_FoundPairFromLeftToText As String = "Found pair from, to: "
    Friend ReadOnly Text_FirstBreakPriorToDetectedAtText As String = "First break moved before a term"
    Friend ReadOnly Text_LastBreakAfterDetectedAtText As String = "Last break moved after a term"
End Class
