Imports System.Data.SqlClient
Imports System.Text

Namespace Data

    ''' <summary>
    ''' Runs the SQL store's statements against SQL Server, one connection per call.
    ''' </summary>
    Friend Class SqlEngine

        ''' <summary>
        ''' Each call opens and disposes its own connection with this string, and nothing stays open
        ''' between calls.
        ''' </summary>
        Private ReadOnly _connectionString As String

        Friend Sub New(ByVal connectionString As String)
            _connectionString = connectionString
        End Sub

        Friend Function FillDataTable(ByVal sql As String) As DataTable
            Dim table As New DataTable()
            Using connection As New SqlConnection(_connectionString)
                Using adapter As New SqlDataAdapter(sql, connection)
                    ' Fill opens the closed connection itself and closes it again when done, so no
                    ' Open call is needed here.
                    adapter.Fill(table)
                End Using
            End Using
            Return table
        End Function

        ''' <summary>The first row of the table, or Nothing when it holds none.</summary>
        Friend Function FillDataRow(ByVal tableName As String) As DataRow
            ' The table name is bracketed. Without ORDER BY, SQL Server gives no guarantee which
            ' row TOP 1 returns.
            Dim table As DataTable = FillDataTable("SELECT TOP 1 * FROM [" & tableName & "]")
            If table.Rows.Count = 0 Then Return Nothing
            Return table.Rows(0)
        End Function

        Friend Function Execute(ByVal sql As String) As Integer
            Using connection As New SqlConnection(_connectionString)
                Using command As New SqlCommand(sql, connection)
                    connection.Open()
                    ' Gives the number of rows affected, or -1 for statements such as CREATE that
                    ' affect none. Returning inside Using still disposes the command and the
                    ' connection.
                    Return command.ExecuteNonQuery()
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Creates a table for each table of the data set, named with the prefix (the
        ''' configuration table, which SqlRepository.Update has already named with it, keeps its
        ''' name), and inserts its rows with parameters.
        ''' </summary>
        Friend Sub Create(ByVal dataSet As DataSet, ByVal prefix As String)
            Using connection As New SqlConnection(_connectionString)
                connection.Open()
                For Each table As DataTable In dataSet.Tables
                    ' With prefix site_, for example, a table named site_Global keeps its name
                    ' while SearchIndex becomes site_SearchIndex.
                    Dim name As String = If(table.TableName = prefix & Lang.Schema_ConfigTable, table.TableName, prefix & table.TableName)
                    Dim columns As New StringBuilder()
                    Dim names As New StringBuilder()
                    Dim values As New StringBuilder()
                    ' The column list, name list and parameter list are built in step, so
                    ' placeholder @p i always belongs to column i.
                    For i As Integer = 0 To table.Columns.Count - 1
                        Dim column As DataColumn = table.Columns(i)
                        If i > 0 Then
                            columns.Append(", ")
                            names.Append(", ")
                            values.Append(", ")
                        End If
                        columns.Append("[" & column.ColumnName & "] " & SqlType(column.DataType) & " NULL")
                        names.Append("[" & column.ColumnName & "]")
                        values.Append("@p" & i)
                    Next
                    ' Dropping first makes each call replace the table and all its rows rather
                    ' than add to them.
                    Using command As New SqlCommand("DROP TABLE IF EXISTS [" & name & "]; CREATE TABLE [" & name & "] (" & columns.ToString & ")", connection)
                        command.ExecuteNonQuery()
                    End Using
                    For Each row As DataRow In table.Rows
                        ' Reading the values of a deleted row throws, so such rows are skipped.
                        If row.RowState = DataRowState.Deleted Then Continue For
                        Using command As New SqlCommand("INSERT INTO [" & name & "] (" & names.ToString & ") VALUES (" & values.ToString & ")", connection)
                            For i As Integer = 0 To table.Columns.Count - 1
                                ' Parameters are bound by position. AddWithValue infers the SQL
                                ' type from the value, and a DBNull field is sent as NULL.
                                command.Parameters.AddWithValue("@p" & i, row(i))
                            Next
                            command.ExecuteNonQuery()
                        End Using
                    Next
                Next
            End Using
        End Sub

        ''' <summary>
        ''' Any type not listed, Long or Double among them, falls through to nvarchar(max).
        ''' </summary>
        Private Shared Function SqlType(ByVal type As Type) As String
            If type Is GetType(Integer) Then Return "int"
            If type Is GetType(Boolean) Then Return "bit"
            If type Is GetType(DateTime) Then Return "datetime"
            Return "nvarchar(max)"
        End Function

    End Class

End Namespace
