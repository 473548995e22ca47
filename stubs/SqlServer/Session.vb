' SQL Server stand-in (tests and the example): one client connection. Answers TDS 7.3
' pre-login, login, SQL batches, RPC (sp_executesql), transaction manager requests and
' attention, and runs the SQL on its own SQLite connection.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Mono.Data.Sqlite

''' <summary>
''' Serves one client connection on its own thread. Run reads each TDS message, joining packets
''' until one carries the end-of-message bit, and dispatches it by message type. It then sends the
''' reply built in a TdsWriter, repeating until the socket closes, and disposes the SQLite
''' connection opened at login. Unlike SQL Server, the SQL runs on SQLite after SqlText splits and
''' translates it, and the FMTONLY, browse and transaction flags are kept per session.
''' </summary>
Public Class Session
    Private Shared counter As Integer
    Private ReadOnly id As Integer = Interlocked.Increment(counter)
    Private ReadOnly client As TcpClient
    Private ReadOnly net As Stream
    Private db As SqliteConnection
    Private fmtOnly, browse, inTran As Boolean
    Private tranId As Long

    Public Sub New(c As TcpClient)
        client = c
        net = c.GetStream()
    End Sub

    Private Sub Log(s As String)
        If s.Length > 1000 Then s = s.Substring(0, 1000) & " ..."
        Console.WriteLine(DateTime.Now.ToString("HH:mm:ss.fff") & " [" & id & "] " & s)
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type As Byte = 0, status As Byte = 0
                Dim msg As Byte() = ReadMessage(type, status)
                If msg Is Nothing Then Exit Do
                If (status And &H18) <> 0 Then
                    ' reset connection (&H08 also ends the transaction, &H10 keeps it)
                    fmtOnly = False
                    browse = False
                    If (status And &H8) <> 0 AndAlso inTran Then EndTran(False)
                End If
                Dim w As New TdsWriter()
                Select Case type
                    Case &H12 : PreLogin(w)
                    Case &H10 : Login(msg, w)
                    Case &H1 : Batch(msg, w)
                    Case &H3 : Rpc(msg, w)
                    Case &HE : TransactionRequest(msg, w)
                    Case &H6
                        Log("attention")
                        w.Done(&HFD, &H20, 0, 0)
                    Case Else
                        w.ErrorToken(50000, "The SQL Server stand-in does not answer TDS messages of type " & type & ".")
                        w.Done(&HFD, 2, 0, 0)
                End Select
                Send(w.ToArray())
            Loop
        Catch ex As Exception
            Log("closed: " & ex.Message)
        Finally
            If db IsNot Nothing Then db.Dispose()
            client.Close()
        End Try
    End Sub

    Private Function ReadMessage(ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim body As New MemoryStream()
        Dim h(7) As Byte
        Do
            If Not ReadFull(h) Then Return Nothing
            type = h(0)
            status = status Or h(1)
            Dim data(h(2) * 256 + h(3) - 9) As Byte
            If Not ReadFull(data) Then Return Nothing
            body.Write(data, 0, data.Length)
        Loop While (h(1) And 1) = 0
        Return body.ToArray()
    End Function

    Private Function ReadFull(buf As Byte()) As Boolean
        Dim got As Integer = 0
        While got < buf.Length
            Dim n As Integer = net.Read(buf, got, buf.Length - got)
            If n <= 0 Then Return False
            got += n
        End While
        Return True
    End Function

    ' Replies go out in packets of at most 4096 bytes (type 4, tabular result).
    Private Sub Send(data As Byte())
        Dim pos As Integer = 0, packetId As Integer = 1
        Do
            Dim n As Integer = Math.Min(4096 - 8, data.Length - pos)
            Dim p(n + 7) As Byte
            p(0) = 4
            p(1) = If(pos + n >= data.Length, 1, 0)
            p(2) = CByte((n + 8) >> 8)
            p(3) = CByte((n + 8) And 255)
            p(6) = CByte(packetId And 255)
            Array.Copy(data, pos, p, 8, n)
            net.Write(p, 0, p.Length)
            pos += n
            packetId += 1
        Loop While pos < data.Length
    End Sub

    ' Version, encryption not supported, instance ok, no MARS.
    Private Sub PreLogin(w As TdsWriter)
        Dim opts As Byte()() = {New Byte() {10, 0, 0, 0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0}}
        Dim tokens As Integer() = {0, 1, 2, 4}
        Dim offset As Integer = opts.Length * 5 + 1
        For i As Integer = 0 To opts.Length - 1
            w.B(tokens(i))
            w.B(offset >> 8)
            w.B(offset)
            w.B(0)
            w.B(opts(i).Length)
            offset += opts(i).Length
        Next
        w.B(&HFF)
        For Each o As Byte() In opts
            w.Bytes(o)
        Next
    End Sub

    ' Any login is taken; the reply names TDS 7.3 (SQL Server 2008: a connection enlisted in a
    ' TransactionScope goes back to the pool and serves the next open in the same scope).
    Private Sub Login(m As Byte(), w As TdsWriter)
        Dim dbName As String = Encoding.Unicode.GetString(m, BitConverter.ToUInt16(m, 68), BitConverter.ToUInt16(m, 70) * 2)
        Dim size As Integer = BitConverter.ToInt32(m, 8)
        ' The requested database name is only echoed back in the environment change. Every session
        ' opens the same SQLite file, where SQL Server would switch to the named database or
        ' reject it.
        db = New SqliteConnection("Data Source=" & Program.DbFile & ";Version=3")
        db.Open()
        Exec("PRAGMA busy_timeout=10000")
        Log("login, database " & dbName)
        w.EnvChange(1, If(dbName = "", "ERP", dbName), "master")
        w.EnvChangeBytes(7, TdsWriter.Collation, New Byte() {})
        w.EnvChange(2, "us_english", "")
        Dim ack As New TdsWriter()
        ack.B(1)
        ack.Bytes(New Byte() {&H73, &HB, 0, 3})
        ack.BVarChar("Microsoft SQL Server")
        ack.Bytes(New Byte() {10, 0, 0, 0})
        w.Token(&HAD, ack)
        ' The client's packet size is echoed as accepted, but Send always cuts replies at 4096
        ' bytes, while SQL Server sends packets of the negotiated size.
        w.EnvChange(4, If(size > 0, size, 4096).ToString(), "4096")
        w.Done(&HFD, 0, 0, 0)
    End Sub

    Private Shared Function SkipHeaders(m As Byte()) As Integer
        Return BitConverter.ToInt32(m, 0)
    End Function

    Private Sub Batch(m As Byte(), w As TdsWriter)
        Dim p As Integer = SkipHeaders(m)
        Dim sql As String = Encoding.Unicode.GetString(m, p, m.Length - p)
        Log("batch: " & sql)
        RunSql(sql, Nothing, w, &HFD)
        If w.Length = 0 Then w.Done(&HFD, 0, 0, 0) Else w.EndDone()
    End Sub

    ' RPC: sp_executesql runs its statement with the typed parameters; other procedures do not exist.
    Private Sub Rpc(m As Byte(), w As TdsWriter)
        Dim p As Integer = SkipHeaders(m)
        Dim nameLen As Integer = BitConverter.ToUInt16(m, p)
        Dim name As String
        If nameLen = &HFFFF Then
            name = If(BitConverter.ToUInt16(m, p + 2) = 10, "sp_executesql", "procedure " & BitConverter.ToUInt16(m, p + 2))
            p += 4
        Else
            name = Encoding.Unicode.GetString(m, p + 2, nameLen * 2)
            p += 2 + nameLen * 2
        End If
        p += 2
        If Not String.Equals(name, "sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            Log("rpc: " & name)
            w.ErrorToken(2812, "Could not find stored procedure '" & name & "'.")
            w.Done(&HFE, 2, 0, 0)
            Return
        End If
        Dim names As New List(Of String), values As New List(Of Object)
        While p < m.Length AndAlso m(p) <> &H80 AndAlso m(p) <> &HFF
            names.Add(Encoding.Unicode.GetString(m, p + 1, m(p) * 2))
            p += 2 + m(p) * 2
            values.Add(ReadValue(m, p))
        End While
        Dim prms As New List(Of SqliteParameter)
        Dim shown As New StringBuilder()
        For i As Integer = 2 To names.Count - 1
            prms.Add(New SqliteParameter(names(i), values(i)))
            shown.Append(" " & names(i) & "=" & Convert.ToString(values(i)))
        Next
        Log("rpc: " & CStr(values(0)) & shown.ToString())
        RunSql(CStr(values(0)), prms, w, &HFF)
        w.ReturnStatus(0)
        w.Done(&HFE, 0, 0, 0)
    End Sub

    ' Transaction manager: begin, commit and rollback map to SQLite transactions.
    Private Sub TransactionRequest(m As Byte(), w As TdsWriter)
        Dim req As Integer = BitConverter.ToUInt16(m, SkipHeaders(m))
        Log("transaction request " & req)
        Try
            Select Case req
                Case 5
                    If inTran Then EndTran(True)
                    Exec("BEGIN IMMEDIATE")
                    inTran = True
                    tranId += 1
                    w.EnvChangeBytes(8, BitConverter.GetBytes(tranId), New Byte() {})
                Case 7, 8
                    EndTran(req = 7)
                    w.EnvChangeBytes(If(req = 7, 9, 10), New Byte() {}, BitConverter.GetBytes(tranId))
                Case Else
                    Throw New NotSupportedException("The SQL Server stand-in does not support distributed transactions (request " & req & ").")
            End Select
            w.Done(&HFD, 0, 0, 0)
        Catch ex As Exception
            ErrorOut(ex, w, &HFD)
        End Try
    End Sub

    Private Sub EndTran(commit As Boolean)
        inTran = False
        Exec(If(commit, "COMMIT", "ROLLBACK"))
    End Sub

    Private Sub Exec(sql As String)
        Using cmd As New SqliteCommand(sql, db)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' Each statement of the batch; the first error ends it.
    Private Sub RunSql(sql As String, prms As List(Of SqliteParameter), w As TdsWriter, doneToken As Integer)
        For Each stmt As String In SqlText.Split(sql)
            Try
                RunStatement(stmt, prms, w, doneToken)
            Catch ex As Exception
                ErrorOut(ex, w, doneToken)
                Exit For
            End Try
        Next
    End Sub

    Private Sub ErrorOut(ex As Exception, w As TdsWriter, doneToken As Integer)
        Dim msg As String = ex.Message.Trim()
        If TypeOf ex Is SqliteException Then msg = msg.Split(ControlChars.Lf).Last().Trim()
        ' Only unique, missing-table and not-null failures get SQL Server's numbers (2627, 208,
        ' 515). Any other failure is reported as 50000, whatever SQL Server would have raised.
        Dim number As Integer = 50000
        If msg.StartsWith("UNIQUE constraint failed: ") Then
            Dim table As String = msg.Substring(26).Split("."c)(0)
            number = 2627
            msg = "Violation of PRIMARY KEY constraint 'PK_" & table & "'. Cannot insert duplicate key in object 'dbo." & table & "'."
        ElseIf msg.StartsWith("no such table: ") Then
            number = 208
            msg = "Invalid object name '" & msg.Substring(15) & "'."
        ElseIf msg.StartsWith("NOT NULL constraint failed: ") Then
            Dim parts As String() = msg.Substring(28).Split("."c)
            number = 515
            msg = "Cannot insert the value NULL into column '" & parts.Last() & "', table '" & parts(0) & "'; column does not allow nulls."
        End If
        Log("error " & number & ": " & msg)
        w.ErrorToken(number, msg)
        w.Done(doneToken, 3, 0, 0)
    End Sub

    Private Sub RunStatement(stmt As String, prms As List(Of SqliteParameter), w As TdsWriter, doneToken As Integer)
        Dim words As String() = stmt.ToUpperInvariant().Split(New Char() {" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
        Select Case words(0)
            Case "SET"
                ' SET FMTONLY ON: metadata only; SET NO_BROWSETABLE ON: key information. Other SETs are ignored.
                If words.Length > 2 AndAlso words(1) = "FMTONLY" Then fmtOnly = words(2) = "ON"
                If words.Length > 2 AndAlso words(1) = "NO_BROWSETABLE" Then browse = words(2) = "ON"
                w.Done(doneToken, 1, 0, 0)
            Case "USE"
                ' USE is answered with a plain done token and changes nothing, unlike SQL Server,
                ' which changes the current database.
                w.Done(doneToken, 1, 0, 0)
            Case "SELECT", "WITH"
                Query(SqlText.Translate(stmt), prms, w, doneToken)
            Case Else
                Dim count As Integer = 0
                If Not fmtOnly Then
                    Using cmd As New SqliteCommand(SqlText.Translate(stmt), db)
                        If prms IsNot Nothing Then cmd.Parameters.AddRange(prms.ToArray())
                        count = cmd.ExecuteNonQuery()
                    End Using
                End If
                Dim cur As Integer = Array.IndexOf(New String() {"INSERT", "DELETE", "UPDATE"}, words(0))
                If cur >= 0 Then w.Done(doneToken, &H11, &HC3 + cur, count) Else w.Done(doneToken, 1, 0, 0)
        End Select
    End Sub

    Private Sub Query(sql As String, prms As List(Of SqliteParameter), w As TdsWriter, doneToken As Integer)
        Dim cols As Col()
        Dim rows As New List(Of Object())
        Using cmd As New SqliteCommand(sql, db)
            If prms IsNot Nothing Then cmd.Parameters.AddRange(prms.ToArray())
            Using r As SqliteDataReader = cmd.ExecuteReader(If(fmtOnly, CommandBehavior.SchemaOnly, CommandBehavior.Default))
                ReDim cols(r.FieldCount - 1)
                For i As Integer = 0 To cols.Length - 1
                    cols(i) = FromDecl(r.GetName(i), r.GetDataTypeName(i))
                Next
                If browse Then
                    Dim schema As DataTable = r.GetSchemaTable()
                    For i As Integer = 0 To cols.Length - 1
                        Dim s As DataRow = schema.Rows(i)
                        cols(i).BaseTable = Convert.ToString(s("BaseTableName"))
                        cols(i).BaseCol = Convert.ToString(s("BaseColumnName"))
                        cols(i).IsKey = s("IsKey") IsNot DBNull.Value AndAlso CBool(s("IsKey"))
                        cols(i).Identity = s("IsAutoIncrement") IsNot DBNull.Value AndAlso CBool(s("IsAutoIncrement"))
                        cols(i).NotNull = s("AllowDBNull") IsNot DBNull.Value AndAlso Not CBool(s("AllowDBNull"))
                    Next
                End If
                While Not fmtOnly AndAlso r.Read()
                    Dim v(cols.Length - 1) As Object
                    For i As Integer = 0 To cols.Length - 1
                        If r.IsDBNull(i) Then
                            v(i) = DBNull.Value
                        ElseIf cols(i).IsDate Then
                            v(i) = r.GetString(i)
                        Else
                            Try
                                v(i) = r.GetValue(i)
                            Catch ex As FormatException
                                v(i) = r.GetString(i)
                            End Try
                        End If
                    Next
                    rows.Add(v)
                End While
            End Using
        End Using
        For i As Integer = 0 To cols.Length - 1
            If cols(i).Type = 0 Then FromValues(cols(i), rows, i)
        Next
        w.ColMetadata(cols)
        If browse Then w.KeyInfo(cols)
        For Each v As Object() In rows
            w.Row(cols, v)
        Next
        w.Done(doneToken, &H11, &HC1, rows.Count)
    End Sub
End Class
