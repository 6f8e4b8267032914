''' <summary>
''' Column names of the index. Where two classes name the same thing they share one value, so
''' what the crawler writes is what the stores and the search read.
''' </summary>
Friend NotInheritable Class DataColumnNames
    Friend Const FullUrl As String = "S_fullurl"
    Friend Const Text As String = "S_Text"
    Friend Const BodyText As String = "S_BodyText"
    Friend Const Title As String = "S_Title"
    Friend Const ShortTitle As String = "S_ShortTitle"
    Friend Const Description As String = "S_Description"
    Friend Const Keywords As String = "S_Keywords"
    Friend Const Area As String = "S_Area"
    Friend Const CustomMetaData As String = "S_CustomMetaData"
    Friend Const IndexDocument As String = "S_IndexDocument"
    Friend Const IndexToDB As String = "S_IndexToDB"
    ''' <summary>A page that meta robots or robots.txt keep out is not saved.</summary>
    Friend Const IsRobots As String = IndexToDB
    Friend Const ContinueRecursion As String = "S_ContinueRecursion"
    Friend Const NotFound As String = "S_NotFound"
    Friend Const ResponseMessage As String = "S_ResponseMessage"
    Friend Const ErrType As String = "S_ErrType"
    Friend Const WWWUrl As String = "S_WWWUrl"
    Friend Const NonWWWUrl As String = "S_NonWWWUrl"
    Friend Const FileSize As String = "S_FileSize"
    Friend Const ContentType As String = "S_ContentType"
    Friend Const MapType As String = "S_MapType"
    Friend Const FullUrlTrimmed As String = "S_FullUrlTrimmed"
    Friend Const FullUrlPathAndQuery As String = "S_FullUrlPathAndQuery"
    Friend Const FileName As String = "S_FileName"
    Friend Const ExtremeBold As String = "S_ExtremeBold"
    Friend Const W1 As String = "S_W1"
    Friend Const TitleType As String = "S_TitleType"
    Friend Const PageId As String = "S_PageID"
    ''' <summary>
    ''' InitDataSetSchema sets the default of this column to DateTime.Now once, when the schema is
    ''' built. Rows added later get that same time unless a value is set.
    ''' </summary>
    Friend Const IndexDate As String = "S_Date"
    Friend Const ToBeIndexedNext As String = "S_ToBeIndexedNext"
    Friend Const PageTextUponFail As String = "S_PageTextUponFail"
    Friend Const MarkedAsFinished As String = "S_MarkedAsFinished"
    ''' <summary>
    ''' This is the only column of the Global table that InitDataSetSchema creates.
    ''' </summary>
    Friend Const LicenceCode As String = Constants.Ctrl
    ''' <summary>
    ''' These two have no S_ prefix because they name the columns of the Areas table, not of the
    ''' index.
    ''' </summary>
    Friend Const AreaId As String = "AreaId"
    Friend Const AreaName As String = "AreaName"
End Class

Friend NotInheritable Class FieldNames
    ''' <summary>
    ''' Page and PDF titles both read and write S_Title, so one column holds the title of either
    ''' kind of document.
    ''' </summary>
    Friend Const PAGE_TITLE As String = DataColumnNames.Title
    Friend Const PDF_TITLE As String = DataColumnNames.Title
    Friend Const SHORTPAGE_TITLE As String = DataColumnNames.ShortTitle
    Friend Const KEYWORDS As String = DataColumnNames.Keywords
    Friend Const DESCRIPTION As String = DataColumnNames.Description
    Friend Const AREA As String = DataColumnNames.Area
    Friend Const CUSTOMMETADATAMATCHES As String = DataColumnNames.CustomMetaData
End Class

Friend NotInheritable Class databaseFields
    Friend Const URL As String = DataColumnNames.FullUrl
    Friend Const Indexed As String = DataColumnNames.IndexDocument
    Friend Const Pagerank As String = "S_PageRank"
End Class

''' <summary>Table names of the index data set.</summary>
Friend NotInheritable Class collectionNames
    ''' <summary>
    ''' Lang.Schema_ValuesTable and Lang.Schema_ConfigTable take these values, so the SQL table
    ''' names follow them.
    ''' </summary>
    Friend Const Index As String = "SearchIndex"
    Friend Const Configuration As String = "Global"
End Class

Friend NotInheritable Class searchConstants
    ''' <summary>
    ''' This is the name of the areas table that InitDataSetSchemaWithStemmedFields adds.
    ''' </summary>
    Friend Const Area As String = "Areas"
End Class

''' <summary>Keys of DataColumn.ExtendedProperties.</summary>
Friend NotInheritable Class ExtendedProperties
    ''' <summary>
    ''' AddQuerierFields adds a computed field:NAME copy for each column that carries this key.
    ''' </summary>
    Friend Const CustomMetadata As String = "CustomMetadata"
End Class

