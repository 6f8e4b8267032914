''' <summary>
''' Text pieces that the parsers, tools and debugger use without a class name.
''' </summary>
Friend Module TextTokens
    ' Markup searched for by HtmlTools
    Friend Const TitleBeginSearchLocation As String = "<title>"
    Friend Const TitleEndSearchLocation As String = "</title>"
    Friend Const TitleMetaParametersSearch As String = ">"
    Friend Const TitleMetaParametersEndSearch As String = ">"
    ''' <summary>
    ''' These searches are literal. They find only a meta tag written with name first, in this
    ''' letter case and with double quotes, and the value ends at the next double quote.
    ''' </summary>
    Friend Const MetaKeywordBeginSearchLocation As String = "<meta name=""keywords"" content="""
    Friend Const MetaKeywordEndMetaSearchLocation As String = """"
    Friend Const MetaDescriptionBeginSearchLocation As String = "<meta name=""description"" content="""
    Friend Const MetaDescriptionEndMetaSearchLocation As String = """"
    Friend Const RobotsMetaInformationBeginSearchLocation As String = "<meta name=""robots"" content="""
    Friend Const RobotsMetaInformationEndMetaSearchLocation As String = """"
    Friend Const AreaInformationBeginSearchLocation As String = "<meta name=""area"" content="""
    Friend Const AreaInformationEndMetaSearchLocation As String = """"
    ''' <summary>
    ''' Uses the same prefix as Lang.Schema_FieldColumnPrefix, and the field name follows it in the
    ''' tag.
    ''' </summary>
    Friend Const CustomMetaDataBeginSearchLocation As String = "<meta name=""field:"
    Friend Const CustomMetaDataEndMetaSearchLocation As String = """"
    ''' <summary>
    ''' All three end markers are one double quote.
    ''' </summary>
    Friend Const CustomMetaDataEndMetaSearchLocation2 As String = """"
    Friend Const CustomMetaDataEndMetaSearchLocation3 As String = """"

    ' URLs
    Friend Const HTTP_STRING As String = "http://"
    Friend Const HTTPS_STRING As String = "https://"
    Friend Const FTP_STRING As String = "ftp://"
    Friend Const FORWARD_SLASH As String = "/"
    Friend Const DOUBLE_FORWARD_SLASH As String = "//"
    Friend Const BACK_SLASH As String = "\"
    Friend Const TWO_PERIODS_AND_SLASH As String = "../"
    Friend Const DEFAULT_PAGE_PATH As String = "/default.aspx"

    ' Characters and white space
    Friend Const SPACE As String = " "
    Friend Const SINGLE_WHITE_SPACE As String = " "
    Friend Const DOUBLE_WHITE_SPACE As String = "  "
    Friend Const COMMA As String = ","
    Friend Const NO_CHAR As String = ""
    ''' <summary>
    ''' Decimal character reference for the non-breaking space, code point 160, the same character
    ''' as NBSP_CHAR.
    ''' </summary>
    Friend Const SPECIAL_CODE_FOR_SPACE As String = "&#160;"
    Friend Const NBSP_CHAR As String = ChrW(160)
    ''' <summary>A non-breaking space whose UTF-8 bytes were read as single characters.</summary>
    Friend Const MISREAD_NBSP_CHARS As String = ChrW(194) & ChrW(160)
    ''' <summary>
    ''' This is U+2019, and the next line is U+2013.
    ''' </summary>
    Friend Const RIGHT_SINGLE_QUOTE_CHAR As String = ChrW(8217)
    Friend Const EN_DASH_CHAR As String = ChrW(8211)
    Friend Const DASH_CHAR As String = "-"
    Friend Const TAG_END As String = ">"
    Friend Const CLOSE_TAG_ANCHOR_TEXT As String = "</a"
    Friend Const QUOTE_CHAR As String = "'"
    Friend Const DOUBLE_QUOTE_CHAR As String = """"
    Friend Const BR_TAG As String = "<br/>"
    Friend Const CARRIAGE_RETURN_LINE_FEED As String = vbCrLf
    Friend Const LINE_FEED As String = vbLf
    Friend Const SINGLE_QUOTE As String = "'"
    ''' <summary>
    ''' Two single quotes stand for one quote inside a SQL string literal.
    ''' </summary>
    Friend Const DOUBLE_SINGLE_QUOTES As String = "''"
    Friend Const HTML_ENCODED_CHAR_REF_PREFIX As String = "&#"
    Friend Const OPEN_SQUARE_BRACKET As String = "["
    Friend Const CLOSED_SQUARE_BRACKET As String = "]"
    ''' <summary>
    ''' Replacing [ by [[] and then ] by []] would also rewrite the bracket just added, turning [
    ''' into [[[]]. Swapping both brackets for these ChrW(1)-framed tokens first keeps the two
    ''' escapes apart.
    ''' </summary>
    Friend Const OPEN_SQUARE_BRACKET_TOKEN As String = ChrW(1) & "open" & ChrW(1)
    Friend Const CLOSED_SQUARE_BRACKET_TOKEN As String = ChrW(1) & "close" & ChrW(1)
    Friend Const ESCAPED_OPEN_SQUARE_BRACKET As String = "[[]"
    Friend Const ESCAPED_CLOSED_SQUARE_BRACKET As String = "[]]"
    Friend Const ASTERISK As String = "*"
    ''' <summary>
    ''' LIKE matches a bracketed wildcard as itself: [%] matches a percent sign and [*] matches an
    ''' asterisk.
    ''' </summary>
    Friend Const ESCAPED_ASTERISK As String = "[*]"
    Friend Const PERCENT As String = "%"
    Friend Const ESCAPED_PERCENT As String = "[%]"

    ' Exception e-mail
    Friend Const NO_REPLY_EMAIL As String = "noreply@localhost"
    ''' <summary>
    ''' Ends with a space, so text appended to the subject stays apart.
    ''' </summary>
    Friend Const EXCEPTION_EMAIL_SUBJECT As String = "Site search exception on "
    Friend Const EXCEPTION_EMAIL_HEADER1 As String = "Message: "
    ''' <summary>
    ''' The later headers begin with vbCrLf, so each starts its own line of the message body.
    ''' </summary>
    Friend Const EXCEPTION_EMAIL_HEADER2 As String = vbCrLf & "Stack trace: "
    Friend Const EXCEPTION_EMAIL_FOOTER1 As String = vbCrLf & "Source: "
End Module
