Imports System.Data.SqlClient
Imports System.Xml

Namespace Data

    Public Class SqlRepository
        Implements IRepository

        '' *** Public Methods.

        ''' <summary>Read the index into memory.</summary>
        Public Function ReadIndex(ByVal whereClause As String) As DataView Implements IRepository.ReadIndex

            ' The XML metadata is expanded into columns and then dropped, so callers never receive
            ' the raw metadata column.
            Return New DataView(ReadIndexInnerTable(whereClause, True))

        End Function

        Public Function ReadAreas() As DataView Implements IRepository.ReadAreas

            Return New DataView(ReadAreasInnerTable())

        End Function

        Public Function ReadConfiguration() As DataView Implements IRepository.ReadConfiguration

            '' NOT NEEDED.

            Throw New NotImplementedException(Lang.Errors_ReadConfiguration)

        End Function

        '' *** Inner Functions.

        ''' <summary>
        ''' Load a single index table from the database and optionally
        ''' transform its XML if desired.
        ''' </summary>
        Private Function ReadIndexInnerTable(ByVal whereClause As String, ByVal transformXml As Boolean) As DataTable

            ' quick fix to check the where clause is non-empty.
            If String.IsNullOrEmpty(whereClause) Then

                ' Rejects a null or empty where clause before any connection is opened.
                Throw New Exception(Lang.Errors_NeedsWhereClause)

            End If

            Dim engine As New SqlEngine(Configuration.Current.SqlConnectionString)

            ' The where clause is appended verbatim after the prefixed values table name, so it
            ' must carry its own keyword and spacing.
            Dim sql As String = String.Concat(Lang.Sql_Select, Configuration.Current.SqlTablePrefix, Lang.Sql_ValuesTable, whereClause)

            Dim table As DataTable = engine.FillDataTable(sql)

            If transformXml Then

                TransformXmlColumns(table)

            End If

            Return table

        End Function

        Private Function ReadAreasInnerTable() As DataTable

            Dim engine As New SqlEngine(Configuration.Current.SqlConnectionString)

            Dim sql As String = String.Concat(Lang.Sql_Select, Configuration.Current.SqlTablePrefix, Lang.Sql_AreasTable)

            Return engine.FillDataTable(sql)

        End Function

        Private Function ReadFullIndexWithDisplayProps(ByVal displayProps As Boolean, ByVal whereClause As String) As DataSet

            Dim result As DataSet = SchemaInitialisers.InitDataSetSchemaWithStemmedFields()

            ' Read without the XML transform so each ItemArray still lines up with the stemmed
            ' schema, which includes the metadata column.
            For Each row As DataRow In ReadIndexInnerTable(whereClause, False).Rows

                result.Tables(Lang.Schema_ValuesTable).Rows.Add(row.ItemArray)

            Next

            For Each row As DataRow In ReadAreasInnerTable().Rows

                result.Tables(Lang.Schema_AreasTable).Rows.Add(row.ItemArray)

            Next

            ' Transformed only after both tables are filled, so the added field columns land on
            ' the dataset's values table.
            TransformXmlColumns(result.Tables(Lang.Schema_ValuesTable))

            Return result

        End Function

        ''' <summary>
        ''' Rows with an empty title or no metadata are skipped. Each child of the first metadata
        ''' element gets a string column, flagged temporary, if the column doesn't exist yet. A
        ''' value is written only into columns that carry the data-bound flag, which is the same
        ''' flag. Each parsed metadata value needs at least one metadata element.
        ''' </summary>
        Private Shared Sub TransformXmlColumns(ByVal table As DataTable)

            ' pulls out columns and puts them in the table.

            Dim doc As XmlDocument

            Dim nodes As XmlNodeList

            For Each row As DataRow In table.Rows

                If row.Item(Lang.Schema_TitleColumn).ToString.Length > 0 AndAlso row.Item(Lang.Schema_MetadataColumn).ToString.Length > 0 Then

                    ' apply a doc to the xml.
                    doc = New XmlDocument()

                    doc.LoadXml(row.Item(Lang.Schema_MetadataColumn).ToString)

                    ' get all the nodes and turn them into columns.
                    nodes = doc.GetElementsByTagName(Lang.Index_Metadata)(0).ChildNodes

                    For n As Integer = 0 To nodes.Count - 1

                        ' create a column if it doesn't exist
                        Dim node As XmlNode = nodes(n)

                        If Not row.Table.Columns.Contains(Lang.Schema_FieldColumnPrefix & node.Name) Then

                            row.Table.Columns.Add(
                            New DataColumn(Lang.Schema_FieldColumnPrefix & node.Name, GetType(String)))

                            ' and give it subtle id identifier.

                            row.Table.Columns(Lang.Schema_FieldColumnPrefix & node.Name).ExtendedProperties.Add(Lang.Custom_TemporaryColumn, True)

                        End If

                        ' asign it a value.
                        If row.Table.Columns(Lang.Schema_FieldColumnPrefix & node.Name).ExtendedProperties.ContainsKey(Lang.Custom_DataBoundColumn) Then

                            row.Item(Lang.Schema_FieldColumnPrefix & node.Name) = node.InnerText

                        End If

                    Next

                End If

            Next

            ' Removed even when no row was parsed, so the table never keeps the metadata column.
            table.Columns.Remove(Lang.Schema_MetadataColumn)

        End Sub

        ''' <summary>Update the index with a full dataset.</summary>
        Public Sub Update(ByVal dataSet As System.Data.DataSet) Implements IRepository.Update

            '' Use this to update the index.

            '' Remove non-serializable columns.

            Dim columnCount As Integer = dataSet.Tables(Lang.Schema_ValuesTable).Columns.Count

            Dim n As Integer = 0

            Do While n < columnCount

                ' fields marked with no index get killed on save.
                Dim column As DataColumn = dataSet.Tables(Lang.Schema_ValuesTable).Columns(n)

                If column.ExtendedProperties.ContainsKey(Lang.Custom_KillColumn) Then

                    dataSet.Tables(Lang.Schema_ValuesTable).Columns.Remove(column)

                    columnCount = columnCount - 1

                    ' Removing a column shifts the next one into position n. Stepping n back
                    ' re-checks that slot. Example: A, B(kill), C: B is removed at n=1, C moves to
                    ' 1, n returns to 1 and C is checked.
                    n = n - 1

                End If

                n = n + 1

            Loop

            '' Rename tables, to accomodate the prefix. The metadata column stays: reading the
            '' index turns it into the field columns.

            ' The prefix goes onto the table names here so engine.Create builds prefixed tables.
            dataSet.Tables(Lang.Schema_ConfigTable).TableName = Configuration.Current.SqlTablePrefix & Lang.Schema_ConfigTable

            Dim engine As New SqlEngine(Configuration.Current.SqlConnectionString)

            '' Remove existin indexes.

            engine.Execute(Lang.Sql_DropTableIfExists & Configuration.Current.SqlTablePrefix & Lang.Schema_ValuesTable)

            ' Only the values and areas tables are dropped before the create. The config tables
            ' are renamed but not dropped here.
            engine.Execute(Lang.Sql_DropTableIfExists & Configuration.Current.SqlTablePrefix & Lang.Schema_AreasTable)

            '' Create our table.

            If dataSet.Tables.Contains(Lang.Schema_ServerTable) Then

                ' Removed so the create step never builds a server table.
                dataSet.Tables.Remove(Lang.Schema_ServerTable)

            End If

            engine.Create(dataSet, Configuration.Current.SqlTablePrefix)

            Using connection As New SqlConnection(Configuration.Current.SqlConnectionString)

                ' Runs only after the tables exist, passing the table prefix to the prefixed
                ' stored procedure.
                Using command As New SqlCommand(Configuration.Current.SqlSprocPrefix & Lang.Sql_IndexingStartedSproc, connection)

                    command.CommandType = CommandType.StoredProcedure

                    command.Parameters.Add(New SqlParameter(Lang.Sql_TablePrefixParameter,
                        CObj(Configuration.Current.SqlTablePrefix)))

                    connection.Open()

                    command.ExecuteNonQuery()

                End Using

            End Using

        End Sub

        Public Sub Delete() Implements IRepository.Delete

            Throw New NotImplementedException(Lang.Errors_DeleteFromDatabase)

        End Sub

        ''' <summary>Save that indexing is in progress, so no other indexing begins.</summary>
        Public Sub TrackIndexProgress(ByVal current As Integer, ByVal total As Integer) Implements IRepository.TrackIndexProgress

            Dim engine As New SqlEngine(Configuration.Current.SqlConnectionString)

            engine.Execute(String.Format(
                Lang.Sql_IndexingProgress,
                Configuration.Current.SqlTablePrefix & Lang.Schema_TrackingTable,
                DateTime.Now.ToString(Lang.DateTime_SortableFormat),
                current,
                total))

        End Sub

        Public Sub TrackIndexStart() Implements IRepository.TrackIndexStart

            ' Uses the shared connectionString, captured once when the class is first used. Later
            ' changes to Configuration.Current.SqlConnectionString are not seen here, unlike in
            ' TrackIndexProgress.
            Dim engine As New SqlEngine(connectionString)

            engine.Execute(String.Format(Lang.Sql_IndexingStarted,
                                  Configuration.Current.SqlTablePrefix & Lang.Schema_TrackingTable,
                                  DateTime.Now.ToString(Lang.DateTime_SortableFormat),
                                  Lang.Init_Zero))

        End Sub

        ''' <summary>Save that indexing has concluded.</summary>
        Public Sub TrackIndexFinish() Implements IRepository.TrackIndexFinish

            Dim engine As New SqlEngine(connectionString)

            engine.Execute(String.Format(Lang.Sql_IndexingFinished,
                          Configuration.Current.SqlTablePrefix & Lang.Schema_TrackingTable,
                          DateTime.Now.ToString(Lang.DateTime_SortableFormat),
                          Lang.Init_NegativeOne))

        End Sub

        Public ReadOnly Property IndexProgressCount() As String Implements IRepository.IndexProgressCount

            Get

                Dim engine As New SqlEngine(connectionString)

                Dim row As DataRow = engine.FillDataRow(Configuration.Current.SqlTablePrefix & Lang.Schema_TrackingTable)

                ' Joins current and total with Lang.Init_DashTrimmed between them.
                Return String.Concat(row.Item(Lang.Sql_CurrentColumn), Lang.Init_DashTrimmed, row.Item(Lang.Sql_TotalColumn))

            End Get

        End Property

        ''' <summary>Find out the current indexing status.</summary>
        Public ReadOnly Property IndexStatus() As IndexStatus Implements IRepository.IndexStatus

            Get

                Dim engine As New SqlEngine(connectionString)

                Dim row As DataRow = engine.FillDataRow(Configuration.Current.SqlTablePrefix & Lang.Schema_TrackingTable)

                Dim start As DateTime = GetDateTime(row(Lang.Sql_StartColumn))

                Dim finish As DateTime = GetDateTime(row(Lang.Sql_FinishColumn))

                ' Missing or DBNull dates come back as DateTime.MinValue, so a never-finished
                ' index still compares cleanly.
                Dim progress As DateTime = GetDateTime(row(Lang.Sql_ProgressColumn))

                ' if we started before we finished.

                If start > finish Then

                    ' if we haven't logged progress in 3 hours, consider it dead.

                    If progress <> Nothing Then

                        ' Stale run: progress older than 3 hours. TrackIndexFinish stamps finish
                        ' as now, so the next read sees start <= finish. If no progress was ever
                        ' logged, the run is reported as in progress indefinitely.
                        If DateTime.Now.AddHours(-3) > progress Then

                            ' if still locked, unlock it.

                            TrackIndexFinish()

                            Return Data.IndexStatus.RequiresReindex

                        End If

                    End If

                    ' A run before any finished one builds the first index.
                    Return If(finish = Nothing, Data.IndexStatus.InitialIndexInProgress, Data.IndexStatus.ReindexInProgress)

                End If

                ' Never started: there is no index yet.
                If start = Nothing Then Return Data.IndexStatus.IndexDoesntExist

                ' check what the last reindex was and whether required to index.

                Dim nextIndex As DateTime

                If Configuration.Current.IndexAutomatically Then

                    ' Example: finish 02:00 with IndexAfterHours 24 means a reindex is due after
                    ' 02:00 the next day. A never-finished index (MinValue) is always due.
                    nextIndex = finish.AddHours(Configuration.Current.IndexAfterHours)

                    If DateTime.Compare(Date.Now, nextIndex) > 0 Then

                        Return Data.IndexStatus.RequiresReindex

                    End If

                End If

                Return Data.IndexStatus.Okay

            End Get

        End Property

        Private Shared Function GetDateTime(ByVal value As Object) As DateTime

            ' Nothing here is DateTime.MinValue, not a null reference.
            Return If(value Is Nothing OrElse value Is DBNull.Value, Nothing, DirectCast(value, DateTime))

        End Function

        '' *** Private variables.

        Private Shared connectionString As String = Configuration.Current.SqlConnectionString

    End Class

End Namespace
