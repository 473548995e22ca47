' Workflow task operations built on DBCommon.DBase: creating countersign or circulation tasks,
' moving a task between pending, agreed and rejected states, cancelling a task or a whole bill,
' and rolling a task back to the previous approval group. Enum values are turned into the short
' codes stored in TWFE_TASK (C/S for actions, N/A/NA for status). The cancel and rollback methods
' run inside a TransactionScope whose Complete is reached only when the body ends without an early
' Return or exception. Every value concatenated into SQL text goes through SqlText, and some
' methods first widen the caller's parameter array with getSysParams.
Imports AppClass
Imports DBBase

Public Class Application
    Inherits DBCommon.DBase

    ''' <summary>
    ''' Translated by TaskDoAction into the action code for add_TaskList: AddSign becomes "C",
    ''' AddSend becomes "S".
    ''' </summary>
    Public Enum EnumTaskAction
        AddSign = 0 '会签
        AddSend = 1 '传阅
    End Enum
    ''' <summary>
    ''' Translated by TaskModStatus into stored status codes; Finish and Agree both become "A", so
    ''' the two cannot be told apart afterwards.
    ''' </summary>
    Public Enum EnumTaskStatus
        NewTask = 0 '新关联
        Agree = 1 '同意
        NotAgree = 2 '不同意
        Finish = 3 '完成节点
    End Enum
    Public Enum EnumTaskRoll
        RollSelf = 0
        RollUp = 1
    End Enum


    Public Sub New()
        MyBase.New("")
    End Sub
    ''' <summary>
    ''' "任务动作"
    ''' </summary>
    Public Function TaskDoAction(ByVal sysParams As String(), ByVal TA As EnumTaskAction, ByVal TaskID As String, ByVal UserList As String, ByVal HeadshipList As String) As String
        Dim strResult As String = ""
        Try
            Dim doActionName As String = ""
            ' Any TA value outside the two members leaves the code empty. This overload hands
            ' sysParams to add_TaskList as given and passes an empty task kind.
            Select Case TA
                Case EnumTaskAction.AddSign
                    doActionName = "C"
                Case EnumTaskAction.AddSend
                    doActionName = "S"
            End Select
            Dim nOther As New OtherAction
            strResult = nOther.add_TaskList(sysParams, TaskID, doActionName, UserList, HeadshipList, "")
        Catch ex As Exception
            PreHandleBllException(sysParams, Me, " Public Function TaskDoAction(ByVal sysParams As String(), ByVal TA As EnumTaskAction, ByVal TaskID As String, ByVal UserList As String, ByVal HeadshipList As String, ByVal Form_ID As String) As String", ex)
            ' The error is logged with the method label first and then rethrown, so the caller
            ' still sees the failure.
            Throw ex
        End Try
        Return strResult
    End Function
    Public Function TaskDoAction(ByVal sysParams As String(), ByVal TA As EnumTaskAction, ByVal TaskID As String, ByVal UserList As String, ByVal HeadshipList As String, ByVal TaskKind As String) As String
        Dim strResult As String = ""
        Try
            Dim doActionName As String = ""
            Select Case TA
                Case EnumTaskAction.AddSign
                    doActionName = "C"
                Case EnumTaskAction.AddSend
                    doActionName = "S"
            End Select
            Dim nOther As New OtherAction
            ' Unlike the five-argument overload, the caller's array is filled out with defaults by
            ' getSysParams, and TaskKind is forwarded instead of an empty string.
            strResult = nOther.add_TaskList(getSysParams(sysParams), TaskID, doActionName, UserList, HeadshipList, TaskKind)
        Catch ex As Exception
            PreHandleBllException(sysParams, Me, " Public Function TaskDoAction(ByVal sysParams As String(), ByVal TA As EnumTaskAction, ByVal TaskID As String, ByVal UserList As String, ByVal HeadshipList As String, ByVal Form_ID As String) As String", ex)
            Throw ex
        End Try
        Return strResult
    End Function
    ''' <summary>
    ''' 修改任务状态，N为待同意、A为同意、NA为不同意
    ''' </summary>
    Public Function TaskModStatus(ByVal sysParams As String(), ByVal TS As EnumTaskStatus, ByVal TaskID As String, Optional ByVal TaskResult As String = "") As Boolean
        Dim blnResult As Boolean = False
        Try
            Dim TaskStatus As String = ""
            ' An out-of-range TS leaves TaskStatus empty, which falls into the non-"N" branch
            ' below and is written only if the task is currently "N".
            Select Case TS
                Case EnumTaskStatus.NewTask
                    TaskStatus = "N"
                Case EnumTaskStatus.Agree, EnumTaskStatus.Finish
                    TaskStatus = "A"
                Case EnumTaskStatus.NotAgree
                    TaskStatus = "NA"
            End Select
            Dim nTask As New AppClass.Task
            Dim NowTaskStatus As String = nTask.Get_TaskIDTaskStatus(sysParams, TaskID) '获取当前状态
            ' Only two transitions are allowed: back to "N" from any other state, or from "N" to
            ' "A"/"NA". Example: current "A" with NewTask updates; current "N" with Agree updates;
            ' current "A" with Agree returns False without writing.
            If TaskStatus = "N" Then
                If NowTaskStatus = "N" Then    '不同意第二回撤后需要再重新回撤到不同意发起
                    blnResult = False
                Else
                    blnResult = nTask.modify_CG_Status(sysParams, TaskID, TaskStatus, "", TaskResult)
                End If
            Else
                If NowTaskStatus <> "N" Then
                    blnResult = False
                Else
                    blnResult = nTask.modify_CG_Status(sysParams, TaskID, TaskStatus, "", TaskResult)
                End If
            End If
            ' Runs whether or not the status changed, so the current headship is refreshed even
            ' when False is returned.
            modifyNowHeadship(sysParams, TaskID) '修改当前人员的岗位
        Catch ex As Exception
            PreHandleBllException(sysParams, Me, "Public Function TaskModStatus(ByVal sysParams As String(), ByVal TS As EnumTaskStatus, ByVal TaskID As String) As Boolean", ex)
            Throw ex
        End Try
        Return blnResult
    End Function
    ''' <summary>
    ''' Copies the first non-blank entry of the task's separator-delimited TASK_HEADSHIP into
    ''' TASK_USER_HEADSHIP; a value without the separator leaves the row unchanged.
    ''' </summary>
    Private Sub modifyNowHeadship(ByVal sysParams As String(), ByVal TaskID As String)
        Try
            Dim SQL As String = "SELECT TASK_HEADSHIP FROM TWFE_TASK WHERE (TASK_ID = '" & SqlText(TaskID) & "')"
            Dim ds As DataSet = AppDB.getDataSet(sysParams, SQL)
            If ds.Tables(0).Rows.Count > 0 Then
                Dim TaskHeadship As String = ds.Tables(0).Rows(0).Item("TASK_HEADSHIP").ToString
                If TaskHeadship.IndexOf("▓") > -1 Then  '否则是全岗位
                    ' Example: "▓H01▓H02" splits into "", "H01", "H02"; the blank first piece is
                    ' skipped and H01 is written.
                    Dim aryHeadship As String() = TaskHeadship.Split("▓"c)
                    For Each Headship As String In aryHeadship
                        If Headship.Trim <> "" Then
                            Dim fationList As String() = New String() {"TASK_USER_HEADSHIP〓" & Headship}
                            AppDB.UpdateData(sysParams, "TWFE_TASK", "TASK_ID", TaskID, False, fationList)
                            ' Only the first usable headship is written; later entries are
                            ' ignored.
                            Exit For
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            ' The exception is logged but not rethrown, so a failure here never aborts
            ' TaskModStatus.
            PreHandleBllException(sysParams, Me, "Private Sub modifyNowHeadship(ByVal sysParams As String(), ByVal TaskID As String)", ex)
        End Try
    End Sub
    ''' <summary>
    ''' 任务撤消，只能撤消发起的单据且未被任何人一审批过，同时将申请单的单据状态也回归到发起的时候，公司的单据撤消也用到这个
    ''' </summary>
    Public Function TaskCancel(ByVal sysParams As String(), ByVal TaskID As String) As Boolean
        Dim blnResult As Boolean = False
        ' Cancel is refused once an ADT node has left "N", or when the form/process does not have
        ' exactly one pending ("N") task; an unknown TaskID returns False but still completes the
        ' scope.
        Using ts As New System.Transactions.TransactionScope()
            Try
                Dim nTask As New VWEF_TASK_PROCESS
                Dim tmpDs As DataSet = nTask.Get_TaskList(sysParams, TaskID, "", "", "")
                If tmpDs.Tables(0).Rows.Count > 0 Then
                    If tmpDs.Tables(0).Select("TASK_KIND='ADT' and TASK_STATUS<>'N'").Length > 0 Then  '如果节点已经被驳回，还未被重新编辑的单据也可以撤回,且这个时候只有一个节点信息，同意以后单据完成了，也可能只有一个节点信息
                        Return False
                    End If
                    ' The second query is keyed by the form and process of the first row, not by
                    ' TaskID, so it counts every pending task on the same bill.
                    Dim tmpDs2 As DataSet = nTask.Get_TaskList(sysParams, "", "N", tmpDs.Tables(0).Rows(0).Item("TASK_FORM_ID").ToString, tmpDs.Tables(0).Rows(0).Item("PROCESS_ID").ToString)
                    If tmpDs2.Tables(0).Rows.Count > 0 Then
                        If tmpDs2.Tables(0).Rows.Count = 1 Then '如果返回了一个，说明单据还是起初状态
                            Dim Rule As New AppClass.DataCommon
                            ' The single pending task row is deleted before the originating task
                            ' is reset to "N".
                            Rule.del_TableValue(sysParams, "TWFE_TASK", "TASK_ID", tmpDs2.Tables(0).Rows(0).Item("TASK_ID").ToString)
                            Try
                                Dim nTaskService As New AppClass.Task
                                ' Failures resetting the status are swallowed, so the deletion and
                                ' bill rollback still go ahead.
                                nTaskService.modify_CG_Status(sysParams, TaskID, "N", "", "")
                            Catch ex As Exception
                            End Try
                            '回退单据状态到发起时,这个地方申请单的时分秒没有处理
                            If tmpDs.Tables(0).Rows(0).Item("PROCESS_C_TYPE").ToString <> "" Then
                                If IsNumeric(tmpDs.Tables(0).Rows(0).Item("PROCESS_C_TYPE").ToString) Then

                                    ' The bill is stepped back one stage: a PROCESS_C_TYPE of "3"
                                    ' is written as "2". Blank, non-numeric or zero values skip
                                    ' the bill update.
                                    If CInt(tmpDs.Tables(0).Rows(0).Item("PROCESS_C_TYPE").ToString) > 0 Then '版本问题，有的没有记录，所以需要判断一下
                                        Dim nAC As New AppClass.TBILL
                                        nAC.modify_Bill_Status(sysParams, tmpDs.Tables(0).Rows(0).Item("TASK_FORM_ID").ToString, "", CStr(CInt(tmpDs.Tables(0).Rows(0).Item("PROCESS_C_TYPE").ToString) - 1), "", tmpDs.Tables(0).Rows(0).Item("PROCESS_TYPE").ToString, "")
                                    End If

                                End If
                            End If


                            blnResult = True
                        Else
                            blnResult = False
                        End If
                    Else
                        blnResult = False
                    End If
                End If
                ' Reached on every path that does not return or throw, including the False
                ' results.
                ts.Complete()
            Catch ex As Exception
                PreHandleBllException(sysParams, Me, " Public Function TaskBack(ByVal sysParams As String(), ByVal TaskID As String) As Boolean", ex)
                Throw ex
            Finally
                ts.Dispose()
            End Try
        End Using
        Return blnResult
    End Function
    Public Function BillCancel(ByVal sysParams As String(), ByVal BillID As String) As Boolean
        ' Cancelling is allowed only when no task on the bill has TASK_FLAG '1' and a non-empty
        ' TASK_KIND; otherwise nothing is changed and False is returned.
        Dim blnResult As Boolean = False
        Using ts As New System.Transactions.TransactionScope()
            Try
                Dim strBill As String = "SELECT  TASK_ID  FROM  TWFE_TASK WHERE  (TASK_FORM_ID = '" & SqlText(BillID) & "') AND (TASK_FLAG = '1') AND (TASK_KIND <> '')"
                Dim ds As DataSet = AppDB.getDataSet(getSysParams(sysParams), strBill)
                If ds.Tables(0).Rows.Count > 0 Then '有任务在流转
                    blnResult = False
                Else '没有任何任务
                    Dim FationList(1) As String
                    ' The bill is flagged CANCEL and its current headship cleared before its tasks
                    ' of process type 'B' are deleted.
                    FationList(0) = "BILL_FLAG〓CANCEL"
                    FationList(1) = "BILL_CURRENT_HEADSHIP〓"
                    AppDB.UpdateData(getSysParams(sysParams), "TBILL", "BILL_ID", BillID, False, FationList)
                    Dim sql As String = "delete TWFE_TASK where TASK_FORM_ID='" & SqlText(BillID) & "' and TASK_PROCESS_TYPE='B'"
                    DbUtil.ExecuteSql(getSysParams(sysParams), sql)
                    blnResult = True
                End If

                ts.Complete()
            Catch ex As Exception
                PreHandleBllException(sysParams, Me, "Public Function BillCancel(ByVal sysParams As String(), ByVal BillID As String) As Boolean", ex)
                Throw ex
            Finally
                ts.Dispose()
            End Try
        End Using
        Return blnResult
    End Function
    Public Function TaskRollBack(ByVal sysParams As String(), ByVal TaskID As String, ByVal Explain As String) As Boolean
        ' A task with an empty TASK_KIND cannot be rolled back, and an unknown TaskID returns
        ' False.
        Dim blnResult As Boolean = False
        Using ts As New System.Transactions.TransactionScope()
            Try
                Dim tmpStr As String = "SELECT TASK_ID, TASK_PROCESS_ID, TASK_CONDTION_G_ID, TASK_PROCESS_TYPE, TASK_CONDTION_R_ID, TASK_FORM_ID, TASK_KIND, TASK_TYPE, TASK_RESULT, TASK_APPOINT, TASK_REMARK FROM TWFE_TASK WHERE (TASK_ID = '" & SqlText(TaskID) & "')"
                Dim tmpDs As DataSet = AppDB.getDataSet(getSysParams(sysParams), tmpStr)
                Dim Form_ID As String = ""
                Dim PROCESS_ID As String = ""
                If tmpDs.Tables(0).Rows.Count > 0 Then
                    If tmpDs.Tables(0).Rows(0).Item("TASK_KIND").ToString = "" Then '只有当前任务没有被操作过了才可以回退，否则不行
                        Return False
                    End If
                    Form_ID = tmpDs.Tables(0).Rows(0).Item("TASK_FORM_ID").ToString
                    PROCESS_ID = tmpDs.Tables(0).Rows(0).Item("TASK_PROCESS_ID").ToString
                    ' This update must run before the next query, whose NOT IN ('ROLLBACK') filter
                    ' then keeps the rolled-back task itself out of the walk.
                    Dim strTmpSql As String = "update TWFE_TASK set TASK_KIND='ROLLBACK',TASK_STATUS='I',TASK_RESULT='" & SqlText(Explain) & "' where TASK_ID='" & SqlText(TaskID) & "'"
                    DbUtil.ExecuteSql(getSysParams(sysParams), strTmpSql)
                    ' Rows come newest first, so the first non-pending row met is the most recent
                    ' completed step, which becomes the anchor.
                    strTmpSql = "SELECT TASK_ID,TASK_STATUS,TASK_HEADSHIP,TASK_CONDTION_G_ID, TASK_CODE, TASK_SITE, TASK_HSS, TASK_PROCESS_ID, TASK_PROCESS_TYPE, TASK_FORM_ID, TASK_LAST_DATETIME, TASK_KIND FROM TWFE_TASK WHERE (TASK_FORM_ID = '" & SqlText(Form_ID) & "') AND (TASK_CONDTION_G_ID<>'') AND (TASK_PROCESS_ID = '" & SqlText(PROCESS_ID) & "') AND (TASK_KIND NOT IN ('ROLLBACK')) ORDER BY TASK_LAST_DATETIME DESC"  '最后的任务状态肯定要等于从大到小排序得到的最后一个
                    Dim tmpDs1 As DataSet = AppDB.getDataSet(getSysParams(sysParams), strTmpSql)
                    Dim strG_ID As String = "", intNot As Integer = 0, strHeadShip As String = "", strBillFlag As String = ""
                    If tmpDs1.Tables(0).Rows.Count > 0 Then



                        '回退的时候进行删除,N表示当前正常单据（没有任何人点击过，包括传阅的单据和表示在会签上的单据）（不在会签上的时候需要处理)

                        For Each TmpDr As DataRow In tmpDs1.Tables(0).Rows
                            ' Pending rows are deleted; rows that are not pending are reset to "N"
                            ' with TASK_FLAG 0, but only for the anchor and rows sharing its
                            ' TASK_CONDTION_G_ID.
                            If TmpDr.Item("TASK_STATUS").ToString.ToUpper = "N" Then  '这个地方还是从后往前删除，身份也是后追加的
                                Dim sqlDel As String = "delete TWFE_TASK where TASK_ID='" & SqlText(TmpDr.Item("TASK_ID").ToString) & "'"
                                DbUtil.ExecuteSql(getSysParams(sysParams), sqlDel)
                            Else
                                ' intNot marks that the anchor has been found; its group id and
                                ' kind are kept and its headship starts the list.
                                If intNot = 0 Then
                                    intNot = 1
                                    strG_ID = TmpDr.Item("TASK_CONDTION_G_ID").ToString
                                    strHeadShip &= TmpDr.Item("TASK_HEADSHIP").ToString
                                    strBillFlag = TmpDr.Item("TASK_KIND").ToString
                                    Dim sqlUpd As String = "update TWFE_TASK set TASK_STATUS='N',TASK_FLAG=0 where TASK_ID='" & SqlText(TmpDr.Item("TASK_ID").ToString) & "'"
                                    DbUtil.ExecuteSql(getSysParams(sysParams), sqlUpd)
                                Else
                                    ' Rows from other groups are left untouched. Example:
                                    ' newest-first T5 "N" (deleted), T4 "A" group G2 (anchor), T3
                                    ' "A" group G2 (reset, headship appended), T2 "A" group G1
                                    ' (unchanged).
                                    If strG_ID = TmpDr.Item("TASK_CONDTION_G_ID").ToString Then  '同一个分组下的身份需要删掉
                                        strHeadShip &= TmpDr.Item("TASK_HEADSHIP").ToString
                                        Dim sqlUpd As String = "update TWFE_TASK set TASK_STATUS='N',TASK_FLAG=0 where TASK_ID='" & SqlText(TmpDr.Item("TASK_ID").ToString) & "'"
                                        DbUtil.ExecuteSql(getSysParams(sysParams), sqlUpd)
                                    End If
                                End If
                            End If
                        Next


                        ' The bill takes the anchor's TASK_KIND as its flag and the concatenated
                        ' headships, with no separator added, as its current headship; with no
                        ' anchor both are written empty.
                        Dim strBill As String = "update TBILL set BILL_FLAG='" & SqlText(strBillFlag) & "',BILL_CURRENT_HEADSHIP='" & SqlText(strHeadShip) & "' where BILL_ID='" & SqlText(Form_ID) & "'"
                        DbUtil.ExecuteSql(getSysParams(sysParams), strBill)
                    End If
                    blnResult = True
                End If
                ts.Complete()
            Catch ex As Exception
                PreHandleBllException(sysParams, Me, "Public Function TaskModStatus(ByVal sysParams As String(), ByVal TS As EnumTaskStatus, ByVal TaskID As String) As Boolean", ex)
                Throw ex
            Finally
                ts.Dispose()
            End Try
        End Using
        Return blnResult

    End Function
    ''' <summary>
    ''' Caller values override the defaults by position. A longer array lets later defaults stand,
    ''' an array of more than eight entries throws, and Nothing throws. With no connection string
    ''' from the caller, the one in SysConfig.config under the root folder (slot 3) is used.
    ''' </summary>
    Private Function getSysParams(ByVal SysParams As String()) As String()
        Dim strReturn As String() = New String() {"S0001", "admin", Nothing, "\\192.168.1.160\", "GB", "HSS01", "0", "http://ws.workflow.example/"}
        For i As Integer = 0 To SysParams.Length - 1
            strReturn(i) = SysParams(i)
        Next
        ' The connection slot is resolved only after the copy, so a caller-supplied connection
        ' string wins and the lookup sees the caller's other values. Example: {"S0002", "u"} keeps
        ' defaults in slots 3 to 7 and resolves slot 2.
        If strReturn(2) Is Nothing Then strReturn(2) = ServerConfig.GetBaseDbConStr(strReturn)
        Return strReturn
    End Function
    ''' <summary>
    ''' Doubles single quotes so the value stays inside a quoted SQL literal, and treats Nothing as
    ''' empty: "O'Neil" becomes "O''Neil".
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        Return If(value, "").Replace("'", "''")
    End Function
End Class
