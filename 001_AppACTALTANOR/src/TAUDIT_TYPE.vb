Imports DBBase
Imports Microsoft.VisualBasic

''' <summary>
''' Reads rows from the TAUDIT_TYPE table through AppDB, building a filter of three equality
''' conditions that are all joined with And.
''' </summary>
Public Class TAUDIT_TYPE

    Private mTable As String = "TAUDIT_TYPE"

    ''' <summary>
    ''' Returns every column of active rows (AUDIT_TYPE_ACTIVE = "Y") that match both the given site
    ''' and the given HS system. Empty arguments still add their conditions here, unlike the
    ''' optional filters in THEADSHIP or THS_SYSTEM.
    ''' </summary>
    Public Function Get_TAUDIT_TYPE(ByVal sysParams() As String, ByVal AUDIT_TYPE_SITE As String, ByVal AUDIT_TYPE_HS_SYSTEM As String) As DataSet
        Dim result As DataSet = Nothing
        Try
            Dim mConds As New ConditionCollection
            Dim mCondItem As New ConditionItem

            mCondItem = New ConditionItem
            mCondItem.FldName = "AUDIT_TYPE_ACTIVE"
            mCondItem.FldDataType = FieldDataType.FldString
            mCondItem.FldValue = "Y"
            mCondItem.CompareOp = CompareOp.Equal
            mCondItem.LogicOp = LogicOp.And
            mConds.Add(mCondItem)

            mCondItem = New ConditionItem
            mCondItem.FldName = "AUDIT_TYPE_HS_SYSTEM"
            mCondItem.FldDataType = FieldDataType.FldString
            mCondItem.FldValue = AUDIT_TYPE_HS_SYSTEM
            mCondItem.CompareOp = CompareOp.Equal
            mCondItem.LogicOp = LogicOp.And
            mConds.Add(mCondItem)

            mCondItem = New ConditionItem
            mCondItem.FldName = "AUDIT_TYPE_SITE"
            mCondItem.FldDataType = FieldDataType.FldString
            mCondItem.FldValue = AUDIT_TYPE_SITE
            mCondItem.CompareOp = CompareOp.Equal
            mCondItem.LogicOp = LogicOp.And
            mConds.Add(mCondItem)

            ' sysParams is passed straight through to AppDB, and the two trailing arguments are
            ' blank, as in every query in these classes.
            result = AppDB.QueryData(sysParams, mConds, mTable, "*", "", "")
        Catch ex As Exception
            Dim functionName As String = "Public Function Get_TAUDIT_TYPE(ByVal sysParams As String()) As DataSet"
            ' Any exception is logged and the method then returns Nothing, so callers must check
            ' for Nothing rather than catch an exception.
            ApplicationLog.WriteToFile(sysParams, ex, functionName, Nothing)
        End Try
        Return result
    End Function

End Class
