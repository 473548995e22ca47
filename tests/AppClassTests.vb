Imports System.Windows.Forms
Imports Xunit
Imports AC = AppClass

' A1-A12: AppClass's jobs against the SQL Server stand-in and the reference rows of db/10_appclass.sql
' (users U0001 zhangsan in H3, U0002 lisi in H2, U0003 wangwu in H1; password 123456).

''' <summary>The rows the workflow tests start from: a template begin -> N1 -> N2 -> end for an audit
''' type of the test's own, a bill of that type by zhangsan (H3), its form process.</summary>
Module Flow
    ''' <summary>
    ''' Counts NewKind calls for the whole run and is never reset, so two kinds made in the same
    ''' second still differ. For example, the third call at 10:20:30 gives "T1020303".
    ''' </summary>
    Private m_count As Integer

    ''' <summary>The sysParams of another user.</summary>
    Function AsUser(ByVal user As String) As String()
        Dim p() As String = Sys.Params()
        ' p(1) is the slot the tests overwrite to act as another user, as when U0002, holder of
        ' H2, approves a task.
        p(1) = user
        Return p
    End Function

    ''' <summary>
    ''' A fresh audit type, group id or code suffix for each caller, which keeps one test's rows
    ''' apart from another's without any deleting.
    ''' </summary>
    Function NewKind() As String
        m_count += 1
        Return "T" & DateTime.Now.ToString("HHmmss") & m_count
    End Function

    Function Template(ByVal p() As String, ByVal kind As String, Optional ByVal n1Hs As String = "H2") As String
        ' The element ids N1, N2 and Nend match the node codes added below, which SvgAttr looks
        ' up. The width of 300 is the width A12 expects of the saved image.
        Dim svg As String = "<svg xmlns=""http://www.w3.org/2000/svg"" width=""300"" height=""60"">" &
            "<rect id=""N1"" x=""10"" y=""10"" width=""80"" height=""40"" fill=""white"" labelText=""部门审批""/>" &
            "<rect id=""N2"" x=""110"" y=""10"" width=""80"" height=""40"" fill=""white"" labelText=""总经理审批""/>" &
            "<ellipse id=""Nend"" cx=""250"" cy=""30"" rx=""30"" ry=""20"" fill=""white"" labelText=""结束""/></svg>"
        ' The audit type is stored wrapped in ▓ characters, the form in which A1 asks
        ' Get_PROCESS_TYPE_ID for it.
        Dim id As String = New AC.BProcess().Add_PROCESS(p, "流程" & kind, "B", "0", "", "", "▓" & kind & "▓", "", "S0001", "HSS01", svg, "").Tables(0).Rows(0)("BPROCESS_ID").ToString()
        Dim pc As New AC.BProcess_Content()
        ' Adds one content row and returns its id. Rows with an upper node become edges of type
        ' line, the others nodes; headships and conditions below hang on the returned node ids.
        Dim row = Function(code As String, name As String, kindOf As String, up As String, down As String) pc.Add_PROCESS_CONTENT(p, id, code, name, "", kindOf, "", If(up = "", "node", "line"), up, down, "")
        row("begin", "开始", "", "", "")
        row("E1", "", "", "begin", "N1")
        ' N1 and N2 carry the kinds DEPT and GM, which the tests later find in tasks, the bill's
        ' flag and Get_Dowith.
        Dim n1 As String = row("N1", "部门审批", "DEPT", "", "")
        row("E2", "", "", "N1", "N2")
        Dim n2 As String = row("N2", "总经理审批", "GM", "", "")
        row("E3", "", "", "N2", "Nend")
        row("Nend", "结束", "", "", "")
        ' N1 lists the headship given (H2 by default) and N2 always lists H1; the approval walk
        ' starts from the bill's H3.
        Call New AC.BPC_HEADSHIP().Add_PC_HEADSHIP(p, n1, n1Hs)
        Call New AC.BPC_HEADSHIP().Add_PC_HEADSHIP(p, n2, "H1")
        ' The only condition, set on N1, tests the bill whose id is put for G_FORM_ID; a bill with
        ' amount 0 fails it, and N1 is then skipped.
        Call New AC.BConditionList().Add_CONDITION_LIST(p, n1, "金额大于零", "SELECT BILL_ID FROM TBILL WHERE BILL_ID = 'G_FORM_ID' AND BILL_AMOUNT > 0", "SQL", "", "", "", "", "", "", "and", "", "")
        For Each n As String In {n1, n2}
            ' Each node gets one result, and mail audit is Y on N1 only.
            Call New AC.BConditionResult().Add_CONDITION_RESULT(p, n, "同意", "", "", "", "", "", "", "", "", "", "", "", "", If(n = n1, "Y", "N"), "[任务编号][/任务编号]", "", "", "", "", "BILL_ID", "BILL_NO", "TBILL", "", "", "")
        Next
        ' An action on N1 with code "ACT" plus the kind, which A2 finds copied into the bill's
        ' process.
        Call New AC.TWBS_ACTION().Add_TWBS_ACTION(p, "ACT" & kind, n1, "True", "▓A▓▓NA▓", "False", "N", "", "")
        Return id
    End Function

    Function NewBill(ByVal p() As String, ByVal kind As String, ByVal amount As Decimal) As String
        ' GetStruct gives an empty table with TBILL's columns. Add stores the new row and returns
        ' it, and the id is read back from that result.
        Dim db As New DBCommon.DBase("TBILL")
        Dim ds As DataSet = db.GetStruct(p)
        Dim r As DataRow = ds.Tables(0).NewRow()
        r("BILL_ID") = "B" & kind
        r("BILL_NO") = "NO" & kind
        r("BILL_AUDIT_TYPE") = kind
        r("BILL_SITE") = "S0001"
        r("BILL_HS_SYSTEM") = "HSS01"
        r("BILL_AMOUNT") = amount
        ' H3 is the bill's own headship, from which the approval walk climbs through H2 to H1.
        r("BILL_HEADSHIP") = "H3"
        r("BILL_FLAG") = "NEW"
        ds.Tables(0).Rows.Add(r)
        Return db.Add(p, ds).Tables(0).Rows(0)("BILL_ID").ToString()
    End Function

    Function FormProcess(ByVal p() As String, ByVal bill As String) As String
        ' The query hands getFormData every bill that has no form process yet, not only this one;
        ' a bill whose audit type has no template gets none (A2).
        Assert.True(AC.Common.getFormData(p, "SELECT BILL_ID, BILL_NO, BILL_AUDIT_TYPE, BILL_SITE, BILL_HS_SYSTEM FROM TBILL WHERE BILL_ID NOT IN (SELECT PROCESS_FORM_ID FROM TWFE_PROCESS)"))
        ' Returns the bill's process id, or an empty string when it has none.
        Return New AC.Process().Get_FORMPROCESS_ID(p, bill)
    End Function

    ''' <summary>A bill with its form process, run once by the engine: its first task waits on N1.</summary>
    Function Started(ByVal p() As String, ByRef bill As String, Optional ByVal n1Hs As String = "H2", Optional ByVal amount As Decimal = 500) As String
        Dim kind As String = NewKind()
        Template(p, kind, n1Hs)
        bill = NewBill(p, kind, amount)
        Dim pid As String = FormProcess(p, bill)
        ' One engine pass, which makes the task for N1, mails its handler and updates the chart.
        AC.Common.getFormTask(p)
        Return pid
    End Function

    Function Tasks(ByVal p() As String, ByVal bill As String) As DataRow()
        ' An empty filter with sort TASK_ID returns all of the bill's tasks ordered by id, so
        ' index 0 is stable between calls.
        Return New AC.Task().Get_TASK(p, bill).Tables(0).Select("", "TASK_ID")
    End Function

    Function BillRow(ByVal p() As String, ByVal bill As String) As DataRow
        Return New AC.TBILL().Get_TBILL(p, bill).Tables(0).Rows(0)
    End Function

    Function SvgAttr(ByVal p() As String, ByVal pid As String, ByVal id As String, ByVal name As String) As String
        Dim doc As New Xml.XmlDocument()
        ' Reads the process's current chart, which engine passes recolour and relabel.
        doc.LoadXml(New AC.Process().Get_SvgContent(p, pid))
        Return doc.SelectSingleNode("//*[@id='" & id & "']").Attributes(name).Value
    End Function
