Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports BrivoRa.NET.Misc

Namespace [Interface]
	''' <summary>
	''' The Search class is where the search functionality and processing implementation actually resides.
	''' </summary>
	''' <remarks>All properties and methods accessible in the Search class were implement in such a manner that
	''' It does not actually depend on page/user control virtual properties. This should allow future inheritance of this class to allow
	''' an extender to easily extend a Page/UserControl with this class.</remarks>
	Public Class Search

#Region "Render Dynamic Content"
		''' <summary>
		''' True once a search term has been given on the page, whichever control asks; the
		''' InformationWhenSearchNotRan control turns the answer round itself.
		''' </summary>
		Overloads Public Shared Function Render(ByVal control As System.Web.UI.Control, ByVal state As searchState)
			Return CBool(Render(control, "hasterm"))
		End Function

		''' <summary>
		''' Dispatches on the keyword in item, compared case-insensitively, and returns a different
		''' kind of value per keyword: a Boolean for "hasterm", an Integer (or 0) for "itemnumber",
		''' a row count string for "hasresults" and strings for the field keywords. A keyword with
		''' no branch here ends in an ArgumentException at the bottom.
		''' </summary>
		Overloads Public Shared Function Render(ByVal control As System.Web.UI.Control, ByVal item As String)
			If item.ToLower.StartsWith("field:") Then
				Dim fromField As Boolean = False
				' Only the EnterpriseUrl and EnterpriseServer license levels unlock "field:"
				' items; any other level gets the red dashed notice markup instead of data.
				If Configuration.Current.License_LicenseLevel = Licensing.LicenseLevel.EnterpriseUrl Then
					fromField = True
				End If
				If Configuration.Current.License_LicenseLevel = Licensing.LicenseLevel.EnterpriseServer Then
					fromField = True
				End If
				If fromField Then
					' The whole item, "field:" prefix included, is passed as the field name, and
					' acceptNull is False, so a value that cannot be read comes back as an empty
					' string rather than Nothing.
					Return FromDataField(item, control, False)
				Else
					Return "<div><br><div style=""padding:3px;border:3px dashed #ff0000;color:#ff0000;font-size:24px;text-align:center"">You need the Enterprise licensing features to access the field API.</div><br></div>"
				End If
			ElseIf item.ToLower = "hasterm" Then
				' Locates the first Settings control on the page, takes the id it names as the
				' search term box, finds that box starting from this control and checks the text
				' left after double quotes are removed. For example, a box holding only "" counts
				' as having no term.
				Return CType(New Misc().RecursiveFindControl(CType(New Misc().RecursiveFindControl(GetType(Settings), control.Page), Settings).SearchTermControl, control), HtmlInputText).Value.Replace("""", "").Length > 0

			ElseIf item.ToLower = "term" Then
				' Question marks are stripped before HTML encoding, so the term can be written
				' straight into markup.
				Return HttpUtility.HtmlEncode(CType(New Misc().RecursiveFindControl(CType(New Misc().RecursiveFindControl(GetType(Settings), control.Page), Settings).SearchTermControl, control), HtmlInputText).Value.Replace("?", ""))

			ElseIf item.ToLower = "hasresults" Then
				' A control without a parent is refused before the upward walk below starts.
				If control.Parent Is Nothing Then
					Throw New Exception("You must be working on a Control or Page object in order to call HasResults.")
				End If

				Dim c As Control = control
				' Climbs the parent chain until it reaches a control whose exact type is one of
				' the two InformationWhenSearch controls, or the Page. Subclasses of those two
				' controls do not stop the walk, because the test compares types with Is rather
				' than TypeOf.
				Do While c.GetType Is GetType(InformationWhenSearchNotRan) = False AndAlso c.GetType Is GetType(InformationWhenSearchRan) = False AndAlso Not TypeOf c Is Page
					c = c.Parent
				Loop

				' The default results control is the one named by the first Settings control found
				' on the page.
				Dim resultsControl As Control = New Misc().RecursiveFindControl(CType(New Misc().RecursiveFindControl(GetType(Settings), control.Page), Settings).ResultsControl, control.Page)

				' An enclosing InformationWhenSearch control that names its own settings control
				' overrides the default, so a page with several searches counts the results tied
				' to that block.
				If Not TypeOf c Is Page AndAlso Not String.IsNullOrEmpty(CType(c, IInformationWhenSearch).SearchSettingsControl) Then
					Dim searchSettings As Settings = CType(New Misc().RecursiveFindControl(CType(c, IInformationWhenSearch).SearchSettingsControl, control.Page), Settings)
					resultsControl = New Misc().RecursiveFindControl(searchSettings.ResultsControl, control.Page)
				End If

				' The count is read from whatever is bound to the grid. A PagedDataSource reports
				' DataSourceCount, the total rows across all pages rather than the rows on the
				' current page. A DataView reports its filtered Count, and a DataTable reports all
				' of its rows.
				If TypeOf resultsControl Is DataGrid Then
					If TypeOf CType(resultsControl, DataGrid).DataSource Is PagedDataSource Then
						Return CType(CType(resultsControl, DataGrid).DataSource, PagedDataSource).DataSourceCount.ToString
					ElseIf TypeOf CType(resultsControl, DataGrid).DataSource Is DataView Then
						Return CType(CType(resultsControl, DataGrid).DataSource, DataView).Count.ToString
					ElseIf TypeOf CType(resultsControl, DataGrid).DataSource Is DataTable Then
						Return CType(CType(resultsControl, DataGrid).DataSource, DataTable).Rows.Count.ToString
					End If
				ElseIf TypeOf resultsControl Is DataList Then
					If TypeOf CType(resultsControl, DataList).DataSource Is PagedDataSource Then
						Return CType(CType(resultsControl, DataList).DataSource, PagedDataSource).DataSourceCount.ToString
					ElseIf TypeOf CType(resultsControl, DataList).DataSource Is DataView Then
						Return CType(CType(resultsControl, DataList).DataSource, DataView).Count.ToString
					ElseIf TypeOf CType(resultsControl, DataList).DataSource Is DataTable Then
						Return CType(CType(resultsControl, DataList).DataSource, DataTable).Rows.Count.ToString
					End If
				ElseIf TypeOf resultsControl Is Repeater Then
					If TypeOf CType(resultsControl, Repeater).DataSource Is PagedDataSource Then
						Return CType(CType(resultsControl, Repeater).DataSource, PagedDataSource).DataSourceCount.ToString
					ElseIf TypeOf CType(resultsControl, Repeater).DataSource Is DataView Then
						Return CType(CType(resultsControl, Repeater).DataSource, DataView).Count.ToString
					ElseIf TypeOf CType(resultsControl, Repeater).DataSource Is DataTable Then
						Return CType(CType(resultsControl, Repeater).DataSource, DataTable).Rows.Count.ToString
					End If
				End If
				' Reached when the results control is not a DataGrid, DataList or Repeater, or
				' when its data source is none of the three handled types.
				Return Nothing

			ElseIf item.ToLower = "pageid" Then
				Return FromDataField("PageID", control, True)

			ElseIf item.ToLower = "itemnumber" Then
				' Any failure, such as a missing ItemNumber column or a value that is not numeric,
				' yields 0. A control that is not one of the three item types yields Nothing.
				Try
					If TypeOf control Is DataGridItem Then
						Return Integer.Parse(DataBinder.Eval(CType(control, DataGridItem).DataItem, "ItemNumber").ToString)
					ElseIf TypeOf control Is DataListItem Then
						Return Integer.Parse(DataBinder.Eval(CType(control, DataListItem).DataItem, "ItemNumber").ToString)
					ElseIf TypeOf control Is RepeaterItem Then
						Return Integer.Parse(DataBinder.Eval(CType(control, RepeaterItem).DataItem, "ItemNumber").ToString)
					End If
				Catch
					Return 0
				End Try
				Return Nothing

			ElseIf item.ToLower = "usage" Then
				' Starts at 100, so an unreadable or non-numeric Usage value shows as 100. A
				' parsed value above 100 is capped; for example 250 becomes "100" while 42 stays
				' "42".
				Dim percent As Integer = 100

				Try
					percent = Integer.Parse(FromDataField("Usage", control, True))

					If percent > 100 Then percent = 100
				Catch
				End Try

				Return percent.ToString

			ElseIf item.ToLower = "title" Then
				' Title and Url are HTML-encoded. Date, Update, ChangeFreq and Priority below are
				' returned as stored.
				Return HttpUtility.HtmlEncode(FromDataField("Title", control, True))

			ElseIf item.ToLower = "date" Then
				Return FromDataField("Date", control, True)

			ElseIf item.ToLower = "update" Then
				Return FromDataField("Update", control, True)

			ElseIf item.ToLower = "changefreq" Then
				Return FromDataField("ChangeFreq", control, True)

			ElseIf item.ToLower = "priority" Then
				Return FromDataField("Priority", control, True)

			ElseIf item.ToLower = "url" Then
				Return HttpUtility.HtmlEncode(FromDataField("Url", control, True))

			ElseIf item.ToLower = "description" Then

#Region "Description"
				Dim content As String = ""
				Dim cleaned As String = ""

				System.Web.HttpContext.Current.Trace.Warn("Starting generate description")

				' With smart summaries on, the Abstract field is the source and the term is
				' highlighted in it. Otherwise the Description field is returned encoded and
				' unchanged.
				If Configuration.Current.GenerateSmartSummary Then
					' The abstract is encoded before highlighting, so the highlight prefix and
					' suffix added later remain live markup instead of being escaped.
					content = HttpUtility.HtmlEncode(FromDataField("Abstract", control, True))

					' This lookup starts from the page, while "hasterm" and "term" above start
					' from the calling control.
					Dim term As String = CType(New Misc().RecursiveFindControl(CType(New Misc().RecursiveFindControl(GetType(Settings), control.Page), Settings).SearchTermControl, control.Page), HtmlInputText).Value

					term = BrivoRa.NET.Misc.Tools.CleanSearchTerm(term)

					If Configuration.Current.HighlightFoundTermPrefix.Length > 0 OrElse Configuration.Current.HighlightFoundTermSuffix.Length > 0 Then
						' With stemming off and whole-word matching on, the term becomes a regex
						' that needs a non-letter or a string edge on each side. It is escaped
						' here, which is why HighlightSearchTerm does not escape it again.
						If Not Configuration.Current.EnableStemming AndAlso Configuration.Current.MatchWholeWordOnly Then
							term = "(?<=[^a-z]+|^)" & System.Text.RegularExpressions.Regex.Escape(term.Replace(" -", "")) & "(?=[^a-z]+|$)"
						End If
						cleaned = HighlightSearchTerm(content, term.Replace(" -", ""), Configuration.Current.HighlightFoundTermPrefix, Configuration.Current.HighlightFoundTermSuffix, Configuration.Current.GenerateSmartSummary, Configuration.Current.EnableStemming, Configuration.Current.MatchWholeWordOnly)
					Else
						' When no highlight prefix or suffix is configured, the result is just the
						' first 255 characters of the encoded abstract, with no summary window and
						' no ellipses.
						cleaned = content.Substring(0, If(content.Length > 255, 255, content.Length))
					End If
				Else
					cleaned = HttpUtility.HtmlEncode(FromDataField("Description", control, True))
				End If

				System.Web.HttpContext.Current.Trace.Warn("Starting generate description")

				Return cleaned

#End Region

			Else
				Throw New ArgumentException("Not understood, did not process => " & item)
			End If
		End Function
#End Region

		''' <summary>Used to highlight a search term or phrase with a given prefix or suffix.</summary>
		''' <param name="content">Content to search for and highlight on.</param>
		''' <param name="term">Term to search for and highlight.</param>
		''' <param name="finalHighlightPrefix">Prefix to put before term.</param>
		''' <param name="finalHighlightSuffix">Suffix to put after term.</param>
		''' <param name="generateSmartSummary">Determines whether or not to generate a smart summary.</param>
		''' <returns>Content with finalHighlightPrefix + term + finalHighlightSuffix</returns>
		Public Shared Function HighlightSearchTerm(ByVal content As String, ByVal term As String, ByVal finalHighlightPrefix As String, ByVal finalHighlightSuffix As String, ByVal generateSmartSummary As Boolean, ByVal enableStemming As Boolean, ByVal matchWholeWordOnly As Boolean) As String
			' Markers that no text holds; ApplyHighlighting swaps them for the final prefix and suffix.
			Dim defaultHighlightPrefix As String = ChrW(2)
			' Together with the prefix marker, each highlighted word becomes prefix + word +
			' suffix, two characters longer than the word, and the recorded offsets below include
			' both markers.
			Dim defaultHighlightSuffix As String = ChrW(3)

			If enableStemming = True Then
				' Stemming mode compares Porter stems, so different forms of a word that share a
				' stem both match the term.
				Dim stemmer As New BrivoRa.NET.Misc.StemmingEngine.PorterStemmer()

				''Remove all new lines
				content = Tools.CleanNewlinesFromText(content)

				''Stem each word of the term.
				Dim terms As String() = term.Split(" ".ToCharArray())
				Dim stemmedTerms(terms.Length - 1) As String
				For i As Integer = 0 To terms.Length - 1
					' Each term word is stemmed and lowercased once, up front. Each content word
					' is lowercased before it is stemmed, so the comparison ignores case.
					stemmedTerms(i) = stemmer.stemTerm(terms(i)).ToLower()
				Next

				''Find words that are a part of the stemmed term and highlight them

				Dim marked As New System.Text.StringBuilder
				Dim termPairs As New ArrayList

				' The content is split on single spaces. A space is put back after every piece, so
				' the marked text keeps the original spacing plus one trailing space.
				For Each word As String In content.Split(" "c)
					Dim found As Boolean = False

					' Ignore empty words in the search
					For i As Integer = 0 To terms.Length - 1
						If word.Length > 0 Then
							Dim leading As String = Nothing
							Dim wordOnly As String = Nothing
							Dim trailing As String = Nothing
							' Splits off leading and trailing punctuation, so only the bare word
							' is stemmed and wrapped in markers while the punctuation stays
							' outside them.
							Tools.ExtractWordAndPunctuation(word, leading, wordOnly, trailing)
							Dim stemmedWord As String = stemmer.stemTerm(wordOnly.ToLower())

							If stemmedWord = stemmedTerms(i) Then
								If leading IsNot Nothing Then
									marked.Append(leading)
								End If
								Dim termPair As New Web.UI.Pair
								' The Pair records the marker span's start and end offsets in
								' marked. For example, content "Running fast" with term "run"
								' gives marked text of marker, "Running", marker, " fast " and a
								' pair of (0, 9).
								termPair.First = marked.Length
								Dim termStart As Integer = marked.Length
								marked.Append(defaultHighlightPrefix)
								marked.Append(wordOnly)
								marked.Append(defaultHighlightSuffix)
								Dim termEnd As Integer = marked.Length
								Debugging.Debugger.Write(Configuration.Current.LocalizationSettings.Text_TermStartsAtTextEndsAtText & termStart & " " & termEnd & HttpContext.Current.Server.HtmlEncode(marked.ToString.Substring(termStart, termEnd - termStart)), Debugging.DebugLevel.Deep)
								termPair.Second = marked.Length
								termPairs.Add(termPair)
								If trailing IsNot Nothing Then
									marked.Append(trailing)
								End If
								found = True
							End If
						End If
					Next
					If found = False Then marked.Append(word)

					' Add a space back on
					marked.Append(" ")
				Next

				If generateSmartSummary Then
					Dim markedText As String = marked.ToString
					Dim summaryStart As Integer = -1
					' A suffix marker directly followed by a prefix marker means two highlighted
					' spans touch. That spot takes priority as the summary anchor over the first
					' single highlight.
					Dim joinedTermsAt As Integer = markedText.IndexOf(defaultHighlightSuffix & defaultHighlightPrefix)
					Dim firstTermAt As Integer = markedText.IndexOf(defaultHighlightPrefix)
					If joinedTermsAt > -1 Then
						summaryStart = joinedTermsAt
						Dim suffixBlanks As New String(" "c, defaultHighlightSuffix.Length)
						Dim prefixBlanks As New String(" "c, defaultHighlightPrefix.Length)
						' Swaps the touching markers for spaces around a vertical tab, so that
						' join is no longer wrapped by the highlight prefix and suffix.
						markedText = markedText.Replace(defaultHighlightSuffix & defaultHighlightPrefix, suffixBlanks & Chr(11) & prefixBlanks)
					ElseIf firstTermAt > -1 Then
						summaryStart = firstTermAt
					End If
					' The window is 350 characters. An anchor past 175 is moved back 100
					' characters to give leading context, and an anchor before 175 (including -1
					' for no match) starts at 0. An anchor at exactly 175 is left where it is.
					Dim summaryLength As Integer = 350
					If summaryStart > (summaryLength \ 2) Then
						summaryStart -= 100
					ElseIf summaryStart < (summaryLength \ 2) Then
						summaryStart = 0
					End If
					Dim summary As String = ""
					Dim firstVisible As Integer
					Dim visibleLength As Integer
					' Summary from the start of the text: it takes up to 350 characters, then
					' widens the end so the window does not cut through a highlighted span, and
					' always ends with an ellipsis.
					If summaryStart <= 0 Then
						firstVisible = 0
						visibleLength = If(markedText.Length > summaryLength, summaryLength, markedText.Length)
						Debugging.Debugger.Write(Configuration.Current.LocalizationSettings.Text_FirstBreakLocationText & summaryLength, Debugging.DebugLevel.Deep)
						Debugging.Debugger.Write(HttpContext.Current.Server.HtmlEncode(markedText), Debugging.DebugLevel.Deep)
						Debugging.Debugger.Write(Configuration.Current.LocalizationSettings.Text_FirstBreakPriorToText & summaryStart, Debugging.DebugLevel.Deep)
						Dim termSpans As ArrayList = GetPairsInside(defaultHighlightPrefix, defaultHighlightSuffix, marked, termPairs, markedText)
						Debugging.Debugger.Write(Configuration.Current.LocalizationSettings.Text_LastBreakAtLocationText & visibleLength, Debugging.DebugLevel.Deep)
						GetFirstCharAndLengthVisible(termSpans, firstVisible, visibleLength)
						Debugging.Debugger.Write(Configuration.Current.LocalizationSettings.Text_FirstBreakLocationText & firstVisible, Debugging.DebugLevel.Deep)
						Debugging.Debugger.Write(Configuration.Current.LocalizationSettings.Text_LastBreakAtLocationText & visibleLength, Debugging.DebugLevel.Deep)

						summary = markedText.Substring(firstVisible, visibleLength) & "..."
					Else
						' Mid-text summary: for example, a term at 400 moves back to 300 and then
						' to 301. The window runs up to 350 characters from there, and its start
						' may be pulled back to the beginning of a span it would otherwise split.
						summaryStart += 1
						firstVisible = summaryStart
						visibleLength = If(markedText.Substring(summaryStart).Length > summaryLength, summaryLength, markedText.Substring(summaryStart).Length)
						Debugging.Debugger.Write(Configuration.Current.LocalizationSettings.Text_FirstBreakLocationText & summaryLength, Debugging.DebugLevel.Deep)
						Debugging.Debugger.Write(HttpContext.Current.Server.HtmlEncode(markedText), Debugging.DebugLevel.Deep)
						Debugging.Debugger.Write(Configuration.Current.LocalizationSettings.Text_FirstBreakAfterText & summaryStart, Debugging.DebugLevel.Deep)
						For i As Integer = 0 To termPairs.Count - 1
							Dim pairStart As Integer = CType(termPairs(i), Web.UI.Pair).First
							Dim pairEnd As Integer = CType(termPairs(i), Web.UI.Pair).Second
							Debugging.Debugger.Write(Configuration.Current.LocalizationSettings.Text_TermStartsAtTextEndsAtText & pairStart & " " & pairEnd & HttpContext.Current.Server.HtmlEncode(markedText.Substring(pairStart, pairEnd - pairStart)), Debugging.DebugLevel.Deep)
						Next
						Debugging.Debugger.Write(Configuration.Current.LocalizationSettings.Text_LastBreakAtLocationText & visibleLength, Debugging.DebugLevel.Deep)
						Dim termSpans As ArrayList = GetPairsInside(defaultHighlightPrefix, defaultHighlightSuffix, marked, termPairs, markedText)
						GetFirstCharAndLengthVisible(termSpans, firstVisible, visibleLength)
						Debugging.Debugger.Write(Configuration.Current.LocalizationSettings.Text_FirstBreakLocationText & firstVisible, Debugging.DebugLevel.Deep)
						Debugging.Debugger.Write(Configuration.Current.LocalizationSettings.Text_LastBreakAtLocationText & visibleLength, Debugging.DebugLevel.Deep)
						' The span adjustment can push the end past the text, so the length is
						' capped at what remains after firstVisible.
						If visibleLength > markedText.Length - firstVisible Then
							visibleLength = markedText.Length - firstVisible
							Debugging.Debugger.Write(Configuration.Current.LocalizationSettings.Text_LastBreakAdjustedToLocationText & visibleLength, Debugging.DebugLevel.Deep)
						End If
						' A leading ellipsis is added only when the window starts after the first
						' two characters.
						summary = If(firstVisible <= 1, "", "...") & markedText.Substring(firstVisible, visibleLength) & "..."
					End If
					' Markers become the configured prefix and suffix only after the window is
					' cut, so character counts in the window are not skewed by long highlight
					' markup.
					ApplyHighlighting(summary, defaultHighlightPrefix, defaultHighlightSuffix, finalHighlightPrefix, finalHighlightSuffix)
					Return summary
				Else
					' Without a smart summary the stemming branch returns the first 255 characters
					' of the original content, with no highlighting.
					Return content.Substring(0, If(content.Length > 255, 255, content.Length))
				End If

			Else
				' Otherwise, search for literal term instead of stemming. A whole-word term comes from
				' Render already escaped inside its pattern; any other term is escaped here.

				Dim regEx As System.Text.RegularExpressions.Regex = New System.Text.RegularExpressions.Regex("(\b" + If(matchWholeWordOnly, term, System.Text.RegularExpressions.Regex.Escape(term)) + "\b)", System.Text.RegularExpressions.RegexOptions.Compiled Or System.Text.RegularExpressions.RegexOptions.IgnoreCase)
				Dim summaryStart As Integer

				' Starts from the first 255 characters. If the term is found, the window moves to
				' it instead, backed up 100 characters when the match is past 120. For example, a
				' match at 500 gives "..." plus characters 400 to 654 plus "...". A match at 50
				' stays at 50.
				If generateSmartSummary Then
					Dim summary As String = content.Substring(0, If(content.Length > 255, 255, content.Length))
					Dim lowerTerm As String = term.ToLower
					Dim lowerContent As String = content.ToLower
					If matchWholeWordOnly Then
						lowerTerm = "(?<=[^a-z]+|^)" & lowerTerm & "(?=[^a-z]+|$)"
					End If
					If matchWholeWordOnly Then
						' A whole-word term is a pattern, so the pattern finds where the summary starts.
						Dim termMatch As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(lowerContent, lowerTerm)
						summaryStart = If(termMatch.Success, termMatch.Index, -1)
					Else
						summaryStart = lowerContent.IndexOf(term.ToLower)
					End If

					If summaryStart > 120 Then
						summaryStart -= 100
					End If
					' When the term is not found the window stays at the start of the text and
					' gets no ellipses.
					If summaryStart > -1 Then
						summary = "..." & content.Substring(summaryStart, If(content.Substring(summaryStart).Length > 255, 255, content.Substring(summaryStart).Length)) & "..."
					End If

					Return regEx.Replace(summary, finalHighlightPrefix & "$1" & finalHighlightSuffix)
				Else
					' Without a smart summary the content is cut to 255 characters first and then
					' highlighted, so a match that straddles the cut is not wrapped.
					content = content.Substring(0, If(content.Length > 255, 255, content.Length))

					Return regEx.Replace(content, finalHighlightPrefix & "$1" & finalHighlightSuffix)
				End If
			End If
		End Function

		''' <summary>
		''' Replaces every marker in the text, so it must run after the summary has been measured
		''' and cut.
		''' </summary>
		Private Shared Sub ApplyHighlighting(ByRef text As String, ByVal markerPrefix As String, ByVal markerSuffix As String, ByVal finalPrefix As String, ByVal finalSuffix As String)
			text = text.Replace(markerPrefix, finalPrefix)
			text = text.Replace(markerSuffix, finalSuffix)
		End Sub

		''' <summary>
		''' Turns the recorded pairs into spans. A span opens at a pair whose text starts with the
		''' prefix marker and closes at a pair whose text ends with the suffix marker. After each
		''' span is emitted both ends reset, so each whole marked word normally gives its own span.
		''' </summary>
		Private Shared Function GetPairsInside(ByVal markerPrefix As String, ByVal markerSuffix As String, ByVal marked As System.Text.StringBuilder, ByVal pairs As ArrayList, ByVal markedText As String) As ArrayList
			Dim spans As New ArrayList
			Dim spanStart As Integer = -1
			Dim spanEnd As Integer = -1
			For pairIndex As Integer = 0 To pairs.Count - 1
				Dim pairStart As Integer = CType(pairs(pairIndex), Web.UI.Pair).First
				Dim pairEnd As Integer = CType(pairs(pairIndex), Web.UI.Pair).Second
				Dim pairText As String = markedText.Substring(pairStart, pairEnd - pairStart)
				If pairText.StartsWith(markerPrefix) Then
					spanStart = pairStart
				End If
				If pairText.EndsWith(markerSuffix) Then
					spanEnd = pairEnd
				End If
				If spanStart > -1 AndAlso spanEnd > -1 Then
					Debugging.Debugger.Write(Configuration.Current.LocalizationSettings.Text_FoundPairFromLeftToText & spanStart & " " & spanEnd & HttpContext.Current.Server.HtmlEncode(marked.ToString.Substring(spanStart, spanEnd - spanStart)), Debugging.DebugLevel.Deep)
					spans.Add(New Web.UI.Pair(spanStart, spanEnd))
					spanStart = -1
					spanEnd = -1
				End If
			Next
			Return spans
		End Function

		''' <summary>
		''' Expects spans in ascending order. The end of the window is fixed before the start moves,
		''' so pulling the start back lengthens the window. For example, start 301 inside span (298,
		''' 307) moves to 298 and the length grows by 3. An end of 350 inside span (345, 354) moves
		''' to 354, and the loop stops at the first end adjustment.
		''' </summary>
		Private Shared Sub GetFirstCharAndLengthVisible(ByVal spans As ArrayList, ByRef firstVisible As Integer, ByRef visibleLength As Integer)
			Dim startMoved As Boolean = False
			Dim visibleEnd As Integer = firstVisible + visibleLength
			For spanIndex As Integer = 0 To spans.Count - 1
				Dim spanStart As Integer = CType(spans(spanIndex), Web.UI.Pair).First
				Dim spanEnd As Integer = CType(spans(spanIndex), Web.UI.Pair).Second
				If firstVisible > spanStart AndAlso firstVisible < spanEnd AndAlso startMoved = False Then
					firstVisible = spanStart
					Debugging.Debugger.Write(Configuration.Current.LocalizationSettings.Text_FirstBreakPriorToDetectedAtText, Debugging.DebugLevel.Deep)
					startMoved = True
					Continue For
				End If
				If visibleEnd > spanStart AndAlso visibleEnd < spanEnd Then
					visibleEnd = spanEnd
					Debugging.Debugger.Write(Configuration.Current.LocalizationSettings.Text_LastBreakAfterDetectedAtText, Debugging.DebugLevel.Deep)
					Exit For
				End If
			Next
			visibleLength = visibleEnd - firstVisible
		End Sub

#Region "Utility functions"
		''' <summary>
		''' Reads the named field from the data item behind a DataGrid, DataList or Repeater item. A
		''' control of any other type falls through to the null-or-empty return without a lookup.
		''' </summary>
		Private Shared Function FromDataField(ByVal fieldName As String, ByVal ctl As Object, ByVal acceptNull As Boolean) As String
			Try
				If TypeOf ctl Is DataGridItem Then
					Return DataBinder.Eval(CType(ctl, DataGridItem).DataItem, fieldName).ToString()
				ElseIf TypeOf ctl Is DataListItem Then
					Return DataBinder.Eval(CType(ctl, DataListItem).DataItem, fieldName).ToString()
				ElseIf TypeOf ctl Is RepeaterItem Then
					Return DataBinder.Eval(CType(ctl, RepeaterItem).DataItem, fieldName).ToString()
				End If
			Catch
				' When the lookup fails, the error is raised as an ArgumentException unless the
				' field name starts with "secure:". Such names fall through to the null-or-empty
				' return instead.
				If Not fieldName.ToLower.StartsWith("secure:") Then
					Throw New ArgumentException("Tried to access secured field: " & fieldName)
				End If
			End Try

			' acceptNull selects between Nothing and an empty string for a value that could not be
			' read. Callers that HTML-encode or parse the result receive whichever one they asked
			' for.
			If acceptNull Then
				Return Nothing
			Else
				Return String.Empty
			End If
		End Function
#End Region

	End Class
End Namespace
