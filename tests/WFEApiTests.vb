Imports Xunit
Imports AC = AppClass
Imports WF = WFEApi

' W1-W4: WFEApi.Application on bills whose tasks AppClass's engine made (Flow.Started: the first task
' waits on N1 for lisi, U0002 in H2; N2 is wangwu's, U0003 in H1), through the SQL Server stand-in.
Public Class WFEApiTests

    ''' <summary>Every task of the bill, whatever its flag, in id order.</summary>
    Private Shared Function AllTasks(ByVal p() As String, ByVal bill As String) As DataRow()
        ' Matches TWFE_TASK rows on TASK_FORM_ID alone, so tasks of every status and flag come
        ' back, including ones that other helpers filter out.
        Dim cc As New DBCommon.ConditionCollection()
        cc.Add(New DBCommon.ConditionItem() With {.FldName = "TASK_FORM_ID", .FldValue = bill, .FldDataType = DBCommon.FieldDataType.FldString, .CompareOp = DBCommon.CompareOp.Equal, .LogicOp = DBCommon.LogicOp.And})
        ' An empty filter in DataTable.Select keeps every row, and the sort argument orders them
        ' by TASK_ID so tests that compare arrays of rows get a fixed order.
        Return New DBCommon.DBase("TWFE_TASK").Search(p, cc).Tables(0).Select("", "TASK_ID")
    End Function

    Private Shared Function TaskRow(ByVal p() As String, ByVal bill As String, ByVal id As String) As DataRow
        ' Single throws when the id is absent or repeated, so tests that expect a task to be
        ' deleted check AllTasks instead of calling this.
        Return AllTasks(p, bill).Single(Function(r) r("TASK_ID").ToString() = id)
    End Function

    Private Shared Function Cols(ByVal r As DataRow, ByVal ParamArray names() As String) As String()
        ' Values come back as text in the order the names were given, so the result lines up with
        ' an expected array literal; a DBNull column becomes an empty string through ToString.
        Return names.Select(Function(n) r(n).ToString()).ToArray()
    End Function

    ''' <summary>A started bill whose first task lisi agreed to, moved on by the engine to N2; returns
    ''' the N2 task, first gets the N1 task.</summary>
    Private Shared Function AtSecondStep(ByVal p() As String, ByRef bill As String, ByRef first As String) As String
        ' Flow.Started writes the new bill's number into bill, which is why the caller receives
        ' bill and first ByRef.
        Flow.Started(p, bill)
        first = Flow.Tasks(p, bill).Single()("TASK_ID").ToString()
        ' Flow.AsUser makes U0002 the acting user, so the agreement is recorded against that user,
        ' as W2 checks.
        Assert.True(New WF.Application().TaskModStatus(Flow.AsUser("U0002"), WF.Application.EnumTaskStatus.Agree, first, "同意"))
        ' The engine is run twice to move the bill on to N2; the Single below then requires
        ' exactly one task still in status N.
        AC.Common.getFormTask(p)
        AC.Common.getFormTask(p)
        ' The agreed N1 task has status A, so filtering on N picks only the newly created N2 task.
        Return Flow.Tasks(p, bill).Single(Function(r) r("TASK_STATUS").ToString() = "N")("TASK_ID").ToString()
    End Function

    <Fact>
    Public Sub W1_TaskDoActionAddsTasksCopiedFromTheTask()
        Dim p() As String = Sys.Params()
        Dim bill As String = ""
        Flow.Started(p, bill)
        Dim task As DataRow = Flow.Tasks(p, bill).Single()
        Dim api As New WF.Application()
        ' With no users and headship ▓H1▓, AddSign returns the new TASK_ID; the row inherits kind
        ' DEPT and the condition id from the source task and gets type C.
        Dim sign As String = api.TaskDoAction(p, WF.Application.EnumTaskAction.AddSign, task("TASK_ID").ToString(), "", "▓H1▓")
        ' AddSend names U0001 in H3 and passes kind DEPT explicitly, giving an S-type task.
        Dim send As String = api.TaskDoAction(p, WF.Application.EnumTaskAction.AddSend, task("TASK_ID").ToString(), "▓U0001▓", "▓H3▓", "DEPT")
        ' TASK_USER is empty because the AddSign call passed no users.
        Assert.Equal({"C", "DEPT", "▓H1▓", "", "N", task("TASK_CONDTION_R_ID").ToString()}, Cols(TaskRow(p, bill, sign), "TASK_TYPE", "TASK_KIND", "TASK_HEADSHIP", "TASK_USER", "TASK_STATUS", "TASK_CONDTION_R_ID"))
        Assert.Equal({"S", "▓H3▓", "▓U0001▓", "N"}, Cols(TaskRow(p, bill, send), "TASK_TYPE", "TASK_HEADSHIP", "TASK_USER", "TASK_STATUS"))
        ' Only the S task's headships join the bill's current ones.
        Assert.Equal("▓H2▓▓H3▓", Flow.BillRow(p, bill)("BILL_CURRENT_HEADSHIP").ToString())
        ' An unknown task id gives an empty string rather than an exception.
        Assert.Equal("", api.TaskDoAction(p, WF.Application.EnumTaskAction.AddSign, "NO-SUCH-TASK", "", "▓H1▓"))
        ' Without a connection string from the caller, the root folder's SysConfig.config gives it.
        Dim noDb() As String = Sys.Params()
        noDb(2) = Nothing
        Assert.Equal("", api.TaskDoAction(noDb, WF.Application.EnumTaskAction.AddSign, "NO-SUCH-TASK", "", "▓H1▓", "DEPT"))
    End Sub

    <Fact>
    Public Sub W2_TaskModStatusAgreesAndNotesTheHandlersHeadship()
        Dim p() As String = Sys.Params()
        Dim bill As String = ""
        Flow.Started(p, bill)
        Dim id As String = Flow.Tasks(p, bill).Single()("TASK_ID").ToString()
        ' The handler's headship is taken from the acting user, U0002 in H2.
        Assert.True(New WF.Application().TaskModStatus(Flow.AsUser("U0002"), WF.Application.EnumTaskStatus.Agree, id, "同意"))
        ' TASK_USER_HEADSHIP holds the bare H2, while the headship columns of tasks and bills hold
        ' ▓-wrapped lists.
        Assert.Equal({"A", "同意", "U0002", "H2"}, Cols(TaskRow(p, bill, id), "TASK_STATUS", "TASK_RESULT", "TASK_LAST_USER", "TASK_USER_HEADSHIP"))
    End Sub

    <Fact>
    Public Sub W3_TaskCancelWithdrawsTheOpenTaskAndBillCancelCancelsTheBill()
        Dim p() As String = Sys.Params()
        Dim api As New WF.Application()
        Dim bill As String = ""
        Flow.Started(p, bill)
        ' The cancelled task is deleted, not marked, so no row of the bill is left.
        Assert.True(api.TaskCancel(p, Flow.Tasks(p, bill).Single()("TASK_ID").ToString()))
        Assert.Empty(AllTasks(p, bill))
        Dim other As String = ""
        ' A fresh bill, so BillCancel runs against tasks that no earlier step in this test has
        ' touched.
        Flow.Started(p, other)
        Assert.True(api.BillCancel(p, other))
        ' Cancelling sets the flag to CANCEL and clears the bill's current headship.
        Assert.Equal({"CANCEL", ""}, Cols(Flow.BillRow(p, other), "BILL_FLAG", "BILL_CURRENT_HEADSHIP"))
    End Sub

    <Fact>
    Public Sub W4_TaskRollBackReopensThePreviousStep()
        Dim p() As String = Sys.Params()
        Dim bill As String = "", first As String = ""
        ' second is the N2 task; bill and first are filled through the ByRef arguments.
        Dim second As String = AtSecondStep(p, bill, first)
        ' U0003 hands back the N2 task.
        Assert.True(New WF.Application().TaskRollBack(Flow.AsUser("U0003"), second, "退回"))
        Assert.Equal({"ROLLBACK", "I", "退回"}, Cols(TaskRow(p, bill, second), "TASK_KIND", "TASK_STATUS", "TASK_RESULT"))
        ' The N1 task is reopened: status N again and flag 0.
        Assert.Equal({"N", "0"}, Cols(TaskRow(p, bill, first), "TASK_STATUS", "TASK_FLAG"))
        ' The bill's headship returns to that of the reopened step.
        Assert.Equal({"DEPT", "▓H2▓"}, Cols(Flow.BillRow(p, bill), "BILL_FLAG", "BILL_CURRENT_HEADSHIP"))
    End Sub

    <Fact>
    Public Sub TaskModStatusMovesToAOrNAOnlyFromNAndBackToNOnlyFromAnotherStatus()
        Dim p() As String = Sys.Params()
        Dim bill As String = ""
        Flow.Started(p, bill)
        Dim id As String = Flow.Tasks(p, bill).Single()("TASK_ID").ToString()
        Dim api As New WF.Application()
        ' The lambda reads the stored status again on every call, so each check sees the row as it
        ' is at that moment.
        Dim status = Function() New AC.Task().Get_TaskIDTaskStatus(p, id)
        ' NewTask from N is refused and the status stays N.
        Assert.False(api.TaskModStatus(p, WF.Application.EnumTaskStatus.NewTask, id))
        Assert.Equal("N", status())
        ' From N, NotAgree is accepted and written as NA.
        Assert.True(api.TaskModStatus(p, WF.Application.EnumTaskStatus.NotAgree, id, "不同意"))
        Assert.Equal("NA", status())
        ' From NA, neither Agree nor Finish is accepted, and the status stays NA.
        Assert.False(api.TaskModStatus(p, WF.Application.EnumTaskStatus.Agree, id))
        Assert.False(api.TaskModStatus(p, WF.Application.EnumTaskStatus.Finish, id))
        Assert.Equal("NA", status())
        ' NewTask is accepted from NA and reopens the task to N.
        Assert.True(api.TaskModStatus(p, WF.Application.EnumTaskStatus.NewTask, id))
        Assert.Equal("N", status())
        ' Finish is written as A.
        Assert.True(api.TaskModStatus(p, WF.Application.EnumTaskStatus.Finish, id))
        Assert.Equal("A", status())
        ' An unknown task id gives False.
        Assert.False(api.TaskModStatus(p, WF.Application.EnumTaskStatus.Agree, "NO-SUCH-TASK"))
    End Sub

    <Fact>
    Public Sub TaskModStatusWritesTheFirstHeadshipOfTheTaskEvenWhenItRefusesTheChange()
        Dim p() As String = Sys.Params()
        Dim bill As String = ""
        Flow.Started(p, bill)
        Dim id As String = Flow.Tasks(p, bill).Single()("TASK_ID").ToString()
        Dim api As New WF.Application()
        ' The change to NewTask is refused, yet the next check shows the first headship, H2, was
        ' still written.
        Assert.False(api.TaskModStatus(p, WF.Application.EnumTaskStatus.NewTask, id))
        Assert.Equal("H2", TaskRow(p, bill, id)("TASK_USER_HEADSHIP").ToString())
        ' A task for users only names no headship: the column stays empty.
        Dim copy As String = api.TaskDoAction(p, WF.Application.EnumTaskAction.AddSign, id, "▓U0001▓", "")
        ' U0001 agrees to the copy, and the copy's TASK_USER_HEADSHIP stays empty.
        Assert.True(api.TaskModStatus(Flow.AsUser("U0001"), WF.Application.EnumTaskStatus.Agree, copy))
        Assert.Equal({"A", ""}, Cols(TaskRow(p, bill, copy), "TASK_STATUS", "TASK_USER_HEADSHIP"))
        ' TaskModStatus leaves the bill to the engine.
        Assert.Equal({"DEPT", "▓H2▓"}, Cols(Flow.BillRow(p, bill), "BILL_FLAG", "BILL_CURRENT_HEADSHIP"))
    End Sub

    <Fact>
    Public Sub TaskCancelIsRefusedOnceTheBillHasMoreThanOneOpenTask()
        Dim p() As String = Sys.Params()
        Dim bill As String = ""
        Flow.Started(p, bill)
        Dim id As String = Flow.Tasks(p, bill).Single()("TASK_ID").ToString()
        Dim api As New WF.Application()
        ' A second open task on the same bill makes the cancel below refused.
        api.TaskDoAction(p, WF.Application.EnumTaskAction.AddSign, id, "", "▓H1▓")
        Assert.False(api.TaskCancel(p, id))
        ' Both tasks stay after the refusal.
        Assert.Equal(2, AllTasks(p, bill).Length)
        Assert.False(api.TaskCancel(p, "NO-SUCH-TASK"))
    End Sub

    <Fact>
    Public Sub BillCancelRemovesTheBillsProcessTasksAndIsRefusedOnceATaskWasHandled()
        Dim p() As String = Sys.Params()
        Dim bill As String = ""
        Flow.Started(p, bill)
        Dim engineTask As DataRow = Flow.Tasks(p, bill).Single()
        ' A task of a bill process (TASK_PROCESS_TYPE B), as AppEngine's engine writes them.
        Dim bTask As String = New AC.Task().Add_TASK(p, engineTask("TASK_PROCESS_ID").ToString(), engineTask("TASK_CONDTION_G_ID").ToString(), engineTask("TASK_CONDTION_R_ID").ToString(), bill, "", "DEPT", "N", "0", "", "", "", "▓H2▓", "", Now.ToString(), "0", "▓A▓▓NA▓", "B", "", "S0001", "HSS01", "")
        Dim api As New WF.Application()
        Assert.True(api.BillCancel(p, bill))
        ' Only the engine's own task survives; the type B row is removed.
        Assert.Equal({engineTask("TASK_ID").ToString()}, AllTasks(p, bill).Select(Function(r) r("TASK_ID").ToString()).ToArray())
        Assert.Equal({"CANCEL", ""}, Cols(Flow.BillRow(p, bill), "BILL_FLAG", "BILL_CURRENT_HEADSHIP"))
        ' A handled task (flag 1) stops the cancel: the bill keeps its flag.
        Dim other As String = ""
        Flow.Started(p, other)
        ' Sets the task's flag to 1 with a result, marking it as handled.
        Call New AC.Task().modify_CG_Flag(p, Flow.Tasks(p, other).Single()("TASK_ID").ToString(), "1", "同意", "")
        ' The refusal leaves the bill's flag at DEPT.
        Assert.False(api.BillCancel(p, other))
        Assert.Equal("DEPT", Flow.BillRow(p, other)("BILL_FLAG").ToString())
    End Sub

    <Fact>
    Public Sub TaskRollBackDeletesOpenTasksAndReopensTheLatestHandledStepWithItsGroup()
        Dim p() As String = Sys.Params()
        Dim api As New WF.Application()
        Dim bill As String = ""
        Flow.Started(p, bill)
        Dim first As String = Flow.Tasks(p, bill).Single()("TASK_ID").ToString()
        ' wangwu (H1) countersigns the first step too; he agrees a second after lisi.
        Dim sign As String = api.TaskDoAction(p, WF.Application.EnumTaskAction.AddSend, first, "", "▓H1▓")
        Assert.True(api.TaskModStatus(Flow.AsUser("U0002"), WF.Application.EnumTaskStatus.Agree, first))
        ' Waiting over a second gives U0003's agreement a later time even if times are stored to
        ' whole seconds, so the newest-first order checked below is fixed.
        Threading.Thread.Sleep(1100)
        Assert.True(api.TaskModStatus(Flow.AsUser("U0003"), WF.Application.EnumTaskStatus.Agree, sign))
        ' Two engine passes move the bill on to the next step, as in AtSecondStep.
        AC.Common.getFormTask(p)
        AC.Common.getFormTask(p)
        Dim second As String = Flow.Tasks(p, bill).Single(Function(r) r("TASK_STATUS").ToString() = "N")("TASK_ID").ToString()
        ' An open copy on the second step for U0001, which the rollback must delete.
        Dim copy As String = api.TaskDoAction(p, WF.Application.EnumTaskAction.AddSign, second, "▓U0001▓", "")
        ' Both tasks of the latest handled step share a group and are reopened together.
        Assert.True(api.TaskRollBack(Flow.AsUser("U0003"), second, "退回"))
        Dim rows() As DataRow = AllTasks(p, bill)
        Assert.DoesNotContain(copy, rows.Select(Function(r) r("TASK_ID").ToString()))
        ' Both reopened tasks are back in status N.
        Assert.Equal({"N", "N"}, {TaskRow(p, bill, first)("TASK_STATUS").ToString(), TaskRow(p, bill, sign)("TASK_STATUS").ToString()})
        ' The newest handled task comes first in the bill's headships.
        Assert.Equal({"DEPT", "▓H1▓▓H2▓"}, Cols(Flow.BillRow(p, bill), "BILL_FLAG", "BILL_CURRENT_HEADSHIP"))
        ' With nothing handled before it, the open tasks go and the bill's flag and headship are emptied.
        Dim other As String = ""
        Flow.Started(p, other)
        Dim only As String = Flow.Tasks(p, other).Single()("TASK_ID").ToString()
        ' otherCopy is open beside the bill's only engine task.
        Dim otherCopy As String = api.TaskDoAction(p, WF.Application.EnumTaskAction.AddSign, only, "▓U0001▓", "")
        ' Nothing was handled before this step, so no earlier step can be reopened.
        Assert.True(api.TaskRollBack(p, only, "退回"))
        ' The rolled-back task itself stays; only the copy is deleted.
        Assert.Equal({only}, AllTasks(p, other).Select(Function(r) r("TASK_ID").ToString()).ToArray())
        Assert.Equal({"", ""}, Cols(Flow.BillRow(p, other), "BILL_FLAG", "BILL_CURRENT_HEADSHIP"))
        ' An unknown task id gives False.
        Assert.False(api.TaskRollBack(p, "NO-SUCH-TASK", "退回"))
    End Sub

End Class