Friend NotInheritable Class WhiteSpaceTokens
    Friend Const Space As String = " "
    Friend Const CarriageReturn As String = vbCr
    ''' <summary>
    ''' The token for a line break is a plain space, the same text as Space.
    ''' </summary>
    Friend Const BrToken As String = " "
    Friend Const HardSpace As String = "&nbsp;"
    Friend Const WordBreak As String = "<wbr>"
End Class

Friend NotInheritable Class ErrorMessages
    Friend Const ENCRYPTED As String = "The document is encrypted."
    Friend Const IMAGE_ONLY As String = "The document holds images only."
    Friend Const SCRIPT_TIMEOUT_NOT_EXTENDED As String = "The script timeout could not be extended."
End Class

Friend NotInheritable Class FollowIndexTokens
    Friend Const NoIndexNoFollow As String = "none,"
    Friend Const NoIndex As String = "noindex,"
    Friend Const NoFollow As String = "nofollow,"
    ''' <summary>
    ''' AllowFollow and MetaTagInfo begin with a comma and a space, so they read as continuations of
    ''' a text that starts with AllowIndex.
    ''' </summary>
    Friend Const AllowIndex As String = "Index: "
    Friend Const AllowFollow As String = ", follow: "
    Friend Const MetaTagInfo As String = ", robots meta: "
End Class

Friend NotInheritable Class RegexList
    Friend Const NEWLINES As String = "[\r\n]"
    ''' <summary>
    ''' The .*? is lazy, so a match stops at the first closing tag. Without RegexOptions.Singleline
    ''' the dot does not cross a line break.
    ''' </summary>
    Friend Const INCLUDE_CONTENTS_BETWEEN As String = "<head.*?</head>"
    ''' <summary>
    ''' The \1 backreference makes the closing tag repeat the opening name, so
    ''' &lt;script&gt;…&lt;/script&gt; matches but &lt;script&gt;…&lt;/style&gt; does not.
    ''' </summary>
    Friend Const INCLUDE_CONTENTS_BETWEEN_ELEMENTS As String = "<(script|style|noscript|select)[^>]*>.*?</\1>"
    Friend Const INCLUDE_CONTENTS_BETWEEN_COMMENTS As String = "<!--.*?-->"
    ''' <summary>
    ''' This matches a whole link together with its text, up to the first closing a tag.
    ''' </summary>
    Friend Const EXCLUDE_ANCHOR_TAGS As String = "<a\s[^>]*>.*?</a[^>]*>"
    ''' <summary>
    ''' Only lower-case names match unless the regex is run with RegexOptions.IgnoreCase. This
    ''' pattern needs whitespace after the name, and the next one forbids it.
    ''' </summary>
    Friend Const EXCLUDE_OPENING_TAGS_WITH_ATTRIBS As String = "<[a-z][a-z0-9]*\s[^>]*>"
    Friend Const EXCLUDE_OPENING_TAGS_WITHOUT_ATTRIBS As String = "<[a-z][a-z0-9]*>"
    Friend Const EXCLUDE_CLOSING_TAGS As String = "</[a-z][a-z0-9]*\s*>"
    ''' <summary>
    ''' There are two alternatives: a tag closed with /&gt;, and a &lt;! declaration such as a
    ''' doctype.
    ''' </summary>
    Friend Const EXCLUDE_SELF_CLOSING_TAGS As String = "<[a-z][a-z0-9]*[^>]*/>|<![^>]*>"
    ''' <summary>
    ''' This matches namespaced tags such as &lt;o:p&gt; or &lt;/o:p&gt;, and decimal character
    ''' references such as &amp;#160;.
    ''' </summary>
    Friend Const EXCLUDE_WORD_TAGS_AND_NUMBERS As String = "</?[a-z]+:[^>]*>|&#\d+;"
End Class

Friend NotInheritable Class ClassConstants
    Friend Const NBSP As String = "&nbsp;"
    Friend Const WHITE_SPACE As String = " "
End Class

''' <summary>Markup and settings of the Express integrator.</summary>
Friend NotInheritable Class ProjectVariables
    Friend Const FormID As String = "form1"
    Friend Const Api As String = "/sitesearch/"
    Friend Const IframeStartTag As String = "<iframe class=""sitesearch-integrator"" frameborder=""0"" src="""
    Friend Const VariableStartTag As String = "&amp;vars="
    Friend Const InfoStart As String = "integrator"
    Friend Const IframeText As String = "Your browser does not show frames."
    Friend Const IframeEndTag As String = "</iframe>"
    Friend Const SubmitStatementKey As String = "SiteSearchIntegrator"
    Friend Const SubmitStatement As String = "return true;"
    Friend Const ExpressVer As String = "SiteSearch_ExpressVersion"
    Friend Const ProductVersion As String = "1.0"
End Class

Friend NotInheritable Class GZipConstants
    ''' <summary>
    ''' Holds the two gzip ID bytes 1F and 8B as one 16-bit value, with the first byte high.
    ''' </summary>
    Friend Shared ReadOnly GZIP_MAGIC As Integer = &H1F8B
End Class
