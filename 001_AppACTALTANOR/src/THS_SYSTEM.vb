Imports DBBase
Imports Microsoft.VisualBasic

Public Class THS_SYSTEM

    Private mTable As String = "THS_SYSTEM"

    ''' <summary>
    ''' Returns all THS_SYSTEM rows, or only those whose HSS_SITE equals the given site when one is
    ''' passed. With the default "", the condition collection stays empty.
    ''' </summary>
    Public Function Get_THS_SYSTEM(ByVal sysParams() As String, Optional ByVal HSS_SITE As String = "") As DataSet
        Dim result As DataSet = Nothing
        Try
            Dim mConds As New ConditionCollection
            Dim mCondItem As New ConditionItem

            ' With no site, the empty mConds is still passed to QueryData, whereas TSITE passes
            ' Nothing. Errors are logged and give a Nothing result.
            If HSS_SITE <> "" Then
                mCondItem = New ConditionItem
                mCondItem.FldName = "HSS_SITE"
                mCondItem.FldDataType = FieldDataType.FldString
                mCondItem.FldValue = HSS_SITE
                mCondItem.CompareOp = CompareOp.Equal
                mCondItem.LogicOp = LogicOp.And
                mConds.Add(mCondItem)
            End If

            result = AppDB.QueryData(sysParams, mConds, mTable, "*", "", "")
        Catch ex As Exception
            Dim functionName As String = "Public Function Get_THS_SYSTEM(ByVal sysParams As String()) As DataSet"
            ApplicationLog.WriteToFile(sysParams, ex, functionName, Nothing)
        End Try
        Return result
    End Function

End Class
