' Queries the VWEF_TASK_INFO view through DBase, always restricting to rows whose numeric
' TASK_FLAG is 0 and combining every condition with And. One method returns a single mail-audit
' setting for a task. Three return whole DataSets: by task id, by condition group id, index and
' bill id, or by process id, index and bill id. Each method calls Initialize with the caller's
' parameters before building its conditions, then logs any failure through PreHandleBllException
' and rethrows it.
Imports System.Data
Imports DBCommon


Public Class VTaskInfo : Inherits DBase
    Public Sub New()
        ' The methods below name only columns, and the view name given here to the base is the
        ' only one this class uses.
        MyBase.New("VWEF_TASK_INFO") '需在此指定数据表名称
    End Sub
#Region "功能：获取任务的时候直接发送邮件的设定"
    ''' <summary>
    ''' 功能：获取任务的时候直接发送邮件
    ''' </summary>
    ''' <param name="sysParams"></param>
    ''' <param name="TASK_ID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Get_TaskIDTaskMail(ByVal sysParams As String(), ByVal TASK_ID As String) As String
        ' Starts empty, so a task with no matching row yields an empty string rather than Nothing.
        Dim returnMail As String = ""
        Try
            Initialize(sysParams)
            Dim TaskMail As New ConditionCollection
            Dim conditionItem As New ConditionItem
            ' TASK_ID is typed as a string here, so the id is compared as text.
            conditionItem.FldName = "TASK_ID"
            conditionItem.FldDataType = FieldDataType.FldString
            conditionItem.FldValue = TASK_ID
            conditionItem.CompareOp = CompareOp.Equal
            conditionItem.LogicOp = LogicOp.And
            TaskMail.Add(conditionItem)
            conditionItem = New ConditionItem
            conditionItem.FldName = "TASK_FLAG"
            conditionItem.FldDataType = FieldDataType.FldNumber
            ' TASK_FLAG is marked numeric and compared with 0, so rows with any other flag value
            ' are not considered.
            conditionItem.FldValue = "0"
            conditionItem.CompareOp = CompareOp.Equal
            conditionItem.LogicOp = LogicOp.And
            TaskMail.Add(conditionItem)
            Dim DS1 As DataSet = MyBase.Search(sysParams, TaskMail)
            If DS1.Tables(0).Rows.Count > 0 Then
                ' Only the first row's CONDITION_R_MAIL_AUDIT is read, and further rows are
                ' ignored. A null column becomes an empty string through ToString.
                returnMail = DS1.Tables(0).Rows(0).Item("CONDITION_R_MAIL_AUDIT").ToString()
            End If
        Catch ex As Exception
            Dim MethodName As String = "Public Function Get_TaskIDTaskMail(ByVal sysParams As String()"
            PreHandleBllException(sysParams, Me, MethodName, ex)
            Throw ex
        End Try
        Return returnMail
    End Function

#End Region
    ''' <summary>
    ''' 功能：获取所有任务进程中的信息
    ''' </summary>
    ''' <param name="sysParams"></param>
    ''' <param name="TASK_ID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Get_TaskDetail(ByVal sysParams As String(), ByVal TASK_ID As String) As DataSet
        ' Uses the same TASK_ID and TASK_FLAG filter as the mail lookup, but returns the whole
        ' DataSet instead of one column of its first row.
        Try
            Initialize(sysParams)
            Dim ConditionCollection As New ConditionCollection
            Dim conditionItem As New ConditionItem
            conditionItem.FldName = "TASK_ID"
            conditionItem.FldDataType = FieldDataType.FldString
            conditionItem.FldValue = TASK_ID
            conditionItem.CompareOp = CompareOp.Equal
            conditionItem.LogicOp = LogicOp.And
            ConditionCollection.Add(conditionItem)
            conditionItem = New ConditionItem
            conditionItem.FldName = "TASK_FLAG"
            conditionItem.FldDataType = FieldDataType.FldNumber
            conditionItem.FldValue = "0"
            conditionItem.CompareOp = CompareOp.Equal
            conditionItem.LogicOp = LogicOp.And
            ConditionCollection.Add(conditionItem)

            Get_TaskDetail = MyBase.Search(sysParams, ConditionCollection)
        Catch ex As Exception
            Dim MethodName As String = "Public Function Get_TaskDetail(ByVal sysParams As String()"
            PreHandleBllException(sysParams, Me, MethodName, ex)
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Overload that selects by condition group rather than task. It takes the group id as a string
    ''' and the group index and bill id as numbers, plus the same TASK_FLAG of 0.
    ''' </summary>
    Public Function Get_TaskDetail(ByVal sysParams As String(), ByVal TCONDITION_G_ID As String, ByVal TCONDITION_G_INDEX As String, ByVal BILL_ID As String) As DataSet
        Try
            Initialize(sysParams)
            Dim ConditionCollection As New ConditionCollection
            Dim conditionItem As New ConditionItem
            conditionItem.FldName = "TCONDITION_G_ID"
            conditionItem.FldDataType = FieldDataType.FldString
            conditionItem.FldValue = TCONDITION_G_ID
            conditionItem.CompareOp = CompareOp.Equal
            conditionItem.LogicOp = LogicOp.And
            ConditionCollection.Add(conditionItem)
            conditionItem = New ConditionItem
            conditionItem.FldName = "TCONDITION_G_INDEX"
            conditionItem.FldDataType = FieldDataType.FldNumber
            ' The index and bill id arrive as text but are marked FldNumber, the same way
            ' TASK_FLAG passes its 0 as text.
            conditionItem.FldValue = TCONDITION_G_INDEX
            conditionItem.CompareOp = CompareOp.Equal
            conditionItem.LogicOp = LogicOp.And
            ConditionCollection.Add(conditionItem)
            conditionItem = New ConditionItem
            conditionItem.FldName = "BILL_ID"
            conditionItem.FldDataType = FieldDataType.FldNumber
            conditionItem.FldValue = BILL_ID
            conditionItem.CompareOp = CompareOp.Equal
            conditionItem.LogicOp = LogicOp.And
            ConditionCollection.Add(conditionItem)
            conditionItem = New ConditionItem
            conditionItem.FldName = "TASK_FLAG"
            conditionItem.FldDataType = FieldDataType.FldNumber
            conditionItem.FldValue = "0"
            conditionItem.CompareOp = CompareOp.Equal
            conditionItem.LogicOp = LogicOp.And
            ConditionCollection.Add(conditionItem)
            ' Unlike Get_TaskIDTaskMail, no row count is checked here, so zero or several rows are
            ' returned as found.
            Get_TaskDetail = MyBase.Search(sysParams, ConditionCollection)
        Catch ex As Exception
            Dim MethodName As String = "Public Function Get_TaskDetail(ByVal sysParams As String()"
            PreHandleBllException(sysParams, Me, MethodName, ex)
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' 更新档案
    ''' </summary>
    ''' <param name="sysParams"></param>
    ''' <param name="PRECESS_C_PRECESS_ID"></param>
    ''' <param name="PROCESS_C_INDEX"></param>
    ''' <param name="BILL_ID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Get_TaskUpDetail(ByVal sysParams As String(), ByVal PRECESS_C_PRECESS_ID As String, ByVal PROCESS_C_INDEX As String, ByVal BILL_ID As String) As DataSet
        ' Same shape as the group overload of Get_TaskDetail, but keyed on the
        ' PRECESS_C_PRECESS_ID and PROCESS_C_INDEX columns. All four conditions must hold for a
        ' row to be returned.
        Try
            Initialize(sysParams)
            Dim ConditionCollection As New ConditionCollection
            Dim conditionItem As New ConditionItem
            conditionItem.FldName = "PRECESS_C_PRECESS_ID"
            conditionItem.FldDataType = FieldDataType.FldString
            conditionItem.FldValue = PRECESS_C_PRECESS_ID
            conditionItem.CompareOp = CompareOp.Equal
            conditionItem.LogicOp = LogicOp.And
            ConditionCollection.Add(conditionItem)
            conditionItem = New ConditionItem
            conditionItem.FldName = "PROCESS_C_INDEX"
            conditionItem.FldDataType = FieldDataType.FldNumber
            conditionItem.FldValue = PROCESS_C_INDEX
            conditionItem.CompareOp = CompareOp.Equal
            conditionItem.LogicOp = LogicOp.And
            ConditionCollection.Add(conditionItem)
            conditionItem = New ConditionItem
            conditionItem.FldName = "BILL_ID"
            conditionItem.FldDataType = FieldDataType.FldNumber
            conditionItem.FldValue = BILL_ID
            conditionItem.CompareOp = CompareOp.Equal
            conditionItem.LogicOp = LogicOp.And
            ConditionCollection.Add(conditionItem)
            conditionItem = New ConditionItem
            conditionItem.FldName = "TASK_FLAG"
            conditionItem.FldDataType = FieldDataType.FldNumber
            conditionItem.FldValue = "0"
            conditionItem.CompareOp = CompareOp.Equal
            conditionItem.LogicOp = LogicOp.And
            ConditionCollection.Add(conditionItem)
            ' Returns the full DataSet, so a caller that expects one row has to check
            ' Tables(0).Rows.Count itself.
            Get_TaskUpDetail = MyBase.Search(sysParams, ConditionCollection)
        Catch ex As Exception
            Dim MethodName As String = "Public Function Get_TaskUpDetail(ByVal sysParams As String"
            PreHandleBllException(sysParams, Me, MethodName, ex)
            Throw ex
        End Try
    End Function

End Class
