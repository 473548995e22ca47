' AppEngine's jobs E1-E5. E1-E3: the host loop that keeps calling the engine
' (Engine.getFormTask, getTaskImage, getTaskList), over template processes and bills this module
' puts in, the handlers acting between the cycles as a front end would (WFEApi's TaskModStatus).
' E4 and E5 run makeFreeTask and getMemberUserMail on their own input. Users and headships are
' db/10_appclass.sql's: zhangsan (U0001, H3) fills in the bills; lisi (U0002, H2) and wangwu
' (U0003, H1) stand above him.
Imports System.Data.SqlClient
Imports AC = AppClass
Imports EN = AppEngine
Imports WF = WFEApi

Module EngineJobs

    Function Run(ByVal job As String, ByVal args() As String) As Boolean
        Dim p() As String = Program.SysParams()
        Select Case job
            Case "E1", "E2", "E3" : Cycles(p, If(args.Length > 0, CInt(args(0)), 7))
            Case "E4" : FreeFlow(p, args)
            Case "E5" : Recipients(p, args)
            Case Else : Return False
        End Select
        Return True
    End Function

    ' ---- rows ----

    ''' <summary>The rows of a query whose values come as parameters @p0, @p1, ...</summary>
    Function Query(ByVal p() As String, ByVal sql As String, ByVal ParamArray values() As Object) As DataTable
        Using c As New SqlConnection(p(2)), cmd As New SqlCommand(sql, c)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Dim t As New DataTable()
            Call New SqlDataAdapter(cmd).Fill(t)
            Return t
        End Using
    End Function

    ''' <summary>A template process for bills of audit type kind: begin, the steps in order, end, each
    ''' edge a row of its own, the chart an SVG with an element per step. A step is {code, name, kind,
    ''' headship of the node, image flag, task mode, mail}; its code is prefixed with kind.</summary>
    Function Template(ByVal p() As String, ByVal kind As String, ByVal ParamArray steps()() As String) As String
        Dim svg As New Text.StringBuilder("<svg xmlns=""http://www.w3.org/2000/svg"" width=""" & (steps.Length * 120 + 120) & """ height=""60"">")
        For i As Integer = 0 To steps.Length - 1
            svg.AppendFormat("<rect id=""{0}{1}"" x=""{2}"" y=""10"" width=""100"" height=""40"" fill=""white"" stroke=""black"" labelText=""{3}""/>", kind, steps(i)(0), 10 + i * 120, steps(i)(1))
        Next
        svg.AppendFormat("<ellipse id=""{0}end"" cx=""{1}"" cy=""30"" rx=""40"" ry=""20"" fill=""white"" stroke=""black"" labelText=""结束""/></svg>", kind, steps.Length * 120 + 60)
        Dim id As String = New AC.BProcess().Add_PROCESS(p, "引擎流程" & kind, "B", "0", "", "", "▓" & kind & "▓", "", "S0001", "HSS01", svg.ToString(), "").Tables(0).Rows(0)("BPROCESS_ID").ToString()
        Dim pc As New AC.BProcess_Content()
        pc.Add_PROCESS_CONTENT(p, id, "begin", "开始", "", "", "", "node", "", "", "")
        Dim up As String = "begin"
        For Each s() As String In steps
            pc.Add_PROCESS_CONTENT(p, id, kind & "L" & s(0), "", "", "", "", "line", up, kind & s(0), "")
            Dim node As String = pc.Add_PROCESS_CONTENT(p, id, kind & s(0), s(1), "", s(2), "", "node", "", "", "")
            DBBase.AppDB.UpdateData(p, "TWBS_PROCESS_CONTENT", "BPRECESS_C_ID", node, False, {"BPROCESS_C_FLAG〓" & s(4), "BPROCESS_C_TASK〓" & s(5), "BPROCESS_C_MAIL〓" & s(6)})
            If s(3) <> "" Then Call New AC.BPC_HEADSHIP().Add_PC_HEADSHIP(p, node, s(3))
            Call New AC.BConditionResult().Add_CONDITION_RESULT(p, node, "同意", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            up = kind & s(0)
        Next
        pc.Add_PROCESS_CONTENT(p, id, kind & "Lend", "", "", "", "", "line", up, kind & "end", "")
        pc.Add_PROCESS_CONTENT(p, id, kind & "end", "结束", "", "", "", "end", "", "", "")
        Return id
    End Function

    ''' <summary>A bill of audit type kind that zhangsan (H3) filled in and submitted, with its barcode.</summary>
    Sub AddBill(ByVal p() As String, ByVal id As String, ByVal kind As String, ByVal flag As String, Optional ByVal apply As String = "")
        DBBase.AppDB.AddNew(p, "TBILL", "", {"BILL_ID〓" & id, "BILL_NO〓NO-" & id, "BILL_AUDIT_TYPE〓" & kind, "BILL_SITE〓S0001", "BILL_HS_SYSTEM〓HSS01",
            "BILL_USER〓U0001", "BILL_AMOUNT〓800", "BILL_HEADSHIP〓H3", "BILL_FLAG〓" & flag, "BILL_BARCODE〓BC-" & id, "BILL_SUBMIT_USER〓U0001",
            "BILL_TEMPLATE_TYPE〓T-C", "BILL_APPLY〓" & apply})
    End Sub

    ''' <summary>The bill's form XML, as the form saves it.</summary>
    Sub BillData(ByVal p() As String, ByVal bill As String, ByVal xml As String, ByVal formV As String)
        DBBase.AppDB.AddNew(p, "TBILL_DATA", "BILLD_ID", {"BILLD_BILL_ID〓" & bill, "BILLD_XML〓" & xml, "BILLD_FORMV_ID〓" & formV, "BILLD_ORDER〓1", "BILLDL_LAST_DATETIME〓" & Now.ToString()})
    End Sub

    Function Data(ByVal name As String) As String
        Return IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", name))
    End Function

    ''' <summary>The first user of a headship given as ▓id▓.</summary>
    Function UserOf(ByVal p() As String, ByVal headship As String) As DataRow
        Return Query(p, "SELECT USER_ID, USER_NAME FROM VHEADSHIP_USERNAME WHERE HEADSHIP_ID = @p0 ORDER BY USER_ID", headship.Replace("▓", "")).Rows(0)
    End Function

    Sub Show(ByVal title As String, ByVal t As DataTable)
        Console.WriteLine(title & " (" & t.Rows.Count & ")")
        For Each r As DataRow In t.Rows
            Console.WriteLine("  " & String.Join(" | ", t.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName & "=" & r(c).ToString().Replace(vbCr, "").Replace(vbLf, "\n"))))
        Next
    End Sub

    Sub ShowBills(ByVal p() As String, ByVal bills() As String)
        Dim list As String = String.Join(",", bills.Select(Function(b, i) "@p" & i))
        Show("tasks", Query(p, "SELECT T.TASK_ID, T.TASK_FORM_ID, C.BPROCESS_C_NAME AS STEP, T.TASK_KIND, T.TASK_HEADSHIP, T.TASK_STATUS, T.TASK_FLAG, T.TASK_IMAGE_FLAG, T.TASK_LAST_USER " &
            "FROM TWFE_TASK T LEFT JOIN TWBS_PROCESS_CONTENT C ON C.BPRECESS_C_ID = T.TASK_CONDTION_G_ID WHERE T.TASK_FORM_ID IN (" & list & ") ORDER BY T.TASK_FORM_ID, T.TASK_ID", bills))
        Show("bills", Query(p, "SELECT BILL_ID, BILL_FLAG, BILL_CURRENT_HEADSHIP, BILL_OK, BILL_BUDGET_POINT FROM TBILL WHERE BILL_ID IN (" & list & ") ORDER BY BILL_ID", bills))
    End Sub

    ' ---- the jobs ----

    ''' <summary>E1-E3: bills A (two steps: lisi, then wangwu; both agree), B (the same process;
    ''' lisi refuses), C (waits for its image at lisi's step, then a BUDGET step the engine does
    ''' itself) and D (an AutoBill step), through the given number of engine cycles.</summary>
    Sub Cycles(ByVal p() As String, ByVal cycles As Integer)
        Dim run As String = "E" & Now.ToString("HHmmss")
        Template(p, run & "A", {"S1", "部门审批", "APP", "H2", "0", "0", "|1|1|0|0|0"}, {"S2", "总经理审批", "ADT", "H1", "0", "0", ""})
        Template(p, run & "C", {"S1", "部门审批", "APP", "H2", "1", "0", ""}, {"S2", "预算执行", "BUDGET", "H1", "0", "0", ""})
        Template(p, run & "D", {"S1", "自动分单", "AutoBill", "H2", "0", "0", ""})
        Dim a As String = run & "A1", b As String = run & "A2", c As String = run & "C1", d As String = run & "D1"
        ' A is tied once to an earlier apply bill (closed, of no audit type): closing A uses it up.
        DBBase.AppDB.AddNew(p, "TFORM_UNION", "", {"FORMU_AUDIT_TYPE〓" & run & "A", "FORM_UNION_TYPE〓一次关联"})
        AddBill(p, run & "AP", "0000", "CLOSE")
        AddBill(p, a, run & "A", "NEW", "NO-" & run & "AP")
        AddBill(p, b, run & "A", "NEW")
        AddBill(p, c, run & "C", "NEW")
        AddBill(p, d, run & "D", "NEW")
        BillData(p, c, Data("budget.xml"), "FV01")
        BillData(p, d, Data("autobill.xml").Replace("<BILLC_ID>C", "<BILLC_ID>" & d & "-"), "FV02")
        Dim bills() As String = {run & "AP", a, b, c, d}
        Dim engine As New EN.Engine()
        For cycle As Integer = 1 To cycles
            engine.getFormTask(p)
            engine.getTaskImage(p)
            engine.getTaskList(p, Nothing)
            Console.WriteLine("== cycle " & cycle)
            ShowBills(p, bills)
            ' The handlers act on their open tasks; the engine does the BUDGET and AutoBill ones.
            For Each t As DataRow In Query(p, "SELECT TASK_ID, TASK_FORM_ID, TASK_HEADSHIP FROM TWFE_TASK WHERE TASK_FORM_ID IN (@p0, @p1, @p2) AND TASK_STATUS = 'N' AND TASK_FLAG = 0 AND TASK_KIND NOT IN ('BUDGET', 'AutoBill') ORDER BY TASK_ID", a, b, c).Rows
                Dim user As DataRow = UserOf(p, t("TASK_HEADSHIP").ToString())
                Dim sp() As String = Program.SysParams()
                sp(1) = user("USER_ID").ToString()
                Dim refuse As Boolean = t("TASK_FORM_ID").ToString() = b
                Call New WF.Application().TaskModStatus(sp, If(refuse, WF.Application.EnumTaskStatus.NotAgree, WF.Application.EnumTaskStatus.Agree), t("TASK_ID").ToString(), If(refuse, "不同意", "同意"))
                Console.WriteLine("  " & user("USER_NAME").ToString() & If(refuse, " refuses ", " agrees to ") & t("TASK_ID").ToString() & " of " & t("TASK_FORM_ID").ToString())
            Next
            If cycle = 2 Then
                DBBase.AppDB.AddNew(p, "TBILL_IMAGE", "", {"BI_ID〓I" & c, "BI_BILL_BARCODE〓BC-" & c})
                Console.WriteLine("  the image of " & c & " arrives")
            End If
        Next
        Dim chart As New Xml.XmlDocument()
        chart.LoadXml(Query(p, "SELECT TASK_SVG FROM TWFE_TASK WHERE TASK_FORM_ID = @p0 AND TASK_SVG IS NOT NULL ORDER BY TASK_UPDATE DESC, TASK_ID DESC", a).Rows(0)(0).ToString())
        Console.WriteLine("chart of " & a & ":")
        For Each el As Xml.XmlElement In chart.DocumentElement.ChildNodes.OfType(Of Xml.XmlElement)()
            Console.WriteLine("  " & el.GetAttribute("id") & " fill=" & el.GetAttribute("fill") & " stroke=" & el.GetAttribute("stroke") & " label=" & el.GetAttribute("labelText").Replace(vbCr, "").Replace(vbLf, "\n"))
        Next
        Show("mail queue", Query(p, "SELECT MS_ID, MS_TO_EMAIL, MS_TYPE, MS_FORM_ID, MS_TASK_ID, MS_FLAG FROM TWFE_MAIL_SEND WHERE MS_FORM_ID IN (@p0, @p1, @p2, @p3) ORDER BY MS_ID", a, b, c, d))
        Show("budget of " & c, Query(p, "SELECT BUDGETD_ID, BUDGETD_SUBJECT_BUDGET, BUDGETD_YEAR, BUDGETD_MONTH, BUDGETD_AMOUNT FROM TBUDGET_DATA WHERE BUDGETD_BILL_ID = @p0 ORDER BY BUDGETD_ID", c))
        Show("bills AutoBill made", Query(p, "SELECT B.BILL_ID, B.BILL_USER, B.BILL_AMOUNT, B.BILL_FLAG FROM TBILL B WHERE B.BILL_SIGN_TYPE = 'AUTO' AND B.BILL_ID IN (SELECT BILLC_BILL_ID FROM TBILL_CONTENT WHERE BILLC_ID LIKE @p0) ORDER BY B.BILL_ID", d & "-%"))
    End Sub

    ''' <summary>E4: a free-flow bill (data/freeflow.xml or the file given) at lisi's step: lisi's
    ''' answer (1 agree, the default; 0 refuse) moves it on through makeFreeTask; wangwu's cashier
    ''' task that follows is agreed and the engine's cycle finishes the bill.</summary>
    Sub FreeFlow(ByVal p() As String, ByVal args() As String)
        Dim answer As Integer = If(args.Contains("0"), 0, 1)
        Dim file As String = args.FirstOrDefault(Function(x) x <> "0" AndAlso x <> "1")
        Dim xml As String = If(file Is Nothing, Data("freeflow.xml"), IO.File.ReadAllText(file))
        Dim bill As String = "EF" & Now.ToString("HHmmss")
        AddBill(p, bill, "0000", "APP")
        BillData(p, bill, xml, "FV01")
        Dim first As String = New EN.TWFE_TASK().Add_TASK(p, "0000", "B", "", "", bill, "", "APP", "N", "0", "", "", "", "▓H2▓", "", Now.ToString(), "0", "▓A▓▓NA▓", "", "S0001", "HSS01", "部门经理审批", "0")
        Dim engine As New EN.Engine()
        Console.WriteLine("makeFreeTask(" & bill & ", " & first & ", " & answer & ") = '" & engine.makeFreeTask(p, xml, bill, first, answer, If(answer = 1, "完成", "驳回"), "李四") & "'")
        ShowFree(p, bill)
        Dim cash As DataRow = Query(p, "SELECT TASK_ID FROM TWFE_TASK WHERE TASK_FORM_ID = @p0 AND TASK_KIND = 'CASH'", bill).Rows.Cast(Of DataRow)().FirstOrDefault()
        If cash Is Nothing Then Return
        Dim sp() As String = Program.SysParams()
        sp(1) = "U0003"
        Call New WF.Application().TaskModStatus(sp, WF.Application.EnumTaskStatus.Agree, cash("TASK_ID").ToString(), "已付款")
        Console.WriteLine("wangwu agrees to " & cash("TASK_ID").ToString() & "; the engine's cycle:")
        engine.getTaskList(p, Nothing)
        ShowFree(p, bill)
    End Sub

    Sub ShowFree(ByVal p() As String, ByVal bill As String)
        ShowBills(p, {bill})
        Dim doc As New Xml.XmlDocument()
        doc.LoadXml(Query(p, "SELECT BILLD_XML FROM TBILL_DATA WHERE BILLD_BILL_ID = @p0", bill).Rows(0)(0).ToString())
        For Each s As Xml.XmlNode In doc.SelectNodes("//XmlData/SaveTable/TFREE_TASK")
            Console.WriteLine("  step " & s("FREET_TYPE").InnerText & " " & s("FREET_HEADSHIP").InnerText & ": " & s("FREET_STATUS").InnerText & " " & s("FREET_COMMENTS").InnerText & " " & s("FREET_AUDIT_USER").InnerText)
        Next
    End Sub

    ''' <summary>E5: the mail recipients of headships and users (default ▓H2▓ and ▓U0001▓), with H2
    ''' handed over to wangwu from yesterday to tomorrow.</summary>
    Sub Recipients(ByVal p() As String, ByVal args() As String)
        Dim headships As String = If(args.Length > 0, args(0), "▓H2▓")
        Dim users As String = If(args.Length > 1, args(1), "▓U0001▓")
        Query(p, "DELETE FROM TUSER_AUTH WHERE USERA_ID = @p0 AND USERA_AUTH_HEADSHIP = @p1", "U0003", "H2")
        DBBase.AppDB.AddNew(p, "TUSER_AUTH", "", {"USERA_ID〓U0003", "USERA_AUTH_HEADSHIP〓H2", "USERA_AUTH_TIME〓" & Today.AddDays(-1).ToString("yyyy-MM-dd"), "USERA_UNAUTH_TIME〓" & Today.AddDays(1).ToString("yyyy-MM-dd")})
        Dim who As String = ""
        Dim mails As String = New EN.Engine().getMemberUserMail(p, headships, "S0001", users, who)
        Console.WriteLine("getMemberUserMail(" & headships & ", S0001, " & users & ") = '" & mails & "', users '" & who & "'")
    End Sub

End Module
