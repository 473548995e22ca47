' SQL Server stand-in (tests and the example): splits T-SQL batches into statements and
' rewrites, on the way in, what SQLite reads differently from SQL Server.
Imports System.Text
Imports System.Text.RegularExpressions

Public Module SqlText
    ' Words, 'strings' (N'..' loses its N), [names], "names", single symbols and runs of
    ' white space; a comment becomes a space.
    Public Function Tokens(sql As String) As List(Of String)
        Dim t As New List(Of String)
        Dim i As Integer = 0
        While i < sql.Length
            Dim c As Char = sql(i)
            Dim j As Integer = i + 1
            Dim nextC As Char = If(j < sql.Length, sql(j), ControlChars.NullChar)
            If Char.IsWhiteSpace(c) Then
                While j < sql.Length AndAlso Char.IsWhiteSpace(sql(j))
                    j += 1
                End While
            ElseIf c = "-"c AndAlso nextC = "-"c Then
                j = sql.IndexOf(ControlChars.Lf, j)
                If j < 0 Then j = sql.Length
                t.Add(" ")
                i = j
                Continue While
            ElseIf c = "/"c AndAlso nextC = "*"c Then
                j = sql.IndexOf("*/", j + 1)
                j = If(j < 0, sql.Length, j + 2)
                t.Add(" ")
                i = j
                Continue While
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso nextC = "'"c) Then
                If c <> "'"c Then i += 1
                j = i + 1
                Do
                    Dim k As Integer = sql.IndexOf("'"c, j)
                    If k < 0 Then
                        j = sql.Length
                        Exit Do
                    End If
                    j = k + 1
                    If j < sql.Length AndAlso sql(j) = "'"c Then j += 1 Else Exit Do
                Loop
            ElseIf c = "["c OrElse c = """"c Then
                j = sql.IndexOf(If(c = "["c, "]"c, """"c), j)
                j = If(j < 0, sql.Length, j + 1)
            ElseIf IsWordChar(c) Then
                While j < sql.Length AndAlso IsWordChar(sql(j))
                    j += 1
                End While
            End If
            t.Add(sql.Substring(i, j - i))
            i = j
        End While
        Return t
    End Function

    Private Function IsWordChar(c As Char) As Boolean
        Return Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "@"c OrElse c = "#"c OrElse c = "$"c
    End Function

    ' Statements of a batch: split at semicolons and before a top-level SET, INSERT, UPDATE,
    ' DELETE or SELECT that starts a new statement (SqlClient sends "SELECT ... SET FMTONLY OFF;").
    Public Function Split(sql As String) As List(Of String)
        Dim result As New List(Of String)
        Dim sb As New StringBuilder()
        Dim depth As Integer = 0, first As String = "", prev As String = "", hasSet As Boolean = False
        Dim t As List(Of String) = Tokens(sql)
        t.Add(";")
        For Each tok As String In t
            Dim u As String = tok.ToUpperInvariant()
            Dim cut As Boolean = u = ";"
            If depth = 0 AndAlso first <> "" Then
                Select Case u
                    Case "SET"
                        cut = first <> "UPDATE" OrElse hasSet
                        hasSet = True
                    Case "INSERT", "UPDATE", "DELETE"
                        cut = True
                    Case "SELECT"
                        cut = (first = "SELECT" OrElse first = "SET" OrElse first = "UPDATE" OrElse first = "DELETE") AndAlso
                            Array.IndexOf(New String() {"UNION", "ALL", "EXCEPT", "INTERSECT"}, prev) < 0
                End Select
            End If
            If cut Then
                If sb.ToString().Trim() <> "" Then result.Add(sb.ToString().Trim())
                sb.Clear()
                first = ""
                hasSet = False
            End If
            If u = "(" Then depth += 1
            If u = ")" Then depth -= 1
            If u <> ";" Then
                sb.Append(tok)
                If tok.Trim() <> "" Then
                    If first = "" Then first = u
                    prev = u
                End If
            End If
        Next
        Return result
    End Function

    Private Function NextWord(t As List(Of String), i As Integer) As Integer
        For j As Integer = Math.Max(i, 0) To t.Count - 1
            If t(j).Trim() <> "" Then Return j
        Next
        Return -1
    End Function

    Private Function PrevWord(t As List(Of String), i As Integer) As Integer
        For j As Integer = Math.Min(i, t.Count - 1) To 0 Step -1
            If t(j).Trim() <> "" Then Return j
        Next
        Return -1
    End Function

    Private Function WordAt(t As List(Of String), i As Integer) As String
        Return If(i >= 0, t(i).ToUpperInvariant(), "")
    End Function

    ' One statement in SQLite's words: no dbo., DELETE FROM, TOP n as LIMIT n, ISNULL as IFNULL,
    ' GETDATE() as local time text, + next to a string as ||, CREATE TABLE columns with collations.
    Public Function Translate(stmt As String) As String
        Dim t As List(Of String) = Tokens(stmt)
        For i As Integer = t.Count - 2 To 0 Step -1
            If (WordAt(t, i) = "DBO" OrElse WordAt(t, i) = "[DBO]") AndAlso t(i + 1) = "." Then t.RemoveRange(i, 2)
        Next
        Dim first As Integer = NextWord(t, 0)
        Dim verb As String = WordAt(t, first)
        If verb = "DELETE" Then
            Dim k As Integer = NextWord(t, first + 1)
            If k > 0 AndAlso WordAt(t, k) <> "FROM" Then t.Insert(k, "FROM ")
        End If
        Dim limits As New Dictionary(Of Integer, String)
        Dim depth As Integer = 0
        Dim i2 As Integer = 0
        While i2 < t.Count
            Select Case WordAt(t, i2)
                Case "("
                    depth += 1
                Case ")"
                    If limits.ContainsKey(depth) Then
                        t.Insert(i2, " LIMIT " & limits(depth) & " ")
                        limits.Remove(depth)
                        i2 += 1
                    End If
                    depth -= 1
                Case "ISNULL"
                    If WordAt(t, NextWord(t, i2 + 1)) = "(" Then t(i2) = "IFNULL"
                Case "GETDATE"
                    Dim a As Integer = NextWord(t, i2 + 1)
                    Dim b As Integer = If(WordAt(t, a) = "(", NextWord(t, a + 1), -1)
                    If WordAt(t, b) = ")" Then
                        t.RemoveRange(i2, b - i2 + 1)
                        ' SQLite's datetime text stops at whole seconds, while SQL Server's
                        ' GETDATE returns a datetime with fractions of a second.
                        t.Insert(i2, "(datetime('now','localtime'))")
                    End If
                Case "SELECT"
                    Dim k As Integer = NextWord(t, i2 + 1)
                    If WordAt(t, k) = "DISTINCT" OrElse WordAt(t, k) = "ALL" Then k = NextWord(t, k + 1)
                    If WordAt(t, k) = "TOP" Then
                        Dim n As Integer = NextWord(t, k + 1)
                        Dim e As Integer = n
                        If WordAt(t, n) = "(" Then
                            n = NextWord(t, n + 1)
                            e = NextWord(t, n + 1)
                        End If
                        limits(depth) = t(n)
                        t.RemoveRange(k, e - k + 1)
                    End If
                Case "+"
                    ' Only a + beside a quoted literal becomes ||. SQLite adds two text columns
                    ' joined by + as numbers, where SQL Server concatenates them.
                    If WordAt(t, PrevWord(t, i2 - 1)).StartsWith("'") OrElse WordAt(t, NextWord(t, i2 + 1)).StartsWith("'") Then t(i2) = "||"
                Case Else
                    ' a number = a string of digits (1 = '1'): SQL Server compares them as numbers
                    Dim q As Integer = PrevWord(t, i2 - 1)
                    If Regex.IsMatch(t(i2), "^'\d+'$") AndAlso WordAt(t, q) = "=" AndAlso Regex.IsMatch(WordAt(t, PrevWord(t, q - 1)), "^\d+$") Then t(i2) = t(i2).Trim("'"c)
            End Select
            i2 += 1
        End While
        If limits.ContainsKey(0) Then t.Add(" LIMIT " & limits(0))
        If verb = "CREATE" AndAlso WordAt(t, NextWord(t, first + 1)) = "TABLE" Then Return CreateTable(t)
        Return String.Concat(t)
    End Function

    ' CREATE TABLE: text columns compare without case (NOCASE), date columns as dates (SQLDATE),
    ' an IDENTITY column becomes SQLite's INTEGER PRIMARY KEY AUTOINCREMENT; (max) and
    ' CLUSTERED go, and so does whatever follows the column list (ON [PRIMARY] ...).
    Private Function CreateTable(t As List(Of String)) As String
        Dim open As Integer = t.IndexOf("(")
        If open < 0 Then Return String.Concat(t)
        Dim defs As New List(Of String)
        Dim cur As New StringBuilder()
        Dim depth As Integer = 0
        For i As Integer = open + 1 To t.Count - 1
            If t(i) = "(" Then depth += 1
            If t(i) = ")" Then
                If depth = 0 Then Exit For
                depth -= 1
            End If
            If t(i) = "," AndAlso depth = 0 Then
                defs.Add(cur.ToString())
                cur.Clear()
            Else
                cur.Append(t(i))
            End If
        Next
        defs.Add(cur.ToString())
        Dim cols As New List(Of String)
        Dim identity As Boolean = False
        For Each d As String In defs
            d = Regex.Replace(d, "\b(NON)?CLUSTERED\b", "", RegexOptions.IgnoreCase).Trim()
            If d = "" Then Continue For
            Dim m As Match = Regex.Match(d, "^(\[[^\]]+\]|\S+)\s+\[?(\w+)\]?(\s*\(\s*(max|\d+)\s*(,\s*\d+\s*)?\))?", RegexOptions.IgnoreCase)
            If Not m.Success OrElse Regex.IsMatch(m.Groups(1).Value, "^(CONSTRAINT|PRIMARY|UNIQUE|FOREIGN|CHECK)$", RegexOptions.IgnoreCase) Then
                cols.Add(d)
            ElseIf Regex.IsMatch(d, "\bIDENTITY\b", RegexOptions.IgnoreCase) Then
                ' Any IDENTITY(seed, increment) is dropped, so numbering starts at 1 and steps by
                ' 1, whatever seed and step SQL Server would use.
                cols.Add(m.Groups(1).Value & " INTEGER PRIMARY KEY AUTOINCREMENT")
                identity = True
            Else
                Dim type As String = m.Groups(2).Value.ToLowerInvariant()
                Dim head As String = m.Value
                If m.Groups(4).Value.ToLowerInvariant() = "max" Then head = m.Groups(1).Value & " " & m.Groups(2).Value
                ' SQLite's NOCASE folds only ASCII letters, whereas SQL Server's case-insensitive
                ' collations also match non-ASCII letters of different case.
                If Regex.IsMatch(type, "^(n?(var)?char|n?text|sysname|xml)$") Then head &= " COLLATE NOCASE"
                If Regex.IsMatch(type, "^(small)?date(time2?)?$") Then head &= " COLLATE SQLDATE"
                ' A length such as nvarchar(50) stays in the declaration, but SQLite does not
                ' enforce it, so text that SQL Server would reject as too long is stored.
                cols.Add(head & d.Substring(m.Length))
            End If
        Next
        ' the identity column already is the primary key
        If identity Then cols.RemoveAll(Function(c) Regex.IsMatch(c, "^(CONSTRAINT\s+\S+\s+)?PRIMARY\s+KEY", RegexOptions.IgnoreCase))
        Return String.Concat(t.GetRange(0, open)) & "(" & String.Join(", ", cols) & ")"
    End Function
End Module
