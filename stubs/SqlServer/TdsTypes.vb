' SQL Server stand-in (tests and the example): TDS column types from SQL Server declarations
' or from the values, and the typed RPC parameters that SqlClient sends.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

Public Class Col
    Public Name As String
    Public Type As Byte            ' TDS type; 0 = take it from the values
    Public Size As Integer         ' byte length; &HFFFF = (max), sent as PLP
    Public Prec As Byte
    Public Scale As Byte
    Public IsDate As Boolean       ' declared date: read as text, parsed here
    Public Identity As Boolean
    Public IsKey As Boolean
    Public NotNull As Boolean      ' declared NOT NULL: SqlCommandBuilder leaves a null out of its INSERT
    Public BaseTable As String = ""
    Public BaseCol As String = ""
End Class

Public Module TdsTypes
    Public Const IntN As Byte = &H26, BitN As Byte = &H68, FltN As Byte = &H6D, MoneyN As Byte = &H6E
    Public Const DateTimeN As Byte = &H6F, DecimalN As Byte = &H6A, NVarChar As Byte = &HE7, VarBinary As Byte = &HA5
    Private ReadOnly Base1900 As New DateTime(1900, 1, 1)
    Private ReadOnly DateFormats As String() = {"yyyy-M-d", "yyyy-M-d H:m", "yyyy-M-d H:m:s", "yyyy-M-d H:m:s.FFFFFFF",
        "yyyy/M/d", "yyyy/M/d H:m", "yyyy/M/d H:m:s", "yyyy/M/d H:m:s.FFFFFFF", "yyyyMMdd", "yyyy-M-dTH:m:s", "yyyy-M-dTH:m:s.FFFFFFF"}

    ' A date as SQL Server reads it from text ('2024-3-01', '2024-03-01 10:00:00' ...), or Nothing.
    Public Function ParseDate(s As String) As DateTime?
        Dim d As DateTime
        ' Only these layouts count as dates. SQL Server also reads other forms, such as month
        ' names, and reads some orders by its DATEFORMAT setting.
        If s IsNot Nothing AndAlso DateTime.TryParseExact(s.Trim(), DateFormats, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
        Return Nothing
    End Function

    Public Function DateText(d As DateTime) As String
        Return d.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
    End Function

    ' Column type from the declared SQL Server type (SQLite keeps the declaration as written).
    Public Function FromDecl(name As String, decl As String) As Col
        Dim c As New Col With {.Name = name}
        Dim d As String = If(decl, "").Trim().ToLowerInvariant()
        Dim n As Integer = -1, s As Integer = 0
        Dim k As Integer = d.IndexOf("("c)
        If k >= 0 Then
            Dim args As String() = d.Substring(k + 1).TrimEnd(")"c, " "c).Split(","c)
            Integer.TryParse(args(0), n)
            If args.Length > 1 Then Integer.TryParse(args(1), s)
            d = d.Substring(0, k).Trim()
        End If
        Select Case d
            Case "int", "integer" : SetType(c, IntN, 4)
            Case "bigint" : SetType(c, IntN, 8)
            Case "smallint" : SetType(c, IntN, 2)
            Case "tinyint" : SetType(c, IntN, 1)
            Case "bit" : SetType(c, BitN, 1)
            Case "float", "double" : SetType(c, FltN, 8)
            Case "real" : SetType(c, FltN, 4)
            Case "money" : SetType(c, MoneyN, 8)
            Case "smallmoney" : SetType(c, MoneyN, 4)
            Case "decimal", "numeric"
                SetType(c, DecimalN, 17)
                c.Prec = CByte(If(n > 0, n, 18))
                c.Scale = CByte(s)
            ' date and datetime2 are described as 8-byte datetime here, while SQL Server sends
            ' them as its own date and datetime2 TDS types.
            Case "datetime", "smalldatetime", "date", "datetime2"
                SetType(c, DateTimeN, 8)
                c.IsDate = True
            ' char and varchar are described as nvarchar with two bytes per character. SQL Server
            ' sends them as single-byte varchar with a collation.
            Case "char", "varchar", "nchar", "nvarchar" : SetType(c, NVarChar, If(n > 0 AndAlso n <= 4000, n * 2, &HFFFF))
            Case "text", "ntext", "xml" : SetType(c, NVarChar, &HFFFF)
            Case "sysname" : SetType(c, NVarChar, 256)
            ' SQL Server describes uniqueidentifier as its 16-byte GUID type, not as text.
            Case "uniqueidentifier" : SetType(c, NVarChar, 72)
            Case "binary", "varbinary", "image" : SetType(c, VarBinary, &HFFFF)
        End Select
        Return c
    End Function

    Private Sub SetType(c As Col, type As Byte, size As Integer)
        c.Type = type
        c.Size = size
    End Sub

    ' Column type of an expression, from the values it gave.
    Public Sub FromValues(c As Col, rows As List(Of Object()), i As Integer)
        Dim kind As Integer = 0, wide As Boolean = False, dates As Boolean = True, maxLen As Integer = 0
        For Each r As Object() In rows
            Dim v As Object = r(i)
            If TypeOf v Is Long OrElse TypeOf v Is Integer Then
                kind = Math.Max(kind, 1)
                If CLng(v) > Integer.MaxValue OrElse CLng(v) < Integer.MinValue Then wide = True
            ElseIf TypeOf v Is Double Then
                kind = Math.Max(kind, 2)
            ElseIf TypeOf v Is Byte() Then
                kind = 4
            ElseIf v IsNot DBNull.Value Then
                kind = Math.Max(kind, 3)
                Dim t As String = CStr(v)
                dates = dates AndAlso Regex.IsMatch(t, "^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d$")
                maxLen = Math.Max(maxLen, t.Length)
            End If
        Next
        Select Case kind
            Case 0, 1 : SetType(c, IntN, If(wide, 8, 4))
            Case 2 : SetType(c, FltN, 8)
            Case 3
                If dates Then SetType(c, DateTimeN, 8) Else SetType(c, NVarChar, If(maxLen <= 4000, 8000, &HFFFF))
            Case Else : SetType(c, VarBinary, &HFFFF)
        End Select
    End Sub

    Public Function ToDate(v As Object) As DateTime
        If TypeOf v Is DateTime Then Return CDate(v)
        Dim d As DateTime? = ParseDate(CStr(v))
        If d.HasValue Then Return d.Value
        Return DateTime.Parse(CStr(v), CultureInfo.InvariantCulture)
    End Function

    ' One RPC parameter value (TYPE_INFO and data), as a value SQLite can bind.
    Public Function ReadValue(m As Byte(), ByRef p As Integer) As Object
        Dim t As Byte = m(p)
        p += 1
        Dim n As Integer
        Select Case t
            Case &H1F
                Return DBNull.Value
            Case &H30, &H32 : Return Fixed(t, m, p, 1)
            Case &H34 : Return Fixed(t, m, p, 2)
            Case &H38, &H3B, &H3A, &H7A : Return Fixed(t, m, p, 4)
            Case &H7F, &H3E, &H3D, &H3C : Return Fixed(t, m, p, 8)
            Case IntN, BitN, FltN, MoneyN, DateTimeN, &H24
                n = m(p + 1)
                p += 2
                If n = 0 Then Return DBNull.Value
                Return Fixed(t, m, p, n)
            Case DecimalN, &H6C
                Dim scale As Byte = m(p + 2)
                n = m(p + 3)
                p += 4
                If n = 0 Then Return DBNull.Value
                Dim bits(3) As Integer
                For i As Integer = 0 To Math.Min(3, (n - 1) \ 4 - 1)
                    bits(i) = BitConverter.ToInt32(m, p + 1 + 4 * i)
                Next
                Dim d As New Decimal(bits(0), bits(1), bits(2), m(p) = 0, scale)
                p += n
                ' Decimal and numeric parameters come back as Double, so values beyond about 15
                ' significant digits lose precision that SQL Server keeps.
                Return CDbl(d)
            Case NVarChar, &HEF, &HA7, &HAF, VarBinary, &HAD
                Dim max As Integer = BitConverter.ToUInt16(m, p)
                p += 2
                Dim enc As Encoding = Encoding.Unicode
                If t = &HA7 OrElse t = &HAF Then enc = Ansi(m, p)
                If t <> VarBinary AndAlso t <> &HAD Then p += 5
                Dim b As Byte()
                If max = &HFFFF Then
                    b = ReadPlp(m, p)
                Else
                    n = BitConverter.ToUInt16(m, p)
                    p += 2
                    If n = &HFFFF Then Return DBNull.Value
                    b = Slice(m, p, n)
                End If
                If b Is Nothing Then Return DBNull.Value
                If t = VarBinary OrElse t = &HAD Then Return b
                Return enc.GetString(b)
            Case &H63, &H23, &H22   ' ntext, text, image
                p += 4
                Dim enc As Encoding = Encoding.Unicode
                If t = &H23 Then enc = Ansi(m, p)
                If t <> &H22 Then p += 5
                n = BitConverter.ToInt32(m, p)
                p += 4
                If n = -1 Then Return DBNull.Value
                Dim b As Byte() = Slice(m, p, n)
                If t = &H22 Then Return b
                Return enc.GetString(b)
            Case Else
                Throw New NotSupportedException("The SQL Server stand-in does not take parameters of TDS type 0x" & Hex(t) & ".")
        End Select
    End Function

    ' Fixed-size value of n bytes at p, by type family.
    Private Function Fixed(t As Byte, m As Byte(), ByRef p As Integer, n As Integer) As Object
        Dim at As Integer = p
        p += n
        Select Case t
            Case &H32, BitN
                Return If(m(at) <> 0, 1L, 0L)
            Case &H3B, &H3E, FltN
                If n = 4 Then Return CDbl(BitConverter.ToSingle(m, at))
                Return BitConverter.ToDouble(m, at)
            Case &H3C, &H7A, MoneyN
                If n = 4 Then Return BitConverter.ToInt32(m, at) / 10000.0
                Return CDbl(((CLng(BitConverter.ToInt32(m, at)) << 32) Or BitConverter.ToUInt32(m, at + 4)) / 10000D)
            Case &H3A, &H3D, DateTimeN
                If n = 4 Then Return DateText(Base1900.AddDays(BitConverter.ToUInt16(m, at)).AddMinutes(BitConverter.ToUInt16(m, at + 2)))
                ' DateText keeps whole seconds, so the fraction computed here is dropped, while
                ' SQL Server's datetime keeps three-hundredths of a second.
                Return DateText(Base1900.AddDays(BitConverter.ToInt32(m, at)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(m, at + 4) / 0.3)))
            Case &H24
                Return New Guid(Slice(m, at, 16)).ToString()
            Case Else
                Select Case n
                    Case 1 : Return CLng(m(at))
                    Case 2 : Return CLng(BitConverter.ToInt16(m, at))
                    Case 4 : Return CLng(BitConverter.ToInt32(m, at))
                    Case Else : Return BitConverter.ToInt64(m, at)
                End Select
        End Select
    End Function

    Private Function ReadPlp(m As Byte(), ByRef p As Integer) As Byte()
        Dim total As Long = BitConverter.ToInt64(m, p)
        p += 8
        If total = -1 Then Return Nothing
        Dim ms As New MemoryStream()
        Do
            Dim n As Integer = BitConverter.ToInt32(m, p)
            p += 4
            If n = 0 Then Exit Do
            ms.Write(m, p, n)
            p += n
        Loop
        Return ms.ToArray()
    End Function

    Private Function Slice(m As Byte(), ByRef p As Integer, n As Integer) As Byte()
        Dim b(n - 1) As Byte
        Array.Copy(m, p, b, 0, n)
        p += n
        Return b
    End Function

    ' Code page of a collation (LCID in its first 20 bits), for varchar parameters.
    Private Function Ansi(m As Byte(), p As Integer) As Encoding
        Try
            Return Encoding.GetEncoding(New CultureInfo(BitConverter.ToInt32(m, p) And &HFFFFF).TextInfo.ANSICodePage)
        Catch
            Return Encoding.GetEncoding(28591)
        End Try
    End Function
End Module
