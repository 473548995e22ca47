Option Explicit On 

''' <summary>
''' Thin helpers for dates, NULL handling and SQL literal quoting.
''' </summary>
Public NotInheritable Class DataHandler
    Private Sub New()
    End Sub

    Public Shared Function GetDbDateTime(ByVal sysParams() As String) As DateTime
        Return DbUtil.GetDbDateTime(sysParams)
    End Function

    Public Shared Function GetDbDate(ByVal sysParams() As String) As DateTime
        ' Date keeps the server's day and sets the time to midnight.
        Return GetDbDateTime(sysParams).Date
    End Function

    ''' <summary>
    ''' Nothing or DBNull becomes 0. Other values go through CDec, which throws on non-numeric
    ''' input.
    ''' </summary>
    Public Shared Function DBNullToZero(ByVal columnValue As Object) As Decimal
        If columnValue Is Nothing OrElse IsDBNull(columnValue) Then
            Return 0
        Else
            Return CDec(columnValue)
        End If
    End Function

    Public Shared Function SqlStr(ByVal stringValue As String) As String
        stringValue = stringValue.Replace("'", "''")
        Return "'" + stringValue + "'"
    End Function

    Public Shared Function SqlLike(ByVal stringValue As String) As String
        ' Wraps the value in % wildcards, then quotes it: ab becomes '%ab%'.
        stringValue = "%" + stringValue + "%"
        Return SqlStr(stringValue)
    End Function
End Class
