' Reads the condition rows of TWBS_CONDITION_LIST for one condition group. It keeps only rows
' whose flag is "0" and sorts them by BCONDITION_L_INDEX, then by BCONDITION_L_LAST_DATETIME. The
' second overload adds an optional status filter. Both overloads log any exception and return
' Nothing, so callers must test the result before touching Tables(0).
Option Strict On

Imports DBBase

''' <summary>
''' 提供給WBS元件使用
''' </summary>
Public Class TWBS_CONDITION_LIST

    Dim mTable As String = "TWBS_CONDITION_LIST"

    ''' <summary>
    ''' 判斷式判斷
    ''' </summary>
    Public Function Get_CONDITION_LIST(ByVal sysParams() As String, ByVal strCG_ID As String) As DataSet
        ' Stays Nothing when QueryData throws, and that is what the caller receives.
        Dim dtTemp As DataSet = Nothing
        Try
            Dim ccL As New ConditionCollection
            Dim ciL As New ConditionItem
            ciL.FldName = "BCONDITION_L_CG_ID"
            ciL.FldDataType = FieldDataType.FldString
            ciL.FldValue = strCG_ID
            ciL.CompareOp = CompareOp.Equal
            ciL.LogicOp = LogicOp.And
            ccL.Add(ciL)

            ciL = New ConditionItem
            ciL.FldName = "BCONDITION_L_FLAG"
            ciL.FldDataType = FieldDataType.FldString
            ' Rows whose flag holds any other value are never returned by either overload.
            ciL.FldValue = "0"
            ciL.CompareOp = CompareOp.Equal
            ciL.LogicOp = LogicOp.And
            ccL.Add(ciL)

            ' Rows that share the same index come back in last-datetime order.
            dtTemp = AppDB.QueryData(sysParams, ccL, mTable, "", "order by BCONDITION_L_INDEX,BCONDITION_L_LAST_DATETIME", "")
        Catch ex As Exception
            Dim strErrMsg As String = "Public Function Get_CONDITION_LIST(ByVal sysParams As String(), ByVal strCG_ID As String) As DataSet"
            ApplicationLog.WriteToFile(sysParams, ex, strErrMsg, Nothing)
        End Try
        Return dtTemp
    End Function
    ''' <summary>
    ''' 判斷式判斷
    ''' </summary>
    Public Function Get_CONDITION_LIST(ByVal sysParams() As String, ByVal strCG_ID As String, ByVal strStatus As String) As DataSet
        Dim dtTemp As DataSet = Nothing
        Try
            Dim ccL As New ConditionCollection
            Dim ciL As New ConditionItem
            ciL.FldName = "BCONDITION_L_CG_ID"
            ciL.FldDataType = FieldDataType.FldString
            ciL.FldValue = strCG_ID
            ciL.CompareOp = CompareOp.Equal
            ciL.LogicOp = LogicOp.And
            ccL.Add(ciL)

            ciL = New ConditionItem
            ciL.FldName = "BCONDITION_L_FLAG"
            ciL.FldDataType = FieldDataType.FldString
            ciL.FldValue = "0"
            ciL.CompareOp = CompareOp.Equal
            ciL.LogicOp = LogicOp.And
            ccL.Add(ciL)

            ' An empty status adds no third condition, so the call returns the same rows as the
            ' two-argument overload; VB string comparison treats Nothing as empty, so Nothing
            ' behaves the same way.
            If strStatus <> "" Then
                ciL = New ConditionItem
                ciL.FldName = "BCONDITION_L_STATUS"
                ciL.FldDataType = FieldDataType.FldString
                ciL.FldValue = strStatus
                ciL.CompareOp = CompareOp.Equal
                ciL.LogicOp = LogicOp.And
                ccL.Add(ciL)
            End If

            ' With status "A", a row must match the group, flag "0" and status "A" together, since
            ' all three conditions use And.
            dtTemp = AppDB.QueryData(sysParams, ccL, mTable, "", "order by BCONDITION_L_INDEX,BCONDITION_L_LAST_DATETIME", "")

        Catch ex As Exception
            Dim strErrMsg As String = " Public Function Get_CONDITION_LIST(ByVal sysParams As String(), ByVal strCG_ID As String, ByVal strStatus As String) As DataSet"
            ApplicationLog.WriteToFile(sysParams, ex, strErrMsg, Nothing)
        End Try
        Return dtTemp
    End Function
End Class
