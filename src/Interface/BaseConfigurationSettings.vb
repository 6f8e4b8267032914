Imports System.ComponentModel
Imports System.Web.UI
Imports BrivoRa.NET.Licensing

Namespace [Interface]
    ''' <summary>
    ''' Base for the search settings control. Most properties keep no state on the control. Their
    ''' get and set go straight to Configuration.Current, so any other code reading
    ''' Configuration.Current sees a value written here, and setting it again overwrites it. The
    ''' exceptions are the four linked-control IDs, the three message texts, Visible and
    ''' ResultsFilter. Category, Description and Browsable only shape the designer property grid and
    ''' do nothing at run time.
    ''' </summary>
    Public MustInherit Class BaseConfigurationSettings
        Inherits UserControl

#Region "Variables"
        ''' <summary>
        ''' The linked-control properties store control IDs as plain strings, not control
        ''' references. Nothing here checks that the ID exists on the page, and an unset ID stays
        ''' Nothing.
        ''' </summary>
        Private _resultsControl As String
        ''' <summary>
        ''' Backing store for SearchTermControl. An empty string set from markup is kept as empty
        ''' rather than turned into Nothing, so Nothing and "" stay distinct values for any code
        ''' that reads this ID.
        ''' </summary>
        Private _searchTermControl As String
        ''' <summary>
        ''' Backing store for SearchTypeControl. Being Private, it can change only through that
        ''' property, so every write goes through the setter.
        ''' </summary>
        Private _searchTypeControl As String
        ''' <summary>
        ''' Backing store for SearchAreaControl, the only linked-control ID under the advanced
        ''' category. Its description marks it optional, so leaving it Nothing is a normal state and
        ''' not a setup error.
        ''' </summary>
        Private _searchAreaControl As String
        ''' <summary>
        ''' Friend fields are open to any code in this assembly, which can change them without going
        ''' through the matching property.
        ''' </summary>
        Friend _getSearchResultsDataViewData As DataView
        ''' <summary>
        ''' Starts False. Like the DataView field above it, it has no property on this class, so
        ''' code outside this assembly can neither read nor change it.
        ''' </summary>
        Friend _requestViaGetSearchResultsDataView As Boolean
        ''' <summary>
        ''' The Visible setter writes this field and the getter reads it back, so for any code in
        ''' the assembly, reading _isVisible directly and reading Visible always give the same
        ''' answer.
        ''' </summary>
        Friend _isVisible As Boolean
        ''' <summary>
        ''' Starts False, and nothing in this class sets it.
        ''' </summary>
        Friend _licenseFailed As Boolean
        ''' <summary>
        ''' Private, unlike the two indexing-message fields below it, so only the LiteEditionMessage
        ''' setter can change this text.
        ''' </summary>
        Private _liteEditionMessage As String
        ''' <summary>
        ''' Friend, so other code in the assembly can read the text the page author set without
        ''' calling SiteIsCurrentlyBeingIndexedMessage. That property's getter returns this same
        ''' field, so the two always agree.
        ''' </summary>
        Friend _siteIsCurrentlyBeingIndexedMessage As String
        ''' <summary>
        ''' A separate text from the field above. Setting one of the two indexing messages leaves
        ''' the other unchanged, so a page that sets only the general message still has Nothing
        ''' here.
        ''' </summary>
        Friend _siteIsCurrentlyBeingIndexedMessageForLiteEdition As String
        ''' <summary>
        ''' Backing store for ResultsFilter. Because it is Friend, assembly code may read it
        ''' directly and get exactly the string that was last assigned through the property.
        ''' </summary>
        Friend _resultsFilter As String
        ''' <summary>
        ''' Holds a LicenseLevel from the imported licensing namespace. It has no property, and
        ''' nothing in this class assigns it, so it keeps its default value until Friend code in the
        ''' assembly sets it.
        ''' </summary>
        Friend licenceLevel As LicenseLevel
