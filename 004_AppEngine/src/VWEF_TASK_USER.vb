' Looks up the rows of VWEF_TASK_USER that belong to one task, identified by its form, process
' type, node and task ID, and returns them sorted by TASK_TYPE. Any exception is logged and the
' method returns Nothing instead of rethrowing.
Imports DBBase

Public Class VWEF_TASK_USER

    ''' <summary>
    ''' This is the table or view name that Get_TaskUser passes to AppDB.QueryData.
    ''' </summary>
    Private mTable As String = "VWEF_TASK_USER"
    ''' <summary>
    ''' 获取任务所含的用户
    ''' </summary>
    ''' <param name="sysParams">系统参数</param>
    ''' <param name="TASK_FORM_ID">任务所在表单</param>
    ''' <param name="TASK_PROCESS_TYPE">任务所在流程</param>
    ''' <param name="TASK_CONDTION_G_ID">任务所在节点</param>
    ''' <param name="TASK_PROCESS_ID">任务ID</param>
    ''' <returns>dataset 获取任务所含的用户</returns> 
    Public Function Get_TaskUser(ByVal sysParams As String(), ByVal TASK_FORM_ID As String, ByVal TASK_PROCESS_TYPE As String, ByVal TASK_CONDTION_G_ID As String, ByVal TASK_PROCESS_ID As String) As DataSet
        ' Starting at Nothing means a failed query returns Nothing, so callers must check for it
        ' before reading tables.
        Dim ds As DataSet = Nothing
        Try
            Dim cdts As New DBCommon.ConditionCollection
            Dim cdt As DBCommon.ConditionItem

            ' Each of the four conditions is an equality on a string field joined with And, so a
            ' row must match all four values.
            cdt = New DBCommon.ConditionItem
            cdt.FldName = "TASK_FORM_ID"
            cdt.FldDataType = FieldDataType.FldString
            cdt.FldValue = TASK_FORM_ID
            cdt.CompareOp = CompareOp.Equal
            cdt.LogicOp = LogicOp.And
            cdts.Add(cdt)

            cdt = New DBCommon.ConditionItem
            cdt.FldName = "TASK_PROCESS_TYPE"
            cdt.FldDataType = FieldDataType.FldString
            cdt.FldValue = TASK_PROCESS_TYPE
            cdt.CompareOp = CompareOp.Equal
            cdt.LogicOp = LogicOp.And
            cdts.Add(cdt)

            cdt = New DBCommon.ConditionItem
            cdt.FldName = "TASK_CONDTION_G_ID"
            cdt.FldDataType = FieldDataType.FldString
            cdt.FldValue = TASK_CONDTION_G_ID
            cdt.CompareOp = CompareOp.Equal
            cdt.LogicOp = LogicOp.And
            cdts.Add(cdt)

            cdt = New DBCommon.ConditionItem
            cdt.FldName = "TASK_PROCESS_ID"
            cdt.FldDataType = FieldDataType.FldString
            cdt.FldValue = TASK_PROCESS_ID
            cdt.CompareOp = CompareOp.Equal
            cdt.LogicOp = LogicOp.And
            cdts.Add(cdt)

            ' The query selects every column with "*" and sorts the rows with the "order by
            ' TASK_TYPE" clause.
            ds = AppDB.QueryData(sysParams, cdts, mTable, "*", "", "order by TASK_TYPE")
        Catch ex As Exception
            Dim sapName As String = " Public Function Get_TaskUser(ByVal sysParams As String(), ByVal TASK_ID As String) As DataSet"
            ' Logging replaces rethrowing, so the error reaches only the log file.
            ApplicationLog.WriteToFile(sysParams, ex, sapName, Nothing)
        End Try
        Return ds
    End Function

End Class
