' Returns every TWBS_CONDITION_RESULT row of one condition group whose flag is "0", unsorted; if
' the query throws, it logs the exception and returns Nothing.
Option Strict On
Imports DBBase

''' <summary>
''' 提供給WBS元件使用
''' </summary>
Public Class TWBS_CONDITION_RESULT

    Dim mTable As String = "TWBS_CONDITION_RESULT"

    ''' <summary>
    ''' 判斷式結果
    ''' </summary>
    Public Function Get_CONDITION_RESULT(ByVal sysParams() As String, ByVal strCG_ID As String) As DataSet
        ' Remains Nothing when the query throws, so callers must check for Nothing before reading
        ' Tables(0).
        Dim dtTemp As DataSet = Nothing
        Try
            Dim ccL As New ConditionCollection
            Dim ciL As New ConditionItem
            ciL.FldName = "BCONDITION_R_CG_ID"
            ciL.FldDataType = FieldDataType.FldString
            ciL.FldValue = strCG_ID
            ciL.CompareOp = CompareOp.Equal
            ciL.LogicOp = LogicOp.And
            ccL.Add(ciL)

            ciL = New ConditionItem
            ciL.FldName = "BCONDITION_R_FLAG"
            ciL.FldDataType = FieldDataType.FldString
            ciL.FldValue = "0"
            ciL.CompareOp = CompareOp.Equal
            ciL.LogicOp = LogicOp.And
            ccL.Add(ciL)

            ' Unlike the condition-list query, no order clause is given, so the row order is left
            ' to the database.
            dtTemp = AppDB.QueryData(sysParams, ccL, mTable, "*", "", "")

        Catch ex As Exception
            Dim strErrMsg As String = "public Get_CONDITION_RESULT(sysParams,strCG_ID) as DataSet"
            ApplicationLog.WriteToFile(sysParams, ex, strErrMsg, Nothing)
        End Try
        Return dtTemp
    End Function
End Class
