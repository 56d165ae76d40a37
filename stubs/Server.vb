' Stand-in for SQL Server, for tests and tries only: just enough of its wire protocol (TDS 7.4) on
' 127.0.0.1 for SqlClient, with the SQL and src/Procedures.sql run on an in-memory SQLite database.
Public Class Server

    Public ReadOnly Port As Integer
    ''' <summary>
    ''' Every client shares this one in-memory SQLite connection, so a transaction begun by one
    ''' client also covers statements sent by others, unlike SQL Server, which gives each connection
    ''' its own session.
    ''' </summary>
    Private ReadOnly db As New SqliteConnection("Data Source=:memory:;Foreign Keys=True")
    Private ReadOnly procedures As New Dictionary(Of String, String)

    Public Sub New(port As Integer)
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        db.Open()
        ' SCOPE_IDENTITY here gives the last rowid inserted on the shared connection by any
        ' client, while SQL Server limits it to the caller's own scope.
        db.CreateFunction("SCOPE_IDENTITY", Function() SQLitePCL.raw.sqlite3_last_insert_rowid(db.Handle))
        Call New SqliteCommand(File.ReadAllText(Path.Combine(folder, "Seed.sql")), db).ExecuteNonQuery()
        For Each m As Match In Regex.Matches(File.ReadAllText(Path.Combine(folder, "Procedures.sql")), _
            "CREATE PROCEDURE (\w+)[\s\S]*?\bAS\b([\s\S]*?)^GO", RegexOptions.Multiline)
            procedures(m.Groups(1).Value) = m.Groups(2).Value
        Next

        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Me.Port = CType(listener.LocalEndpoint, IPEndPoint).Port
        Call (New Thread(Sub() Accept(listener)) With {.IsBackground = True}).Start()
    End Sub

    Private Sub Accept(listener As TcpListener)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Call (New Thread(Sub() Serve(client)) With {.IsBackground = True}).Start()
        Loop
    End Sub

    Private Sub Serve(client As TcpClient)
        Dim stream As NetworkStream = client.GetStream()
        Dim reader As New BinaryReader(stream)
        Do
            ' One packet a request, one a reply (type 04), do for the calls of DataAccess.
            Dim header() As Byte = reader.ReadBytes(8)
            If header.Length < 8 Then Return
            Dim reply As New MemoryStream()
            SyncLock db
                Answer(header(0), reader.ReadBytes(header(2) * 256 + header(3) - 8), _
                    New BinaryWriter(reply, Encoding.Unicode))
            End SyncLock
            stream.Write(New Byte() {4, 1, (reply.Length + 8) >> 8, (reply.Length + 8) And 255, 0, 0, 0, 0}, 0, 8)
            reply.WriteTo(stream)
        Loop
    End Sub

    Private Sub Answer(type As Byte, p() As Byte, w As BinaryWriter)
        If type = &H12 Then
            ' PRELOGIN: one option, ENCRYPTION = not supported.
            w.Write(New Byte() {1, 0, 6, 0, 1, &HFF, 2})
            Return
        ElseIf type = &H10 Then
            ' LOGIN7, any: the collation, LOGINACK (TDS 7.4), DONE.
            w.Write(New Byte() {&HE3, 8, 0, 7, 5, 9, 4, &HD0, 0, &H34, 0, _
                                &HAD, 10, 0, 1, &H74, 0, 0, 4, 0, 15, 0, 0, 0})
            Done(w, 0, 0)
            Return
        End If

        ' Every request starts with ALL_HEADERS, its total length first.
        Dim start As Integer = BitConverter.ToInt32(p, 0)
        Try
            If type = 1 Then
                ' SQL batch: statements, or just the name of a procedure to call.
                Dim text As String = Encoding.Unicode.GetString(p, start, p.Length - start).Trim()
                Run(If(procedures.ContainsKey(text), procedures(text), text), _
                    New Dictionary(Of String, Object), w)
            ElseIf type = 3 Then
                RunProcedure(p, start, w)
            ElseIf type = &HE Then
                ' Transaction manager: 05 BEGIN, 07 COMMIT, 08 ROLLBACK.
                Dim request As Integer = p(start)
                Call New SqliteCommand(If(request = 5, "BEGIN", If(request = 7, "COMMIT", "ROLLBACK")), db).ExecuteNonQuery()
                w.Write(New Byte() {&HE3, 3, 0, If(request = 5, 8, request + 2), 0, 0})
            End If
            Done(w, 0, 0)
        Catch ex As Exception
            ' Class 16: SqlClient raises SqlException and the connection stays usable.
            w.Write(CByte(&HAA))
            w.Write(CShort(14 + 2 * ex.Message.Length))
            ' Every failure reports number 50000, while SQL Server gives the number of the actual
            ' error, such as 547 for a foreign key conflict.
            w.Write(50000)
            w.Write(New Byte() {1, 16})
            w.Write(CShort(ex.Message.Length))
            w.Write(ex.Message.ToCharArray())
            w.Write(New Byte(5) {})
            Done(w, 2, 0)
        End Try
    End Sub

    ' RPC: a procedure by name, or sp_executesql (FF FF 0A 00) whose first, unnamed, parameter is
    ' the statement. Output parameters come back as RETURNVALUE tokens.
    Private Sub RunProcedure(p() As Byte, pos As Integer, w As BinaryWriter)
        Dim nameLength As Integer = BitConverter.ToUInt16(p, pos)
        Dim sql As String = Nothing
        If nameLength <> &HFFFF Then sql = procedures(Encoding.Unicode.GetString(p, pos + 2, 2 * nameLength))
        pos += If(nameLength = &HFFFF, 6, 4 + 2 * nameLength)

        Dim values As New Dictionary(Of String, Object)
        Dim outputs As New List(Of String)
        Do While pos < p.Length
            Dim parameterName As String = Encoding.Unicode.GetString(p, pos + 1, 2 * p(pos))
            pos += 1 + 2 * p(pos)
            If p(pos) = 1 Then outputs.Add(parameterName)
            Dim value As Object = Nothing
            Dim length As Integer
            If p(pos + 1) = &HE7 Then
                ' NVARCHAR: max length, collation, length, text.
                length = BitConverter.ToUInt16(p, pos + 9)
                value = Encoding.Unicode.GetString(p, pos + 11, length)
                pos += 11 + length
            Else
                ' INTN or FLTN: max length, length, value.
                length = p(pos + 3)
                If length = 4 Then value = BitConverter.ToInt32(p, pos + 4)
                If length = 8 Then value = If(p(pos + 1) = &H6D, CObj(BitConverter.ToDouble(p, pos + 4)), _
                    BitConverter.ToInt64(p, pos + 4))
                pos += 4 + length
            End If
            If parameterName <> "" Then values(parameterName) = value Else If sql Is Nothing Then sql = value
        Loop

        Run(sql, values, w)
        For Each outputName As String In outputs
            w.Write(New Byte() {&HAC, 0, 0, outputName.Length})
            w.Write(outputName.ToCharArray())
            w.Write(New Byte() {1, 0, 0, 0, 0, 0, 0, &H26, 8})
            ' Each output parameter comes back as an 8-byte integer, whatever type it was sent
            ' with, while SQL Server returns it in its declared type.
            WriteValue(w, &H26, values(outputName))
        Next
    End Sub

    ' Runs each statement on SQLite with the values bound by name; SELECT @x = expression sets @x.
    Private Sub Run(sql As String, values As Dictionary(Of String, Object), w As BinaryWriter)
        ' Statements are split at every semicolon, even one inside a string literal, which SQL
        ' Server would keep as part of the text.
        For Each statement As String In sql.Split(";"c)
            If statement.Trim() = "" Then Continue For
            Dim assignment As Match = Regex.Match(statement, "^\s*SELECT\s+(@\w+)\s*=([\s\S]*)$")
            Using command As New SqliteCommand(If(assignment.Success, "SELECT " & assignment.Groups(2).Value, statement), db)
                For Each pair As KeyValuePair(Of String, Object) In values
                    command.Parameters.AddWithValue(pair.Key, If(pair.Value, DBNull.Value))
                Next
                If assignment.Success Then
                    values(assignment.Groups(1).Value) = command.ExecuteScalar()
                Else
                    Using reader As SqliteDataReader = command.ExecuteReader()
                        Done(w, &H11, If(reader.FieldCount > 0, WriteRows(reader, w), reader.RecordsAffected))
                    End Using
                End If
            End Using
        Next
    End Sub

    ' COLMETADATA, then a ROW a record: Int64 as INTN 8, Double as FLTN 8, the rest NVARCHAR(4000).
    Private Shared Function WriteRows(reader As SqliteDataReader, w As BinaryWriter) As Integer
        Dim types(reader.FieldCount - 1) As Byte
        w.Write(CByte(&H81))
        w.Write(CShort(reader.FieldCount))
        For i As Integer = 0 To reader.FieldCount - 1
            Dim kind As Type = reader.GetFieldType(i)
            types(i) = If(kind Is GetType(Long), &H26, If(kind Is GetType(Double), &H6D, &HE7))
            w.Write(New Byte() {0, 0, 0, 0, 1, 0, types(i), If(types(i) = &HE7, &H40, 8)})
            If types(i) = &HE7 Then w.Write(New Byte() {&H1F, 9, 4, &HD0, 0, &H34})
            w.Write(CByte(reader.GetName(i).Length))
            w.Write(reader.GetName(i).ToCharArray())
        Next

        Dim count As Integer = 0
        Do While reader.Read()
            w.Write(CByte(&HD1))
            For i As Integer = 0 To reader.FieldCount - 1
                WriteValue(w, types(i), reader.GetValue(i))
            Next
            count += 1
        Loop
        Return count
    End Function

    Private Shared Sub WriteValue(w As BinaryWriter, type As Byte, value As Object)
        If value Is Nothing OrElse IsDBNull(value) Then
            w.Write(If(type = &HE7, New Byte() {&HFF, &HFF}, New Byte() {0}))
        ElseIf type = &HE7 Then
            w.Write(CShort(2 * CStr(value).Length))
            w.Write(CStr(value).ToCharArray())
        Else
            w.Write(CByte(8))
            If type = &H26 Then w.Write(CLng(value)) Else w.Write(CDbl(value))
        End If
    End Sub

    Private Shared Sub Done(w As BinaryWriter, status As Byte, count As Long)
        w.Write(New Byte() {&HFD, status, 0, 0, 0})
        w.Write(count)
    End Sub

End Class

Module Program

    ' mono SqlServerStandIn.exe PORT (0 = any free port)
    Sub Main(args() As String)
        Console.WriteLine("SQL Server stand-in on 127.0.0.1," & New Server(CInt(args(0))).Port)
        Thread.Sleep(Timeout.Infinite)
    End Sub

End Module
