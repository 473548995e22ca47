' Reads and writes the task table for the workflow. Because the base is built with TWFE_TASK,
' Search queries that table. add_TaskList copies an existing task to new recipients, using
' EnAction.getMemberUser to split the headship and user parts, and Get_TaskList filters tasks.
' Errors are reported through PreHandleBllException and then thrown again.
Imports DBCommon

Public Class OtherAction
    Inherits DBase
   

    Public Sub New()
        MyBase.New("TWFE_TASK")
     
    End Sub
     ''' <summary>
     ''' Returns the value from Task.Add_TASK, or an empty string when TASK_ID matches no row; only
     ''' the first matching row is copied.
     ''' </summary>
     Public Function add_TaskList(ByVal sysParams As String(), ByVal TASK_ID As String, ByVal strType As String, ByVal strUser As String, ByVal strHS As String, Optional ByVal FORM_ID As String = "") As String
        add_TaskList = ""

        Try
            Initialize(sysParams)
            Dim conCollection As New ConditionCollection
            Dim conItem As New ConditionItem
            conItem.FldName = "TASK_ID"
            conItem.FldDataType = FieldDataType.FldString
            conItem.FldValue = TASK_ID
            conItem.CompareOp = CompareOp.Equal
            conItem.LogicOp = LogicOp.And
            conCollection.Add(conItem)

            Dim d As DataSet = Search(sysParams, conCollection)
            Dim TSK As New Task
            Dim Emac As New EnAction
            If d.Tables(0).Rows.Count > 0 Then
                Dim rw As DataRow = d.Tables(0).Rows(0)
                Dim memberUser As String = ""
                Dim memberHead As String = ""
                ' With both SQL arguments empty, getMemberUser only joins the two given strings
                ' with ◆, so memberHead is strHS and memberUser is strUser unless either contains
                ' ◆.
                Dim strMem As String() = Emac.getMemberUser(sysParams, strHS, strUser, "", "", rw("TASK_FORM_ID").ToString).Split("◆")
                memberHead = strMem(0)
                memberUser = strMem(1)
                ' Most fields come from the source task, while the new task gets status N,
                ' strType, the new recipients and the current time.
                add_TaskList = TSK.Add_TASK(sysParams, rw("TASK_PROCESS_ID").ToString, rw("TASK_CONDTION_G_ID").ToString, rw("TASK_CONDTION_R_ID").ToString, rw("TASK_FORM_ID").ToString, strType, rw("TASK_KIND").ToString, "N", rw("TASK_PRI").ToString, rw("TASK_APPOINT").ToString, rw("TASK_OPERATER").ToString, memberUser, memberHead, "", Now.ToString, "0", rw("TASK_ACTION").ToString, rw("TASK_PROCESS_TYPE").ToString, rw("TASK_REMARK").ToString, rw("TASK_SITE").ToString, rw("TASK_HSS").ToString, rw("TASK_SVG").ToString)
                ' For type S the headship list is also passed on to the bill; any exception from
                ' that update is caught and ignored.
                If strType = "S" Then
                    Try
                        Dim bil As New TBILL
                        bil.modify_Bill_Status(sysParams, rw("TASK_FORM_ID").ToString, "", "", "", "", strHS)
                    Catch ex As Exception

                    End Try
                End If

            End If
        Catch ex As Exception
            PreHandleBllException(sysParams, Me, "Public Sub add_TaskList(ByVal sysParams As String()", ex)
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Each non-empty argument adds an AND condition, and empty ones are left out, so three empty
    ''' arguments return every task. The status uses Like, and the other fields use equality.
    ''' </summary>
    Public Function Get_TaskList(ByVal sysParams As String(), ByVal TASK_ID As String, ByVal TASK_STATUS As String, ByVal TASK_FORM_ID As String) As DataSet
        Try
            Initialize(sysParams)
            Dim conCollection As New ConditionCollection
            Dim conItem As New ConditionItem
            If TASK_ID <> "" Then
                conItem = New ConditionItem
                conItem.FldName = "TASK_ID"
                conItem.FldDataType = FieldDataType.FldDateTime
                conItem.FldValue = TASK_ID
                conItem.CompareOp = CompareOp.Equal
                conItem.LogicOp = LogicOp.And
                conCollection.Add(conItem)
            End If
            If TASK_STATUS <> "" Then
                conItem = New ConditionItem
                conItem.FldName = "TASK_STATUS"
                conItem.FldDataType = FieldDataType.FldString
                conItem.FldValue = TASK_STATUS
                conItem.CompareOp = CompareOp.Like
                conItem.LogicOp = LogicOp.And
                conCollection.Add(conItem)
            End If
            
            If TASK_FORM_ID <> "" Then
                conItem = New ConditionItem
                conItem.FldName = "TASK_FORM_ID"
                conItem.FldDataType = FieldDataType.FldString
                conItem.FldValue = TASK_FORM_ID
                conItem.CompareOp = CompareOp.Equal
                conItem.LogicOp = LogicOp.And
                conCollection.Add(conItem)
            End If

            Return Search(sysParams, conCollection)
        Catch ex As Exception
            PreHandleBllException(sysParams, Me, "public DataSet Get_PROCESS(string[] sysParams)", ex)
            Throw ex
        End Try
    End Function

End Class
