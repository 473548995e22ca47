' Reads rows of TWBS_CONDITION_RESULT for one CG_ID through the AppDB data layer, keeping only
' rows whose flag is "0", the same filter TWBS_CONDITION_LIST applies to its own table.
Imports DBBase
Imports System.Web
Public Class TWBS_CONDITION_RESULT
    Dim mTable As String = "TWBS_CONDITION_RESULT"
    Public Function Get_CONDITION_RESULT(ByVal sysParams As String(), ByVal strCG_ID As String) As DataSet
        Dim Ds As DataSet = Nothing
        Try
            Dim conditions As New DBCommon.ConditionCollection
            Dim condition As New DBCommon.ConditionItem
            condition.FldName = "BCONDITION_R_CG_ID"
            condition.FldDataType = DBCommon.FieldDataType.FldString
            condition.FldValue = strCG_ID
            condition.CompareOp = DBCommon.CompareOp.Equal
            condition.LogicOp = DBCommon.LogicOp.And
            conditions.Add(condition)
            condition = New DBCommon.ConditionItem
            condition.FldName = "BCONDITION_R_FLAG"
            condition.FldDataType = DBCommon.FieldDataType.FldString
            condition.FldValue = "0"
            condition.CompareOp = DBCommon.CompareOp.Equal
            condition.LogicOp = DBCommon.LogicOp.And
            conditions.Add(condition)

            ' All columns are requested with no ordering, so row order is whatever the query
            ' returns; on failure the error is only logged and Nothing comes back.
            Ds = AppDB.QueryData(sysParams, conditions, mTable, "*", "", "")
        Catch ex As Exception
            Dim action As String = "public Get_CONDITION_RESULT(sysParams,strCG_ID) as DataSet"
            ApplicationLog.WriteToFile(sysParams, ex, action, Nothing)
        End Try
        Return Ds
    End Function
End Class