End Module

''' <summary>
''' Each test builds its own template and bills through NewKind and leaves them in the database. The
''' reference rows decide who holds H1, H2 and H3.
''' </summary>
Public Class WorkflowTests

    <Fact>
    Public Sub A1_TemplateHoldsItsNodesConditionsHeadshipsAndGroups()
        Dim p() As String = Sys.Params()
        Dim kind As String = Flow.NewKind()
        Dim id As String = Flow.Template(p, kind)
        ' Looks the template up by its audit type in the stored ▓ form.
        Assert.Equal(id, New AC.BProcess().Get_PROCESS_TYPE_ID(p, "▓" & kind & "▓"))
        Dim pc As New AC.BProcess_Content()
        Dim rows As DataTable = pc.Get_PROCESS_CONTENT(p, id).Tables(0)
        ' Content rows come back in the order they were added, with nodes and edges mixed.
        Assert.Equal("begin E1 N1 E2 N2 E3 Nend", String.Join(" ", rows.Rows.Cast(Of DataRow)().Select(Function(r) r("BPRECESS_C_CODE").ToString())))
        ' Indexes count from 1 in that order, so the seventh row, Nend, has 7.
        Assert.Equal("7", rows.Rows(6)("BPROCESS_C_INDEX").ToString())
        ' Finds N1 by its node name within this template only.
        Dim n1 As String = pc.Get_P_ContentID(p, "部门审批", id)
        Assert.Equal("H2", New AC.BPC_HEADSHIP().Get_PC_THEADSHIP(p, n1).Tables(0).Rows(0)("BPC_HEADSHIP_HS_ID").ToString())
        Assert.Equal("and", New AC.BConditionList().Get_CONDITION_LIST(p, n1).Tables(0).Rows(0)("BCONDITION_L_RELATION").ToString())
        Assert.Equal("Y", New AC.BConditionResult().Get_CONDITION_RESULT(p, n1).Tables(0).Rows(0)("BCONDITION_R_MAIL_AUDIT").ToString())
        Dim g As New AC.BConditionGroup()
        g.Add_CONDITION_GROUP(p, n1, "金额组", "", "and", "")
        g.Add_CONDITION_GROUP(p, n1, "部门组", "", "or", "")
        ' Groups are numbered 1 and 2 in the order they were added.
        Assert.Equal({"1", "2"}, g.Get_CONDITION_GROUP(p, n1).Tables(0).Rows.Cast(Of DataRow)().Select(Function(r) r("BTCONDITION_G_INDEX").ToString()).ToArray())
        Assert.Equal("部门审批", New AC.V_BP_CONTENT().Get_PC_Content(p, n1).Tables(0).Rows(0)("BPROCESS_C_NAME").ToString())
    End Sub

    <Fact>
    Public Sub A2_BillGetsItsOwnCopyOfTheTemplateOfItsAuditType()
        Dim p() As String = Sys.Params()
        Dim kind As String = Flow.NewKind(), other As String = Flow.NewKind()
        Dim template As String = Flow.Template(p, kind)
        ' The second bill's audit type has no template, so FormProcess gives it no process.
        Dim bill As String = Flow.NewBill(p, kind, 100), stranger As String = Flow.NewBill(p, other, 100)
        Dim pid As String = Flow.FormProcess(p, bill)
        Assert.Equal("", New AC.Process().Get_FORMPROCESS_ID(p, stranger))
        Dim proc As DataRow = New AC.Process().Get_PROCESS_Content(p, pid).Tables(0).Rows(0)
        Assert.Equal({kind, bill}, {proc("PROCESS_FORM_TYPE").ToString(), proc("PROCESS_FORM_ID").ToString()})
        ' Before any engine pass the process status is empty.
        Assert.Equal("", proc("PROCESS_STATUS").ToString())
        Dim pc As New AC.Process_Content()
        Assert.Equal("begin E1 N1 E2 N2 E3 Nend", String.Join(" ", pc.Get_PROCESS_CONTENT(p, pid).Tables(0).Rows.Cast(Of DataRow)().Select(Function(r) r("PRECESS_C_CODE").ToString())))
        Dim n1 As String = pc.Get_P_ContentID(p, "部门审批", pid)
        ' The copied headships come back as a list in which each entry ends with ▓.
        Assert.Equal("H2▓", New AC.TWFE_PC_HEADSHIP().Get_PC_THEADSHIP_LIST(p, n1))
        ' The copied condition still holds the G_FORM_ID placeholder.
        Assert.Contains("G_FORM_ID", New AC.ConditionList().Get_CONDITION_LIST(p, n1).Tables(0).Rows(0)("CONDITION_L_VALUE").ToString())
        Assert.Single(New AC.ConditionResult().Get_CONDITION_RESULT(p, n1).Tables(0).Rows)
        Assert.Equal("ACT" & kind, New AC.TWFE_ACTION().Get_TWFE_ACTION(p, "ACT" & kind).Tables(0).Rows(0)("ACTION_CODE").ToString())
        ' A template copied as another template.
        Dim copy As String = New AC.BProcess().Add_PROCESS(p, "副本", "B", "0", "", "", "▓X9▓", "", "S0001", "HSS01", "", "").Tables(0).Rows(0)("BPROCESS_ID").ToString()
        ' Copies the rows of template into copy, which is itself a template.
        AC.Common.GetBaseProcessData(p, template, copy)
        Dim copied As DataTable = New AC.BProcess_Content().Get_PROCESS_CONTENT(p, copy).Tables(0)
        Assert.Equal("begin E1 N1 E2 N2 E3 Nend", String.Join(" ", copied.Rows.Cast(Of DataRow)().Select(Function(r) r("BPRECESS_C_CODE").ToString())))
        ' Row 3 is the edge E2, which still points down to N2 in the copy.
        Assert.Equal("N2", copied.Rows(3)("BPROCESS_C_E_DOWN").ToString())
    End Sub

    <Fact>
    Public Sub A3_EngineRunGivesTheFirstTaskToTheBillsSuperiorAndMarksBillMailAndChart()
        Dim p() As String = Sys.Params()
        Dim bill As String = ""
        Dim pid As String = Flow.Started(p, bill)
        Dim task As DataRow = Flow.Tasks(p, bill).Single()
        ' The task goes to H2, the first headship above the bill's H3 that N1 lists.
        Assert.Equal("▓H2▓", task("TASK_HEADSHIP").ToString())
        Assert.Equal("N", task("TASK_STATUS").ToString())
        Assert.Equal("DEPT", task("TASK_KIND").ToString())
        Dim b As DataRow = Flow.BillRow(p, bill)
        ' The bill's flag becomes the task's kind, and its current handlers become the task's
        ' headship.
        Assert.Equal("DEPT", b("BILL_FLAG").ToString())
        Assert.Equal("▓H2▓", b("BILL_CURRENT_HEADSHIP").ToString())
        ' BILL_IMAGE is a relative path with backslashes; the file itself lies under the folder
        ' given in p(3).
        Assert.Equal("\TaskImage\" & bill & "_" & pid & ".gif", b("BILL_IMAGE").ToString())
        Assert.True(IO.File.Exists(p(3) & "/TaskImage/" & bill & "_" & pid & ".gif"))
        Assert.Equal("yellow", Flow.SvgAttr(p, pid, "N1", "fill"))
        Assert.Equal("▓DEPT▓", New AC.Process().Get_Dowith(p, pid))
        ' The subject carries the task id, which picks this mail out of all unsent ones.
        Dim mail As DataRow = New AC.Mail_Sendlist().Get_MAIL_SENDLIST(p, "N").Tables(0).Select("MAIL_SL_SUBJECT = '新审批任务 [" & task("TASK_ID").ToString() & "]'").Single()
        ' Addressed to U0002, the holder of H2 in the reference rows.
        Assert.Equal("lisi@example.com;", mail("MAIL_SL_TO").ToString())
        Assert.Equal("workflow@example.com", mail("MAIL_SL_FORM").ToString())
        Assert.Contains("[TaskID]" & task("TASK_ID").ToString() & "[/TaskID]", mail("MAIL_SL_HTMLBODY").ToString())
    End Sub

    <Fact>
    Public Sub EngineWaitsForApprovalThenWalksUpTheHeadshipsToTheEnd()
        Dim p() As String = Sys.Params()
        Dim bill As String = ""
        Dim pid As String = Flow.Started(p, bill)
        ' A pass with nothing approved makes no second task.
        AC.Common.getFormTask(p)
        Assert.Single(Flow.Tasks(p, bill))
        Dim t As New AC.Task()
        ' U0002, the holder of H2, approves with status A.
        t.modify_CG_Status(Flow.AsUser("U0002"), Flow.Tasks(p, bill)(0)("TASK_ID").ToString(), "A")
        ' This pass records the approval: N1 turns Lime and its label gains the approver's name.
        AC.Common.getFormTask(p)
        Assert.Equal("Lime", Flow.SvgAttr(p, pid, "N1", "fill"))
        Assert.Contains("李四", Flow.SvgAttr(p, pid, "N1", "labelText"))
        ' The next pass makes the task for N2.
        AC.Common.getFormTask(p)
        ' N2 lists H1: from the bill's H3 the walk passes H2 and stops at H1.
        Dim second As DataRow = Flow.Tasks(p, bill).Single(Function(r) r("TASK_STATUS").ToString() = "N")
        Assert.Equal("▓H1▓", second("TASK_HEADSHIP").ToString())
        ' Get_Dowith collects the kind of each node reached, in order.
        Assert.Equal("▓DEPT▓▓GM▓", New AC.Process().Get_Dowith(p, pid))
        t.modify_CG_Status(Flow.AsUser("U0003"), second("TASK_ID").ToString(), "A")
        AC.Common.getFormTask(p)
        ' Two passes, as with N1, before the process counts as finished.
        AC.Common.getFormTask(p)
        ' Finished means status F, a bill flagged CLOSE and an end node painted OrangeRed.
        Assert.Equal("F", New AC.Process().Get_ProcessStatus(p, bill))
        Assert.Equal("CLOSE", Flow.BillRow(p, bill)("BILL_FLAG").ToString())
        Assert.Equal("OrangeRed", Flow.SvgAttr(p, pid, "Nend", "fill"))
    End Sub

    <Fact>
    Public Sub EngineRefusalEndsTheProcessAndAFalseConditionSkipsTheNode()
        Dim p() As String = Sys.Params()
        Dim bill As String = ""
        Dim pid As String = Flow.Started(p, bill)
        ' Status NA refuses the task.
        Call New AC.Task().modify_CG_Status(Flow.AsUser("U0002"), Flow.Tasks(p, bill)(0)("TASK_ID").ToString(), "NA")
        AC.Common.getFormTask(p)
        ' One pass after the refusal finishes the process and flags the bill NO.
        Assert.Equal("F", New AC.Process().Get_ProcessStatus(p, bill))
        Assert.Equal("NO", Flow.BillRow(p, bill)("BILL_FLAG").ToString())
        ' Amount 0 fails N1's condition: no task, the node is skipped.
        Dim zero As String = ""
        ' amount:=0 leaves n1Hs at its default H2.
        pid = Flow.Started(p, zero, amount:=0)
        Assert.Empty(Flow.Tasks(p, zero))
        Assert.Equal("LightGray", Flow.SvgAttr(p, pid, "N1", "fill"))
        ' The skipped node's status is I.
        Assert.Equal("I", New AC.Process_Content().Get_PC_Content(p, New AC.Process_Content().Get_P_ContentID(p, "部门审批", pid)).Tables(0).Rows(0)("PROCESS_C_STATUS").ToString())
    End Sub

    <Fact>
    Public Sub HeadshipWalkSkipsLevelsNotListedAndEndsAtTheTop()
        Dim p() As String = Sys.Params()
        Dim bill As String = ""
        ' N1 lists only H1, so the walk from H3 passes H2 and gives the task to H1.
        Flow.Started(p, bill, "H1")
        Assert.Equal("▓H1▓", Flow.Tasks(p, bill).Single()("TASK_HEADSHIP").ToString())
        ' H3 is nobody's superior: the walk ends at the top with no headship and no task.
        Dim none As String = ""
        Dim pid As String = Flow.Started(p, none, "H3")
        Assert.Empty(Flow.Tasks(p, none))
        Assert.Equal("", New AC.Process().Get_Dowith(p, pid))
    End Sub

    <Fact>
    Public Sub ConditionsFoldInOrderWithAndOr()
        Dim p() As String = Sys.Params()
        Dim kind As String = Flow.NewKind()
        Dim bill As String = Flow.NewBill(p, kind, 50)
        ' The bill's amount is 50, and conditions fold left to right, each joined by its own
        ' relation. In the third case, false or true gives true.
        Assert.True(Fold(p, bill, "and", "> 10", "and", "< 100"))
        Assert.False(Fold(p, bill, "and", "> 10", "and", "> 100"))
        Assert.True(Fold(p, bill, "and", "> 100", "or", "= 50"))
        ' Here the result is true and false, which is false, so the fold does not give and
        ' precedence over or.
        Assert.False(Fold(p, bill, "or", "= 50", "and", "> 100"))
        ' An empty group counts as true.
        Assert.True(Fold(p, bill))
    End Sub

    ''' <summary>boo_CONDITION_LIST over a new group of conditions on the bill's amount, given as
    ''' relation/test pairs in order.</summary>
    Private Shared Function Fold(ByVal p() As String, ByVal bill As String, ByVal ParamArray c() As String) As Boolean
        Dim g As String = Flow.NewKind()
        For i As Integer = 0 To c.Length - 1 Step 2
            ' i steps by 2, so each pair becomes one condition: relation c(i), test c(i + 1) and
            ' index i + 1 (1, 3, 5 and so on), which keeps the pairs in order.
            Call New AC.ConditionList().Add_CONDITION_LIST(p, g, "c" & i, "SELECT BILL_ID FROM TBILL WHERE BILL_ID = 'G_FORM_ID' AND BILL_AMOUNT " & c(i + 1), "SQL", "", "", "", "", "", "", c(i), "", (i + 1).ToString(), "")
        Next
        ' The new group id stands for both of the first two arguments, and bill is the form the
        ' conditions run against.
        Return New AC.EnAction().boo_CONDITION_LIST(p, g, g, "", bill)
    End Function

    <Fact>
    Public Sub CountersignAndCirculateCopyTheTaskToOtherHandlers()
        Dim p() As String = Sys.Params()
        Dim bill As String = ""
        Flow.Started(p, bill)
        Dim task As DataRow = Flow.Tasks(p, bill).Single()
        Dim other As New AC.OtherAction()
        ' "S" countersigns the task to headship H1 and "C" circulates it to user U0001; each call
        ' returns the new task's id.
        Dim sign As String = other.add_TaskList(p, task("TASK_ID").ToString(), "S", "", "▓H1▓")
        Dim copy As String = other.add_TaskList(p, task("TASK_ID").ToString(), "C", "▓U0001▓", "")
        Dim rows() As DataRow = Flow.Tasks(p, bill)
        Dim s As DataRow = rows.Single(Function(r) r("TASK_ID").ToString() = sign)
        Dim c As DataRow = rows.Single(Function(r) r("TASK_ID").ToString() = copy)
        ' The countersign task is new (N), names H1 and shares the original task's condition
        ' result.
        Assert.Equal({"S", "▓H1▓", "N", task("TASK_CONDTION_R_ID").ToString()}, {s("TASK_TYPE").ToString(), s("TASK_HEADSHIP").ToString(), s("TASK_STATUS").ToString(), s("TASK_CONDTION_R_ID").ToString()})
        Assert.Equal({"C", "▓U0001▓", ""}, {c("TASK_TYPE").ToString(), c("TASK_USER").ToString(), c("TASK_HEADSHIP").ToString()})
        ' Only the countersign joins the bill's current handlers.
        Assert.Equal("▓H2▓▓H1▓", Flow.BillRow(p, bill)("BILL_CURRENT_HEADSHIP").ToString())
        ' An unknown task id gives an empty id rather than an exception.
        Assert.Equal("", other.add_TaskList(p, "NO-SUCH-TASK", "S", "", "▓H1▓"))
    End Sub

    <Fact>
    Public Sub A4_TaskStatusViewsAndWithdrawal()
        Dim p() As String = Sys.Params()
        Dim bill As String = ""
        Dim pid As String = Flow.Started(p, bill)
        Dim t As New AC.Task()
        ' The bill has one task, found here by bill id.
        Dim id As String = t.Get_Task_ID(p, bill)
        Assert.Equal("N", t.Get_FormIDTaskStatus(p, bill))
        Assert.Equal(pid, New AC.VWEF_TASK_PROCESS().Get_TaskList(p, "", "N", bill, "").Tables(0).Rows(0)("PROCESS_ID").ToString())
        Assert.Equal({id}, New AC.OtherAction().Get_TaskList(p, "", "", bill).Tables(0).Rows.Cast(Of DataRow)().Select(Function(r) r("TASK_ID").ToString()))
        Dim info As DataRow = New AC.VTaskInfo().Get_TaskDetail(p, id).Tables(0).Rows(0)
        Assert.Equal({bill, "部门审批", "Y"}, {info("BILL_ID").ToString(), info("PROCESS_C_NAME").ToString(), info("CONDITION_R_MAIL_AUDIT").ToString()})
        ' Approving returns True and sets the task's status to A.
        Assert.True(t.modify_CG_Status(Flow.AsUser("U0002"), id, "A", "同意"))
        Assert.Equal("A", t.Get_TaskIDTaskStatus(p, id))
        Dim who As DataRow = New AC.VWEF_TASK_USER().Get_TaskUser(p, id).Tables(0).Rows(0)
        ' The view names the approving user and the headship that user holds.
        Assert.Equal({"李四", "部门经理"}, {who("USER_NAME").ToString(), who("HEADSHIP_NAME").ToString()})
        Dim tid As String = ""
        ' Looked up by condition result, the status comes back together with the task id in the
        ' ByRef argument.
        Assert.Equal("A", t.Get_TaskStatus(p, Flow.Tasks(p, bill)(0)("TASK_CONDTION_R_ID").ToString(), tid))
        Assert.Equal(id, tid)
        ' Flag 1 withdraws the task: it then has no status and Get_TASK no longer lists it.
        t.modify_CG_Flag(p, id, "1", "撤回", "")
        Assert.Equal("", t.Get_TaskIDTaskStatus(p, id))
        Assert.Empty(Flow.Tasks(p, bill))
        ' Setting the image of an unknown task throws ACException.
        Assert.Throws(Of DBCommon.ACException)(Function() t.modify_TaskIamge(p, "NO-SUCH-TASK", "x.gif"))
    End Sub

    <Fact>
    Public Sub A12_NodeRecolouredInTheChartAndItsImageSaved()
        Dim p() As String = Sys.Params()
        Dim kind As String = Flow.NewKind()
        Flow.Template(p, kind)
        Dim bill As String = Flow.NewBill(p, kind, 10)
        Dim pid As String = Flow.FormProcess(p, bill)
        ' The engine has never run this process, so every node still has the template's white.
        Dim n2 As String = New AC.Process_Content().Get_P_ContentID(p, "总经理审批", pid)
        ' Only N2 is recoloured; its label gains a second line, and the bill gets a new image.
        Call New AC.SVG().modifySvgAtt(p, pid, n2, "fill", "DodgerBlue", "", bill, "B", "D")
        Assert.Equal("DodgerBlue", Flow.SvgAttr(p, pid, "N2", "fill"))
        Assert.Equal("总经理审批" & vbNewLine & "进行中...", Flow.SvgAttr(p, pid, "N2", "labelText"))
        Assert.Equal("white", Flow.SvgAttr(p, pid, "N1", "fill"))
        Dim image As String = Flow.BillRow(p, bill)("BILL_IMAGE").ToString()
        ' p(3) plus the relative path with backslashes turned into slashes; the image keeps the
        ' chart's width of 300.
        Using img As Drawing.Image = Drawing.Image.FromFile(p(3) & image.Replace("\", "/"))
            Assert.Equal(300, img.Width)
        End Using
        ' Stores the same image path on the process row.
        Call New AC.Process().modify_SvgImage(p, pid, bill, image)
        Assert.Equal(image, New AC.Process().Get_PROCESS_Content(p, pid).Tables(0).Rows(0)("PROCESS_IMAGE").ToString())
    End Sub

End Class

''' <summary>
''' These tests run against the reference rows, plus rows that tests add under names made with
''' NewKind.
''' </summary>
Public Class AdministrationTests

    <Fact>
    Public Sub A5_LoginWithRightAndWrongPassword()
        Dim p() As String = Sys.Params()
        Dim u As New AC.User()
        Dim site As String = "", hs As String = ""
        ' The user's site and system come back through the ByRef arguments.
        Assert.Equal("U0001", u.checkPWD_UserCode(p, "zhangsan", "123456", site, hs))
        Assert.Equal({"S0001", "HSS01"}, {site, hs})
        Assert.Equal("", u.checkPWD_UserCode(p, "zhangsan", "654321"))
        Assert.Equal("", u.checkPWD_UserCode(p, "nobody", "123456"))
        ' GetStruct gives an empty table with the user columns; Add stores the row under a
        ' generated id starting with U.
        Dim ds As DataSet = u.GetStruct(p)
        Dim r As DataRow = ds.Tables(0).NewRow()
        r("USER_CODE") = "user" & Flow.NewKind()
        r("USER_PWD") = "abc"
        r("USER_SITE") = "S0001"
        ds.Tables(0).Rows.Add(r)
        Dim id As String = u.Add(p, ds).Tables(0).Rows(0)("USER_ID").ToString()
        Assert.StartsWith("U", id)
        Assert.True(u.checkPWD(p, id, "abc"))
        ' A wrong old password throws ACException and leaves the password as it was, which the
        ' next call, succeeding with abc, shows.
        Assert.Throws(Of DBCommon.ACException)(Sub() u.ModifyPWD(p, id, "wrong", "new"))
        u.ModifyPWD(p, id, "abc", "new")
        Assert.True(u.checkPWD(p, id, "new"))
        Assert.False(u.checkPWD(p, id, "abc"))
    End Sub

    <Fact>
    Public Sub UsersRolesHeadshipsAndTheirLists()
        Dim p() As String = Sys.Params()
        ' Users of department D01 and role R01, sorted by id.
        Assert.Equal({"U0001", "U0002"}, New AC.V_User_Info().Get_User(p, "D01", "R01", "").Tables(0).Select("", "USER_ID").Select(Function(r) r("USER_ID").ToString()).ToArray())
        Assert.Equal("李四", New AC.V_User_Info().getUserFEmail(p, "lisi@example.com"))
        Assert.Equal({"R01", "R02"}, New AC.RoleUser().GetRoleByUser(p, "U0002").Tables(0).Rows.Cast(Of DataRow)().Select(Function(r) r("ROLEU_ROLE").ToString()).OrderBy(Function(x) x).ToArray())
        Assert.Equal(2, New AC.Role().Get_ROLE(p).Tables(0).Rows.Count)
        ' U0001's AUDIT_TYPE objects as a quoted list, here the single X1.
        Assert.Equal("('X1')", New AC.VUSER_DATAOBJ().Get_UserProcessID(p, "U0001", "AUDIT_TYPE"))
        ' Each call climbs one level: H3 gives H2, H2 gives H1, and H1, at the top, gives an empty
        ' string.
        Assert.Equal({"H2", "H1", ""}, {New AC.THEADSHIP().Get_UpHEADSHIP(p, "H3"), New AC.THEADSHIP().Get_UpHEADSHIP(p, "H2"), New AC.THEADSHIP().Get_UpHEADSHIP(p, "H1")})
        Assert.Equal("▓U0002▓", New AC.TUSER_HEADSHIP().Get_HEADSHIP_USER(p, "H2"))
        ' Accepts a quoted list of headships and returns the one holder of each of H1 and H2.
        Assert.Equal(2, New AC.VHEADSHIP_USER().Get_THEADSHIP_USER(p, "('H1','H2')").Tables(0).Rows.Count)
        ' The headship name with the user id in parentheses, each entry followed by a comma.
        Assert.Equal("部门经理(U0002),", New AC.VHAEDSHIP_USERNAME().Get_UserHeadShip(p, "U0002"))
        ' Addresses of the holders of the listed headships, then those of the listed users, each
        ' ending in a semicolon.
        Assert.Equal("lisi@example.com;wangwu@example.com;", New AC.EnAction().getMemberUserMail(p, "▓H2▓", "▓U0003▓"))
        Assert.Equal(1, New AC.Department().Get_DEPARTMENT(p).Tables(0).Rows.Count)
        Assert.Equal(1, New AC.TPROJECT().Get_TTHEADSHIP(p).Tables(0).Rows.Count)
        Assert.Equal(2, New AC.TSite().Get_TSITE(p).Tables(0).Rows.Count)
        Assert.Equal("财务体系", New AC.THS_SYSTEM().Get_THS_SYSTEM(p, "S0001").Tables(0).Rows(0)("HSS_NAME").ToString())
        Assert.Equal(2, New AC.TAUDIT_TYPE().Get_TAUDIT_TYPE(p).Tables(0).Rows.Count)
    End Sub

    Private Shared Function Menu(ByVal user As String, ByVal id As String, ByVal type As String) As String
        ' Ids of the entries of the given type that GetSonPart opens under id for that user,
        ' sorted and joined by spaces.
        Return String.Join(" ", New AC.AppBase().GetSonPart(Flow.AsUser(user), id, type).Tables(0).Select("", "UI_SID").Select(Function(r) r("UI_SID").ToString()))
    End Function

    <Fact>
    Public Sub A6_MenuFollowsTheUsersRoles()
        ' Type Y under 0 gives the top modules, and type M under a module gives its pages; U0002's
        ' roles open more than U0001's.
        Assert.Equal("1", Menu("U0001", "0", "Y"))
        Assert.Equal("1 2", Menu("U0002", "0", "Y"))
        Assert.Equal("1.1", Menu("U0001", "1", "M"))
        Assert.Equal("1.1 1.2", Menu("U0002", "1", "M"))
        ' admin sees both modules.
        Assert.Equal("1 2", Menu("admin", "0", "Y"))
        Assert.True(New AC.AppBase().PrivilegeByPage(Flow.AsUser("U0002"), "1.2"))
        Assert.False(New AC.AppBase().PrivilegeByPage(Flow.AsUser("U0001"), "1.2"))
        ' U0003 holds no role, so no page is his.
        Assert.Equal("", Menu("U0003", "0", "Y"))
        Assert.False(New AC.AppBase().PrivilegeByPage(Flow.AsUser("U0003"), "1.2"))
        ' The module itself and every entry below it but fields and lists.
        Assert.Equal("1 1.1 1.1.2 1.2", String.Join(" ", New AC.AppBase().GetAllSonPart(Sys.Params(), "1").Tables(0).Select("", "UI_SID").Select(Function(r) r("UI_SID").ToString())))
        ' An unknown type throws ACException.
        Assert.Throws(Of DBCommon.ACException)(Function() New AC.AppBase().GetSonPart(Sys.Params(), "0", "Q"))
    End Sub

    ''' <summary>UI_RIGHT of the list 1.2.1 on page 1.2.</summary>
    Private Shared Function ListRight(ByVal p() As String) As String
        Dim cc As New DBCommon.ConditionCollection()
        ' A single condition: UI_SID equal to 1.2.1.
        cc.Add(New DBCommon.ConditionItem() With {.FldName = "UI_SID", .FldValue = "1.2.1", .FldDataType = DBCommon.FieldDataType.FldString, .CompareOp = DBCommon.CompareOp.Equal, .LogicOp = DBCommon.LogicOp.And})
        Return New AC.Privilege().Search(p, cc).Tables(0).Rows(0)("UI_RIGHT").ToString()
    End Function

    <Fact>
    Public Sub PrivilegeGrantsAndRevokesAPageWithItsFields()
        Dim p() As String = Sys.Params()
        ' Sends one TUI row to SetPrivilege for role R07: page sid under module 1, with its row
        ' state as a number.
        Dim edit = Function(sid As String, state As AC.RowState)
                       Dim ds As New DataSet()
                       ds.Tables.Add("TUI").Columns.AddRange({New DataColumn("UI_MID"), New DataColumn("UI_SID"), New DataColumn("UI_ROW_STATE")})
                       ds.Tables(0).Rows.Add("1", sid, CInt(state))
                       Return New AC.Privilege().SetPrivilege(p, ds, "R07")
                   End Function
        ' The pages of module 1 that R07 holds, sorted.
        Dim rights = Function() String.Join(" ", New AC.AppBase().GetPrivilegeByRole(p, "R07", "1").Tables(0).Select("", "UI_SID").Select(Function(r) r("UI_SID").ToString()))
        ' Edit grants page 1.2, and its list 1.2.1 gets R07 added to UI_RIGHT after R02.
        Assert.True(edit("1.2", AC.RowState.Edit))
        Assert.Equal("1.2", rights())
        Assert.Equal("▓R02▓▓R07▓", ListRight(p))
        ' Hold changes nothing.
        Assert.True(edit("1.2", AC.RowState.Hold))
        Assert.Equal("1.2", rights())
        ' Del revokes the page and takes R07 off the list again.
        Assert.True(edit("1.2", AC.RowState.Del))
        Assert.Equal("", rights())
        Assert.Equal("▓R02▓", ListRight(p))
    End Sub

    <Fact>
    Public Sub A7_MailQueueTakesNewAndFailedMailUntilSent()
        Dim p() As String = Sys.Params()
        Dim send As New AC.Mail_Sendlist()
        Dim subject As String = "A7 " & Flow.NewKind()
        ' Queues a mail for sending; its subject, unique to this run, picks it out later.
        send.Add_MAIL_SENDLIST(p, "workflow@example.com", "lisi@example.com;", "", "", "", "0", "F", subject, "0", "gb2312", "", "正文", "", "", "", "")
        Dim queued As DataRow = send.Get_MAIL_NoSENDLIST(p).Tables(0).Select("MAIL_SL_SUBJECT = '" & subject & "'").Single()
        ' With status F and a send count of 3 the mail no longer appears among those waiting to be
        ' sent, and the count is stored.
        send.modify_MailStatus(p, queued("MAIL_SL_ID").ToString(), 3, "F")
        Assert.Empty(send.Get_MAIL_NoSENDLIST(p).Tables(0).Select("MAIL_SL_SUBJECT = '" & subject & "'"))
        Assert.Equal("3", send.Get_MAIL_SENDLIST(p, "F", queued("MAIL_SL_ID").ToString()).Tables(0).Rows(0)("MAIL_SL_SEND_COUNT").ToString())
        Dim recv As New AC.MailReceiveLsit()
        ' Received mail is listed under status R together with the sender's name.
        recv.Add_MAIL_RESEIVE_LIST(p, "lisi@example.com", "李四", "workflow@example.com", "", "", "0", "R", subject, "同意", "", "", "gb2312", "")
        Assert.Equal("李四", recv.Get_MAIL_RESEIVE_LIST(p, "R").Tables(0).Select("MAIL_RL_SUBJECT = '" & subject & "'").Single()("MAIL_RL_FROM_NAME").ToString())
    End Sub

    <Fact>
    Public Sub A8_SettingsAndKeyData()
        Dim p() As String = Sys.Params()
        ' Reads a setting; the second argument comes back when the key is missing.
        Assert.Equal("workflow@example.com", AC.Config.Singleton.GetValue("smtp.email", ""))
        Assert.Equal("x", AC.Config.Singleton.GetValue("no.such.key", "x"))
        Dim cfg As New AC.TConfig()
        ' Add_Config returns the new row with its generated id.
        Dim id As String = cfg.Add_Config(p, "RETRY", "3").Tables(0).Rows(0)("TWFE_CONFIG_ID").ToString()
        cfg.modify_Config(p, id, "5")
        Assert.Equal("5", cfg.Get_Config(p, id).Tables(0).Rows(0)("TWFE_CONFIG_VALUE").ToString())
        Dim kd As New AC.KeyData()
        Dim name As String = "键" & Flow.NewKind()
        Dim k As String = kd.AddKeyData(p, name, "V", "T", "", "", "", "", "", "", "", "", "", "").Tables(0).Rows(0)("KEYDATA_ID").ToString()
        Assert.Equal(k, kd.Get_KEYDATA_ID(p, name))
        Assert.Equal("V", kd.Get_KEYDATA_VALUE(p, k))
        ' The process and condition tables look key data up in the key-data table too.
        Assert.Equal({"V", "V", "V", "V"}, {New AC.Process_Content().Get_KEYDATA_VALUE(p, k), New AC.BProcess_content().Get_KEYDATA_VALUE(p, k), New AC.ConditionGroup().Get_KEYDATA_VALUE(p, k), New AC.BConditionGroup().Get_KEYDATA_VALUE(p, k)})
        Assert.Contains("BILL", kd.Get_KEYDATA(p).Tables(0).Rows.Cast(Of DataRow)().Select(Function(r) r("KEYDATA_TYPE").ToString()))
        ' VOUCHER_TYPE entries sorted by SDD_VALUE, whose values A10 shows as V1 and V2.
        Assert.Equal({"记账凭证", "收款凭证"}, New AC.TSYS_DATA_DEFINITION().Get_SYS_DATA(p, "VOUCHER_TYPE").Tables(0).Select("", "SDD_VALUE").Select(Function(r) r("SDD_NAME").ToString()).ToArray())
        Assert.Equal(2, New AC.Pctype().Get_Pctype(p).Tables(0).Rows.Count)
    End Sub

    <Fact>
    Public Sub A9_MaintenanceScreenMetadataTakesTheCaptions()
        Dim p() As String = Sys.Params()
        Dim size As String = "", cols As Integer, rows As Integer, ctls As New DBCommon.ControlCollection(), key As String = "", table As String = ""
        ' A query on screen 1.1.1.1. The data come with captions as column names, while the table
        ' name, column and row counts and the controls come back through the ByRef arguments.
        Dim ds As DataSet = AC.Common.get_BaseData(p, AC.Common.DoType.Query, "1.1.1.1", Nothing, size, cols, rows, ctls, New DBCommon.ConditionCollection(), False, key, table)
        Assert.Equal("TSITE", table)
        Assert.Contains("场所名称", ds.Tables(0).Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName))
        Assert.Equal(2, ds.Tables(0).Rows.Count)
        Assert.Equal("场所编号", ctls(0).CtlLabel)
        Assert.Equal({7, 2}, {cols, rows})
        ctls = New DBCommon.ControlCollection()
        ' The same site data found by catalog BASE and code SITE, which also return the key field
        ' and the size text.
        ds = AC.Common.get_BaseDataNew(p, "BASE", AC.Common.DoType.Query, "SITE", Nothing, size, cols, rows, ctls, New DBCommon.ConditionCollection(), False, key, "", table)
        Assert.Equal({"SITE_ID", "0,5,5"}, {key, size})
        Assert.Equal({"SITE_CODE", "场所编号", "SITE_NAME", "场所名称"}, {ctls(0).CtlName, ctls(0).CtlLabel, ctls(1).CtlName, ctls(1).CtlLabel})
        ' Only the code field is checked for being empty.
        Assert.Equal({True, False}, {ctls(0).EmptyCheck, ctls(1).EmptyCheck})
        ' One caption and value per listed field of U0002's view row, each followed by <br>.
        Assert.Equal("姓名：李四<br>岗位：部门经理<br>", AC.Common.getFormContent(p, "U0002", "USER_ID", "USER_NAME,HEADSHIP_NAME", "VUSER"))
        ' The structure of TPROJECT comes back without rows.
        Assert.Equal(0, New AC.DataCommon().Get_DataStruct(p, "TPROJECT").Tables(0).Rows.Count)
    End Sub

    <Fact>
    Public Sub A10_ComboAndListAreFilledAndFollowTheSelection()
        Using form As New Form()
            Dim names As New ComboBox(), values As New ComboBox(), listN As New ListBox(), listV As New ListBox()
            form.Controls.AddRange(New Control() {names, values, listN, listV})
            form.Show()
            ' The names and values of VOUCHER_TYPE fill two combos side by side, and mStrValue V2
            ' selects the matching entry in both.
            Dim combo As New AC.GetCommonData() With {.mComName = names, .mComValue = values, .mStrTable = "TSYS_DATA_DEFINITION", .mStrQuery = "SDD_COL='VOUCHER_TYPE'",
                .mStrSql = "", .mStrNameField = "SDD_NAME", .mStrValueField = "SDD_VALUE", .mStrValue = "V2"}
            combo.Get_SYS_DATA(Sys.Params())
            Assert.Equal(2, names.Items.Count)
            Assert.Equal({"收款凭证", "V2"}, {names.Text, values.Text})
            ' Choosing a name moves the value combo to the same position.
            names.SelectedIndex = names.Items.IndexOf("记账凭证")
            Assert.Equal("V1", values.Text)
            ' The list boxes take the active headships, and H2 is selected.
            Dim list As New AC.GetListData() With {.mListName = listN, .mListValue = listV, .mStrTable = "THEADSHIP", .mStrQuery = "HEADSHIP_ACTIVE='Y'",
                .mStrSql = "", .mStrNameField = "HEADSHIP_NAME", .mStrValueField = "HEADSHIP_ID", .mStrValue = "H2"}
            list.Get_SYS_DATA(Sys.Params())
            Assert.Equal(3, listN.Items.Count)
            Assert.Equal({"部门经理", "H2"}, {listN.Text, listV.Text})
        End Using
    End Sub

    <Fact>
    Public Sub A11_UserXmlStoreAddsChangesAndRemovesUsers()
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), "appclass-test-" & Flow.NewKind() & ".xml")
        Dim ok As Boolean
        ' True makes the file with root User and reports success through ok.
        Dim x As New AC.UserXml(file, AC.UserXml.emnXml.File, True, "User", ok)
        Assert.True(ok)
        x.xml_addNode(New AC.UserModel() With {.m_Type = "U1", .m_Value = "a"})
        x.xml_addNode(New AC.UserModel() With {.m_Type = "U2", .m_Value = "b"})
        x.xml_ModNode(New AC.UserModel() With {.m_Type = "U2", .m_Value = "c"}, "U2")
        ' A second instance on the same file sees the change, so each edit reaches the file at
        ' once.
        Assert.Equal("c", New AC.UserXml(file, AC.UserXml.emnXml.File).xml_ShowSingleNode("U2", "Value"))
        Assert.True(x.xml_QueryNode("U1"))
        ' Save and Read keep a value under a path of elements, and Read returns its third argument
        ' when nothing is stored there.
        x.Save("App/Window", "Width", "800")
        Assert.Equal("800", x.Read("App/Window", "Width"))
        Assert.Equal("d", x.Read("App/Window", "Height", "d"))
        x.xml_DelNode("U1")
        Assert.False(New AC.UserXml(file, AC.UserXml.emnXml.File).xml_QueryNode("U1"))
        IO.File.Delete(file)
    End Sub

End Class
