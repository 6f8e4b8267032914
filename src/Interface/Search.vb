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

		Overloads Public Shared Function Render(ByVal control As System.Web.UI.Control, ByVal item As String)
			If item.ToLower.StartsWith("field:") Then
				Dim fromField As Boolean = False
				If Configuration.Current.License_LicenseLevel = Licensing.LicenseLevel.EnterpriseUrl Then
					fromField = True
				End If
				If Configuration.Current.License_LicenseLevel = Licensing.LicenseLevel.EnterpriseServer Then
					fromField = True
				End If
				If fromField Then
					Return FromDataField(item, control, False)
				Else
					Return "<div><br><div style=""padding:3px;border:3px dashed #ff0000;color:#ff0000;font-size:24px;text-align:center"">You need the Enterprise licensing features to access the field API.</div><br></div>"
				End If
			ElseIf item.ToLower = "hasterm" Then
				Return CBool(CType(New Misc().RecursiveFindControl(CType(New Misc().RecursiveFindControl(GetType(Settings), control.Page), Settings).SearchTermControl, control), HtmlInputText).Value.Replace("""", "").Length > 0)

			ElseIf item.ToLower = "term" Then
				Return HttpUtility.HtmlEncode(CStr(CType(New Misc().RecursiveFindControl(CType(New Misc().RecursiveFindControl(GetType(Settings), control.Page), Settings).SearchTermControl, control), HtmlInputText).Value.Replace("?", "")))

			ElseIf item.ToLower = "hasresults" Then
				If control.Parent Is Nothing Then
					Throw New Exception("You must be working on a Control or Page object in order to call HasResults.")
				End If

				Dim c As Control = control
				Do While c.GetType Is GetType(InformationWhenSearchNotRan) = False AndAlso c.GetType Is GetType(InformationWhenSearchRan) = False AndAlso Not TypeOf c Is Page
					c = c.Parent
				Loop

				Dim resultsControl As Control = New Misc().RecursiveFindControl(CType(New Misc().RecursiveFindControl(GetType(Settings), control.Page), Settings).ResultsControl, control.Page)

				If Not TypeOf c Is Page AndAlso Not String.IsNullOrEmpty(CType(c, IInformationWhenSearch).SearchSettingsControl) Then
					Dim ss As Settings = CType(New Misc().RecursiveFindControl(CType(CType(c, IInformationWhenSearch).SearchSettingsControl, String), control.Page), Settings)
					resultsControl = New Misc().RecursiveFindControl(ss.ResultsControl, control.Page)
				End If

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
				Return Nothing

			ElseIf item.ToLower = "pageid" Then
				Return FromDataField("PageID", control, True)

			ElseIf item.ToLower = "itemnumber" Then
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
				Dim percent As Integer = 100

				Try
					percent = Integer.Parse(FromDataField("Usage", control, True))

					If percent > 100 Then percent = 100
				Catch
				End Try

				Return percent.ToString

			ElseIf item.ToLower = "title" Then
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

				If Configuration.Current.GenerateSmartSummary Then
					content = HttpUtility.HtmlEncode(FromDataField("Abstract", control, True))

					Dim term As String = CType(New Misc().RecursiveFindControl(CType(New Misc().RecursiveFindControl(GetType(Settings), control.Page), Settings).SearchTermControl, control.Page), HtmlInputText).Value

					term = BrivoRa.NET.Misc.Tools.CleanSearchTerm(term)

					If Configuration.Current.HighlightFoundTermPrefix.Length > 0 OrElse Configuration.Current.HighlightFoundTermSuffix.Length > 0 Then
						If Not Configuration.Current.EnableStemming AndAlso Configuration.Current.MatchWholeWordOnly Then
							term = "(?<=[^a-z]+|^)" & System.Text.RegularExpressions.Regex.Escape(term.Replace(" -", "")) & "(?=[^a-z]+|$)"
						End If
						cleaned = HighlightSearchTerm(content, term.Replace(" -", "") & "", Configuration.Current.HighlightFoundTermPrefix, Configuration.Current.HighlightFoundTermSuffix, Configuration.Current.GenerateSmartSummary, Configuration.Current.EnableStemming, Configuration.Current.MatchWholeWordOnly)
					Else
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
			Dim defaultHighlightSuffix As String = ChrW(3)

			If enableStemming = True Then
				Dim ps As New BrivoRa.NET.Misc.StemmingEngine.PorterStemmer()

				''Remove all new lines
				content = Tools.CleanNewlinesFromText(content)

				''Process each word in the stem and add a reg exp to the list.
				Dim w As String() = term.Split(" ".ToCharArray())
				Dim sp(w.Length - 1) As String
				Dim q As String = "# "
				For i As Integer = 0 To w.Length - 1
					sp(i) = ps.stemTerm(w(i)).ToLower()
					q &= sp(i).ToLower() & " "
				Next

				''Find words that are a part of the stemmed term and highlight them

				Dim ph As New System.Text.StringBuilder
				Dim pf As New ArrayList
				Dim pms As Integer = 0

				For Each word As String In content.Split(CChar(" "))
					Dim found As Boolean = False

					' Ignore empty words in the search
					For i As Integer = 0 To w.Length - 1
						If word.Length > 0 Then
							Dim le As String = Nothing
							Dim ch As String = Nothing
							Dim tr As String = Nothing
							Tools.ExtractWordAndPunctuation(word, le, ch, tr)
							Dim pw As String = ps.stemTerm(ch.ToLower())
							Dim sw As String = ch

							If pw = sp(i) Then
								If le IsNot Nothing Then
									ph.Append(le)
								End If
								Dim pr As New Web.UI.Pair
								pr.First = ph.Length
								Dim mh As Integer = ph.Length
								ph.Append(defaultHighlightPrefix)
								ph.Append(sw)
								ph.Append(defaultHighlightSuffix)
								Dim ma As Integer = ph.Length
								Debugging.Debugger.Write(Configuration.Current.LocalizationSettings.Text_TermStartsAtTextEndsAtText & mh & " " & ma & HttpContext.Current.Server.HtmlEncode(ph.ToString.Substring(mh, ma - mh)), Debugging.DebugLevel.Deep)
								pr.Second = ph.Length
								pf.Add(pr)
								If tr IsNot Nothing Then
									ph.Append(tr)
								End If
								found = True
								pms += 1
							End If
						End If
					Next
					If found = False Then ph.Append(word)

					' Add a space back on
					ph.Append(" ")
				Next

				If generateSmartSummary Then
					Dim ch As String = ph.ToString
					Dim tn As Integer = -1
					Dim ts As Integer = ch.IndexOf(defaultHighlightSuffix & "" & defaultHighlightPrefix)
					Dim re As Integer = ch.IndexOf(defaultHighlightPrefix)
					If ts > -1 Then
						tn = ts
						Dim f1 As New String(" "c, defaultHighlightSuffix.Length)
						Dim f2 As New String(" "c, defaultHighlightPrefix.Length)
						ch = ch.Replace(defaultHighlightSuffix & "" & defaultHighlightPrefix, f1 & Chr(11) & f2)
					ElseIf re > -1 Then
						tn = re
					End If
					Dim di As Integer = 350
					If tn > (di \ 2) Then
						tn -= 100
					ElseIf tn < (di \ 2) Then
						tn = 0
					End If
					Dim sm As String = ""
					Dim tnf As Integer
					Dim tbf As Integer
					If tn <= 0 Then
						tnf = 0
						tbf = If(ch.Length > di, di, ch.Length)
						Debugging.Debugger.Write(Configuration.Current.LocalizationSettings.Text_FirstBreakLocationText & di, Debugging.DebugLevel.Deep)
						Debugging.Debugger.Write(HttpContext.Current.Server.HtmlEncode(ch), Debugging.DebugLevel.Deep)
						Debugging.Debugger.Write(Configuration.Current.LocalizationSettings.Text_FirstBreakPriorToText & tn, Debugging.DebugLevel.Deep)
						Dim pis As ArrayList = GetPairsInside(defaultHighlightPrefix, defaultHighlightSuffix, ph, pf, ch)
						Debugging.Debugger.Write(Configuration.Current.LocalizationSettings.Text_LastBreakAtLocationText & tbf, Debugging.DebugLevel.Deep)
						GetFirstCharAndLengthVisible(pis, tnf, tbf)
						Debugging.Debugger.Write(Configuration.Current.LocalizationSettings.Text_FirstBreakLocationText & tnf, Debugging.DebugLevel.Deep)
						Debugging.Debugger.Write(Configuration.Current.LocalizationSettings.Text_LastBreakAtLocationText & tbf, Debugging.DebugLevel.Deep)

						sm = ch.Substring(tnf, tbf) & "..."
					Else
						tn += 1
						tnf = tn
						tbf = If(ch.Substring(tn).Length > di, di, ch.Substring(tn).Length)
						Debugging.Debugger.Write(Configuration.Current.LocalizationSettings.Text_FirstBreakLocationText & di, Debugging.DebugLevel.Deep)
						Debugging.Debugger.Write(HttpContext.Current.Server.HtmlEncode(ch), Debugging.DebugLevel.Deep)
						Debugging.Debugger.Write(Configuration.Current.LocalizationSettings.Text_FirstBreakAfterText & tn, Debugging.DebugLevel.Deep)
						For i As Integer = 0 To pf.Count - 1
							Dim m As Integer = CType(pf(i), Web.UI.Pair).First
							Dim n As Integer = CType(pf(i), Web.UI.Pair).Second
							Debugging.Debugger.Write(Configuration.Current.LocalizationSettings.Text_TermStartsAtTextEndsAtText & m & " " & n & HttpContext.Current.Server.HtmlEncode(ch.Substring(m, n - m)), Debugging.DebugLevel.Deep)
						Next
						Debugging.Debugger.Write(Configuration.Current.LocalizationSettings.Text_LastBreakAtLocationText & tbf, Debugging.DebugLevel.Deep)
						Dim pis As ArrayList = GetPairsInside(defaultHighlightPrefix, defaultHighlightSuffix, ph, pf, ch)
						GetFirstCharAndLengthVisible(pis, tnf, tbf)
						Debugging.Debugger.Write(Configuration.Current.LocalizationSettings.Text_FirstBreakLocationText & tnf, Debugging.DebugLevel.Deep)
						Debugging.Debugger.Write(Configuration.Current.LocalizationSettings.Text_LastBreakAtLocationText & tbf, Debugging.DebugLevel.Deep)
						If tbf > ch.Length - tnf Then
							tbf = ch.Length - tnf
							Debugging.Debugger.Write(Configuration.Current.LocalizationSettings.Text_LastBreakAdjustedToLocationText & tbf, Debugging.DebugLevel.Deep)
						End If
						sm = If(tnf <= 1, "", "...") & ch.Substring(tnf, tbf) & "..."
					End If
					ApplyHighlighting(sm, defaultHighlightPrefix, defaultHighlightSuffix, finalHighlightPrefix, finalHighlightSuffix)
					Return sm
				Else
					Return content.Substring(0, If(content.Length > 255, 255, content.Length))
				End If

			Else
				' Otherwise, search for literal term instead of stemming. A whole-word term comes from
				' Render already escaped inside its pattern; any other term is escaped here.

				Dim regEx As System.Text.RegularExpressions.Regex = New System.Text.RegularExpressions.Regex("(\b" + If(matchWholeWordOnly, term, System.Text.RegularExpressions.Regex.Escape(term)) + "\b)", System.Text.RegularExpressions.RegexOptions.Compiled Or System.Text.RegularExpressions.RegexOptions.IgnoreCase)
				Dim x As Integer

				If generateSmartSummary Then
					Dim match As String = content.Substring(0, If(content.Length > 255, 255, content.Length))
					Dim uTerm As String = term.ToLower
					Dim uContent As String = content.ToLower
					If matchWholeWordOnly Then
						uTerm = "(?<=[^a-z]+|^)" & uTerm & "(?=[^a-z]+|$)"
					End If
					If matchWholeWordOnly Then
						' A whole-word term is a pattern, so the pattern finds where the summary starts.
						Dim found As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(uContent, uTerm)
						x = If(found.Success, found.Index, -1)
					Else
						x = uContent.IndexOf(term.ToLower)
					End If

					If x > (120) Then
						x -= (50 * 2)
					End If
					If x > -1 Then
						match = "..." & content.Substring(x, If(content.Substring(x).Length > 255, 255, content.Substring(x).Length)) & "..."
					End If

					Return regEx.Replace(match, finalHighlightPrefix & "$1" & finalHighlightSuffix)
				Else
					content = content.Substring(0, If(content.Length > 255, 255, content.Length))

					Return regEx.Replace(content, finalHighlightPrefix & "$1" & finalHighlightSuffix)
				End If
			End If
		End Function

		Private Shared Sub ApplyHighlighting(ByRef h As String, ByVal ctxtBluePre As String, ByVal ctxtBluePost As String, ByVal ctxtPre As String, ByVal ctxtPost As String)
			h = h.Replace(ctxtBluePre, ctxtPre)
			h = h.Replace(ctxtBluePost, ctxtPost)
		End Sub

		Private Shared Function GetPairsInside(ByVal ctxtBluePre As String, ByVal ctxtBluePost As String, ByVal ph As System.Text.StringBuilder, ByVal pairs As ArrayList, ByVal ch As String) As ArrayList
			Dim ipi As New ArrayList
			Dim opi As Integer = -1
			Dim cpi As Integer = -1
			For bpi As Integer = 0 To pairs.Count - 1
				Dim m As Integer = CType(pairs(bpi), Web.UI.Pair).First
				Dim n As Integer = CType(pairs(bpi), Web.UI.Pair).Second
				Dim s As String = ch.Substring(m, n - m)
				If s.StartsWith(ctxtBluePre) Then
					opi = m
				End If
				If s.EndsWith(ctxtBluePost) Then
					cpi = n
				End If
				If opi > -1 AndAlso cpi > -1 Then
					Debugging.Debugger.Write(Configuration.Current.LocalizationSettings.Text_FoundPairFromLeftToText & opi & " " & cpi & HttpContext.Current.Server.HtmlEncode(ph.ToString.Substring(opi, cpi - opi)), Debugging.DebugLevel.Deep)
					Dim msp As New Web.UI.Pair(opi, cpi)
					ipi.Add(msp)
					opi = -1
					cpi = -1
				End If
			Next
			Return ipi
		End Function

		Private Shared Sub GetFirstCharAndLengthVisible(ByVal ipi As ArrayList, ByRef tnf As Integer, ByRef tbf As Integer)
			Dim sbf As Boolean = False
			Dim ebf As Integer = tnf + tbf
			For pi As Integer = 0 To ipi.Count - 1
				Dim lor As Integer = CType(ipi(pi), Web.UI.Pair).First
				Dim uor As Integer = CType(ipi(pi), Web.UI.Pair).Second
				If tnf > lor AndAlso tnf < uor AndAlso sbf = False Then
					tnf = lor
					Debugging.Debugger.Write(Configuration.Current.LocalizationSettings.Text_FirstBreakPriorToDetectedAtText, Debugging.DebugLevel.Deep)
					sbf = True
					Continue For
				End If
				If ebf > lor AndAlso ebf < uor Then
					ebf = uor
					Debugging.Debugger.Write(Configuration.Current.LocalizationSettings.Text_LastBreakAfterDetectedAtText, Debugging.DebugLevel.Deep)
					Exit For
				End If
			Next
			tbf = ebf - tnf
		End Sub

#Region "Utility functions"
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
				If Not fieldName.ToLower.StartsWith("secure:") Then
					Throw New ArgumentException("Tried to access secured field: " & fieldName)
				End If
			End Try

			If acceptNull Then
				Return Nothing
			Else
				Return String.Empty
			End If
		End Function
#End Region

	End Class
End Namespace
