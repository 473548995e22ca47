' SQL Server stand-in for tests and the example: listens on 127.0.0.1:<port>, speaks enough
' TDS for Mono's SqlClient and runs the SQL on SQLite (Mono.Data.Sqlite).
' Usage: SqlServer.exe <port> <database file> [script.sql ...]
' With scripts, the database file is made afresh from them (in name order; statements end
' with ; or stand between GO lines).
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Mono.Data.Sqlite

Module Program
    Public DbFile As String

    Sub Main(args As String())
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: SqlServer.exe <port> <database file> [script.sql ...]")
            Environment.Exit(2)
        End If
        CultureInfo.DefaultThreadCurrentCulture = CultureInfo.InvariantCulture
        Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        DbFile = Path.GetFullPath(args(1))
        SqlFunctions.Register()
        If args.Length > 2 Then Load(args.Skip(2).ToArray())
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1:" & args(0) & ", database " & DbFile)
        Do
            Dim session As New Session(listener.AcceptTcpClient())
            Dim t As New Thread(AddressOf session.Run)
            t.IsBackground = True
            t.Start()
        Loop
    End Sub

    Private Sub Load(files As String())
        For Each f As String In {DbFile, DbFile & "-wal", DbFile & "-shm", DbFile & "-journal"}
            If File.Exists(f) Then File.Delete(f)
        Next
        Array.Sort(files, StringComparer.Ordinal)
        Using c As New SqliteConnection("Data Source=" & DbFile & ";Version=3")
            c.Open()
            Exec(c, "PRAGMA journal_mode=WAL")
            Exec(c, "BEGIN")
            For Each f As String In files
                For Each batch As String In Regex.Split(File.ReadAllText(f), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                    For Each stmt As String In SqlText.Split(batch)
                        Try
                            Exec(c, SqlText.Translate(stmt))
                        Catch ex As Exception
                            Console.Error.WriteLine(f & ": " & ex.Message & vbLf & stmt)
                            Environment.Exit(1)
                        End Try
                    Next
                Next
                Console.WriteLine("loaded " & f)
            Next
            Exec(c, "COMMIT")
        End Using
    End Sub

    Private Sub Exec(c As SqliteConnection, sql As String)
        Using cmd As New SqliteCommand(sql, c)
            cmd.ExecuteNonQuery()
        End Using
    End Sub
End Module
