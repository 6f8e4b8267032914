Option Strict On
Option Explicit On 

Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Text
Imports System.Web
Imports System.Xml

Namespace Indexer.DocumentParsers

    ''' <summary>
    ''' Pulls fields out of page text by plain index searches. Each parser takes the original text
    ''' and its lowered copy: positions are found in the lowered copy and used to cut the original,
    ''' so both must have the same length and alignment.
    ''' </summary>
    Friend Class HtmlTools


        ''' <summary>
        ''' Each begin marker must be followed by the end markers, or Substring gets a negative
        ''' length and throws. The key is also used as an XML element name, so CreateElement throws
        ''' when it is not a valid XML name. Nothing here catches either exception.
        ''' </summary>
        Friend Shared Sub ParseCustomMetaData(ByVal currentDataRow As DataRow, ByVal responseText As String, ByVal loweredText As String)

            System.Diagnostics.Debug.WriteLine("HtmlTools:ParseCustomMetaData")

            ' Set default to empty
            currentDataRow(FieldNames.CUSTOMMETADATAMATCHES) = ""

            ' Store starting location
            Dim beginSearchLocation As String = CustomMetaDataBeginSearchLocation

            ' Start the searching from the top
            Dim startIndex As Integer = loweredText.IndexOf(beginSearchLocation)

            ' Loop through all occurances
            Do While startIndex > -1

                ' Find end of this key
                Dim endIndex As Integer = loweredText.IndexOf(CustomMetaDataEndMetaSearchLocation, startIndex + beginSearchLocation.Length - 1)

                ' Get key
                Dim key As String = responseText.Substring(startIndex + beginSearchLocation.Length, endIndex - startIndex - beginSearchLocation.Length)

                ' Find end of first meta
                Dim startSearchLocationForEndOfMeta As Integer = loweredText.IndexOf(CustomMetaDataEndMetaSearchLocation2, endIndex + 1) + 1
                ' The value runs from just after the second end marker up to the third.
                Dim endIndexForValue As Integer = loweredText.IndexOf(CustomMetaDataEndMetaSearchLocation3, startSearchLocationForEndOfMeta)

                ' Get value
                Dim value As String = responseText.Substring(startSearchLocationForEndOfMeta, endIndexForValue - startSearchLocationForEndOfMeta)

                ' New column, ad add to columns metadata if needed
                If Not currentDataRow.Table.Columns.Contains(key) Then
                    ' The column is added to the whole table, so rows that never had this key hold
                    ' DBNull in it.
                    currentDataRow.Table.Columns.Add(New DataColumn(key, GetType(String)))
                    ' The flag tells custom metadata columns apart from the fixed ones.
                    currentDataRow.Table.Columns(key).ExtendedProperties.Add(ExtendedProperties.CustomMetadata, True)
                End If
                ' A key repeated on one page overwrites the column value, but the XML below gets
                ' one element per occurrence.
                currentDataRow(key) = value

                ' Update the matches column
                If currentDataRow(FieldNames.CUSTOMMETADATAMATCHES).ToString.Length > 0 Then

                    ' We have already added some fields, lets append to those
                    Dim matchesXml As New XmlDocument
                    ' The matches field starts empty and only this loop writes it, so it always
                    ' holds a CustomFields root when it is non-empty.
                    matchesXml.LoadXml(currentDataRow(FieldNames.CUSTOMMETADATAMATCHES).ToString)
                    Dim rootElement As XmlElement = CType(matchesXml.GetElementsByTagName("CustomFields")(0), XmlElement)
                    Dim fieldElement As XmlElement = matchesXml.CreateElement(key)
                    fieldElement.InnerText = value
                    rootElement.AppendChild(fieldElement)
                    currentDataRow(FieldNames.CUSTOMMETADATAMATCHES) = matchesXml.OuterXml

                Else

                    ' This is the first pass so set up our xml string
                    Dim matchesXml As New XmlDocument
                    Dim rootElement As XmlElement = matchesXml.CreateElement("CustomFields")
                    matchesXml.AppendChild(rootElement)
                    Dim fieldElement As XmlElement = matchesXml.CreateElement(key)
                    fieldElement.InnerText = value
                    rootElement.AppendChild(fieldElement)
                    currentDataRow(FieldNames.CUSTOMMETADATAMATCHES) = matchesXml.OuterXml

                End If

                ' Get next one
                startIndex = loweredText.IndexOf(beginSearchLocation, startIndex + 1)

            Loop

        End Sub


        ''' <summary>
        ''' The area is the text between the begin and end markers. It stays empty when no begin
        ''' marker is found.
        ''' </summary>
        Friend Shared Sub ParseAreaInformation(ByVal currentDataRow As DataRow, ByVal responseText As String, ByVal loweredText As String)

            System.Diagnostics.Debug.WriteLine("HtmlTools:ParseAreaInformation")

            ' Set default to empty
            currentDataRow(FieldNames.AREA) = ""

            ' Store starting location
            Dim beginSearchLocation As String = AreaInformationBeginSearchLocation

            ' Start the searching from the top
            Dim startIndex As Integer = loweredText.IndexOf(beginSearchLocation)

            If loweredText.Length > beginSearchLocation.Length Then
                ' This search also runs when the begin marker is missing, but its result is only
                ' used when the marker was found.
                Dim endSearchLocationForClose As Integer = loweredText.IndexOf(AreaInformationEndMetaSearchLocation, startIndex + beginSearchLocation.Length)
                ' The test is > 0, so a marker at the very start of the text counts as absent.
                If startIndex > 0 Then
                    currentDataRow(FieldNames.AREA) = responseText.Substring(startIndex + beginSearchLocation.Length, endSearchLocationForClose - startIndex - beginSearchLocation.Length)
                End If
            End If

        End Sub


        ''' <summary>
        ''' Cuts any space-separated word longer than 19 characters into 19-character chunks joined
        ''' by WordBreak. For example, a 45-character word becomes 19 + WordBreak + 19 + WordBreak +
        ''' 7. On any exception, such as a null text, the input is returned unchanged.
        ''' </summary>
        Friend Shared Function SafeguardText(ByVal text As String) As String

            System.Diagnostics.Debug.WriteLine("HtmlTools:SafeguardText")

            Try

                ' Set wrapping length
                Dim wrapLength As Integer = 19

                ' This will contain our final text
                Dim returnText As New StringBuilder

                ' Go through each word
                For Each word As String In text.Split(" "c)

                    ' Set up our word
                    Dim bigWord As String = word

                    ' Loop until on line is < wrapLength
                    Do While bigWord.Length > wrapLength

                        ' Take out the first chunk
                        returnText.Append(bigWord.Substring(0, wrapLength) & WhiteSpaceTokens.WordBreak)

                        ' What is left over
                        bigWord = bigWord.Substring(wrapLength)

                    Loop

                    ' Add our remainder
                    returnText.Append(bigWord & WhiteSpaceTokens.Space)

                Next

                ' Return
                Return returnText.ToString.Trim

            Catch

                ' There was a problem
                Return text

            End Try

        End Function


        Friend Shared Sub ParseTitle(ByVal currentDataRow As DataRow, ByVal responseText As String, ByVal loweredText As String, ByVal documentType As DocumentTypes, ByVal extractedTitle As String, ByVal enablePdfTitleParsingFromMetadata As Boolean)

            ' Check for title from document
            If Not extractedTitle Is Nothing AndAlso extractedTitle.Length > 0 Then
                ' With a metadata title this returns early. PAGE_TITLE and SHORTPAGE_TITLE are not
                ' set at all on this path.
                If enablePdfTitleParsingFromMetadata Then
                    currentDataRow(FieldNames.PDF_TITLE) = extractedTitle
                    Return
                End If
            End If

            ' Set default to empty
            currentDataRow(FieldNames.PAGE_TITLE) = ""

            ' Title is different across each document type
            If documentType = DocumentTypes.HTML Then

                ' HTML page, get the title
                Dim tagLocationStart As Integer = loweredText.IndexOf(TitleBeginSearchLocation)
                ' The end tag is searched from the start of the text, not from after the begin
                ' tag.
                Dim tagLocationEnd As Integer = loweredText.IndexOf(TitleEndSearchLocation)
                ' The test is > 0, so a title tag at position 0 is treated as missing.
                If tagLocationStart > 0 Then
                    Dim title As String = responseText.Substring(tagLocationStart + TitleBeginSearchLocation.Length, tagLocationEnd - tagLocationStart - TitleBeginSearchLocation.Length)
                    Try
                        ' Get rid of meta params
                        If title.IndexOf(TitleMetaParametersSearch) > -1 Then
                            ' Drops everything up to and including the first
                            ' TitleMetaParametersEndSearch. A failure keeps the title as found.
                            title = title.Substring(title.IndexOf(TitleMetaParametersEndSearch) + 1)
                        End If
                    Catch
                    End Try
                    currentDataRow(FieldNames.PAGE_TITLE) = title
                End If

            Else

                ' PDF, try and extract top few word for title
                Dim returnPosition As Integer = responseText.IndexOf(WhiteSpaceTokens.CarriageReturn)
                ' A non-HTML title is its first line, used only when the line break comes before
                ' position 255; otherwise the title stays empty and falls through to "(untitled)".
                If returnPosition > -1 Then

                    ' Found white space meaning there is a title (ie not empty)
                    If returnPosition < 255 Then

                        ' Valid
                        Dim title As String = responseText.Substring(0, returnPosition)
                        currentDataRow(FieldNames.PAGE_TITLE) = title

                    End If

                Else

                    ' With no line break, the whole text becomes the title only when it is under
                    ' 150 characters. The two error messages map to fixed labels instead.
                    If responseText.Length < 150 Then

                        If responseText = ErrorMessages.ENCRYPTED Then

                            ' Empty PDF due to security policy restriction
                            currentDataRow(FieldNames.PAGE_TITLE) = documentType.ToString & " (encrypted)"

                        ElseIf responseText = ErrorMessages.IMAGE_ONLY Then

                            ' Empty PDF due to being just an image
                            currentDataRow(FieldNames.PAGE_TITLE) = documentType.ToString & " (image only)"

                        Else

                            ' For any other reason we just return the whole thing
                            currentDataRow(FieldNames.PAGE_TITLE) = responseText
                        End If

                    End If

                End If

                ' Generate name if title missing
                If currentDataRow(FieldNames.PAGE_TITLE).ToString.Trim.Length = 0 Then
                    ' Only the non-HTML branch gets this fallback; an HTML page without a title
                    ' keeps an empty title.
                    currentDataRow(FieldNames.PAGE_TITLE) = documentType.ToString & " (untitled)"
                End If

            End If

            ' Shorten if necessary
            Dim sTitle As String = currentDataRow(FieldNames.PAGE_TITLE).ToString
            ' For example, a 60-character title becomes its first 50 characters plus "..." (53 in
            ' all).
            If sTitle.Length > 50 Then
                sTitle = sTitle.Substring(0, 50) & "..."
            End If
            currentDataRow(FieldNames.SHORTPAGE_TITLE) = sTitle

        End Sub


        ''' <summary>
        ''' Turns a link found on pageName into a site path without a leading slash. Absolute links
        ''' to other hosts are returned as they are.
        ''' </summary>
        Friend Shared Function FixUrlFound(ByVal pageName As String, ByVal urlFound As String, ByVal serverNameWithoutPort As String, ByVal automaticallyFixUrls As Boolean, ByVal enableHttpsIndexing As Boolean) As String

            System.Diagnostics.Debug.WriteLine("HtmlTools:FixUrlFound")

            Dim currentDir As String = pageName

            ' Check to see if the URL found is on the current server
            If urlFound.ToLower.StartsWith(If(enableHttpsIndexing, HTTPS_STRING, HTTP_STRING) & serverNameWithoutPort.ToLower) Then

                ' Remove the domain name and just use the page itself
                Try
                    Dim firstSlashAfterDomainName As Integer = urlFound.IndexOf(FORWARD_SLASH, 8)

                    ' Not handling case where URL matched perfectly, eg www.site.com
                    If firstSlashAfterDomainName = -1 Then
                        ' A URL that is only scheme and host gets a slash appended, so the result
                        ' is the site root.
                        urlFound &= FORWARD_SLASH
                        firstSlashAfterDomainName = urlFound.IndexOf(FORWARD_SLASH, 8)
                    End If
                    ' If this fails, the URL is left as found.
                    urlFound = urlFound.Substring(firstSlashAfterDomainName)
                Catch
                    ' Just exit, it probably is a site index
                End Try

            End If

            ' Does the URL start with a forward slash?
            If Not urlFound.StartsWith(FORWARD_SLASH) Then

                ' Get the directory part of the name
                currentDir = currentDir.Substring(0, currentDir.LastIndexOf(FORWARD_SLASH)) & FORWARD_SLASH

                ' Remove first backslash
                If currentDir.StartsWith(BACK_SLASH) Then
                    currentDir = currentDir.Substring(1)
                End If

                ' Strip off last slash
                If currentDir.EndsWith(FORWARD_SLASH) Then
                    currentDir = currentDir.Substring(0, currentDir.Length - 1)
                End If

                ' Remove ../ from the start of the url
                Do While urlFound.IndexOf(TWO_PERIODS_AND_SLASH) = 0
                    ' Each leading parent marker drops one directory. For example, "docs/guide"
                    ' with "../../x.aspx" goes to "docs", then "".
                    urlFound = urlFound.Remove(0, TWO_PERIODS_AND_SLASH.Length)
                    If currentDir.Length > 1 Then
                        If currentDir.LastIndexOf(FORWARD_SLASH) > -1 Then
                            currentDir = currentDir.Substring(0, currentDir.LastIndexOf(FORWARD_SLASH))
                        Else
                            currentDir = ""
                        End If
                    End If
                Loop

                ' If the url found does not start with http or ftp then add the base to the beginning
                If Not urlFound.ToLower.StartsWith(HTTP_STRING) AndAlso Not urlFound.ToLower.StartsWith(FTP_STRING) Then

                    ' It is a relative depth link, add current path
                    ' to beginning of the links from this page
                    urlFound = FORWARD_SLASH & currentDir & FORWARD_SLASH & urlFound

                    ' Remove any ambiquities
                    urlFound = urlFound.Replace(DOUBLE_FORWARD_SLASH, FORWARD_SLASH)

                End If

            End If

            ' user docs for IIS say both should look for file in both places ie.test.aspx, test/ -- this is a problem for those that have
            ' IIS set to serve "test.aspx" as a default document. bring in "extra" level of indexing so that users can turn it on/off.
            If automaticallyFixUrls Then
                ' Applied only when the option is on, so sites serving a page both ways can keep
                ' the original form.
                urlFound = urlFound.Replace(DEFAULT_PAGE_PATH & FORWARD_SLASH, FORWARD_SLASH)
            End If

            ' If encoded url found name begins with "/" then remove
            If urlFound.StartsWith(FORWARD_SLASH) Then
                ' For example, "/docs/a.aspx" becomes "docs/a.aspx".
                urlFound = urlFound.Substring(1)
            End If

            Return urlFound

        End Function


        Friend Shared Function InitiallyCleanText(ByVal responseText As String) As String

            System.Diagnostics.Debug.WriteLine("HtmlTools:InitiallyCleanText")

            ' Replace all the extra white space for our info
            Dim cp As CompareInfo = CultureInfo.InvariantCulture.CompareInfo

            ' One Replace pass can leave new double spaces behind, so this repeats until the
            ' ordinal search finds none.
            Do While cp.IndexOf(responseText, DOUBLE_WHITE_SPACE, CompareOptions.Ordinal) > -1
                responseText = responseText.Replace(DOUBLE_WHITE_SPACE, SINGLE_WHITE_SPACE)
            Loop

            ' This trim is important in matching whole word at the start of a search only
            If responseText.StartsWith(SINGLE_WHITE_SPACE) Then
                responseText = responseText.Substring(2)
            End If

            Return responseText

        End Function


        Friend Shared Function CleanText(ByVal responseText As String, ByVal indexAnchorTagText As Boolean) As String

            System.Diagnostics.Debug.WriteLine("HtmlTools:CleanText")

            ' The pdf may have added newlines if it had wordwrapping for this line so
            ' lets strip the page of newlines so that we can catch everything on the page
            Dim textPageContentsWithNewlines As String = Misc.Tools.RegexReplace(responseText, RegexList.NEWLINES, "")

            ' Strip out tags and double spaces
            Dim textPageContents As String = Misc.Tools.RegexReplace(textPageContentsWithNewlines, RegexList.INCLUDE_CONTENTS_BETWEEN, "")
            textPageContents = Misc.Tools.RegexReplace(textPageContents, RegexList.INCLUDE_CONTENTS_BETWEEN_ELEMENTS, "")
            textPageContents = Misc.Tools.RegexReplace(textPageContents, RegexList.INCLUDE_CONTENTS_BETWEEN_COMMENTS, "")

            ' Note that this MUST come before table stripping otherwise we will not get
            ' the same results when indexing a whole page or the results of an include
            If indexAnchorTagText Then
                ' This code is pretty fast, fast enough for anchor tag stripping.
                textPageContents = New Regex("<a [^>]*href[^>]*>(.*?)</a[^>]*>", RegexOptions.IgnoreCase).Replace(textPageContents, "$1")
            Else
                ' This code is very slow when removing long anchor tags and was causing
                ' massive delays when indexing a PDF if the PDF had too may lines.
                ' We check if anchor tags should be removed before we strip them out
                ' because it drastically improves performance
                textPageContents = Misc.Tools.RegexReplace(textPageContents, RegexList.EXCLUDE_ANCHOR_TAGS, "")
            End If

            ' The rest of this is pretty fast.
            textPageContents = Misc.Tools.RegexReplace(textPageContents, RegexList.EXCLUDE_OPENING_TAGS_WITH_ATTRIBS, "")
            textPageContents = Misc.Tools.RegexReplace(textPageContents, RegexList.EXCLUDE_OPENING_TAGS_WITHOUT_ATTRIBS, "")
            textPageContents = Misc.Tools.RegexReplace(textPageContents, RegexList.EXCLUDE_CLOSING_TAGS, "")
            textPageContents = Misc.Tools.RegexReplace(textPageContents, RegexList.EXCLUDE_SELF_CLOSING_TAGS, "")
            textPageContents = Misc.Tools.RegexReplace(textPageContents, RegexList.EXCLUDE_WORD_TAGS_AND_NUMBERS, "")

            textPageContents = textPageContents.Replace(SPECIAL_CODE_FOR_SPACE, NO_CHAR)

            textPageContents = textPageContents.Replace(WhiteSpaceTokens.CarriageReturn, WhiteSpaceTokens.BrToken)
            textPageContents = textPageContents.Replace(WhiteSpaceTokens.HardSpace, WhiteSpaceTokens.Space)

            ' Find and replace double spaces
            For i As Integer = 0 To 99
                textPageContents = textPageContents.Replace(DOUBLE_WHITE_SPACE, SINGLE_WHITE_SPACE)
            Next

            ' Non-breaking Space
            For i As Integer = 0 To 99

                textPageContents = textPageContents.Replace(ClassConstants.NBSP, WhiteSpaceTokens.Space)

                ' Space
                textPageContents = textPageContents.Replace(NBSP_CHAR, SINGLE_WHITE_SPACE)
                ' Fix common encoding issue for telling a 'space'
                textPageContents = textPageContents.Replace(MISREAD_NBSP_CHARS, SINGLE_WHITE_SPACE)

                ' Single quote
                textPageContents = textPageContents.Replace(RIGHT_SINGLE_QUOTE_CHAR, SINGLE_QUOTE)

                ' Dash
                textPageContents = textPageContents.Replace(EN_DASH_CHAR, DASH_CHAR)
            Next

            Return textPageContents

        End Function


        Friend Shared Function ExtractLinkText(ByVal responseText As String, ByVal currentIndex As Integer) As String

            System.Diagnostics.Debug.WriteLine("HtmlTools:ExtractLinkText")

            Dim sLinkText As String = ""
            ' A currentIndex at or past the end of the text gives an empty string.
            If responseText.Length > currentIndex Then

                ' From the start and get text to end of page
                sLinkText = responseText.Substring(currentIndex)

                ' First find the end of the tag
                Dim endOfTagIndex As Integer = sLinkText.IndexOf(TAG_END)

                ' Did we find it?
                If endOfTagIndex > -1 Then

                    ' Yes, clean from beginning of link text tag
                    sLinkText = sLinkText.Substring(endOfTagIndex + 1)

                    ' Find next close tag (which means end of link)
                    Dim startOfClosingTagIndex As Integer = sLinkText.IndexOf(CLOSE_TAG_ANCHOR_TEXT)

                    If startOfClosingTagIndex > -1 Then

                        ' Got end of link, just get text
                        sLinkText = sLinkText.Substring(0, startOfClosingTagIndex).Trim

                        ' Remove anything after within link
                        Dim singleQuote As String = QUOTE_CHAR & NO_CHAR
                        Dim doubleQuote As String = DOUBLE_QUOTE_CHAR & NO_CHAR

                        Dim singleQuoteIndex As Integer = sLinkText.IndexOf(singleQuote)
                        Dim doubleQuoteIndex As Integer = sLinkText.IndexOf(doubleQuote)

                        ' A single-quoted part wins over a double-quoted one. A quote at position
                        ' 0 is ignored because the test is > 0.
                        If singleQuoteIndex > 0 Then

                            ' Find link
                            Dim nextSingleQuoteIndex As Integer = sLinkText.IndexOf(QUOTE_CHAR, singleQuoteIndex + singleQuote.Length)

                            If nextSingleQuoteIndex <> -1 Then

                                ' Got end
                                sLinkText = sLinkText.Substring(singleQuoteIndex + singleQuote.Length, nextSingleQuoteIndex - singleQuoteIndex - singleQuote.Length)
                            End If

                        ElseIf doubleQuoteIndex > 0 Then

                            ' Find link
                            Dim nextDoubleQuoteIndex As Integer = sLinkText.IndexOf(DOUBLE_QUOTE_CHAR, doubleQuoteIndex + doubleQuote.Length)

                            If nextDoubleQuoteIndex <> -1 Then

                                ' Got end
                                sLinkText = sLinkText.Substring(doubleQuoteIndex + doubleQuote.Length, nextDoubleQuoteIndex - doubleQuoteIndex - doubleQuote.Length)
                            End If

                        Else

                            ' Nope, no quotes find spaces
                            Dim spaceIndex As Integer = sLinkText.IndexOf(WhiteSpaceTokens.Space)
                            If spaceIndex > -1 Then
                                sLinkText = sLinkText.Substring(0, spaceIndex)
                            End If

                        End If

                    Else

                        ' Not found
                        sLinkText = ""

                    End If

                Else

                    ' Not found
                    sLinkText = ""

                End If

            End If

            Return sLinkText

        End Function


        ''' <summary>
        ''' Both flags start True and can only be turned off here. The three checks are independent,
        ''' so the matches add up.
        ''' </summary>
        Friend Shared Sub ParseRobotsMetaInformation(ByVal responseText As String, ByVal loweredText As String, ByRef allowIndex As Boolean, ByRef allowFollow As Boolean)

            System.Diagnostics.Debug.WriteLine("HtmlTools:ParseRobotsMetaInformation")

            ' On by default
            allowIndex = True
            allowFollow = True

            Dim beginSearchLocation As String = RobotsMetaInformationBeginSearchLocation

            ' Start the searching from the top
            Dim startIndex As Integer = loweredText.IndexOf(beginSearchLocation)

            If loweredText.Length > beginSearchLocation.Length Then
                Dim endSearchLocationForClose As Integer = loweredText.IndexOf(RobotsMetaInformationEndMetaSearchLocation, startIndex + beginSearchLocation.Length)
                ' The test is > 0, so a marker at the very start of the text is treated as
                ' missing.
                If startIndex > 0 Then
                    Dim functionalMetaTagSection As String = responseText.Substring(startIndex + beginSearchLocation.Length, endSearchLocationForClose - startIndex - beginSearchLocation.Length)

                    ' Get our reserved words.
                    functionalMetaTagSection = functionalMetaTagSection.Replace(SPACE, "").Trim.ToLower & COMMA

                    ' Should we index/follow this page?
                    If functionalMetaTagSection.IndexOf(FollowIndexTokens.NoIndexNoFollow) > -1 Then
                        allowIndex = False
                        allowFollow = False
                    End If
                    If functionalMetaTagSection.IndexOf(FollowIndexTokens.NoIndex) > -1 Then
                        allowIndex = False
                    End If
                    If functionalMetaTagSection.IndexOf(FollowIndexTokens.NoFollow) > -1 Then
                        allowFollow = False
                    End If

                    ' Shown only when Configuration.Current.Debug is on.
                    BrivoRa.NET.Debugging.Debugger.Write(FollowIndexTokens.AllowIndex & allowIndex.ToString & FollowIndexTokens.AllowFollow & allowFollow.ToString & FollowIndexTokens.MetaTagInfo & functionalMetaTagSection)
                End If
            End If

        End Sub


        ''' <summary>
        ''' When the text is no longer than a marker, that field is not assigned at all and keeps
        ''' its previous value.
        ''' </summary>
        Friend Shared Sub ParseMetaInformation(ByVal currentDataRow As DataRow, ByVal responseText As String, ByVal loweredText As String)

            System.Diagnostics.Debug.WriteLine("HtmlTools:ParseMetaInformation")

            ' Extract keywords
            Dim beginSearchLocation As String = MetaKeywordBeginSearchLocation
            Dim startIndex As Integer = loweredText.IndexOf(beginSearchLocation)
            Dim endSearchLocationForClose As Integer
            If loweredText.Length > beginSearchLocation.Length Then
                endSearchLocationForClose = loweredText.IndexOf(MetaKeywordEndMetaSearchLocation, startIndex + beginSearchLocation.Length)
                If startIndex > 0 Then
                    currentDataRow(FieldNames.KEYWORDS) = responseText.Substring(startIndex + beginSearchLocation.Length, endSearchLocationForClose - startIndex - beginSearchLocation.Length)
                Else
                    currentDataRow(FieldNames.KEYWORDS) = ""
                End If
            End If

            ' Extract description
            Dim beginSearchLocationDescription As String = MetaDescriptionBeginSearchLocation
            Dim startIndexDescription As Integer = loweredText.IndexOf(beginSearchLocationDescription)
            If loweredText.Length > beginSearchLocationDescription.Length Then
                Dim endSearchLocationForCloseDescription As Integer = loweredText.IndexOf(MetaDescriptionEndMetaSearchLocation, startIndexDescription + beginSearchLocationDescription.Length)
                If startIndexDescription > 0 Then
                    currentDataRow(FieldNames.DESCRIPTION) = responseText.Substring(startIndexDescription + beginSearchLocationDescription.Length, endSearchLocationForCloseDescription - startIndexDescription - beginSearchLocationDescription.Length)
                Else
                    currentDataRow(FieldNames.DESCRIPTION) = ""
                End If
            End If

        End Sub


    End Class

End Namespace
