Namespace Data

    ''' <summary>
    ''' The one schema of the index that the crawler fills, the stores save and the search reads.
    ''' </summary>
    Friend Class SchemaInitialisers

        ''' <summary>Fields of a search result, filled by the search for each page found.</summary>
        Friend Shared ReadOnly QuerierFields As String() = {"ItemNumber", "Title", "Url", "Description", "Abstract", "Usage", "Date", "PageID"}

        ''' <summary>The index table with its defaults, and the Global table.</summary>
        Friend Shared Function InitDataSetSchema() As DataSet
            Dim ds As New DataSet("SiteSearch")
            Dim dt As DataTable = ds.Tables.Add(collectionNames.Index)

            Dim id As DataColumn = dt.Columns.Add(DataColumnNames.PageId, GetType(Integer))
            id.AutoIncrement = True
            id.AutoIncrementSeed = 1
            dt.Columns.Add(DataColumnNames.FullUrl, GetType(String))
            For Each name As String In New String() {DataColumnNames.Title, DataColumnNames.ShortTitle, DataColumnNames.Description, DataColumnNames.Keywords, DataColumnNames.Area, DataColumnNames.Text, DataColumnNames.BodyText, DataColumnNames.CustomMetaData, DataColumnNames.ResponseMessage, DataColumnNames.ErrType, DataColumnNames.WWWUrl, DataColumnNames.NonWWWUrl, DataColumnNames.ContentType, DataColumnNames.MapType, DataColumnNames.FullUrlTrimmed, DataColumnNames.FullUrlPathAndQuery, DataColumnNames.FileName, DataColumnNames.ExtremeBold, DataColumnNames.W1, DataColumnNames.PageTextUponFail}
                dt.Columns.Add(name, GetType(String)).DefaultValue = ""
            Next
            dt.Columns.Add(DataColumnNames.IndexDocument, GetType(Boolean)).DefaultValue = False
            dt.Columns.Add(DataColumnNames.IndexToDB, GetType(Boolean)).DefaultValue = True
            dt.Columns.Add(DataColumnNames.ContinueRecursion, GetType(Boolean)).DefaultValue = True
            dt.Columns.Add(DataColumnNames.NotFound, GetType(Boolean)).DefaultValue = False
            dt.Columns.Add(DataColumnNames.ToBeIndexedNext, GetType(Boolean)).DefaultValue = False
            dt.Columns.Add(DataColumnNames.MarkedAsFinished, GetType(Boolean)).DefaultValue = False
            dt.Columns.Add(DataColumnNames.FileSize, GetType(Integer)).DefaultValue = 0
            dt.Columns.Add(DataColumnNames.TitleType, GetType(Integer)).DefaultValue = 1
            dt.Columns.Add(DataColumnNames.IndexDate, GetType(DateTime)).DefaultValue = DateTime.Now

            ds.Tables.Add(collectionNames.Configuration).Columns.Add(DataColumnNames.LicenceCode, GetType(String))
            Return ds
        End Function

        ''' <summary>
        ''' The schema as the SQL store holds it: the index with a stemmed copy of each text field
        ''' and without the crawler's working columns, and the areas table.
        ''' </summary>
        Friend Shared Function InitDataSetSchemaWithStemmedFields() As DataSet
            Dim ds As DataSet = InitDataSetSchema()
            Dim dt As DataTable = ds.Tables(collectionNames.Index)
            For Each name As String In New String() {DataColumnNames.ToBeIndexedNext, DataColumnNames.PageTextUponFail, DataColumnNames.MarkedAsFinished}
                dt.Columns.Remove(name)
            Next
            For Each name As String In New String() {DataColumnNames.Title, DataColumnNames.Description, DataColumnNames.Keywords, DataColumnNames.Text, DataColumnNames.BodyText, DataColumnNames.ExtremeBold}
                dt.Columns.Add(name & "_PorterStemmed", GetType(String))
            Next
            Dim areas As DataTable = ds.Tables.Add(searchConstants.Area)
            areas.Columns.Add(DataColumnNames.AreaId, GetType(Integer))
            areas.Columns.Add(DataColumnNames.AreaName, GetType(String))
            Return ds
        End Function

        ''' <summary>
        ''' Adds the result fields and a "field:NAME" column for each custom metadata column. They
        ''' are flagged so that the SQL store does not save them.
        ''' </summary>
        Friend Shared Sub AddQuerierFields(ByVal dt As DataTable)
            For Each name As String In QuerierFields
                If Not dt.Columns.Contains(name) Then
                    Dim column As DataColumn = dt.Columns.Add(name, If(name = "ItemNumber" OrElse name = "Usage" OrElse name = "PageID", GetType(Integer), If(name = "Date", GetType(DateTime), GetType(String))))
                    column.ExtendedProperties.Add(Lang.Custom_KillColumn, True)
                End If
            Next
            For Each column As DataColumn In New ArrayList(dt.Columns)
                If column.ExtendedProperties.ContainsKey(ExtendedProperties.CustomMetadata) AndAlso Not dt.Columns.Contains(Lang.Schema_FieldColumnPrefix & column.ColumnName) Then
                    dt.Columns.Add(Lang.Schema_FieldColumnPrefix & column.ColumnName, GetType(String), "[" & column.ColumnName & "]").ExtendedProperties.Add(Lang.Custom_KillColumn, True)
                End If
            Next
        End Sub

    End Class

End Namespace
