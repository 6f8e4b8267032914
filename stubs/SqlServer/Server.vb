' Stand-in for SQL Server, which cannot be had here. It listens on 127.0.0.1, speaks the part of
' the TDS protocol that SqlClient uses (PRELOGIN without encryption, LOGIN7, SQL batches, RPC
' calls of sp_executesql and of stored procedures) and keeps the tables in a SQLite file.
' A stored procedure is kept as the statement of its CREATE PROCEDURE, run with its parameters.
' Usage: SqlServerStandIn.exe PORT DATABASE-FILE [SCHEMA-FILE]; the schema's batches (split at GO
' lines) run when the database file is new.

Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Module Server

    Private database As SqliteConnection
    Private ReadOnly gate As New Object()

    Sub Main(ByVal args As String())
        Dim isNew As Boolean = Not File.Exists(args(1))
        database = New SqliteConnection("Data Source=" & args(1))
        database.Open()
        Run("CREATE TABLE IF NOT EXISTS StandInProcedures (Name TEXT PRIMARY KEY, Body TEXT)", Nothing)
        If isNew AndAlso args.Length > 2 Then
            For Each schemaBatch As String In Regex.Split(File.ReadAllText(args(2)), "^\s*GO\s*$", RegexOptions.Multiline)
                If schemaBatch.Trim().Length > 0 Then Execute(schemaBatch, Nothing, New MemoryStream(), &HFD)
            Next
        End If
        Dim listener As New TcpListener(IPAddress.Loopback, Integer.Parse(args(0)))
        listener.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1:" & args(0))
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim worker As New Threading.Thread(Sub() Serve(client))
            worker.IsBackground = True
            worker.Start()
        Loop
    End Sub

    Private Sub Serve(ByVal client As TcpClient)
        Using client
            Dim stream As NetworkStream = client.GetStream()
            Try
                Do
                    Dim type As Integer
                    Dim message As Byte() = ReadMessage(stream, type)
                    If message Is Nothing Then Return
                    Dim reply As New MemoryStream()
                    Select Case type
                        Case &H12 : PreLogin(reply)
                        Case &H10 : Login(reply)
                        ' The gate lets only one batch or RPC run at a time across all
                        ' connections, while SQL Server runs the requests of separate sessions
                        ' side by side.
                        Case &H1 : SyncLock gate : Batch(Encoding.Unicode.GetString(message, HeadersLength(message), message.Length - HeadersLength(message)), reply) : End SyncLock
                        Case &H3 : SyncLock gate : Rpc(message, reply) : End SyncLock
                        Case Else : Done(reply, &HFD, 0, 0)
                    End Select
                    WriteMessage(stream, reply.ToArray())
                Loop
            Catch ex As Exception
                If Not TypeOf ex Is IOException Then Console.Error.WriteLine(ex)
            End Try
        End Using
    End Sub

    ' --- Packets

    Private Function ReadMessage(ByVal stream As Stream, ByRef type As Integer) As Byte()
        Dim message As New MemoryStream()
        Do
            Dim header As Byte() = ReadExactly(stream, 8)
            If header Is Nothing Then Return Nothing
            type = header(0)
            Dim length As Integer = header(2) * 256 + header(3)
            message.Write(ReadExactly(stream, length - 8), 0, length - 8)
            If (header(1) And 1) = 1 Then Return message.ToArray()
        Loop
    End Function

    Private Function ReadExactly(ByVal stream As Stream, ByVal count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim done As Integer = 0
        While done < count
            Dim n As Integer = stream.Read(buffer, done, count - done)
            If n <= 0 Then Return Nothing
            done += n
        End While
        Return buffer
    End Function

    Private Sub WriteMessage(ByVal stream As Stream, ByVal payload As Byte())
        Dim offset As Integer = 0
        Dim packetId As Byte = 1
        Do
            Dim size As Integer = Math.Min(4088, payload.Length - offset)
            Dim last As Boolean = offset + size >= payload.Length
            Dim header As Byte() = {4, CByte(If(last, 1, 0)), CByte((size + 8) >> 8), CByte((size + 8) And 255), 0, 0, packetId, 0}
            stream.Write(header, 0, 8)
            stream.Write(payload, offset, size)
            offset += size
            packetId = CByte((packetId + 1) And 255)
            If last Then Exit Do
        Loop
    End Sub

    Private Function HeadersLength(ByVal message As Byte()) As Integer
        Return BitConverter.ToInt32(message, 0)
    End Function

    ' --- Login

    Private Sub PreLogin(ByVal reply As Stream)
        ' VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS; then their data.
        Dim options As Byte() = {0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 4, 4, 0, 38, 0, 1, &HFF}
        reply.Write(options, 0, options.Length)
        Dim data As Byte() = {15, 0, 7, &HD0, 0, 0, 2, 0, 0, 0, 0, 0, 0}
        reply.Write(data, 0, data.Length)
    End Sub

    ''' <summary>
    ''' Unlike SQL Server, the LOGIN7 message is never read, so any user name, password or database
    ''' name is accepted.
    ''' </summary>
    Private Sub Login(ByVal reply As Stream)
        Dim w As New BinaryWriter(reply)
        ' ENVCHANGE: the SQL collation (Latin1_General_CI_AS) and the packet size
        w.Write(New Byte() {&HE3, 8, 0, 7, 5, 9, 4, &HD0, 0, &H34, 0})
        Dim size As Byte() = Encoding.Unicode.GetBytes("4096")
        w.Write(CByte(&HE3))
        w.Write(CShort(3 + size.Length * 2))
        w.Write(CByte(4))
        w.Write(CByte(4))
        w.Write(size)
        w.Write(CByte(4))
        w.Write(size)
        Dim program As Byte() = Encoding.Unicode.GetBytes("SQL Server stand-in")
        w.Write(CByte(&HAD))
        w.Write(CShort(1 + 4 + 1 + program.Length + 4))
        w.Write(CByte(1))
        w.Write(New Byte() {&H74, 0, 0, 4})
        w.Write(CByte(program.Length \ 2))
        w.Write(program)
        w.Write(New Byte() {15, 0, 7, &HD0})
        w.Flush()
        Done(reply, &HFD, 0, 0)
    End Sub

    ' --- Requests

    Private Sub Batch(ByVal sql As String, ByVal reply As Stream)
        Execute(sql, Nothing, reply, &HFD)
    End Sub

    Private Sub Rpc(ByVal message As Byte(), ByVal reply As Stream)
        Dim r As New BinaryReader(New MemoryStream(message, HeadersLength(message), message.Length - HeadersLength(message)))
        Dim nameLength As Integer = r.ReadUInt16()
        Dim procedure As String = Nothing
        ' A procedure given by ID instead of by name is always handled as sp_executesql, whichever
        ' ID it is, while SQL Server tells its special procedures apart by that ID.
        If nameLength = &HFFFF Then
            r.ReadUInt16()
        Else
            procedure = Encoding.Unicode.GetString(r.ReadBytes(nameLength * 2))
        End If
        r.ReadUInt16()
        Dim parameters As New List(Of KeyValuePair(Of String, Object))
        While r.BaseStream.Position < r.BaseStream.Length
            Dim name As String = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
            ' The parameter's status flags are skipped, so an OUTPUT parameter never gets a value
            ' back, unlike SQL Server.
            r.ReadByte()
            parameters.Add(New KeyValuePair(Of String, Object)(name, ReadValue(r)))
        End While

        Dim sql As String
        If procedure Is Nothing Then
            ' sp_executesql: the statement, the parameter list, then the parameters
            sql = CStr(parameters(0).Value)
            parameters.RemoveRange(0, 2)
        Else
            Dim body As Object = Scalar("SELECT Body FROM StandInProcedures WHERE Name = @name", procedure)
            If body Is Nothing Then
                SqlError(reply, "Could not find stored procedure '" & procedure & "'.")
                Done(reply, &HFE, 2, 0)
                Return
            End If
            sql = CStr(body)
        End If
        Execute(sql, parameters, reply, &HFE)
    End Sub

    Private Function ReadValue(ByVal r As BinaryReader) As Object
        Dim type As Byte = r.ReadByte()
        Select Case type
            Case &HE7, &HA7, &HEF, &HAF
                Dim maxLength As Integer = r.ReadUInt16()
                r.ReadBytes(5)
                Dim bytes As Byte()
                If maxLength = &HFFFF Then
                    If r.ReadUInt64() = ULong.MaxValue Then Return DBNull.Value
                    Dim all As New MemoryStream()
                    Do
                        Dim chunk As Integer = r.ReadInt32()
                        If chunk = 0 Then Exit Do
                        all.Write(r.ReadBytes(chunk), 0, chunk)
                    Loop
                    bytes = all.ToArray()
                Else
                    Dim length As Integer = r.ReadUInt16()
                    If length = &HFFFF Then Return DBNull.Value
                    bytes = r.ReadBytes(length)
                End If
                Return If(type = &HE7 OrElse type = &HEF, Encoding.Unicode.GetString(bytes), Encoding.UTF8.GetString(bytes))
            Case &H26, &H68, &H6F
                r.ReadByte()
                Dim length As Integer = r.ReadByte()
                If length = 0 Then Return DBNull.Value
                Dim bytes As Byte() = r.ReadBytes(length)
                If type = &H68 Then Return bytes(0) <> 0
                If type = &H6F Then Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(bytes, 0)).AddMilliseconds(BitConverter.ToUInt32(bytes, 4) * 10.0 / 3)
                If length = 8 Then Return BitConverter.ToInt64(bytes, 0)
                Return BitConverter.ToInt32(bytes, 0)
            Case Else
                Throw New NotSupportedException("Parameter type " & type)
        End Select
    End Function

    ''' <summary>Runs each statement of the T-SQL text on SQLite and writes its results.</summary>
    Private Sub Execute(ByVal sql As String, ByVal parameters As List(Of KeyValuePair(Of String, Object)), ByVal reply As Stream, ByVal doneToken As Byte)
        ' A CREATE PROCEDURE whose name already exists silently replaces the old body, where SQL
        ' Server raises an error. Nothing in the body is checked until it is called.
        Dim procedure As Match = Regex.Match(sql, "^\s*CREATE\s+PROCEDURE\s+\[?(\w+)\]?.*?\bAS\b\s*(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If procedure.Success Then
            Run("INSERT OR REPLACE INTO StandInProcedures (Name, Body) VALUES (@name, @body)", Nothing, procedure.Groups(1).Value, procedure.Groups(2).Value.Trim())
            Done(reply, doneToken, 0, 0)
            Return
        End If
        ' T-SQL that SQLite spells otherwise
        sql = Regex.Replace(sql, "nvarchar\s*\(\s*max\s*\)", "nvarchar", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "SELECT\s+TOP\s+(\d+)\s+(.*)$", "SELECT $2 LIMIT $1", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        ' Each statement ends in DONE (DONEINPROC in an RPC) with more to come; a last DONE ends all.
        Dim statementDone As Byte = If(doneToken = &HFE, CByte(&HFF), CByte(&HFD))
        Try
            Using command As New SqliteCommand(sql, database)
                If parameters IsNot Nothing Then
                    For Each parameter As KeyValuePair(Of String, Object) In parameters
                        command.Parameters.AddWithValue(parameter.Key, parameter.Value)
                    Next
                End If
                Using reader As SqliteDataReader = command.ExecuteReader()
                    Do
                        If reader.FieldCount > 0 Then
                            WriteResults(reader, reply, statementDone)
                        Else
                            Done(reply, statementDone, &H11, Math.Max(reader.RecordsAffected, 0))
                        End If
                    Loop While reader.NextResult()
                End Using
            End Using
            ' The return status is always 0, whatever the procedure body does.
            If doneToken = &HFE Then WriteReturnStatus(reply)
            Done(reply, doneToken, 0, 0)
        Catch ex As SqliteException
            SqlError(reply, ex.Message)
            Done(reply, doneToken, 2, 0)
        End Try
    End Sub

    ' --- Results

    Private Enum ColumnKind
        Text
        Int
        Bit
        Moment
    End Enum

    Private Sub WriteResults(ByVal reader As SqliteDataReader, ByVal reply As Stream, ByVal doneToken As Byte)
        Dim w As New BinaryWriter(reply)
        Dim kinds(reader.FieldCount - 1) As ColumnKind
        w.Write(CByte(&H81))
        w.Write(CShort(reader.FieldCount))
        For i As Integer = 0 To reader.FieldCount - 1
            Dim declared As String = If(reader.GetDataTypeName(i), "").ToLower()
            ' Every column that is not declared as int…, bit or datetime… goes out as
            ' nvarchar(max) text. SQL Server keeps the column's own type, such as decimal, float
            ' or bigint.
            kinds(i) = If(declared.StartsWith("int"), ColumnKind.Int, If(declared = "bit", ColumnKind.Bit, If(declared.StartsWith("datetime"), ColumnKind.Moment, ColumnKind.Text)))
            w.Write(0)
            w.Write(CShort(1))
            Select Case kinds(i)
                Case ColumnKind.Int : w.Write(New Byte() {&H26, 4})
                Case ColumnKind.Bit : w.Write(New Byte() {&H68, 1})
                Case ColumnKind.Moment : w.Write(New Byte() {&H6F, 8})
                Case Else : w.Write(New Byte() {&HE7, &HFF, &HFF, 9, 4, &HD0, 0, &H34})
            End Select
            Dim name As Byte() = Encoding.Unicode.GetBytes(reader.GetName(i))
            w.Write(CByte(name.Length \ 2))
            w.Write(name)
        Next
        Dim rows As Integer = 0
        While reader.Read()
            rows += 1
            w.Write(CByte(&HD1))
            For i As Integer = 0 To reader.FieldCount - 1
                Dim value As Object = reader.GetValue(i)
                Dim isNull As Boolean = value Is Nothing OrElse value Is DBNull.Value
                Select Case kinds(i)
                    Case ColumnKind.Int
                        If isNull Then w.Write(CByte(0)) Else w.Write(CByte(4)) : w.Write(Convert.ToInt32(value))
                    Case ColumnKind.Bit
                        If isNull Then w.Write(CByte(0)) Else w.Write(CByte(1)) : w.Write(CByte(If(Convert.ToBoolean(value), 1, 0)))
                    Case ColumnKind.Moment
                        If isNull Then
                            w.Write(CByte(0))
                        Else
                            Dim moment As DateTime = If(TypeOf value Is DateTime, CDate(value), DateTime.Parse(value.ToString(), Globalization.CultureInfo.InvariantCulture))
                            Dim since As TimeSpan = moment - New DateTime(1900, 1, 1)
                            w.Write(CByte(8))
                            w.Write(CInt(Math.Floor(since.TotalDays)))
                            w.Write(CUInt((since.TotalMilliseconds - Math.Floor(since.TotalDays) * 86400000.0) * 3 / 10))
                        End If
                    Case Else
                        If isNull Then
                            w.Write(ULong.MaxValue)
                        Else
                            Dim bytes As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(value, Globalization.CultureInfo.InvariantCulture))
                            w.Write(CLng(bytes.Length))
                            If bytes.Length > 0 Then
                                w.Write(bytes.Length)
                                w.Write(bytes)
                            End If
                            w.Write(0)
                        End If
                End Select
            Next
        End While
        w.Flush()
        Done(reply, doneToken, &H11, rows)
    End Sub

    Private Sub Done(ByVal reply As Stream, ByVal token As Byte, ByVal status As Integer, ByVal count As Long)
        Dim w As New BinaryWriter(reply)
        w.Write(token)
        w.Write(CShort(status))
        w.Write(CShort(0))
        w.Write(count)
        w.Flush()
    End Sub

    Private Sub WriteReturnStatus(ByVal reply As Stream)
        Dim w As New BinaryWriter(reply)
        w.Write(CByte(&H79))
        w.Write(0)
        w.Flush()
    End Sub

    Private Sub SqlError(ByVal reply As Stream, ByVal text As String)
        Dim message As Byte() = Encoding.Unicode.GetBytes(text)
        Dim serverName As Byte() = Encoding.Unicode.GetBytes("standin")
        Dim w As New BinaryWriter(reply)
        w.Write(CByte(&HAA))
        w.Write(CShort(4 + 1 + 1 + 2 + message.Length + 1 + serverName.Length + 1 + 4))
        w.Write(50000)
        w.Write(CByte(1))
        w.Write(CByte(16))
        w.Write(CShort(message.Length \ 2))
        w.Write(message)
        w.Write(CByte(serverName.Length \ 2))
        w.Write(serverName)
        w.Write(CByte(0))
        w.Write(0)
        w.Flush()
    End Sub

    ' --- SQLite helpers

    Private Sub Run(ByVal sql As String, ByVal unused As Object, ParamArray values As Object())
        Using command As New SqliteCommand(sql, database)
            Bind(command, values)
            command.ExecuteNonQuery()
        End Using
    End Sub

    Private Function Scalar(ByVal sql As String, ParamArray values As Object()) As Object
        Using command As New SqliteCommand(sql, database)
            Bind(command, values)
            Return command.ExecuteScalar()
        End Using
    End Function

    Private Sub Bind(ByVal command As SqliteCommand, ByVal values As Object())
        Dim names As MatchCollection = Regex.Matches(command.CommandText, "@\w+")
        For i As Integer = 0 To values.Length - 1
            command.Parameters.AddWithValue(names(i).Value, values(i))
        Next
    End Sub

End Module
