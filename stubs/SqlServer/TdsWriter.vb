' SQL Server stand-in (tests and the example): builds the TDS token stream of one response.
Imports System.IO
Imports System.Text

Public Class TdsWriter
    ' SQL_Latin1_General_CP1_CI_AS
    Public Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private ReadOnly ms As New MemoryStream()
    Private lastDone As Integer = -1

    Public ReadOnly Property Length As Integer
        Get
            Return CInt(ms.Length)
        End Get
    End Property

    Public Function ToArray() As Byte()
        Return ms.ToArray()
    End Function

    Public Sub B(v As Integer)
        ms.WriteByte(CByte(v And &HFF))
    End Sub

    Public Sub Bytes(v As Byte())
        ms.Write(v, 0, v.Length)
    End Sub

    Public Sub U16(v As Integer)
        B(v)
        B(v >> 8)
    End Sub

    Public Sub I32(v As Integer)
        Bytes(BitConverter.GetBytes(v))
    End Sub

    Public Sub I64(v As Long)
        Bytes(BitConverter.GetBytes(v))
    End Sub

    Public Sub BVarChar(s As String)
        B(s.Length)
        Bytes(Encoding.Unicode.GetBytes(s))
    End Sub

    Public Sub UsVarChar(s As String)
        U16(s.Length)
        Bytes(Encoding.Unicode.GetBytes(s))
    End Sub

    ' A token with a USHORT length before its body.
    Public Sub Token(type As Integer, body As TdsWriter)
        B(type)
        U16(body.Length)
        Bytes(body.ToArray())
    End Sub

    Public Sub EnvChange(type As Integer, newValue As String, oldValue As String)
        Dim t As New TdsWriter()
        t.B(type)
        t.BVarChar(newValue)
        t.BVarChar(oldValue)
        Token(&HE3, t)
    End Sub

    Public Sub EnvChangeBytes(type As Integer, newValue As Byte(), oldValue As Byte())
        Dim t As New TdsWriter()
        t.B(type)
        t.B(newValue.Length)
        t.Bytes(newValue)
        t.B(oldValue.Length)
        t.Bytes(oldValue)
        Token(&HE3, t)
    End Sub

    ' DONE (&HFD), DONEPROC (&HFE) or DONEINPROC (&HFF); status 1 = more, 2 = error, &H10 = count, &H20 = attention.
    Public Sub Done(token As Integer, status As Integer, curCmd As Integer, count As Long)
        B(token)
        lastDone = Length
        U16(status)
        U16(curCmd)
        I64(count)
    End Sub

    ' The last DONE of a response says that nothing more follows.
    Public Sub EndDone()
        If lastDone >= 0 Then ms.GetBuffer()(lastDone) = CByte(ms.GetBuffer()(lastDone) And &HFE)
    End Sub

    Public Sub ErrorToken(number As Integer, message As String)
        Dim t As New TdsWriter()
        t.I32(number)
        t.B(1)
        t.B(16)
        t.UsVarChar(message)
        t.BVarChar("SQLSTUB")
        t.BVarChar("")
        t.I32(1)
        Token(&HAA, t)
    End Sub

    Public Sub ReturnStatus(v As Integer)
        B(&H79)
        I32(v)
    End Sub

    Public Sub ColMetadata(cols As Col())
        B(&H81)
        U16(cols.Length)
        For Each c As Col In cols
            I32(0)
            ' nullable unless declared NOT NULL, updatability "unknown" (not read-only), identity
            U16(If(c.NotNull, &H8, &H9) Or If(c.Identity, &H10, 0))
            B(c.Type)
            Select Case c.Type
                Case NVarChar
                    U16(c.Size)
                    ' Every NVarChar column gets these same five collation bytes, whereas SQL
                    ' Server sends each column's own collation.
                    Bytes(Collation)
                Case VarBinary
                    U16(c.Size)
                Case DecimalN
                    B(17)
                    B(c.Prec)
                    B(c.Scale)
                Case Else
                    B(c.Size)
            End Select
            BVarChar(c.Name)
        Next
    End Sub

    ' Browse-mode key information: TABNAME and COLINFO after COLMETADATA.
    Public Sub KeyInfo(cols As Col())
        Dim tables As New List(Of String)
        For Each c As Col In cols
            If c.BaseTable <> "" AndAlso Not tables.Contains(c.BaseTable) Then tables.Add(c.BaseTable)
        Next
        Dim t As New TdsWriter()
        For Each name As String In tables
            t.B(1)
            t.UsVarChar(name)
        Next
        Token(&HA4, t)
        t = New TdsWriter()
        For i As Integer = 0 To cols.Length - 1
            Dim c As Col = cols(i)
            Dim table As Integer = tables.IndexOf(c.BaseTable) + 1
            Dim renamed As Boolean = table > 0 AndAlso Not String.Equals(c.BaseCol, c.Name, StringComparison.OrdinalIgnoreCase)
            t.B(i + 1)
            t.B(table)
            t.B(If(table = 0, &H4, 0) Or If(c.IsKey, &H8, 0) Or If(renamed, &H20, 0))
            If renamed Then t.BVarChar(c.BaseCol)
        Next
        Token(&HA5, t)
    End Sub

    Public Sub Row(cols As Col(), values As Object())
        B(&HD1)
        For i As Integer = 0 To cols.Length - 1
            Value(cols(i), values(i))
        Next
    End Sub

    Private Sub Value(c As Col, v As Object)
        Dim isNull As Boolean = v Is Nothing OrElse v Is DBNull.Value
        If c.Size = &HFFFF Then
            If isNull Then
                I64(-1)
            Else
                Dim data As Byte() = If(c.Type = VarBinary AndAlso TypeOf v Is Byte(), CType(v, Byte()), Encoding.Unicode.GetBytes(Text(v)))
                I64(data.Length)
                If data.Length > 0 Then
                    I32(data.Length)
                    Bytes(data)
                End If
                I32(0)
            End If
            Return
        End If
        If c.Type = NVarChar Then
            If isNull Then
                U16(&HFFFF)
            Else
                Dim data As Byte() = Encoding.Unicode.GetBytes(Text(v))
                U16(data.Length)
                Bytes(data)
            End If
            Return
        End If
        If isNull Then
            B(0)
            Return
        End If
        Select Case c.Type
            Case IntN
                B(c.Size)
                Dim x As Long = CLng(v)
                Select Case c.Size
                    Case 1 : B(CInt(x))
                    Case 2 : Bytes(BitConverter.GetBytes(CShort(x)))
                    Case 4 : I32(CInt(x))
                    Case Else : I64(x)
                End Select
            Case BitN
                B(1)
                If TypeOf v Is String Then
                    B(If(CStr(v) = "1" OrElse CStr(v).ToLower() = "true", 1, 0))
                Else
                    B(If(CBool(v), 1, 0))
                End If
            Case FltN
                B(c.Size)
                If c.Size = 4 Then Bytes(BitConverter.GetBytes(CSng(v))) Else Bytes(BitConverter.GetBytes(CDbl(v)))
            Case MoneyN
                B(c.Size)
                Dim m As Long = CLng(Math.Round(CDec(v) * 10000D))
                If c.Size = 4 Then
                    I32(CInt(m))
                Else
                    Dim x As Byte() = BitConverter.GetBytes(m)
                    ms.Write(x, 4, 4)
                    ms.Write(x, 0, 4)
                End If
            Case DecimalN
                Dim d As Decimal = Math.Round(CDec(v), c.Scale)
                B(17)
                B(If(d < 0, 0, 1))
                Dim bits As Integer() = Decimal.GetBits(Decimal.Truncate(Math.Abs(d) * CDec(Math.Pow(10, c.Scale))))
                I32(bits(0))
                I32(bits(1))
                I32(bits(2))
                I32(0)
            Case DateTimeN
                Dim d As DateTime = ToDate(v)
                Dim ticks As Long = CLng(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3))
                Dim days As Integer = (d.Date - New DateTime(1900, 1, 1)).Days
                If ticks >= 25920000 Then
                    days += 1
                    ticks = 0
                End If
                B(8)
                I32(days)
                I32(CInt(ticks))
        End Select
    End Sub

    Private Shared Function Text(v As Object) As String
        If TypeOf v Is DateTime Then Return DateText(CDate(v))
        If TypeOf v Is Byte() Then Return Encoding.UTF8.GetString(CType(v, Byte()))
        Return Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
    End Function
End Class
