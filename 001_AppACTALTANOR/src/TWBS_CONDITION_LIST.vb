' Reads and renumbers rows of TWBS_CONDITION_LIST through the AppDB data layer, building each
' query as a ConditionCollection of equality tests joined with And. Get_CONDITION_LIST and
' modAuto_CL_Index select the same rows: those for one CG_ID whose flag is "0", sorted by index
' and then by last-update time. modAuto_CL_Index walks that ordered set and calls
' modify_CL_FlagAndIndex once per row to write consecutive indexes. The read methods log failures
' and return a default, while the two writers log and rethrow.
Imports DBBase
Imports System.Web
Public Class TWBS_CONDITION_LIST
    Dim mTable As String = "TWBS_CONDITION_LIST"
    ''' <summary>
    ''' Returns Nothing if the query throws, because the error is only logged, so callers must check
    ''' before use; sorting by last-update time breaks ties between rows that share an index.
    ''' </summary>
    Public Function Get_CONDITION_LIST(ByVal sysParams As String(), ByVal strCG_ID As String) As DataSet
        Dim Ds As DataSet = Nothing
        Try
            Dim conditions As New DBCommon.ConditionCollection
            Dim condition As New DBCommon.ConditionItem
            condition.FldName = "BCONDITION_L_CG_ID"
            condition.FldDataType = DBCommon.FieldDataType.FldString
            condition.FldValue = strCG_ID
            condition.CompareOp = DBCommon.CompareOp.Equal
            condition.LogicOp = DBCommon.LogicOp.And
            conditions.Add(condition)
            condition = New DBCommon.ConditionItem
            condition.FldName = "BCONDITION_L_FLAG"
            condition.FldDataType = DBCommon.FieldDataType.FldString
            condition.FldValue = "0"
            condition.CompareOp = DBCommon.CompareOp.Equal
            condition.LogicOp = DBCommon.LogicOp.And
            conditions.Add(condition)

            Ds = AppDB.QueryData(sysParams, conditions, mTable, "", "order by BCONDITION_L_INDEX,BCONDITION_L_LAST_DATETIME", "")
        Catch ex As Exception
            Dim action As String = "public Get_CONDITION_LIST(sysParams,strCG_ID) as DataSet"
            ApplicationLog.WriteToFile(sysParams, ex, action, Nothing)
        End Try
        Return Ds
    End Function
    
    ''' <summary>
    ''' 根据 CONDITION_L_ID 修改条件是否关键以及顺序
    ''' </summary>
    ''' <param name="sysParams"></param>
    ''' <param name="CONDITION_L_ID"></param>
    ''' <param name="CONDITION_L_FLAG"></param>
    ''' <param name="CONDITION_L_INDEX"></param>
    ''' <remarks></remarks>
    Public Sub modify_CL_FlagAndIndex(ByVal sysParams As String(), ByVal CONDITION_L_ID As String, ByVal CONDITION_L_FLAG As String, ByVal CONDITION_L_INDEX As String)
        Try
            Dim Parms(1) As String

            ' Each update entry is a column name and its value joined by the 〓 separator, so the
            ' index travels as text such as "3".
            Parms(0) = "BCONDITION_L_FLAG" & "〓" & CONDITION_L_FLAG
            Parms(1) = "BCONDITION_L_INDEX" & "〓" & CONDITION_L_INDEX


            AppDB.UpdateData(sysParams, "TWBS_CONDITION_LIST", "BCONDITION_L_ID", CONDITION_L_ID, False, Parms, Nothing)

        Catch ex As Exception
            Dim action As String = "Public Sub modify_CL_Flag"
            ApplicationLog.WriteToFile(sysParams, ex, action, Nothing)
            ' Unlike the read methods, this method rethrows failures after logging them, so
            ' modAuto_CL_Index stops at the first row that fails.
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' 根据条件列表的ID获取条件列表的索引号
    ''' </summary>
    ''' <param name="sysParams"></param>
    ''' <param name="CONDITION_L_ID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Get_CONDITION_L_INDEX(ByVal sysParams As String(), ByVal CONDITION_L_ID As String) As Integer
        Dim Ds As DataSet
        ' Stays 0 when no row matches, when the query fails, or when the stored index is empty or
        ' not numeric (CInt throws and the catch swallows it), so 0 cannot be told apart from a
        ' real index of 0.
        Dim Result As Integer = 0
        Try
            Dim conditions As New DBCommon.ConditionCollection
            Dim condition As New DBCommon.ConditionItem
            condition.FldName = "BCONDITION_L_ID"
            condition.FldDataType = DBCommon.FieldDataType.FldString
            condition.FldValue = CONDITION_L_ID
            condition.CompareOp = DBCommon.CompareOp.Equal
            condition.LogicOp = DBCommon.LogicOp.And
            conditions.Add(condition)


            Ds = AppDB.QueryData(sysParams, conditions, mTable, "*", "", "")
            If Ds.Tables(0).Rows.Count > 0 Then
                Result = CInt(Ds.Tables(0).Rows(0).Item("BCONDITION_L_INDEX").ToString)
            End If
        Catch ex As Exception
            Dim action As String = "Public Function Get_CONDITION_L_INDEX(ByVal sysParams As String(), ByVal CONDITION_L_ID As String) As Integer"
            ApplicationLog.WriteToFile(sysParams, ex, action, Nothing)
        End Try
        Return Result
    End Function
    ''' <summary>
    ''' 重新排序
    ''' </summary>
    ''' <param name="sysParams"></param>
    ''' <param name="strCG_ID"></param>
    ''' <param name="booDesc"> 排序的方向，True：降序；False：升序</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function modAuto_CL_Index(ByVal sysParams As String(), ByVal strCG_ID As String, Optional ByVal booDesc As Boolean = False) As DataSet
        Dim ds As DataSet
        Dim dr As DataRow
        Dim Conds As ConditionCollection
        Dim Cond As ConditionItem
        Dim intIndex As Integer
        Try
            Conds = New ConditionCollection
            Cond = New ConditionItem
            Cond.FldName = "BCONDITION_L_CG_ID"
            Cond.FldDataType = DBCommon.FieldDataType.FldString
            Cond.FldValue = strCG_ID
            Cond.CompareOp = DBCommon.CompareOp.Equal
            Cond.LogicOp = DBCommon.LogicOp.And
            Conds.Add(Cond)

            Cond = New ConditionItem
            Cond.FldName = "BCONDITION_L_FLAG"
            Cond.FldDataType = DBCommon.FieldDataType.FldString
            Cond.FldValue = "0"
            Cond.CompareOp = DBCommon.CompareOp.Equal
            Cond.LogicOp = DBCommon.LogicOp.And
            Conds.Add(Cond)

            ' booDesc adds desc only after BCONDITION_L_LAST_DATETIME, so rows still ascend by
            ' index, and the flag only decides which of two rows sharing an index comes first.
            If Not booDesc Then
                ds = appDB.QueryData(sysParams, Conds, "TWBS_CONDITION_LIST", "", "order by BCONDITION_L_INDEX,BCONDITION_L_LAST_DATETIME", "")
            Else
                ds = appDB.QueryData(sysParams, Conds, "TWBS_CONDITION_LIST", "", "order by BCONDITION_L_INDEX,BCONDITION_L_LAST_DATETIME desc", "")
            End If
            ' Numbering restarts at 1 and follows query order, which closes gaps and splits ties:
            ' indexes 2, 2, 5, where the second 2 is newer, become 1, 2, 3, while with booDesc the
            ' newer 2 takes 1 and the older takes 2.
            intIndex = 1
            If ds.Tables(0).Rows.Count > 0 Then
                dr = ds.Tables(0).Rows(0)
                For Each dr In ds.Tables(0).Rows
                    ' Each row gets its own update, and the flag is rewritten as "0", the value
                    ' the row was selected by; an exception partway through leaves earlier rows
                    ' renumbered and the rest untouched.
                    modify_CL_FlagAndIndex(sysParams, dr.Item("BCONDITION_L_ID").ToString, "0", intIndex.ToString)
                    intIndex = intIndex + 1
                Next
            End If
        Catch ex As Exception
            Dim action As String = "public Get_CONDITION_LIST(sysParams,strCG_ID) as DataSet"
            ApplicationLog.WriteToFile(sysParams, ex, action, Nothing)
            Throw ex
        End Try
        ' The returned DataSet is the snapshot read before the updates, so its index column still
        ' holds the old numbers.
        Return ds
    End Function
End Class
