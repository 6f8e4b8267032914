''' <summary>
''' Names and statements of the SQL store, its errors and the lock file. The schema names are
''' those of the index data set (collectionNames, DataColumnNames).
''' </summary>
Friend NotInheritable Class Lang
    ''' <summary>
    ''' The schema names repeat the data set's table and column constants, so the SQL tables and
    ''' columns carry the same names as the in-memory index.
    ''' </summary>
    Friend Const Schema_ValuesTable As String = collectionNames.Index
    Friend Const Schema_AreasTable As String = searchConstants.Area
    Friend Const Schema_ConfigTable As String = collectionNames.Configuration
    Friend Const Schema_ServerTable As String = "Server"
    Friend Const Schema_TrackingTable As String = "Tracking"
    Friend Const Schema_TitleColumn As String = DataColumnNames.Title
    Friend Const Schema_MetadataColumn As String = DataColumnNames.CustomMetaData
    Friend Const Schema_FieldColumnPrefix As String = "field:"
    Friend Const Index_Metadata As String = "CustomFields"
    ''' <summary>A field column added on reading is bound to the data, so one key serves both.</summary>
    Friend Const Custom_TemporaryColumn As String = "SiteSearchFieldColumn"
    Friend Const Custom_DataBoundColumn As String = Custom_TemporaryColumn
    ''' <summary>
    ''' ExtendedProperties key that SchemaInitialisers.AddQuerierFields sets to True on every column
    ''' it adds.
    ''' </summary>
    Friend Const Custom_KillColumn As String = "SiteSearchKillColumn"

    Friend Const Sql_Select As String = "SELECT * FROM "
    Friend Const Sql_ValuesTable As String = Schema_ValuesTable
    Friend Const Sql_AreasTable As String = Schema_AreasTable
    Friend Const Sql_DropTableIfExists As String = "DROP TABLE IF EXISTS "
    ''' <summary>
    ''' Format slots: {0} is the table, {1} the start time, and {2} a count written to both Current
    ''' and Total. Current is bracketed because CURRENT is a reserved word in T-SQL.
    ''' </summary>
    Friend Const Sql_IndexingStarted As String = "UPDATE {0} SET Start = '{1}', Progress = NULL, [Current] = {2}, Total = {2}"
    ''' <summary>
    ''' Here Current and Total take separate slots {2} and {3}, and Start keeps the value it already
    ''' had.
    ''' </summary>
    Friend Const Sql_IndexingProgress As String = "UPDATE {0} SET Progress = '{1}', [Current] = {2}, Total = {3}"
    Friend Const Sql_IndexingFinished As String = "UPDATE {0} SET Finish = '{1}', [Current] = {2}"
    Friend Const Sql_IndexingStartedSproc As String = "SiteSearch_IndexSaved"
    Friend Const Sql_TablePrefixParameter As String = "@TablePrefix"
    Friend Const Sql_StartColumn As String = "Start"
    Friend Const Sql_FinishColumn As String = "Finish"
    Friend Const Sql_ProgressColumn As String = "Progress"
    Friend Const Sql_CurrentColumn As String = "Current"
    Friend Const Sql_TotalColumn As String = "Total"
    ''' <summary>
    ''' The format is fixed-width with the most significant part first, so the stored text sorts in
    ''' time order.
    ''' </summary>
    Friend Const DateTime_SortableFormat As String = "yyyy-MM-ddTHH:mm:ss"
    Friend Const Init_Zero As String = "0"
    Friend Const Init_NegativeOne As String = "-1"
    Friend Const Init_DashTrimmed As String = "-"

    ''' <summary>
    ''' This path is relative to the application and is joined with the platform's directory
    ''' separator.
    ''' </summary>
    Friend Shared ReadOnly Indexer_Lock As String = "App_Data" & System.IO.Path.DirectorySeparatorChar & "index.txt"

    Friend Const Errors_ReadConfiguration As String = "The SQL store keeps no configuration table."
    Friend Const Errors_DeleteFromDatabase As String = "The SQL store cannot be deleted from here."
    Friend Const Errors_NeedsWhereClause As String = "A where clause is needed to read the SQL index."
    Friend Const Errors_ApiEnt As String = "Requesting a reindex needs an Enterprise licence."
    Friend Const Errors_NeedsHttpContext As String = "The indexer API needs an HttpContext."
    Friend Const Errors_NoLicense As String = "The indexer API needs a licence."
End Class