#End Region

#Region "Common setting"
        ''' <summary>
        ''' The value is returned exactly as assigned, with no trimming or case change. For example,
        ''' setting "gridResults " with a trailing space reads back as "gridResults ", space
        ''' included.
        ''' </summary>
        <Category("Linked Controls")> _
        <Description("The ID of the DataGrid, DataList, or Repeater of the control you wish to bind the search results to.")> _
        <Browsable(True)> _
        Public Property ResultsControl() As String
            Get
                ' Returns Nothing when neither the tag attribute nor any code has assigned an ID.
                Return _resultsControl
            End Get
            Set(ByVal value As String)
                ' The last assignment wins, whether it comes from the tag attribute during parsing
                ' or from code that runs later in the page lifecycle. Both paths go through this
                ' setter.
                _resultsControl = value
            End Set
        End Property
        ''' <summary>
        ''' Stores the input control's ID, not the control itself. Because it is a plain string, it
        ''' can be given as a tag attribute before the target control has been created on the page.
        ''' </summary>
        <Category("Linked Controls")> _
        <Description("The ID of the ASP.NET HtmlInputText control used to specify the search term entered by the user.")> _
        <Browsable(True)> _
        Public Property SearchTermControl() As String
            Get
                ' Reads the field only and does no page lookup, so this returns the same string
                ' whether or not a control with that ID exists.
                Return _searchTermControl
            End Get
            Set(ByVal value As String)
                _searchTermControl = value
            End Set
        End Property
        ''' <summary>
        ''' These linked-control IDs live on the instance and not in Configuration.Current. Two
        ''' settings controls on one page can therefore point at different search-type controls
        ''' without overwriting each other.
        ''' </summary>
        <Category("Linked Controls")> _
        <Description("The ID of the ASP.NET HtmlSelect control used to specify the search type entered by the user.")> _
        <Browsable(True)> _
        Public Property SearchTypeControl() As String
            Get
                Return _searchTypeControl
            End Get
            Set(ByVal value As String)
                _searchTypeControl = value
            End Set
        End Property
        ''' <summary>
        ''' Follows the same ID-only storage as the other three linked controls. A Nothing value
        ''' here simply means no area control was named.
        ''' </summary>
        <Category("Linked Controls - Advanced")> _
        <Description("The ID of the ASP.NET HtmlSelect control used when Area Based Searching is desired (Optional).")> _
        <Browsable(True)> _
        Public Property SearchAreaControl() As String
            Get
                ' Returns Nothing until set, which callers can take to mean that area-based
                ' searching was not configured on this instance.
                Return _searchAreaControl
            End Get
            Set(ByVal value As String)
                _searchAreaControl = value
            End Set
        End Property
        ''' <summary>
        ''' Hidden from the designer property grid, where page authors set the same flag through
        ''' EnableBasicAuthenticationPassThrough.
        ''' </summary>
        <Browsable(False)> _
        Public Property EnableAuthentication() As Boolean
            Get
                ' The getter reads Configuration.Current each time it is called, so a change made
                ' elsewhere through Configuration.Current shows up on the next read. No copy is
                ' cached on the control.
                Return Configuration.Current.EnableAuthentication
            End Get
            Set(ByVal value As Boolean)
                Configuration.Current.EnableAuthentication = value
            End Set
        End Property
        ''' <summary>
        ''' AuthenticationUser, AuthenticationPass and AuthenticationDomain are three independent
        ''' settings. Changing the user without also assigning a new password leaves the earlier
        ''' password in place.
        ''' </summary>
        <Category("Authentication")> _
        <Description("The Username enabling BrivoRa.NET to access Basic or Integrated Windows Authentication protected sites.")> _
        <Browsable(True)> _
        Public Property AuthenticationUser() As String
            Get
                Return Configuration.Current.AuthenticationUser
            End Get
            Set(ByVal value As String)
                Configuration.Current.AuthenticationUser = value
            End Set
        End Property
        ''' <summary>
        ''' The password passes through unchanged in both directions. This class applies no masking,
        ''' encoding or hashing on get or set.
        ''' </summary>
        <Category("Authentication")> _
        <Description("The Password enabling BrivoRa.NET to access Basic or Integrated Windows Authentication protected sites.")> _
        <Browsable(True)> _
         Public Property AuthenticationPass() As String
            Get
                Return Configuration.Current.AuthenticationPass
            End Get
            Set(ByVal value As String)
                Configuration.Current.AuthenticationPass = value
            End Set
        End Property
        ''' <summary>
        ''' The domain is stored separately from AuthenticationUser. This class does not join the
        ''' two into a single domain-and-user string.
        ''' </summary>
        <Category("Authentication")> _
        <Description("The Domain enabling BrivoRa.NET to access Integrated Windows Authentication protected sites.")> _
        <Browsable(True)> _
       Public Property AuthenticationDomain() As String
            Get
                Return Configuration.Current.AuthenticationDomain
            End Get
            Set(ByVal value As String)
                Configuration.Current.AuthenticationDomain = value
            End Set
        End Property
        ''' <summary>
        ''' Kept as one string. Several comma-separated URLs are stored exactly as entered; they are
        ''' not split or checked here.
        ''' </summary>
        <Category("Advanced")> _
        <Description("The domain/url you wish BrivoRa.NET to index. Typically used with when your site needs to index a specific domain due to Load-Balancing/Firewall/NAT limitations. Multiple urls (if licensed) can be entered using comma seperated.")> _
        <Browsable(True)> _
        Public Property ServerDomainToIndex() As String
            Get
                Return Configuration.Current.ServerDomainToIndex
            End Get
            Set(ByVal value As String)
                Configuration.Current.ServerDomainToIndex = value
            End Set
        End Property
        ''' <summary>
        ''' Every Boolean setting in this region follows the same shape: get returns the
        ''' Configuration.Current member of the same name, and set assigns it, with no validation or
        ''' side effect in this class.
        ''' </summary>
        <Category("Search algorithm")> _
        <Description("Configures the search and indexing uses stemming to produce more accurate results.")> _
        <Browsable(True)> _
       Public Property EnableStemming() As Boolean
            Get
                Return Configuration.Current.EnableStemming
            End Get
            Set(ByVal value As Boolean)
                Configuration.Current.EnableStemming = value
            End Set
        End Property
        ''' <summary>
        ''' Stores only the flag. Reading robots.txt, and deciding what to skip because of it,
        ''' happens wherever the setting is consumed, not here.
        ''' </summary>
        <Category("Indexing configuration")> _
        <Description("Configures whether the crawler ignores the robots.txt file of your site.")> _
        <Browsable(True)> _
        Public Property IgnoreRobotsTxt() As Boolean
            Get
                Return Configuration.Current.IgnoreRobotsTxt
            End Get
            Set(ByVal value As Boolean)
                Configuration.Current.IgnoreRobotsTxt = value
            End Set
        End Property
        ''' <summary>
        ''' The description ties this flag to IndexAfterHours, which is stored as
        ''' HoursBeforeReindex. The two are held separately, so setting this to False leaves the
        ''' hours value unchanged.
        ''' </summary>
        <Category("Indexing configuration")> _
        <Description("Configures whether the crawler is ran in the ASP.NET process, using the IndexAfterHours setting.")> _
        <Browsable(True)> _
        Public Property IndexAutomatically() As Boolean
            Get
                Return Configuration.Current.IndexAutomatically
            End Get
            Set(ByVal value As Boolean)
                Configuration.Current.IndexAutomatically = value
            End Set
        End Property
        ''' <summary>
        ''' SearchPageTitles, SearchPageText, SearchPageArea, SearchMetaKeywords and
        ''' SearchMetaDescription are five independent flags. Nothing here requires at least one of
        ''' them to be True, so all five can be False at once.
        ''' </summary>
        <Category("Search algorithm")> _
       <Description("Configures whether the search searches the Page Titles.")> _
      <Browsable(True)> _
      Public Property SearchPageTitles() As Boolean
            Get
                Return Configuration.Current.SearchPageTitles
            End Get
            Set(ByVal value As Boolean)
                Configuration.Current.SearchPageTitles = value
            End Set
        End Property
        <Category("Search algorithm")> _
      <Description("Configures whether the search searches the Page Text.")> _
      <Browsable(True)> _
      Public Property SearchPageText() As Boolean
            Get
                Return Configuration.Current.SearchPageText
            End Get
            Set(ByVal value As Boolean)
                Configuration.Current.SearchPageText = value
            End Set
        End Property
        ''' <summary>
        ''' This flag lives in Configuration.Current and is separate from the SearchAreaControl ID
        ''' stored on the control. Setting one does not set the other.
        ''' </summary>
        <Category("Search algorithm")> _
        <Description("Configures whether the search searches the Page Area.")> _
        <Browsable(True)> _
        Public Property SearchPageArea() As Boolean
            Get
                Return Configuration.Current.SearchPageArea
            End Get
            Set(ByVal value As Boolean)
                Configuration.Current.SearchPageArea = value
            End Set
        End Property
        <Category("Search algorithm")> _
       <Description("Configures whether the search searches the Meta Keywords.")> _
       <Browsable(True)> _
      Public Property SearchMetaKeywords() As Boolean
            Get
                Return Configuration.Current.SearchMetaKeywords
            End Get
            Set(ByVal value As Boolean)
                Configuration.Current.SearchMetaKeywords = value
            End Set
        End Property
        <Category("Search algorithm")> _
    <Description("Configures whether the search searches the Meta Descriptions.")> _
    <Browsable(True)> _
      Public Property SearchMetaDescription() As Boolean
            Get
                Return Configuration.Current.SearchMetaDescription
            End Get
            Set(ByVal value As Boolean)
                Configuration.Current.SearchMetaDescription = value
            End Set
        End Property
        ''' <summary>
        ''' The prefix is stored as given, with no HTML encoding in this class. The prefix and the
        ''' suffix are separate settings, so changing one leaves the other as it was.
        ''' </summary>
        <Category("Layout")> _
        <Description("The prefix prepended to highlighted words within the search results.")> _
        <Browsable(True)> _
        Public Property HighlightFoundTermPrefix() As String
            Get
                Return Configuration.Current.HighlightFoundTermPrefix
            End Get
            Set(ByVal value As String)
                Configuration.Current.HighlightFoundTermPrefix = value
            End Set
        End Property
        <Category("Layout")> _
     <Description("The suffix appended to highlighted words within the search results.")> _
     <Browsable(True)> _
        Public Property HighlightFoundTermSuffix() As String
            Get
                ' Reads the suffix member. Unlike the prefix, it has no second property name
                ' pointing at the same setting.
                Return Configuration.Current.HighlightFoundTermSuffix
            End Get
            Set(ByVal value As String)
                Configuration.Current.HighlightFoundTermSuffix = value
            End Set
        End Property
        ''' <summary>
        ''' Reads and writes the same setting as HighlightFoundTermPrefix, so setting either one
        ''' replaces the value the other returns.
        ''' </summary>
        Public Property HighlightFoundTermProfix() As String
            Get
                Return Configuration.Current.HighlightFoundTermPrefix
            End Get
            Set(ByVal value As String)
                Configuration.Current.HighlightFoundTermPrefix = value
            End Set
        End Property
        ''' <summary>
        ''' Has no flag of its own and forwards to EnableAuthentication. This and the hidden
        ''' EnableAuthentication property always read the same value, and whichever is set last
        ''' wins.
        ''' </summary>
        <Category("Authentication")> _
       <Description("Setting this as true will automatically forward across the user details of the currently authenticated user when indexing is ran.")> _
       <Browsable(True)> _
        Public Property EnableBasicAuthenticationPassThrough() As Boolean
            Get
                ' Goes through the EnableAuthentication property instead of touching
                ' Configuration.Current directly. Any change to how that property stores the flag
                ' therefore carries over here without edits.
                Return EnableAuthentication
            End Get
            Set(ByVal value As Boolean)
                EnableAuthentication = value
            End Set
        End Property
        ''' <summary>
        ''' GenerateSmartSummary, GenerateRanking and MatchWholeWordOnly are each stored on their
        ''' own. This class does not make any one of these result-processing flags depend on
        ''' another.
        ''' </summary>
        <Category("Search results processing")> _
     <Description("Generates a summary containing the highlighted search terms (When possible).")> _
     <Browsable(True)> _
        Public Property GenerateSmartSummary() As Boolean
            Get
                Return Configuration.Current.GenerateSmartSummary
            End Get
            Set(ByVal value As Boolean)
                Configuration.Current.GenerateSmartSummary = value
            End Set
        End Property
        ''' <summary>
        ''' Only the flag is stored here. Any cost or speed effect of ranking comes from the code
        ''' that reads the setting, not from this property.
        ''' </summary>
        <Category("Search results processing")> _
    <Description("Our unique ranking algorithm ensures the most important pages appear at the top of the search results. Disabling ranking will provide a significant performance increase (300%).")> _
    <Browsable(True)> _
        Public Property GenerateRanking() As Boolean
            Get
                Return Configuration.Current.GenerateRanking
            End Get
            Set(ByVal value As Boolean)
                Configuration.Current.GenerateRanking = value
            End Set
        End Property
        ''' <summary>
        ''' Stores the whole-word choice as a plain Boolean. Partial matching is simply the False
        ''' value, not a separate setting.
        ''' </summary>
        <Category("Search results processing")> _
       <Description("Defines whether the search will return only matches where a complete word is found that exactly matches the search term(s) (as opposed to the partial matching of characters within words.)")> _
       <Browsable(True)> _
      Public Property MatchWholeWordOnly() As Boolean
            Get
                Return Configuration.Current.MatchWholeWordOnly
            End Get
            Set(ByVal value As Boolean)
                Configuration.Current.MatchWholeWordOnly = value
            End Set
        End Property
        ''' <summary>
        ''' Maps to HoursBeforeReindex, so the unit is hours: 24 is one day and 168 is seven days.
        ''' The value is passed on without a range check, so zero or a negative number reaches the
        ''' configuration as given.
        ''' </summary>
        <Category("Indexing configuration")> _
       <Description("For licenses of the Professional URL/Server Editions this allows you to specify the frequency that the indexing engine to run. We recommend this is set between 1 day (24) and 7 days (168). For all other licenses, this re-indexing will be performed on a weekly basis. The default of this value is 7 days.")> _
       <Browsable(True)> _
        Public Property IndexAfterHours() As Integer
            Get
                ' The public name differs from the configuration member it maps to. A search for
                ' IndexAfterHours in the configuration code will not find it; look for
                ' HoursBeforeReindex instead.
                Return Configuration.Current.HoursBeforeReindex
            End Get
            Set(ByVal value As Integer)
                Configuration.Current.HoursBeforeReindex = value
            End Set
        End Property
        ''' <summary>
        ''' No licence level is checked in this setter. The flag is stored whatever edition the
        ''' description names, and the same holds for the text-file and Office-file flags below.
        ''' </summary>
        <Category("Indexing configuration")> _
        <Description("For licenses of the Professional URL/Server Editions this allows you to configure whether PDF files should be indexed.")> _
        <Browsable(True)> _
        Public Property IndexPDFs() As Boolean
            Get
                Return Configuration.Current.IndexPDFs
            End Get
            Set(ByVal value As Boolean)
                Configuration.Current.IndexPDFs = value
            End Set
        End Property
        <Category("Indexing configuration")> _
        <Description("For licenses of the Professional URL/Server Editions this allows you to configure whether Txt files should be indexed.")> _
        <Browsable(True)> _
        Public Property IndexTextFiles() As Boolean
            Get
                Return Configuration.Current.IndexTextFiles
            End Get
            Set(ByVal value As Boolean)
                Configuration.Current.IndexTextFiles = value
            End Set
        End Property
        <Category("Indexing configuration")> _
        <Description("For licenses of the Professional URL/Server Editions this allows you to configure whether Doc/XLS/Powerpoint files should be indexed.")> _
        <Browsable(True)> _
        Public Property IndexOfficeFiles() As Boolean
            Get
                Return Configuration.Current.IndexOfficeFiles
            End Get
            Set(ByVal value As Boolean)
                Configuration.Current.IndexOfficeFiles = value
            End Set
        End Property
        <Category("Indexing configuration")> _
        <Description("Configures whether the text within anchor tags is indexed. The default setting is true.")> _
        <Browsable(True)> _
        Public Property IndexAnchorTagText() As Boolean
            Get
                Return Configuration.Current.IndexAnchorTagText
            End Get
            Set(ByVal value As Boolean)
                Configuration.Current.IndexAnchorTagText = value
            End Set
        End Property
        ''' <summary>
        ''' Stored without looking at licenceLevel or any edition. The compatibility limits in the
        ''' description are not enforced by this property.
        ''' </summary>
        <Category("Indexing configuration")> _
        <Description("Certain deployments will be on sites that share the same codebase (On one IIS site) across various domains, but output different content depending on the which domain the site is being accessed on. Configuring this as true allows each independent domain to have its own index of site content. Configuring this as true is only compatible with the Professional Server Edition license. The default setting is false.")> _
        <Browsable(True)> _
        Public Property IndexDomainsIndependently() As Boolean
            Get
                Return Configuration.Current.IndexDomainsIndependently
            End Get
            Set(ByVal value As Boolean)
                Configuration.Current.IndexDomainsIndependently = value
            End Set
        End Property
        ''' <summary>
        ''' Only the Boolean is stored. Choosing the secure protocol for indexing happens where the
        ''' setting is read.
        ''' </summary>
        <Category("Indexing configuration")> _
        <Description("If your site is only accessible via HTTPS, this ensures the indexer will use the secure protocol. Configuring this as true is only compatible with the Professional URL and Server Edition licenses. The default setting is false.")> _
        <Browsable(True)> _
        Public Property EnableHttpsIndexing() As Boolean
            Get
                Return Configuration.Current.EnableHttpsIndexing
            End Get
            Set(ByVal value As Boolean)
                Configuration.Current.EnableHttpsIndexing = value
            End Set
        End Property
        ''' <summary>
        ''' The tag attribute named in the description works because ASP.NET matches an attribute on
        ''' the control tag to the public property of the same name and assigns it through this
        ''' setter.
        ''' </summary>
        <Category("Indexing configuration")> _
        <Description("In environments where the ASP.NET trust level has been set as Medium, (Please see the Server requirements page) you can run BrivoRa.NET in legacy indexing mode by adding an attribute of EnableLegacyIndexing=""true"" to the <Search:Settings tag. This will index the text of every aspx file in the same folder of your search page (Files within subfolders and files not ending with aspx are not indexed). Please bare in mind this is a very simple search that extracts the text from the physical ASP.NET page, hence no dynamic content or programatic content is indexed. You will need to ensure your ASP.NET user account has the appropriate access to the search folder.")> _
        <Browsable(True)> _
        Public Property EnableLegacyIndexing() As Boolean
            Get
                Return Configuration.Current.EnableLegacyIndexing
            End Get
            Set(ByVal value As Boolean)
                Configuration.Current.EnableLegacyIndexing = value
            End Set
        End Property
        ''' <summary>
        ''' A plain flag, stored as given. This property does no PDF parsing and does not check
        ''' whether the optional parsing library is present.
        ''' </summary>
        <Category("Indexing configuration")> _
        <Description("When using our optional advanced PDF parsing library this property allows you to configure whether the title within PDFs metadata is parsed. By default 'PDF File' is substituted as the title (though this can be changed to the file name by following the guide at http://docs.example/support.aspx?view=8). The default value is false.")> _
        <Browsable(True)> _
        Public Property EnablePdfTitleParsingFromMetadata() As Boolean
            Get
                Return Configuration.Current.EnablePdfTitleParsingFromMetadata
            End Get
            Set(ByVal value As Boolean)
                Configuration.Current.EnablePdfTitleParsingFromMetadata = value
            End Set
        End Property
        ''' <summary>
        ''' AutomaticallyFixUrls and FolderPath have no Category, Description or Browsable
        ''' attributes. Because Browsable defaults to True, they still show in the designer grid,
        ''' under its default grouping and without help text.
        ''' </summary>
        Public Property AutomaticallyFixUrls() As Boolean
            Get
                Return Configuration.Current.AutomaticallyFixUrls
            End Get
            Set(ByVal value As Boolean)
                Configuration.Current.AutomaticallyFixUrls = value
            End Set
        End Property
        ''' <summary>
        ''' The path string is stored exactly as given. There is no normalising, mapping to a
        ''' physical path or existence check in this class.
        ''' </summary>
        Public Property FolderPath() As String
            Get
                Return Configuration.Current.FolderPath
            End Get
            Set(ByVal value As String)
                Configuration.Current.FolderPath = value
            End Set
        End Property
        ''' <summary>
        ''' The three message properties are held on this control instance, not in
        ''' Configuration.Current. Each control carries its own text, which is Nothing until set.
        ''' </summary>
        Public Property LiteEditionMessage() As String
            Get
                Return _liteEditionMessage
            End Get
            Set(ByVal value As String)
                _liteEditionMessage = value
            End Set
        End Property
        Public Property SiteIsCurrentlyBeingIndexedMessage() As String
            Get
                Return _siteIsCurrentlyBeingIndexedMessage
            End Get
            Set(ByVal value As String)
                _siteIsCurrentlyBeingIndexedMessage = value
            End Set
        End Property
        ''' <summary>
        ''' This class does not choose between the general and lite-edition indexing messages. Both
        ''' are just stored, and the choice is left to whatever code reads them.
        ''' </summary>
        Public Property SiteIsCurrentlyBeingIndexedMessageForLiteEdition() As String
            Get
                Return _siteIsCurrentlyBeingIndexedMessageForLiteEdition
            End Get
            Set(ByVal value As String)
                _siteIsCurrentlyBeingIndexedMessageForLiteEdition = value
            End Set
        End Property
#End Region

#Region "Deprecated Methods"
        ''' <summary>
        ''' Although it sits in the deprecated region, this property is still Browsable and writes
        ''' the live licence setting, so values set here take effect.
        ''' </summary>
        <Category("Core Search Settings")> _
         <Description("Please note no license code is required for development using http://localhost/")> _
         <Browsable(True)> _
        Public Property LicenseCode() As String
            Get
                Return Configuration.Current.LicenseCode
            End Get
            Set(ByVal value As String)
                Configuration.Current.LicenseCode = value
            End Set
        End Property
        ''' <summary>
        ''' Only the chosen provider value is stored. The SQL connection string and the two prefixes
        ''' below are separate settings and are not cleared when the provider changes back to Xml.
        ''' </summary>
        <Category("Core Search Settings")> _
         <Description("Xml (default) or Sql (for enterprise edition licenses)")> _
         <Browsable(True)> _
        Public Property DataRepository() As DataRepositoryProvider
            Get
                Return Configuration.Current.DataRepository
            End Get
            Set(ByVal value As DataRepositoryProvider)
                Configuration.Current.DataRepository = value
            End Set
        End Property

        ''' <summary>
        ''' The connection string is kept as one opaque string. It is not parsed, opened or tested
        ''' here.
        ''' </summary>
        <Category("Core Search Settings")> _
        <Description("Sql connection string used for enterprise edition licenses")> _
        <Browsable(True)> _
       Public Property SqlConnectionString() As String
            Get
                Return Configuration.Current.SqlConnectionString
            End Get
            Set(ByVal value As String)
                Configuration.Current.SqlConnectionString = value
            End Set
        End Property

        ''' <summary>
        ''' Optional, per its description. Nothing and an empty string are both stored as given, and
        ''' this class does not substitute a default prefix.
        ''' </summary>
        <Category("Core Search Settings")> _
     <Description("Sql Stored Procedure Prefix (for enterprise edition licenses). Optional.")> _
      <Browsable(True)> _
         Public Property SqlSprocPrefix() As String
            Get
                Return Configuration.Current.SqlSprocPrefix
            End Get
            Set(ByVal value As String)
                Configuration.Current.SqlSprocPrefix = value
            End Set
        End Property

        ''' <summary>
        ''' Independent of SqlSprocPrefix. Setting a table prefix does not change the procedure
        ''' prefix, and the reverse holds too.
        ''' </summary>
        <Category("Core Search Settings")> _
        <Description("Sql Table Prefix (for enterprise edition licenses). Optional.")> _
         <Browsable(True)> _
        Public Property SqlTablePrefix() As String
            Get
                Return Configuration.Current.SqlTablePrefix
            End Get
            Set(ByVal value As String)
                Configuration.Current.SqlTablePrefix = value
            End Set
        End Property
        ''' <summary>
        ''' A second spelling of LicenseCode over the same setting. It is hidden from the designer
        ''' so that only one entry shows in the property grid, and writing either one changes both.
        ''' </summary>
        <Browsable(False)> _
        Public Property LicenceCode() As String
            Get
                Return Configuration.Current.LicenseCode
            End Get
            Set(ByVal value As String)
                Configuration.Current.LicenseCode = value
            End Set
        End Property
        <Category("Core Search Settings")> _
             <Description("Defines wheather debugging is enabled.")> _
        <Browsable(True)> _
        Public Property Debug() As Boolean
            Get
                ' Reads the shared setting, so the value seen here is whatever was last written to
                ' Configuration.Current.Debug, from this control or from elsewhere.
                Return Configuration.Current.Debug
            End Get
            Set(ByVal value As Boolean)
                Configuration.Current.Debug = value
            End Set
        End Property
        ''' <summary>
        ''' Overrides Visible without calling the base property, so the value lives only in
        ''' _isVisible and the inherited Control visibility is left untouched. Because _isVisible
        ''' starts as False, this reads False until something assigns it. Other code in the assembly
        ''' can also write _isVisible directly.
        ''' </summary>
        Public Overrides Property Visible() As Boolean
            Get
                Return _isVisible
            End Get
            Set(ByVal value As Boolean)
                _isVisible = value
            End Set
        End Property
        ''' <summary>
        ''' Stored on the control in _resultsFilter, not in Configuration.Current. The text is kept
        ''' exactly as assigned.
        ''' </summary>
        <Category("Search results processing")> _
          <Description("Allows you to filter the results to a smaller subset. In the SQL version, this is injected dierctly into the where clause - thus beware of SQL injection attacks.")> _
          <Browsable(True)> _
        Public Property ResultsFilter() As String
            Get
                Return _resultsFilter
            End Get
            Set(ByVal value As String)
                ' Nothing and an empty string are both stored as given, so code reading
                ' ResultsFilter can tell an unset filter from one that was set to empty.
                _resultsFilter = value
            End Set
        End Property
#End Region

    End Class
End Namespace
