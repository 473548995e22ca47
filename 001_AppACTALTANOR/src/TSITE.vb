Imports DBBase
Imports Microsoft.VisualBasic

Public Class TSITE

    Private mTable As String = "TSITE"

    ''' <summary>
    ''' Passes Nothing instead of a condition collection, and "" instead of the "*" used elsewhere
    ''' for columns. Errors are logged and give Nothing.
    ''' </summary>
    Public Function Get_TSITE(ByVal sysParams() As String) As DataSet
        Dim result As DataSet = Nothing
        Try
            result = AppDB.QueryData(sysParams, Nothing, mTable, "", "", "")
        Catch ex As Exception
            Dim functionName As String = "Public Function Get_TSITE(ByVal sysParams As String()) As DataSet"
            ApplicationLog.WriteToFile(sysParams, ex, functionName, Nothing)
        End Try
        Return result
    End Function

End Class
