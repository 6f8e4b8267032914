Imports System.Text.RegularExpressions
Imports BrivoRa.NET.Misc

Namespace Querier

    ''' <summary>
    ''' Runs a search over the index of Data.Repository. The store narrows the rows by
    ''' ResultsFilter; the area and the terms are matched here, the terms on the fields that
    ''' Configuration.Current switches on, and the rows found get the result fields that the
    ''' templates read.
    ''' </summary>
    Friend Class Engine

        ''' <summary>
        ''' Appended to a field's column name to find its stemmed copy in the index. When stemming
        ''' is on and that column exists, it is searched in place of the plain one.
        ''' </summary>
        Private Const StemmedSuffix As String = "_PorterStemmed"
        ''' <summary>
        ''' Every occurrence of this text in a searched column becomes a space before matching. So
        ''' words joined by it in stored text count as separate whole words.
        ''' </summary>
        Private Const StemmedBreak As String = "zzzzsymbreakzzzzzz"

        ''' <summary>The areas of the index; none while there is no index or its folder cannot be used.</summary>
        Public Function GetAreas() As DataView
            Dim areas As DataView = Nothing
            Try
                ' Only I/O and access errors are caught here, and both leave areas as Nothing. Any
                ' other exception reaches the caller.
                areas = New Data.Repository().ReadAreas()
            Catch ex As Exception When TypeOf ex Is System.IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException
            End Try
            ' With no areas, the caller gets an empty view with no columns rather than Nothing.
            If areas Is Nothing Then Return New DataView(New DataTable())
            Return areas
        End Function

        Public Function GetResults(ByVal term As String, ByVal type As String, ByVal area As String, ByVal filter As String) As DataView
            Dim config As ConfigurationContainer = Configuration.Current
            term = Tools.CleanSearchTerm(term)
            ' An exact phrase is searched as one lowercase string, so it is never split into words
            ' or stemmed.
            Dim exact As Boolean = (type = Constants.ExactPhraseParameterValue)
            Dim stemming As Boolean = config.EnableStemming AndAlso Not exact
            ' Stemming always forces whole-word matching, whatever MatchWholeWordOnly says.
            Dim wholeWord As Boolean = config.MatchWholeWordOnly OrElse stemming

            Dim words As New ArrayList
            If exact Then
                words.Add(term.ToLower)
            Else
                Dim stemmer As New Misc.StemmingEngine.PorterStemmer()
                ' Splits on single spaces. "Connected  Links", with two spaces, yields an empty
                ' piece, which is skipped. With stemming on, the words become "connect" and
                ' "link".
                For Each word As String In term.ToLower.Split(" "c)
                    If word.Length = 0 Then Continue For
                    words.Add(If(stemming, stemmer.stemTerm(word), word))
                Next
            End If

            ' Fields searched, with the weight of a match in each
            Dim fields As New ArrayList
            ' Each field is paired with a weight. A word found twice in the title and once in the
            ' body text scores 2 × 5 + 1 × 1 = 11.
            If config.SearchPageTitles Then fields.Add(New Object() {DataColumnNames.Title, 5})
            If config.SearchMetaKeywords Then fields.Add(New Object() {DataColumnNames.Keywords, 3})
            If config.SearchMetaDescription Then fields.Add(New Object() {DataColumnNames.Description, 3})
            If config.SearchPageArea Then fields.Add(New Object() {DataColumnNames.Area, 2})
            If config.SearchPageText Then
                fields.Add(New Object() {DataColumnNames.Text, 1})
                fields.Add(New Object() {DataColumnNames.BodyText, 1})
            End If

            ' The store narrows by the site's own filter; the area is matched in the loop below
            Dim whereClause As String = ""
            If Not String.IsNullOrEmpty(filter) Then whereClause = "(" & filter & ")"
            ' The SQL store always gets a WHERE clause, using the always-true condition 1 = 1 when
            ' no filter was given. Other stores get the bare parenthesised filter, or an empty
            ' string.
            If config.DataRepository = DataRepositoryProvider.Sql Then whereClause = " WHERE " & If(whereClause.Length > 0, whereClause, "1 = 1")

            Dim index As DataView = New Data.Repository().ReadIndex(whereClause)
            Dim results As DataTable
            If index Is Nothing Then
                ' Without an index, the empty results table still has the index schema plus the
                ' result fields, so templates find every column they read.
                results = Data.SchemaInitialisers.InitDataSetSchema().Tables(collectionNames.Index)
            Else
                results = index.Table.Clone()
            End If
            Data.SchemaInitialisers.AddQuerierFields(results)
            ' Returns an empty view before any scoring when there is no index or no word to look
            ' for.
            If index Is Nothing OrElse words.Count = 0 Then Return New DataView(results)

            ' The index's column for each field: its stemmed copy when stemming, none when absent
            Dim columns As New ArrayList
            For Each field As Object() In fields
                Dim name As String = CStr(field(0))
                ' Prefers the stemmed copy of a column only when stemming is on and that copy
                ' exists.
                If stemming AndAlso index.Table.Columns.Contains(name & StemmedSuffix) Then name &= StemmedSuffix
                ' Fields with no column in this index are skipped, so the scoring loop never reads
                ' a missing column.
                If index.Table.Columns.Contains(name) Then columns.Add(New Object() {name, field(1)})
            Next

            ' Score each row: matches of each word in each field, times the field's weight
            Dim found As New ArrayList
            Dim scores As New ArrayList
            For Each rowView As DataRowView In index
                ' An empty area means every area. Otherwise the area must match in full, ignoring
                ' case.
                If Not String.IsNullOrEmpty(area) AndAlso String.Compare(rowView(DataColumnNames.Area).ToString, area, True) <> 0 Then Continue For
                Dim score As Integer = 0
                Dim matchedWords As Integer = 0
                For Each word As String In words
                    Dim wordScore As Integer = 0
                    For Each column As Object() In columns
                        ' Each column is lowercased here, matching the lowercased words.
                        Dim text As String = rowView(CStr(column(0))).ToString.ToLower.Replace(StemmedBreak, " ")
                        wordScore += CountMatches(text, word, wholeWord) * CInt(column(1))
                    Next
                    If wordScore > 0 Then matchedWords += 1
                    score += wordScore
                Next
                ' For the "all" type, every word must be found somewhere in the row. For any other
                ' type one word is enough; an exact phrase has only one word.
                Dim matches As Boolean = If(type = Constants.ParameterValueAll, matchedWords = words.Count, matchedWords > 0)
                If matches Then
                    found.Add(rowView.Row)
                    scores.Add(score)
                End If
            Next

            ' When nothing was found, these arrays have length zero and the loops below do
            ' nothing.
            Dim order(found.Count - 1) As Integer
            Dim keys(found.Count - 1) As Integer
            ' Starts at 1 so that the Usage division never divides by zero, even when every score
            ' is 0.
            Dim best As Integer = 1
            For i As Integer = 0 To found.Count - 1
                order(i) = i
                ' Scores are negated so that the ascending sort puts the highest score first. With
                ' ranking off, every key is 0 and no sort runs, so rows keep index order.
                keys(i) = If(config.GenerateRanking, -CInt(scores(i)), 0)
                best = Math.Max(best, CInt(scores(i)))
            Next
            ' Sorts order by the values in keys, so order(i) gives the found row that belongs in
            ' place i.
            If config.GenerateRanking Then Array.Sort(keys, order)

            For i As Integer = 0 To order.Length - 1
                Dim row As DataRow = CType(found(order(i)), DataRow)
                results.ImportRow(row)
                Dim result As DataRow = results.Rows(results.Rows.Count - 1)
                Dim text As String = row(DataColumnNames.BodyText).ToString
                If text.Trim.Length = 0 Then text = row(DataColumnNames.Text).ToString
                result("ItemNumber") = i + 1
                ' Integer percentage of the best score. With scores 11 and 4, the results show 100
                ' and 400 \ 11 = 36.
                result("Usage") = CInt(scores(order(i))) * 100 \ best
                result("Title") = If(row(DataColumnNames.Title).ToString.Length > 0, row(DataColumnNames.Title).ToString, row(DataColumnNames.FullUrl).ToString)
                result("Url") = row(DataColumnNames.FullUrl)
                result("Abstract") = text
                ' Without a description, the first 255 characters of the abstract text are used.
                result("Description") = If(row(DataColumnNames.Description).ToString.Length > 0, row(DataColumnNames.Description).ToString, text.Substring(0, Math.Min(255, text.Length)))
                result("Date") = row(DataColumnNames.IndexDate)
                result("PageID") = row(DataColumnNames.PageId)
            Next

            Return New DataView(results)
        End Function

        ''' <summary>Times the word occurs in the text, as a whole word or anywhere.</summary>
        Private Shared Function CountMatches(ByVal text As String, ByVal word As String, ByVal wholeWord As Boolean) As Integer
            If wholeWord Then
                ' The word is escaped so its characters match literally. The lookarounds reject a
                ' letter or digit on either side, so "link" is counted in "link-list" but not in
                ' "links".
                Return Regex.Matches(text, "(?<![\p{L}\p{N}])" & Regex.Escape(word) & "(?![\p{L}\p{N}])").Count
            End If
            Dim count As Integer = 0
            Dim position As Integer = text.IndexOf(word, StringComparison.Ordinal)
            While position > -1
                count += 1
                ' The next search starts after the end of the previous match, so matches never
                ' overlap: "aa" is counted twice in "aaaa".
                position = text.IndexOf(word, position + word.Length, StringComparison.Ordinal)
            End While
            Return count
        End Function

    End Class

End Namespace
