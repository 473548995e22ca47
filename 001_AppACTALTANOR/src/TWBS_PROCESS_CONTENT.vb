' Looks up rows of TWBS_PROCESS_CONTENT through the AppDB data layer. Get_PRECESS_C_ID turns a
' code plus a process ID into the row's BPRECESS_C_ID, and Get_PC_Content fetches the full row for
' such an ID, so the first method's result can feed the second. Both methods log errors instead of
' rethrowing them.
Imports DBBase
Imports System.Web
Public Class TWBS_PROCESS_CONTENT
    Dim mTable As String = "TWBS_PROCESS_CONTENT"
    Public Function Get_PRECESS_C_ID(ByVal sysParams As String(), ByVal BPRECESS_C_CODE As String, ByVal BPRECESS_C_PRECESS_ID As String) As String
        Dim Ds As DataSet
        ' Stays empty when no row matches or when the query fails, so callers see the same "" in
        ' both cases.
        Dim Result As String = ""
        Try
            Dim conditions As New DBCommon.ConditionCollection
            Dim condition As New DBCommon.ConditionItem
            condition.FldName = "BPRECESS_C_CODE"
            condition.FldDataType = DBCommon.FieldDataType.FldString
            condition.FldValue = BPRECESS_C_CODE
            condition.CompareOp = DBCommon.CompareOp.Equal
            condition.LogicOp = DBCommon.LogicOp.And
            conditions.Add(condition)

            Dim condition1 As New DBCommon.ConditionItem
            condition1.FldName = "BPRECESS_C_PRECESS_ID"
            condition1.FldDataType = DBCommon.FieldDataType.FldString
            condition1.FldValue = BPRECESS_C_PRECESS_ID
            condition1.CompareOp = DBCommon.CompareOp.Equal
            condition1.LogicOp = DBCommon.LogicOp.And
            conditions.Add(condition1)

            ' The code and the process ID are joined with And; when several rows match, only the
            ' first one returned is used.
            Ds = AppDB.QueryData(sysParams, conditions, mTable, "*", "", "")
            If Ds.Tables(0).Rows.Count > 0 Then
                Result = Ds.Tables(0).Rows(0).Item("BPRECESS_C_ID").ToString
            End If
        Catch ex As Exception
            Dim action As String = "Public Function Get_PRECESS_C_ID(ByVal sysParams As String(), ByVal BPRECESS_C_CODE As String) As String"
            ApplicationLog.WriteToFile(sysParams, ex, action, Nothing)
        End Try
        Return Result
    End Function
    Public Function Get_PC_Content(ByVal sysParams As String(), ByVal PRECESS_C_ID As String) As DataSet
        Dim Ds As DataSet = Nothing
        Dim Result As String = ""
        Try
            Dim conditions As New DBCommon.ConditionCollection
            Dim condition As New DBCommon.ConditionItem
            condition = New DBCommon.ConditionItem
            condition.FldName = "BPRECESS_C_ID"
            condition.FldDataType = DBCommon.FieldDataType.FldString
            condition.FldValue = PRECESS_C_ID
            condition.CompareOp = DBCommon.CompareOp.Equal
            condition.LogicOp = DBCommon.LogicOp.And
            conditions.Add(condition)
            ' Filters on the single ID column with all columns selected; on failure the error is
            ' only logged and Nothing is returned.
            Ds = AppDB.QueryData(sysParams, conditions, mTable, "*", "", "")
        Catch ex As Exception
            Dim action As String = "Public Function Get_PC_Content(ByVal sysParams As String()"
            ApplicationLog.WriteToFile(sysParams, ex, action, Nothing)
        End Try
        Return Ds
    End Function
End Class
