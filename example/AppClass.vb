' AppClass's jobs A1-A12 on rows this module puts in: a template process of two
' approval steps (data/appclass/flow.svg), bills of this run's own type for it, and the reference rows of
' db/10_appclass.sql (users zhangsan/lisi/wangwu, password 123456; headships H3 -> H2 -> H1).
Imports System.Windows.Forms
Imports AC = AppClass

''' <summary>
''' Jobs A2, A3, A4 and A12 each call MakeTemplate, MakeBill and MakeFormProcess in that order,
''' because the bill's form process is copied from a template made first.
''' </summary>
Module AppClassJobs

    ''' <summary>This run's form type, so that a run's bills see only the template the run made.</summary>
    ReadOnly RunType As String = "X" & DateTime.Now.ToString("HHmmssfff")

    ''' <summary>The host's sysParams, user U0001 unless given.</summary>
    Function Params(Optional ByVal user As String = "U0001") As String()
        ' Element 1 carries the acting user, which JobA3, JobA4 and JobA6 change in order to act
        ' as other users; the other elements stay as the host gives them.
        Dim p() As String = Program.SysParams()
        p(1) = user
        Return p
    End Function

    ''' <summary>
    ''' An unknown job returns False; A11 works only on a file and gets no parameters.
    ''' </summary>
    Function Run(ByVal job As String, ByVal args() As String) As Boolean
        Dim p() As String = Params()
        Select Case job
            Case "A1" : JobA1(p)
            Case "A2" : JobA2(p)
            Case "A3" : JobA3(p)
            Case "A4" : JobA4(p)
            Case "A5" : JobA5(p, args)
            Case "A6" : JobA6(p)
            Case "A7" : JobA7(p)
            Case "A8" : JobA8(p)
            Case "A9" : JobA9(p)
            Case "A10" : JobA10(p)
            Case "A11" : JobA11(args)
            Case "A12" : JobA12(p)
            Case Else : Return False
        End Select
        Return True
    End Function

    ' ---- the rows the jobs start from ----

    ''' <summary>A template process: begin -> N1 (department head, H2) -> N2 (general manager, H1) -> end,
    ''' each edge its own row; N1 runs when the bill's amount is above 0 and mails its handlers.</summary>
    Function MakeTemplate(ByVal p() As String, Optional ByVal formType As String = Nothing) As String
        ' With no form type given, the template takes RunType, e.g. X143015123 for a run started
        ' at 14:30:15.123, which MakeBill also uses, so the run's bills find this template.
        formType = If(formType, RunType)
        Dim svg As String = IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data/appclass/flow.svg"))
        ' The form type is stored between ▓ marks, the same way JobA1 looks it up with
        ' Get_PROCESS_TYPE_ID; the id comes from the first row Add_PROCESS returns.
        Dim id As String = New AC.BProcess().Add_PROCESS(p, "费用报销流程", "B", "0", "", "", "▓" & formType & "▓", "", "S0001", "HSS01", svg, "示例").Tables(0).Rows(0)("BPROCESS_ID").ToString()
        Dim pc As New AC.BProcess_Content()
        ' node and edge each return the id of the content row they add; a node carries a code, a
        ' name and a kind with type node, and an edge has type line and the codes of the nodes
        ' above and below it.
        Dim node = Function(code As String, name As String, kind As String) pc.Add_PROCESS_CONTENT(p, id, code, name, "", kind, "", "node", "", "", "")
        Dim edge = Function(code As String, up As String, down As String) pc.Add_PROCESS_CONTENT(p, id, code, "", "", "", "", "line", up, down, "")
        node("begin", "开始", "")
        ' Edges name nodes by code, so E1 can be added before N1 exists.
        edge("E1", "begin", "N1")
        Dim n1 As String = node("N1", "部门审批", "DEPT")
        edge("E2", "N1", "N2")
        Dim n2 As String = node("N2", "总经理审批", "GM")
        edge("E3", "N2", "Nend")
        node("Nend", "结束", "")
        ' Headship H2 handles N1 and H1 handles N2, the two keys in JobA3's approver map.
        Call New AC.BPC_HEADSHIP().Add_PC_HEADSHIP(p, n1, "H2")
        Call New AC.BPC_HEADSHIP().Add_PC_HEADSHIP(p, n2, "H1")
        ' The condition is an SQL check, joined with and, that holds the literal token G_FORM_ID
        ' where a bill id would go.
        Call New AC.BConditionList().Add_CONDITION_LIST(p, n1, "金额大于零", "SELECT BILL_ID FROM TBILL WHERE BILL_ID = 'G_FORM_ID' AND BILL_AMOUNT > 0", "SQL", "", "", "", "", "", "", "and", "", "")
        Dim result As New AC.BConditionResult()
        ' N1's result passes Y where N2's passes N, plus a template text, the key BILL_ID, the
        ' fields BILL_NO,BILL_AMOUNT and the table TBILL; JobA1 prints this row's mail-audit and
        ' form-table columns.
        result.Add_CONDITION_RESULT(p, n1, "同意", "", "", "", "", "", "", "", "", "", "", "", "", "Y", "[任务编号][/任务编号][表单内容][/表单内容]", "", "", "", "", "BILL_ID", "BILL_NO,BILL_AMOUNT", "TBILL", "", "", "")
        result.Add_CONDITION_RESULT(p, n2, "同意", "", "", "", "", "", "", "", "", "", "", "", "", "N", "", "", "", "", "", "", "", "", "", "", "")
        ' Only N1 gets an action row.
        Call New AC.TWBS_ACTION().Add_TWBS_ACTION(p, "ACT-N1", n1, "True", "▓A▓▓NA▓", "False", "N", "", "同意或不同意")
        Return id
    End Function

    ''' <summary>A bill of this run's type (or the type given) filled in by zhangsan (headship H3) for the given amount.</summary>
    Function MakeBill(ByVal p() As String, ByVal amount As Decimal, Optional ByVal formType As String = Nothing) As String
        formType = If(formType, RunType)
        Dim db As New DBCommon.DBase("TBILL")
        ' GetStruct gives TBILL's columns with no rows, so AddRow can fill a row by column name.
        Dim ds As DataSet = db.GetStruct(p)
        ' The id is BX followed by a 15-digit time stamp down to the millisecond, and BILL_NO
        ' repeats those digits after NO-.
        Dim id As String = "BX" & DateTime.Now.ToString("yyMMddHHmmssfff")
        ' The bill's audit type is the form type without ▓ marks, with the amount as given,
        ' headship H3 and flag NEW.
        AddRow(ds, "BILL_ID", id, "BILL_NO", "NO-" & id.Substring(2), "BILL_AUDIT_TYPE", formType, "BILL_SITE", "S0001", "BILL_HS_SYSTEM", "HSS01",
               "BILL_USER", "U0001", "BILL_AMOUNT", amount, "BILL_HEADSHIP", "H3", "BILL_FLAG", "NEW")
        ' Returns BILL_ID as read back from the first row that Add returns.
        Return db.Add(p, ds).Tables(0).Rows(0)("BILL_ID").ToString()
    End Function

    ''' <summary>The form processes copied for bills that have none yet (Common.getFormData), and this bill's.</summary>
    Function MakeFormProcess(ByVal p() As String, ByVal bill As String) As String
        ' The SQL picks every bill that has no TWFE_PROCESS row yet, so bills left by earlier runs
        ' get a process too; the template and the bill must exist before this call.
        AC.Common.getFormData(p, "SELECT BILL_ID, BILL_NO, BILL_AUDIT_TYPE, BILL_SITE, BILL_HS_SYSTEM FROM TBILL WHERE BILL_ID NOT IN (SELECT PROCESS_FORM_ID FROM TWFE_PROCESS)")
        ' Looks up the process made for this bill only.
        Return New AC.Process().Get_FORMPROCESS_ID(p, bill)
    End Function

    ''' <summary>Adds a row to the first table of ds from column/value pairs.</summary>
    Sub AddRow(ByVal ds As DataSet, ByVal ParamArray pairs() As Object)
        Dim r As DataRow = ds.Tables(0).NewRow()
        ' Pairs are a column and then a value; an odd count throws IndexOutOfRangeException at
        ' pairs(i + 1), and an unknown column name throws too.
        For i As Integer = 0 To pairs.Length - 1 Step 2
            r(CStr(pairs(i))) = pairs(i + 1)
        Next
        ds.Tables(0).Rows.Add(r)
    End Sub

    Sub Show(ByVal title As String, ByVal ds As DataSet, ByVal ParamArray cols() As String)
        ' The title carries the row count, e.g. == tasks (3); unlike Actal's Show, ds must not be
        ' Nothing.
        Console.WriteLine("== " & title & " (" & ds.Tables(0).Rows.Count & ")")
        For Each r As DataRow In ds.Tables(0).Rows
            Dim cells As New List(Of String)
            ' With no columns named, every column of the table is shown, as JobA9 does.
            For Each c As String In If(cols.Length > 0, cols, ds.Tables(0).Columns.Cast(Of DataColumn)().Select(Function(x) x.ColumnName).ToArray())
                ' CR is dropped and LF is shown as \n, so each row stays on one console line.
                Dim v As String = r(c).ToString().Replace(vbCr, "").Replace(vbLf, "\n")
                ' Values over 60 characters are cut to their first 60 plus …, so an SVG text of
                ' 500 characters prints as 61.
                cells.Add(c & "=" & If(v.Length > 60, v.Substring(0, 60) & "…", v))
            Next
            Console.WriteLine("  " & String.Join(" | ", cells))
        Next
    End Sub

    Function Rows(ByVal p() As String, ByVal table As String, ByVal field As String, ByVal value As String) As DataSet
        ' A single string-equality condition, field = value; it is used for the tables the jobs
        ' read without a getter of their own, such as TWFE_ACTION, TUI and TWFE_TASK.
        Dim cc As New DBCommon.ConditionCollection()
        cc.Add(New DBCommon.ConditionItem() With {.FldName = field, .FldValue = value, .FldDataType = DBCommon.FieldDataType.FldString, .CompareOp = DBCommon.CompareOp.Equal, .LogicOp = DBCommon.LogicOp.And})
        Return New DBCommon.DBase(table).Search(p, cc)
    End Function

    ''' <summary>The task the bill waits on (status N, its own kind).</summary>
    Function OpenTask(ByVal p() As String, ByVal bill As String) As String
        Dim ds As DataSet = New AC.Task().Get_Task_ID(p, bill, "N")
        ' Returns the first task's id, or an empty string when the bill waits on none, which JobA3
        ' takes as nothing to approve.
        Return If(ds.Tables(0).Rows.Count > 0, ds.Tables(0).Rows(0)("TASK_ID").ToString(), "")
    End Function

    ' ---- the jobs ----

    Sub JobA1(ByVal p() As String)
        ' Builds a fresh template and reads it back through each table's own getter.
        Dim id As String = MakeTemplate(p)
        Show("TWBS_PROCESS", New AC.BProcess().Get_PROCESS_Content(p, id), "BPROCESS_ID", "BPROCESS_NAME", "BPROCESS_TYPE", "BPROCESS_FORM_TYPE", "BPROCESS_FLAG")
        Dim pc As New AC.BProcess_Content()
        Dim nodes As DataSet = pc.Get_PROCESS_CONTENT(p, id)
        Show("TWBS_PROCESS_CONTENT", nodes, "BPRECESS_C_ID", "BPRECESS_C_CODE", "BPROCESS_C_NAME", "BPROCESS_C_KIND", "BPROCESS_C_INDEX", "BPROCESS_C_E_UP", "BPROCESS_C_E_DOWN")
        ' N1 is found again by its name within this template, since MakeTemplate returns only the
        ' process id.
        Dim n1 As String = pc.Get_P_ContentID(p, "部门审批", id)
        Show("TWBS_PC_HEADSHIP of N1", New AC.BPC_HEADSHIP().Get_PC_THEADSHIP(p, n1), "BPC_HEADSHIP_ID", "BPC_HEADSHIP_HS_ID")
        Show("TWBS_CONDITION_LIST of N1", New AC.BConditionList().Get_CONDITION_LIST(p, n1), "BCONDITION_L_ID", "BCONDITION_L_NAME", "BCONDITION_L_VALUE", "BCONDITION_L_RELATION", "BCONDITION_L_INDEX")
        Show("TWBS_CONDITION_RESULT of N1", New AC.BConditionResult().Get_CONDITION_RESULT(p, n1), "BCONDITION_R_ID", "BCONDITION_R_VALUE", "BCONDITION_R_MAIL_AUDIT", "BCONDITION_R_FORM_TABLE")
        Show("TWBS_ACTION of N1", New AC.TWBS_ACTION().Get_BACTION_PC_ID(p, n1), "BACTION_CODE", "BACTION_NAME", "BACTION_ACTION")
        Dim groups As New AC.BConditionGroup()
        ' The groups are added here and not in MakeTemplate, so only JobA1's template has them.
        groups.Add_CONDITION_GROUP(p, n1, "金额组", "", "and", "")
        groups.Add_CONDITION_GROUP(p, n1, "部门组", "", "or", "")
        Show("TWBS_CONDITION_GROUP of N1", groups.Get_CONDITION_GROUP(p, n1), "BTCONDITION_G_ID", "BTCONDITION_G_NAME", "BTCONDITION_G_TYPE", "BTCONDITION_G_INDEX")
        Show("VWFE_BP_CONTENT of N1", New AC.V_BP_CONTENT().Get_PC_Content(p, n1), "BPRECESS_C_CODE", "BPROCESS_C_NAME", "BPROCESS_NAME")
        Dim union As New DBCommon.DBase("TWBS_PUNION")
        Dim ds As DataSet = union.GetStruct(p)
        ' The union row's id is PU followed by the process id.
        AddRow(ds, "PUNION_ID", "PU" & id, "PUNION_PROCESS_ID", id, "PUNION_SITE_ID", "S0001", "PUNION_SYSTEM_ID", "HSS01", "PUNION_TYPE", "B")
        union.Add(p, ds)
        Console.WriteLine("TWBS_PUNION.Get_PROCESS_ID(B) = " & New AC.TWBS_PUNION().Get_PROCESS_ID(p, "B"))
        ' Prints the id found by form type next to the id just made, so the two can be compared.
        Console.WriteLine("BProcess.Get_PROCESS_TYPE_ID(▓" & RunType & "▓) = " & New AC.BProcess().Get_PROCESS_TYPE_ID(p, "▓" & RunType & "▓") & " (made " & id & ")")
    End Sub

    Sub JobA2(ByVal p() As String)
        ' The template must exist before the bill's form process is made, since that process is
        ' copied from it.
        Dim template As String = MakeTemplate(p)
        Dim bill As String = MakeBill(p, 800)
        Dim pid As String = MakeFormProcess(p, bill)
        Console.WriteLine("bill " & bill & " got form process " & pid & " from template " & template)
        Show("TWFE_PROCESS", New AC.Process().Get_PROCESS_Content(p, pid), "PROCESS_ID", "PROCESS_NAME", "PROCESS_TYPE", "PROCESS_FORM_ID", "PROCESS_FORM_TYPE", "PROCESS_STATUS")
        Dim nodes As DataSet = New AC.Process_Content().Get_PROCESS_CONTENT(p, pid)
        Show("TWFE_PROCESS_CONTENT", nodes, "PRECESS_C_ID", "PRECESS_C_CODE", "PROCESS_C_NAME", "PROCESS_C_KIND", "PROCESS_C_E_UP", "PROCESS_C_E_DOWN")
        Dim n1 As String = New AC.Process_Content().Get_P_ContentID(p, "部门审批", pid)
        Show("TWFE_PC_HEADSHIP of N1", New AC.TWFE_PC_HEADSHIP().Get_PC_THEADSHIP(p, n1), "PC_HEADSHIP_PC_ID", "PC_HEADSHIP_HS_ID")
        Show("TWFE_CONDITION_LIST of N1", New AC.ConditionList().Get_CONDITION_LIST(p, n1), "CONDITION_L_NAME", "CONDITION_L_VALUE", "CONDITION_L_RELATION")
        Show("TWFE_CONDITION_RESULT of N1", New AC.ConditionResult().Get_CONDITION_RESULT(p, n1), "CONDITION_R_ID", "CONDITION_R_VALUE", "CONDITION_R_MAIL_AUDIT")
        ' TWFE_ACTION is read through Rows, by the node id.
        Show("TWFE_ACTION of N1", Rows(p, "TWFE_ACTION", "ACTION_PC_ID", n1), "ACTION_CODE", "ACTION_NAME", "ACTION_ACTION")
        Show("VWEF_P_CONTENT (nodes waiting)", New AC.VWEF_P_CONTENT().Get_P_CONTENT(p, pid), "PRECESS_C_CODE", "PROCESS_C_NAME", "PROCESS_STATUS")
        ' A template copied as another template (Common.GetBaseProcessData).
        Dim copy As String = New AC.BProcess().Add_PROCESS(p, "费用报销流程(副本)", "B", "0", "", "", "▓X9▓", "", "S0001", "HSS01", "", "").Tables(0).Rows(0)("BPROCESS_ID").ToString()
        ' GetBaseProcessData fills the empty copy from the template's content, which is listed
        ' next.
        AC.Common.GetBaseProcessData(p, template, copy)
        Show("TWBS_PROCESS_CONTENT of the copy " & copy, New AC.BProcess_Content().Get_PROCESS_CONTENT(p, copy), "BPRECESS_C_CODE", "BPROCESS_C_NAME", "BPROCESS_C_E_UP", "BPROCESS_C_E_DOWN")
    End Sub

    ''' <summary>Runs the engine on every unfinished form process, approving the bill's task in between as
    ''' the handler would, until the bill's process is finished.</summary>
    Sub JobA3(ByVal p() As String)
        MakeTemplate(p)
        Dim bill As String = MakeBill(p, 800)
        Dim pid As String = MakeFormProcess(p, bill)
        ' Maps each task headship, in ▓ marks, to the user who approves it; a TASK_HEADSHIP
        ' missing from this map throws KeyNotFoundException below.
        Dim approvers As New Dictionary(Of String, String) From {{"▓H2▓", "U0002"}, {"▓H1▓", "U0003"}}
        ' The loop stops early once the process status is F, and otherwise ends after eight
        ' rounds.
        For run As Integer = 1 To 8
            ' Each round lets the engine work on every unfinished form process before the bill is
            ' read.
            AC.Common.getFormTask(p)
            Dim b As DataRow = New AC.TBILL().Get_TBILL(p, bill).Tables(0).Rows(0)
            Console.WriteLine("run " & run & ": process status '" & New AC.Process().Get_ProcessStatus(p, bill) & "', bill flag '" & b("BILL_FLAG").ToString() & "', current headship '" & b("BILL_CURRENT_HEADSHIP").ToString() & "', image '" & b("BILL_IMAGE").ToString() & "'")
            Dim chart As New Xml.XmlDocument()
            chart.LoadXml(New AC.Process().Get_SvgContent(p, pid))
            ' For each node row, prints its code, its status (or - when empty) and the fill of the
            ' SVG element whose id equals the code; flow.svg must hold an element for every node
            ' code, or GetAttribute is called on Nothing and throws.
            Console.WriteLine("  nodes: " & String.Join(", ", New AC.Process_Content().Get_PROCESS_CONTENT(p, pid).Tables(0).Select("PROCESS_C_E_TYPE = 'node'").Select(
                Function(r) r("PRECESS_C_CODE").ToString() & " " & If(r("PROCESS_C_STATUS").ToString() = "", "-", r("PROCESS_C_STATUS").ToString()) & " " &
                    CType(chart.SelectSingleNode("//*[@id='" & r("PRECESS_C_CODE").ToString() & "']"), Xml.XmlElement).GetAttribute("fill"))))
            Show("  tasks", New AC.Task().Get_TASK(p, bill), "TASK_ID", "TASK_KIND", "TASK_HEADSHIP", "TASK_STATUS", "TASK_LAST_USER")
            ' Status F ends the loop before any approval is tried.
            If New AC.Process().Get_ProcessStatus(p, bill) = "F" Then Exit For
            Dim task As String = OpenTask(p, bill)
            If task <> "" Then
                ' The open task's headship is looked up in the task list to pick its approver.
                Dim hs As String = New AC.Task().Get_TASK(p, bill).Tables(0).Select("TASK_ID = '" & task & "'")(0)("TASK_HEADSHIP").ToString()
                ' Params with the approver's id makes the approval, with result A, come from that
                ' user.
                Call New AC.Task().modify_CG_Status(Params(approvers(hs)), task, "A", "同意")
                Console.WriteLine("  " & approvers(hs) & " agrees to " & task)
            End If
        Next
        ' Lists the mails still at status N that the run has queued.
        Show("TWFE_MAIL_SENDLIST", New AC.Mail_Sendlist().Get_MAIL_SENDLIST(p, "N"), "MAIL_SL_FORM", "MAIL_SL_TO", "MAIL_SL_SUBJECT", "MAIL_SL_HTMLBODY")
        Console.WriteLine("process dowith: " & New AC.Process().Get_Dowith(p, pid))
    End Sub

    Sub JobA4(ByVal p() As String)
        MakeTemplate(p)
        Dim bill As String = MakeBill(p, 500)
        MakeFormProcess(p, bill)
        AC.Common.getFormTask(p)
        Dim t As New AC.Task()
        ' This overload returns the task id as a string, not the DataSet that OpenTask reads.
        Dim task As String = t.Get_Task_ID(p, bill)
        Console.WriteLine("first task of " & bill & ": " & task & ", status " & t.Get_FormIDTaskStatus(p, bill))
        Show("VWEF_TASK_PROCESS", New AC.VWEF_TASK_PROCESS().Get_TaskList(p, "", "N", bill, ""), "TASK_ID", "PROCESS_ID", "PROCESS_NAME", "TASK_HEADSHIP", "TASK_STATUS")
        Show("VWEF_TASK_INFO", New AC.VTaskInfo().Get_TaskDetail(p, task), "TASK_ID", "BILL_ID", "PROCESS_C_NAME", "TCONDITION_G_INDEX", "CONDITION_R_MAIL_AUDIT")
        Console.WriteLine("mail on task: " & New AC.VTaskInfo().Get_TaskIDTaskMail(p, task))
        ' Countersign (S) by wangwu's headship, and a circulated copy (C) to zhangsan.
        Dim other As New AC.OtherAction()
        ' S adds a countersign by headship ▓H1▓ and C adds a circulated copy to user ▓U0001▓; each
        ' call returns the new task's id.
        Dim sign As String = other.add_TaskList(p, task, "S", "", "▓H1▓")
        Dim copy As String = other.add_TaskList(p, task, "C", "▓U0001▓", "")
        Show("tasks after countersign " & sign & " and copy " & copy, t.Get_TASK(p, bill), "TASK_ID", "TASK_TYPE", "TASK_HEADSHIP", "TASK_USER", "TASK_STATUS")
        Console.WriteLine("bill current headship: " & New AC.TBILL().Get_TBILL(p, bill).Tables(0).Rows(0)("BILL_CURRENT_HEADSHIP").ToString())
        ' U0002 approves the first task, as JobA3 does for headship H2.
        t.modify_CG_Status(Params("U0002"), task, "A", "同意")
        ' The second status is looked up by the task's TASK_CONDTION_R_ID instead of by the task
        ' id.
        Console.WriteLine("after lisi agrees: " & t.Get_TaskIDTaskStatus(p, task) & "; status by result row: " & t.Get_TaskStatus(p, t.Get_TASK(p, bill).Tables(0).Select("TASK_ID = '" & task & "'")(0)("TASK_CONDTION_R_ID").ToString(), ""))
        Show("VWEF_TASK_USER", New AC.VWEF_TASK_USER().Get_TaskUser(p, task), "TASK_ID", "USER_NAME", "HEADSHIP_NAME")
        ' The copy task gets an image path and is then flagged 1 with its result texts.
        t.modify_TaskIamge(p, copy, "\TaskImage\copy.gif")
        t.modify_CG_Flag(p, copy, "1", "撤回", "传阅撤回")
        ' Read through Rows, so the bill's task rows show whatever their status.
        Show("tasks at the end", Rows(p, "TWFE_TASK", "TASK_FORM_ID", bill), "TASK_ID", "TASK_TYPE", "TASK_STATUS", "TASK_FLAG", "TASK_IMAGE", "TASK_RESULT")
    End Sub

    Sub JobA5(ByVal p() As String, ByVal args() As String)
        Dim u As New AC.User()
        Dim code As String = If(args.Length > 0, args(0), "zhangsan")
        ' With no password argument, it tries the known password and a wrong one; a second
        ' argument replaces both.
        For Each pwd As String In If(args.Length > 1, {args(1)}, {"123456", "654321"})
            Dim site As String = "", hs As String = ""
            Dim id As String = u.checkPWD_UserCode(p, code, pwd, site, hs)
            Console.WriteLine("login " & code & "/" & pwd & ": " & If(id = "", "refused", "user " & id & ", site " & site & ", system " & hs))
        Next
        ' The new user is built on the class's own empty structure, and its id comes from the row
        ' that Add returns.
        Dim ds As DataSet = u.GetStruct(p)
        AddRow(ds, "USER_CODE", "zhaoliu", "USER_NAME", "赵六", "USER_PWD", "abc123", "USER_SITE", "S0001", "USER_HS_SYSTEM", "HSS01", "USER_HEADSHIP", "H3", "USER_DEPARTMENT", "D01")
        Dim newId As String = u.Add(p, ds).Tables(0).Rows(0)("USER_ID").ToString()
        Console.WriteLine("added " & newId & "; password abc123 " & If(u.checkPWD(p, newId, "abc123"), "accepted", "refused"))
        ' ModifyPWD takes the old password and then the new one; the next line prints whether each
        ' is still accepted.
        u.ModifyPWD(p, newId, "abc123", "xyz789")
        Console.WriteLine("after change: abc123 " & If(u.checkPWD(p, newId, "abc123"), "accepted", "refused") & ", xyz789 " & If(u.checkPWD(p, newId, "xyz789"), "accepted", "refused"))
        Show("V_User_Info of D01", New AC.V_User_Info().Get_User(p, "D01", "", ""), "USER_ID", "USER_NAME", "DEPARTMENT_NAME", "ROLE_ID")
        Console.WriteLine("name of lisi@example.com: " & New AC.V_User_Info().getUserFEmail(p, "lisi@example.com"))
        Show("roles", New AC.Role().Get_ROLE(p), "ROLE_ID", "ROLE_NAME")
        Show("roles of U0002", New AC.RoleUser().GetRoleByUser(p, "U0002"), "ROLEU_ROLE")
        Show("users of R01", New AC.RoleUser().GetUserByRole(p, "R01"), "ROLEU_USER")
        Call New AC.RoleOBJ().Add_ROLE_OBJ(p, "R01", "S0001", "X2", "AUDIT_TYPE")
        Show("objects of R01", New AC.RoleOBJ().GetRoleOBJ(p, "R01"), "ROLEO_OBJECT", "ROLEO_OBJECT_CATALOG")
        ' Lists the audit types user U0001 may use after R01 has been given X2.
        Console.WriteLine("audit types zhangsan may use: " & New AC.VUSER_DATAOBJ().Get_UserProcessID(p, "U0001", "AUDIT_TYPE"))
        Show("headships under H1", New AC.THEADSHIP().Get_THEADSHIP(p, "H1"), "HEADSHIP_ID", "HEADSHIP_NAME")
        ' Prints the headship above H3 and the one above H2, each one step up the H3 -> H2 -> H1
        ' chain.
        Console.WriteLine("above H3: " & New AC.THEADSHIP().Get_UpHEADSHIP(p, "H3") & ", above H2: " & New AC.THEADSHIP().Get_UpHEADSHIP(p, "H2"))
        Console.WriteLine("users in H2: " & New AC.TUSER_HEADSHIP().Get_HEADSHIP_USER(p, "H2"))
        ' The argument is a bracketed list of quoted ids, not a single id.
        Show("VHEADSHIP_USER in (H1, H2)", New AC.VHEADSHIP_USER().Get_THEADSHIP_USER(p, "('H1','H2')"), "USER_ID", "USER_NAME", "HEADSHIP_NAME")
        Console.WriteLine("headships of U0002: " & New AC.VHAEDSHIP_USERNAME().Get_UserHeadShip(p, "U0002"))
        Show("departments", New AC.Department().Get_DEPARTMENT(p), "DEPARTMENT_ID", "DEPARTMENT_NAME")
        Show("projects", New AC.TPROJECT().Get_TTHEADSHIP(p), "PROJECT_ID", "PROJECT_NAME")
        Show("sites", New AC.TSite().Get_TSITE(p), "SITE_ID", "SITE_NAME")
        Show("VWFE_SITE", New AC.VSite().Get_VSITE(p), "SITE_ID", "SITE_NAME", "HSS_NAME")
        Show("systems of S0001", New AC.THS_SYSTEM().Get_THS_SYSTEM(p, "S0001"), "HSS_ID", "HSS_NAME")
        Show("audit types", New AC.TAUDIT_TYPE().Get_TAUDIT_TYPE(p), "AUDIT_TYPE_CODE", "AUDIT_TYPE_NAME")
    End Sub

    Sub Menu(ByVal p() As String)
        Dim app As New AC.AppBase()
        ' Top-level entries come from parent 0 with Y, and each entry's children come with M;
        ' which entries show depends on the user in p(1).
        For Each m As DataRow In app.GetSonPart(p, "0", "Y").Tables(0).Rows
            Console.WriteLine("  " & m("UI_SID").ToString() & " " & m("UI_DESCRIPTION").ToString())
            For Each s As DataRow In app.GetSonPart(p, m("UI_SID").ToString(), "M").Tables(0).Rows
                Console.WriteLine("    " & s("UI_SID").ToString() & " " & s("UI_DESCRIPTION").ToString())
            Next
        Next
    End Sub

    Sub JobA6(ByVal p() As String)
        ' Each user's menu and page right are read with Params for that user's id.
        For Each user As String In {"U0001", "U0002"}
            Console.WriteLine("menu of " & user & ":")
            Menu(Params(user))
            Console.WriteLine("  may open page 1.2: " & New AC.AppBase().PrivilegeByPage(Params(user), "1.2"))
        Next
        ' The privilege screen grants role R01 the page 1.2 (with its fields and lists) and takes
        ' page 1.1 from it.
        Dim ds As New DataSet()
        ' A TUI table that holds only the parent, page and row-state columns, which is all
        ' SetPrivilege is given.
        ds.Tables.Add("TUI")
        ds.Tables(0).Columns.Add("UI_MID") : ds.Tables(0).Columns.Add("UI_SID") : ds.Tables(0).Columns.Add("UI_ROW_STATE")
        ' Edit on 1.2 grants that page and Del on 1.1 takes it away, while 2 is passed as Hold.
        ds.Tables(0).Rows.Add("1", "1.2", CInt(AC.RowState.Edit))
        ds.Tables(0).Rows.Add("1", "1.1", CInt(AC.RowState.Del))
        ds.Tables(0).Rows.Add("0", "2", CInt(AC.RowState.Hold))
        Console.WriteLine("SetPrivilege(R01): " & New AC.Privilege().SetPrivilege(p, ds, "R01"))
        ' Reads R01's rights under 1 back to show what SetPrivilege wrote; the next line lists the
        ' TUI rows below page 1.2.
        Show("rights of R01 under 1", New AC.AppBase().GetPrivilegeByRole(p, "R01", "1"), "UI_MID", "UI_SID", "UI_TYPE", "UI_RIGHT")
        Show("TUI rows of 1.2", Rows(p, "TUI", "UI_MID", "1.2"), "UI_SID", "UI_TYPE", "UI_RIGHT")
        Console.WriteLine("menu of U0001 now:")
        Menu(p)
        Show("tree under 1 (all)", New AC.AppBase().GetPrivilegeTree(p, "1"), "UI_MID", "UI_SID", "UI_TYPE")
        Show("module 1 and everything below it", New AC.AppBase().GetAllSonPart(p, "1"), "UI_MID", "UI_SID", "UI_TYPE")
    End Sub

    Sub JobA7(ByVal p() As String)
        Dim send As New AC.Mail_Sendlist()
        ' Queues one mail at status N and one at F, and the waiting list read next takes both.
        send.Add_MAIL_SENDLIST(p, "workflow@example.com", "lisi@example.com;", "", "", "", "0", "N", "新审批任务 [TK-A7]", "0", "gb2312", "", "请审批", "", "", "", "")
        send.Add_MAIL_SENDLIST(p, "workflow@example.com", "wangwu@example.com;", "", "", "", "0", "F", "重发任务", "0", "gb2312", "", "请审批", "", "", "", "")
        Dim queued As DataSet = send.Get_MAIL_NoSENDLIST(p)
        Show("to send (N or F, sent fewer than 3 times)", queued, "MAIL_SL_ID", "MAIL_SL_TO", "MAIL_SL_STATUS", "MAIL_SL_SEND_COUNT", "MAIL_SL_SUBJECT")
        For Each r As DataRow In queued.Tables(0).Rows
            ' Each waiting mail is marked S with its send count raised by one, e.g. from 0 to 1.
            send.modify_MailStatus(p, r("MAIL_SL_ID").ToString(), CInt(r("MAIL_SL_SEND_COUNT")) + 1, "S")
        Next
        Show("sent", send.Get_MAIL_SENDLIST(p, "S"), "MAIL_SL_ID", "MAIL_SL_STATUS", "MAIL_SL_SEND_COUNT")
        Dim recv As New AC.MailReceiveLsit()
        recv.Add_MAIL_RESEIVE_LIST(p, "lisi@example.com", "李四", "workflow@example.com", "流程", "", "0", "N", "RE: 新审批任务 [TK-A7]", "同意", "", "", "gb2312", "")
        Show("received", recv.Get_MAIL_RESEIVE_LIST(p, "N"), "MAIL_RL_ID", "MAIL_RL_FROM", "MAIL_RL_SUBJECT", "MAIL_RL_TEXTBODY")
        ' The status argument is the bracketed list text ('S'), and the field list is a
        ' comma-separated string.
        Show("send list for the screen", AC.Common.getMailSendChsField(p, "('S')", "MAIL_SL_TO,MAIL_SL_SUBJECT"), "MAIL_SL_TO", "MAIL_SL_SUBJECT")
        Show("received list for the screen", AC.Common.getMailReceiveChsField(p, "N", "MAIL_RL_FROM,MAIL_RL_SUBJECT"), "MAIL_RL_FROM", "MAIL_RL_SUBJECT")
    End Sub

    Sub JobA8(ByVal p() As String)
        ' The default (none) prints when the config has no smtp.email entry.
        Console.WriteLine("jmailer.config smtp.email = " & AC.Config.Singleton.GetValue("smtp.email", "(none)"))
        Dim cfg As New AC.TConfig()
        ' The config row's id comes from the row Add_Config returns, and its value is changed to 5
        ' next.
        Dim id As String = cfg.Add_Config(p, "MAIL_RETRY", "3").Tables(0).Rows(0)("TWFE_CONFIG_ID").ToString()
        cfg.modify_Config(p, id, "5")
        Show("TWFE_CONFIG", cfg.Get_Config(p, ""), "TWFE_CONFIG_ID", "TWFE_CONFIG_NAME", "TWFE_CONFIG_VALUE")
        Dim kd As New AC.KeyData()
        Dim k As String = kd.AddKeyData(p, "借款金额", "LOAN_AMOUNT", "BILL", "", "", "", "", "", "", "N", "TBILL", "BILL_AMOUNT", "BILL_ID").Tables(0).Rows(0)("KEYDATA_ID").ToString()
        ' Keeps the same id and values but changes the last field from BILL_ID to BILL_NO.
        kd.modifyKeyData(p, k, "借款金额", "LOAN_AMOUNT", "BILL", "", "", "", "", "", "", "N", "TBILL", "BILL_AMOUNT", "BILL_NO")
        Show("key data of type BILL", kd.Get_KEYDATA(p, "", "BILL"), "KEYDATA_ID", "KEYDATA_NAME", "KEYDATA_VALUE", "KEYDATA_D_VALUE")
        Show("key data types", kd.Get_KEYDATA(p), "KEYDATA_TYPE")
        ' KD000002 is looked up as given; nothing in this job makes it.
        Console.WriteLine("id of 借款金额: " & kd.Get_KEYDATA_ID(p, "借款金额") & ", value of KD000002: " & kd.Get_KEYDATA_VALUE(p, "KD000002"))
        Dim fc As New AC.TFORM_CONFIG()
        fc.AddTFORM_CONFIG(p, "DEPT", "部门", "BASE", "", "TDEPARTMENT", "", "DEPARTMENT_ID,DEPARTMENT_NAME", "0,5", "DEPARTMENT_ID", "DEPARTMENT_NAME", "部门名称", "1", "", "", "", "", "", "", "", "", "1", "6", "True", "", "0", "1", "Y", "")
        Show("TFORM_CONFIG of DEPT", fc.Get_TFORM_CONFIG(p, "DEPT", "BASE"), "FC_ID", "FC_NAME", "FC_TABLE", "FC_FIELD_UI")
        ' Deletes the first DEPT row found for any type, so the count printed next drops by one.
        fc.del_TFORM_CONFIG(p, fc.Get_TFORM_CONFIG(p, "DEPT", "").Tables(0).Rows(0)("FC_ID").ToString())
        Console.WriteLine("TFORM_CONFIG of DEPT after delete: " & fc.Get_TFORM_CONFIG(p, "DEPT", "").Tables(0).Rows.Count & " rows")
        Show("voucher types", New AC.TSYS_DATA_DEFINITION().Get_SYS_DATA(p, "VOUCHER_TYPE"), "SDD_NAME", "SDD_VALUE")
        Show("node kinds", New AC.Pctype().Get_Pctype(p), "PCTYPE_CODE", "PCTYPE_NAME")
    End Sub

    Sub JobA9(ByVal p() As String)
        ' These are filled by get_BaseData and get_BaseDataNew through their arguments and printed
        ' after each call.
        Dim colSize As String = "", cols As Integer, rowsN As Integer, ctls As New DBCommon.ControlCollection(), filter As String = "", table As String = ""
        Dim cc As New DBCommon.ConditionCollection()
        Dim ds As DataSet = AC.Common.get_BaseData(p, AC.Common.DoType.Query, "1.1.1.1", Nothing, colSize, cols, rowsN, ctls, cc, False, filter, table)
        Console.WriteLine("get_BaseData 1.1.1.1 (sites): table " & table & ", column sizes " & colSize & ", " & cols & " x " & rowsN)
        ' No columns are named, so every column shows.
        Show("  rows", ds)
        For Each c As DBCommon.ControlConditionItem In ctls
            Console.WriteLine("  control " & c.CtlName & " '" & c.CtlLabel & "' at " & c.CtlRow.ToString() & "," & c.CtlCol.ToString())
        Next
        ' A fresh collection keeps the first call's controls out of the second call's list.
        ctls = New DBCommon.ControlCollection()
        ds = AC.Common.get_BaseDataNew(p, "BASE", AC.Common.DoType.Query, "SITE", Nothing, colSize, cols, rowsN, ctls, New DBCommon.ConditionCollection(), False, filter, "", table)
        ' filter comes back holding what is printed here as the key.
        Console.WriteLine("get_BaseDataNew SITE: table " & table & ", key " & filter & ", column sizes " & colSize & ", " & cols & " x " & rowsN)
        Show("  rows", ds)
        For Each c As DBCommon.ControlConditionItem In ctls
            Console.WriteLine("  control " & c.CtlName & " '" & c.CtlLabel & "' compare " & CType(c.CompareOp, DBCommon.CompareOp).ToString() & " required " & c.EmptyCheck.ToString())
        Next
        Show("Common.GetDataSet(TROLE, active)", AC.Common.GetDataSet(p, "", "TROLE", "ROLE_ACTIVE='Y'", "ROLE_ID", "ROLE_NAME"))
        Console.WriteLine("getFormContent(U0002 in VUSER): " & AC.Common.getFormContent(p, "U0002", "USER_ID", "USER_NAME,HEADSHIP_NAME", "VUSER"))
        Dim dc As New AC.DataCommon()
        Show("DataCommon.Get_DataStruct(TPROJECT)", dc.Get_DataStruct(p, "TPROJECT"))
        ' Prints what del_TableValue returns for PJ02, then the projects that remain.
        Console.WriteLine("DataCommon.del_TableValue(TPROJECT, PROJECT_ID, PJ02): " & dc.del_TableValue(p, "TPROJECT", "PROJECT_ID", "PJ02"))
        Show("TPROJECT now", AC.Common.GetDataSet(p, "", "TPROJECT"), "PROJECT_ID", "PROJECT_NAME")
    End Sub

    Sub JobA10(ByVal p() As String)
        ' Using disposes the form and its four controls when the job ends.
        Using form As New Form()
            Dim names As New ComboBox(), values As New ComboBox(), listN As New ListBox(), listV As New ListBox()
            form.Controls.AddRange(New Control() {names, values, listN, listV})
            form.Show()
            ' Fills names and values from the VOUCHER_TYPE rows of TSYS_DATA_DEFINITION, with
            ' SDD_NAME shown, SDD_VALUE as the value and V2 as the preset.
            Dim combo As New AC.GetCommonData() With {.mComName = names, .mComValue = values, .mStrTable = "TSYS_DATA_DEFINITION",
                .mStrQuery = "SDD_COL='VOUCHER_TYPE'", .mStrSql = "", .mStrNameField = "SDD_NAME", .mStrValueField = "SDD_VALUE", .mStrValue = "V2"}
            combo.Get_SYS_DATA(p)
            Console.WriteLine("combo names: " & String.Join(", ", names.Items.Cast(Of Object)()) & "; values: " & String.Join(", ", values.Items.Cast(Of Object)()))
            Console.WriteLine("selected: " & names.Text & " = " & values.Text)
            ' Picks the first name and prints what the value box then shows, to see whether it
            ' follows the name box.
            names.SelectedIndex = 0
            Console.WriteLine("user picks " & names.Text & ": value follows to " & values.Text)
            ' Selects by the value V2, with the value box passed first.
            combo.Set_SYS_DATA(values, names, "V2")
            Console.WriteLine("Set_SYS_DATA(V2): " & names.Text)
            ' The same pattern for list boxes: headships matching HEADSHIP_ACTIVE='Y', with H2
            ' preset.
            Dim list As New AC.GetListData() With {.mListName = listN, .mListValue = listV, .mStrTable = "THEADSHIP", .mStrQuery = "HEADSHIP_ACTIVE='Y'",
                .mStrSql = "", .mStrNameField = "HEADSHIP_NAME", .mStrValueField = "HEADSHIP_ID", .mStrValue = "H2"}
            list.Get_SYS_DATA(p)
            Console.WriteLine("list names: " & String.Join(", ", listN.Items.Cast(Of Object)()) & "; selected " & listN.Text & " = " & listV.Text)
        End Using
    End Sub

    Sub JobA11(ByVal args() As String)
        Dim file As String = If(args.Length > 0, args(0), IO.Path.Combine(IO.Path.GetTempPath(), "appclass-users.xml"))
        ' File.Delete raises no error when the file is absent, so each run starts from a new file.
        IO.File.Delete(file)
        Dim ok As Boolean
        ' ok is set by the constructor and printed next.
        Dim x As New AC.UserXml(file, AC.UserXml.emnXml.File, True, "User", ok)
        Console.WriteLine("created " & file & ": " & ok)
        x.xml_addNode(New AC.UserModel() With {.m_Type = "U0001", .m_Value = "zhangsan"})
        x.xml_addNode(New AC.UserModel() With {.m_Type = "U0002", .m_Value = "lisi"})
        ' xml_ModNode replaces U0002's node, while xml_ModSingleNode changes only U0001's Value.
        x.xml_ModNode(New AC.UserModel() With {.m_Type = "U0002", .m_Value = "lisi-2"}, "U0002")
        x.xml_ModSingleNode("Value", "zhangsan-2", "U0001")
        Console.WriteLine("U0002 present: " & x.xml_QueryNode("U0002") & ", U0009 present: " & x.xml_QueryNode("U0009"))
        Console.WriteLine("U0001's Value: " & x.xml_ShowSingleNode("U0001", "Value") & "; first Value: " & x.xml_getSingleValue("Value"))
        Console.WriteLine(x.xml_ShowNode("U0002"))
        x.Save("Window/Size", "Width", "800")
        ' Width was just saved; Height never is, so the third argument is the value to fall back
        ' to.
        Console.WriteLine("Window/Size/Width = " & x.Read("Window/Size", "Width") & ", Height = " & x.Read("Window/Size", "Height", "(default)"))
        x.xml_DelNode("U0001")
        Console.WriteLine("the file now:")
        Console.WriteLine(IO.File.ReadAllText(file))
    End Sub

    Sub JobA12(ByVal p() As String)
        MakeTemplate(p)
        Dim bill As String = MakeBill(p, 300)
        Dim pid As String = MakeFormProcess(p, bill)
        ' N2 is found by name in the bill's form process, not in the template.
        Dim n2 As String = New AC.Process_Content().Get_P_ContentID(p, "总经理审批", pid)
        ' Sets N2's fill to DodgerBlue in this process's SVG, for this bill.
        Call New AC.SVG().modifySvgAtt(p, pid, n2, "fill", "DodgerBlue", "", bill, "B", "D")
        Dim doc As New Xml.XmlDocument()
        doc.LoadXml(New AC.Process().Get_SvgContent(p, pid))
        For Each e As Xml.XmlElement In doc.DocumentElement.ChildNodes.OfType(Of Xml.XmlElement)()
            Console.WriteLine("  " & e.GetAttribute("id") & ": fill " & e.GetAttribute("fill") & ", label " & e.GetAttribute("labelText").Replace(vbCr, "").Replace(vbLf, " / "))
        Next
        Dim image As String = New AC.TBILL().Get_TBILL(p, bill).Tables(0).Rows(0)("BILL_IMAGE").ToString()
        ' p(3) prefixes the image path with backslashes turned into slashes, e.g. \TaskImage\a.gif
        ' becomes p(3) & /TaskImage/a.gif.
        Dim path As String = p(3) & image.Replace("\", "/")
        Console.WriteLine("bill image " & image & ": " & If(IO.File.Exists(path), New IO.FileInfo(path).Length & " bytes", "missing"))
        ' Stores the bill's image on the form process, which the last listing shows.
        Call New AC.Process().modify_SvgImage(p, pid, bill, image)
        Show("TWFE_PROCESS image", New AC.Process().Get_PROCESS_Content(p, pid), "PROCESS_ID", "PROCESS_IMAGE")
    End Sub

End Module
