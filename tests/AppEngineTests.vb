Imports System.Data.SqlClient
Imports Xunit
Imports AC = AppClass
Imports EN = AppEngine
Imports WF = WFEApi

' E1-E5: AppEngine's Engine, run as the host runs it, on template processes and bills each test
' makes (an audit type of its own): zhangsan (U0001, H3) fills in the bills, lisi (U0002, H2) and
' wangwu (U0003, H1) stand above him. The engine works on every bill and task it finds, so each test
' removes, when it ends, its own rows and every task made while it ran.
Public Class AppEngineTests
    Implements IDisposable

    ''' <summary>
    ''' Parameter array passed to every engine and class-library call. Answer fetches its own array
    ''' from Sys.Params and edits that one instead.
    ''' </summary>
    Private ReadOnly p() As String = Sys.Params()
    ''' <summary>
    ''' xUnit builds a new instance of the class for each Fact, so every test gets a fresh engine, a
    ''' fresh m_before snapshot and an empty m_kinds list.
    ''' </summary>
    Private ReadOnly engine As New EN.Engine()
    ''' <summary>
    ''' Task ids that existed when the test began. Dispose deletes every task outside this set,
    ''' including tasks the engine made for other bills during the test.
    ''' </summary>
    Private ReadOnly m_before As HashSet(Of String)
    ''' <summary>
    ''' Audit types made during this test by Template or by E4. Dispose removes the bill EB + kind
    ''' and the template rows of each one.
    ''' </summary>
    Private ReadOnly m_kinds As New List(Of String)
    ''' <summary>
    ''' Shared, so it keeps counting across all tests in the run. Appended to the HHmmss stamp, it
    ''' keeps two kinds made in the same second apart, e.g. EN1432051 and EN1432052.
    ''' </summary>
    Private Shared m_count As Integer

    Public Sub New()
        ' The snapshot is taken in the constructor, before any step of the test runs.
        m_before = New HashSet(Of String)(Query("SELECT TASK_ID FROM TWFE_TASK").Rows.Cast(Of DataRow)().Select(Function(r) r(0).ToString()))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Query returns a filled DataTable held in memory, so the deletes inside the loop do not
        ' disturb the enumeration of the ids.
        For Each id As String In Query("SELECT TASK_ID FROM TWFE_TASK").Rows.Cast(Of DataRow)().Select(Function(r) r(0).ToString()).Where(Function(t) Not m_before.Contains(t))
            Query("DELETE FROM TWFE_TASK WHERE TASK_ID = @p0", id)
        Next
        For Each kind As String In m_kinds
            Dim bill As String = "EB" & kind
            ' Child rows go before TBILL itself: mail, bill data, budget rows, and images matched
            ' by the barcode 'BC-' + id that NewBill gave the bill.
            For Each sql As String In {"DELETE FROM TWFE_MAIL_SEND WHERE MS_FORM_ID = @p0", "DELETE FROM TBILL_DATA WHERE BILLD_BILL_ID = @p0",
                                       "DELETE FROM TBUDGET_DATA WHERE BUDGETD_BILL_ID = @p0", "DELETE FROM TBILL_IMAGE WHERE BI_BILL_BARCODE = 'BC-' + @p0", "DELETE FROM TBILL WHERE BILL_ID = @p0"}
                Query(sql, bill)
            Next
            ' The headship, condition-list and condition-result rows are found through content
            ' rows whose code starts with kind, so they must be deleted before those content rows.
            ' Otherwise the subqueries find nothing and the child rows stay. The begin node lacks
            ' the prefix, but the process-id delete still removes it.
            For Each sql As String In {"DELETE FROM TWBS_PC_HEADSHIP WHERE BPC_HEADSHIP_PC_ID IN (SELECT BPRECESS_C_ID FROM TWBS_PROCESS_CONTENT WHERE BPRECESS_C_CODE LIKE @p0 + '%')",
                                       "DELETE FROM TWBS_CONDITION_LIST WHERE BCONDITION_L_CG_ID IN (SELECT BPRECESS_C_ID FROM TWBS_PROCESS_CONTENT WHERE BPRECESS_C_CODE LIKE @p0 + '%')",
                                       "DELETE FROM TWBS_CONDITION_RESULT WHERE BCONDITION_R_CG_ID IN (SELECT BPRECESS_C_ID FROM TWBS_PROCESS_CONTENT WHERE BPRECESS_C_CODE LIKE @p0 + '%')",
                                       "DELETE FROM TWBS_PROCESS_CONTENT WHERE BPRECESS_C_PRECESS_ID IN (SELECT BPROCESS_ID FROM TWBS_PROCESS WHERE BPROCESS_FORM_TYPE = '▓' + @p0 + '▓')",
                                       "DELETE FROM TWBS_PROCESS WHERE BPROCESS_FORM_TYPE = '▓' + @p0 + '▓'"}
                Query(sql, kind)
            Next
        Next
        ' Removes every H2 authorisation after every test, whether or not that test added one.
        Query("DELETE FROM TUSER_AUTH WHERE USERA_AUTH_HEADSHIP = 'H2'")
    End Sub

    ''' <summary>The rows of a query whose values come as parameters @p0, @p1, ...</summary>
    Private Function Query(ByVal sql As String, ByVal ParamArray values() As Object) As DataTable
        ' Each call uses its own connection, which SqlDataAdapter.Fill opens and closes. Values
        ' bind by position: values(0) becomes @p0, values(1) becomes @p1.
        Using c As New SqlConnection(Sys.Db), cmd As New SqlCommand(sql, c)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Dim t As New DataTable()
            ' Fill also runs DELETE statements and returns an empty table for them, so Query
            ' serves both reads and writes.
            Call New SqlDataAdapter(cmd).Fill(t)
            Return t
        End Using
    End Function

    ''' <summary>A template process for a new audit type, begin -> the steps -> end; a step is {code,
    ''' kind, headship of the node, task mode, image flag, the result's handlers}, all but the first
    ''' two optional. Returns the audit type; a step's node has the code audit type + code.</summary>
    Private Function Template(ByVal ParamArray steps()() As String) As String
        m_count += 1
        ' Gives a kind such as EN1432053. Bill ids, node codes and Dispose all derive from it.
        Dim kind As String = "EN" & DateTime.Now.ToString("HHmmss") & m_count
        m_kinds.Add(kind)
        ' One rect per step, with id kind + code and x = 10 + 120·i (10, then 130, ...). labelText
        ' starts as the step's kind. E3 later reads these elements back by id from a task's SVG.
        Dim svg As String = "<svg xmlns=""http://www.w3.org/2000/svg"" width=""400"" height=""60"">" &
            String.Concat(steps.Select(Function(s, i) "<rect id=""" & kind & s(0) & """ x=""" & (10 + 120 * i) & """ y=""10"" width=""100"" height=""40"" fill=""white"" labelText=""" & s(1) & """/>")) & "</svg>"
        ' The form type stored is the kind wrapped in ▓. E1 and Dispose look the process up by the
        ' same wrapped value. The process id is taken from the first row of the returned set.
        Dim id As String = New AC.BProcess().Add_PROCESS(p, "引擎" & kind, "B", "0", "", "", "▓" & kind & "▓", "", "S0001", "HSS01", svg, "").Tables(0).Rows(0)("BPROCESS_ID").ToString()
        Dim pc As New AC.BProcess_Content()
        ' The begin node's code is plain "begin", without the kind prefix.
        pc.Add_PROCESS_CONTENT(p, id, "begin", "开始", "", "", "", "node", "", "", "")
        Dim up As String = "begin"
        For Each s() As String In steps
            ' at(i, d) gives s(i) when the step has that element, else d. For {"S1","APP","H2"},
            ' at(3,"0") = "0" and at(5,"") = "".
            Dim at = Function(i As Integer, d As String) If(s.Length > i, s(i), d)
            ' A line from the previous node (begin for the first step) to this node, with code
            ' kind + "L" + code.
            pc.Add_PROCESS_CONTENT(p, id, kind & "L" & s(0), "", "", "", "", "line", up, kind & s(0), "")
            ' The returned value is the node's content id, used below for the update, the headship
            ' and the result.
            Dim node As String = pc.Add_PROCESS_CONTENT(p, id, kind & s(0), s(0), "", s(1), "", "node", "", "", "")
            ' Sets task mode (default 0), image flag (default 0) and mail settings. The tests use
            ' mode 1 or 2 with handlers on the result, and image flag 1 in E2.
            DBBase.AppDB.UpdateData(p, "TWBS_PROCESS_CONTENT", "BPRECESS_C_ID", node, False, {"BPROCESS_C_TASK〓" & at(3, "0"), "BPROCESS_C_FLAG〓" & at(4, "0"), "BPROCESS_C_MAIL〓|1|0|0|0|0"})
            ' A headship is added only when the third element is non-empty. The refusal and
            ' take-back tests pass "" so that handlers come from the result instead.
            If at(2, "") <> "" Then Call New AC.BPC_HEADSHIP().Add_PC_HEADSHIP(p, node, s(2))
            ' Each node gets one result, with the step's handlers (element 5, default "") as its
            ' fifth argument.
            Call New AC.BConditionResult().Add_CONDITION_RESULT(p, node, "同意", "", at(5, ""), "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            ' Moving up forward chains the steps in the order given.
            up = kind & s(0)
        Next
        ' The last step (or begin, if there are no steps) links to the end node.
        pc.Add_PROCESS_CONTENT(p, id, kind & "Lend", "", "", "", "", "line", up, kind & "end", "")
        pc.Add_PROCESS_CONTENT(p, id, kind & "end", "结束", "", "", "", "end", "", "", "")
        Return kind
    End Function

    Private Function Node(ByVal kind As String, ByVal code As String) As String
        ' Rows(0) throws when no node has that code, e.g. "S3" in a two-step template.
        Return Query("SELECT BPRECESS_C_ID FROM TWBS_PROCESS_CONTENT WHERE BPRECESS_C_CODE = @p0", kind & code).Rows(0)(0).ToString()
    End Function

    ''' <summary>zhangsan's new bill (500) of the audit type, id EB + type, barcode BC- + id.</summary>
    Private Function NewBill(ByVal kind As String) As String
        ' The EB + kind id is what ties the bill to Dispose's cleanup.
        Dim id As String = "EB" & kind
        ' Amount 500 sits under the 1000 threshold used in the conditions test. The headship H3 is
        ' what the handler walk starts above.
        DBBase.AppDB.AddNew(p, "TBILL", "", {"BILL_ID〓" & id, "BILL_NO〓NO-" & id, "BILL_AUDIT_TYPE〓" & kind, "BILL_SITE〓S0001", "BILL_HS_SYSTEM〓HSS01", "BILL_USER〓U0001",
            "BILL_AMOUNT〓500", "BILL_HEADSHIP〓H3", "BILL_FLAG〓NEW", "BILL_BARCODE〓BC-" & id, "BILL_SUBMIT_USER〓U0001"})
        Return id
    End Function

    Private Sub BillData(ByVal bill As String, ByVal xml As String)
        ' The XML stored here is what the budget step and makeFreeTask read, and what E4 reads
        ' back after the call.
        DBBase.AppDB.AddNew(p, "TBILL_DATA", "BILLD_ID", {"BILLD_BILL_ID〓" & bill, "BILLD_XML〓" & xml, "BILLD_FORMV_ID〓FV01", "BILLD_ORDER〓1", "BILLDL_LAST_DATETIME〓" & Now.ToString()})
    End Sub

    ''' <summary>One turn of the host loop.</summary>
    Private Sub Cycle()
        ' The order is that of the host loop: start processes for new bills, check images, then
        ' advance tasks. E2 shows a cycle can end with a task still waiting. Each call must return
        ' True.
        Assert.True(engine.getFormTask(p))
        Assert.True(engine.getTaskImage(p))
        Assert.True(engine.getTaskList(p, Nothing))
    End Sub

    Private Function Tasks(ByVal bill As String) As DataRow()
        ' ORDER BY TASK_ID gives a stable order. The conditions test takes First() as the start
        ' task, and the refusal test compares handler headships in this order.
        Return Query("SELECT * FROM TWFE_TASK WHERE TASK_FORM_ID = @p0 ORDER BY TASK_ID", bill).Rows.Cast(Of DataRow)().ToArray()
    End Function

    ''' <summary>The bill's tasks still open (status N, flag 0).</summary>
    Private Function Open(ByVal bill As String) As DataRow()
        ' Open tasks are status N with flag 0. Flag 1 marks a finished task, and the refusal test
        ' shows flag 2 on a closed sibling.
        Return Tasks(bill).Where(Function(r) r("TASK_STATUS").ToString() = "N" AndAlso r("TASK_FLAG").ToString() = "0").ToArray()
    End Function

    Private Function BillRow(ByVal bill As String) As DataRow
        ' Rows(0) throws if the bill is missing.
        Return Query("SELECT * FROM TBILL WHERE BILL_ID = @p0", bill).Rows(0)
    End Function

    Private Shared Function Cols(ByVal r As DataRow, ByVal ParamArray names() As String) As String()
        ' Null columns come back as "" because DBNull.ToString gives "", which is why E1 can
        ' expect TASK_STATUS "".
        Return names.Select(Function(n) r(n).ToString()).ToArray()
    End Function

    ''' <summary>The handler (user) answers the task, as a front end does.</summary>
    Private Sub Answer(ByVal user As String, ByVal task As DataRow, ByVal agree As Boolean)
        ' The answering user's id goes at index 1 of a newly fetched parameter array.
        Dim sp() As String = Sys.Params()
        sp(1) = user
        ' agree picks both the status and the comment text, and TaskModStatus must return True.
        Assert.True(New WF.Application().TaskModStatus(sp, If(agree, WF.Application.EnumTaskStatus.Agree, WF.Application.EnumTaskStatus.NotAgree), task("TASK_ID").ToString(), If(agree, "同意", "不同意")))
    End Sub

    <Fact>
    Public Sub E1_GetFormTaskStartsTheTemplateProcessOfANewBillOnce()
        Dim kind As String = Template({"S1", "APP", "H2"}, {"S2", "ADT", "H1"})
        Dim bill As String = NewBill(kind)
        Assert.True(engine.getFormTask(p))
        ' The second call must not start the process again, so Single below also checks that the
        ' start happens only once.
        Assert.True(engine.getFormTask(p))
        Dim start As DataRow = Tasks(bill).Single()
        Dim pid As String = Query("SELECT BPROCESS_ID FROM TWBS_PROCESS WHERE BPROCESS_FORM_TYPE = @p0", "▓" & kind & "▓").Rows(0)(0).ToString()
        ' The start task has status "" and flag 0, so Open, which looks for status N, never lists
        ' it.
        Assert.Equal({pid, "B", "", "0", "S0001", "HSS01"}, Cols(start, "TASK_PROCESS_ID", "TASK_PROCESS_TYPE", "TASK_STATUS", "TASK_FLAG", "TASK_SITE", "TASK_HSS"))
        Assert.StartsWith("<svg", start("TASK_SVG").ToString())
    End Sub

    <Fact>
    Public Sub E2_GetTaskImageNotesTheImageTheFirstStepWaitsFor()
        ' One step with mode 0 and image flag 1, so the first step waits for an image.
        Dim kind As String = Template({"S1", "APP", "H2", "0", "1"})
        Dim bill As String = NewBill(kind)
        Cycle()
        Dim start As String = Tasks(bill).Single()("TASK_ID").ToString()
        ' After one cycle the start task carries image flag 1 and is still unfinished, and the
        ' bill waits with flag IMAGE.
        Assert.Equal({"1", "0"}, Cols(Tasks(bill).Single(), "TASK_IMAGE_FLAG", "TASK_FLAG"))
        Assert.Equal("IMAGE", BillRow(bill)("BILL_FLAG").ToString())
        ' Without an image row, a further cycle creates nothing.
        Cycle()
        Assert.Single(Tasks(bill))
        ' The barcode matches BC- + id from NewBill, which is how getTaskImage links the image to
        ' the bill.
        DBBase.AppDB.AddNew(p, "TBILL_IMAGE", "", {"BI_ID〓I" & kind, "BI_BILL_BARCODE〓BC-" & bill})
        Assert.True(engine.getTaskImage(p))
        ' Once the image is found the flag becomes 2. The next getTaskList then opens the H2 task
        ' and finishes the start task with flag 1.
        Assert.Equal("2", Tasks(bill).Single()("TASK_IMAGE_FLAG").ToString())
        Assert.True(engine.getTaskList(p, Nothing))
        Assert.Equal("▓H2▓", Open(bill).Single()("TASK_HEADSHIP").ToString())
        Assert.Equal("1", Tasks(bill).Single(Function(r) r("TASK_ID").ToString() = start)("TASK_FLAG").ToString())
    End Sub

    <Fact>
    Public Sub E3_GetTaskListTakesATwoStepBillToItsEndAsTheHandlersAgree()
        Dim kind As String = Template({"S1", "APP", "H2"}, {"S2", "ADT", "H1"})
        Dim bill As String = NewBill(kind)
        Cycle()
        Dim first As DataRow = Open(bill).Single()
        ' TASK_CONDTION_G_ID holds the node's content id, so Node(kind, "S1") identifies the step.
        Assert.Equal({"▓H2▓", "APP", Node(kind, "S1")}, Cols(first, "TASK_HEADSHIP", "TASK_KIND", "TASK_CONDTION_G_ID"))
        Assert.Equal({"APP", "▓H2▓"}, Cols(BillRow(bill), "BILL_FLAG", "BILL_CURRENT_HEADSHIP"))
        ' The first mail row for the bill is of type toaudit, points at the new task and is still
        ' unsent (flag 0).
        Assert.Equal({"lisi@example.com", "toaudit", first("TASK_ID").ToString(), "0"}, Cols(Query("SELECT * FROM TWFE_MAIL_SEND WHERE MS_FORM_ID = @p0 ORDER BY MS_ID", bill).Rows(0), "MS_TO_EMAIL", "MS_TYPE", "MS_TASK_ID", "MS_FLAG"))
        ' U0002 answers as the holder of H2.
        Answer("U0002", first, True)
        Cycle()
        Dim second As DataRow = Open(bill).Single()
        Assert.Equal({"▓H1▓", "ADT"}, Cols(second, "TASK_HEADSHIP", "TASK_KIND"))
        Assert.Equal({"ADT", "▓H1▓"}, Cols(BillRow(bill), "BILL_FLAG", "BILL_CURRENT_HEADSHIP"))
        ' The chart: lisi's step agreed (green, with his headship and name), wangwu's in progress.
        Dim chart As New Xml.XmlDocument()
        ' The second task's SVG carries the outcome of the first step, drawn onto the template
        ' chart.
        chart.LoadXml(second("TASK_SVG").ToString())
        Dim s1 As Xml.XmlElement = CType(chart.SelectSingleNode("//*[@id='" & kind & "S1']"), Xml.XmlElement)
        ' CRs are stripped so that only the LF line breaks are compared.
        Assert.Equal({"Lime", "部门经理" & vbLf & "李四" & vbLf & "同意"}, {s1.GetAttribute("stroke"), s1.GetAttribute("labelText").Replace(vbCr, "")})
        Assert.EndsWith("进行中...", CType(chart.SelectSingleNode("//*[@id='" & kind & "S2']"), Xml.XmlElement).GetAttribute("labelText"))
        Answer("U0003", second, True)
        Cycle()
        ' After the last agreement the bill is closed, its current headship cleared and BILL_OK
        ' set to its pending value.
        Assert.Equal({"CLOSE", "", "待确定"}, Cols(BillRow(bill), "BILL_FLAG", "BILL_CURRENT_HEADSHIP", "BILL_OK"))
        Assert.All(Tasks(bill), Sub(r) Assert.Equal("1", r("TASK_FLAG").ToString()))
    End Sub

    <Fact>
    Public Sub E3_ABudgetStepIsDoneByTheEngineThroughBillDowithAndWFEApi()
        Dim kind As String = Template({"S1", "BUDGET", "H2"})
        Dim bill As String = NewBill(kind)
        ' The yearly amount of 900 in the XML is what the budget rows are expected to total.
        BillData(bill, "<XmlData><SaveTable><TBILL><BILL_HS_SYSTEM>HSS01</BILL_HS_SYSTEM><BILL_DEPARTMENT>D01</BILL_DEPARTMENT><BILL_USER>U0001</BILL_USER>" &
                 "<BUDGET_CONTROLS_ID>BC01</BUDGET_CONTROLS_ID><YEAR_NAME>2025</YEAR_NAME></TBILL><TBILL_CONTENT><BILLC_SUBJECT_FEE>SB01</BILLC_SUBJECT_FEE>" &
                 "<ALLYEAR>900</ALLYEAR></TBILL_CONTENT></SaveTable></XmlData>")
        Cycle()
        ' The first cycle opens the BUDGET task. The second cycle completes it through the engine
        ' with status A.
        Dim task As String = Open(bill).Single()("TASK_ID").ToString()
        Cycle()
        Assert.Equal({"A", "系统自动完成"}, Cols(Tasks(bill).Single(Function(r) r("TASK_ID").ToString() = task), "TASK_STATUS", "TASK_RESULT"))
        ' Split drops any decimal part of the sum, e.g. "900.00" gives "900".
        Assert.Equal("900", Query("SELECT SUM(BUDGETD_AMOUNT) FROM TBUDGET_DATA WHERE BUDGETD_BILL_ID = @p0", bill).Rows(0)(0).ToString().Split("."c)(0))
        ' A third cycle moves the bill from the finished budget step to the end.
        Cycle()
        Assert.Equal("CLOSE", BillRow(bill)("BILL_FLAG").ToString())
    End Sub

    <Fact>
    Public Sub E4_MakeFreeTaskHandsAFreeFlowBillToItsNextStepOrRefusesIt()
        ' Two free-flow steps are stored in the XML: the first in progress, the second pending.
        Dim steps As String = "<XmlData><SaveTable>" &
            "<TFREE_TASK><FREET_HEADSHIP>▓H2▓</FREET_HEADSHIP><FREET_STATUS>进行中...</FREET_STATUS><FREET_TYPE>审批</FREET_TYPE><FREET_TASK_TYPE>业务审批</FREET_TASK_TYPE><FREET_FLAG>0</FREET_FLAG><FREET_COMMENTS/><FREET_AUDIT_USER/></TFREE_TASK>" &
            "<TFREE_TASK><FREET_HEADSHIP>▓H1▓</FREET_HEADSHIP><FREET_STATUS></FREET_STATUS><FREET_TYPE>付款</FREET_TYPE><FREET_TASK_TYPE>出纳付款</FREET_TASK_TYPE><FREET_FLAG>0</FREET_FLAG><FREET_COMMENTS/><FREET_AUDIT_USER/></TFREE_TASK>" &
            "</SaveTable></XmlData>"
        ' An answer of 1 agrees and 0 refuses. Each pass makes its own kind and bill.
        For Each answer As Integer In {1, 0}
            m_count += 1
            ' The EF prefix has no template, so the process deletes in Dispose match nothing for
            ' these kinds.
            Dim kind As String = "EF" & DateTime.Now.ToString("HHmmss") & m_count
            m_kinds.Add(kind)
            Dim bill As String = NewBill(kind)
            BillData(bill, steps)
            ' The first task is inserted directly with process 0000, kind APP, status N, flag 0
            ' and headship H2. Its id is returned.
            Dim first As String = New EN.TWFE_TASK().Add_TASK(p, "0000", "B", "", "", bill, "", "APP", "N", "0", "", "", "", "▓H2▓", "", Now.ToString(), "0", "▓A▓▓NA▓", "", "S0001", "HSS01", "审批", "0")
            engine.makeFreeTask(p, steps, bill, first, answer, If(answer = 1, "完成", "驳回"), "李四")
            Dim doc As New Xml.XmlDocument()
            doc.LoadXml(Query("SELECT BILLD_XML FROM TBILL_DATA WHERE BILLD_BILL_ID = @p0", bill).Rows(0)(0).ToString())
            ' Each TFREE_TASK is flattened to status/comments/user for comparison.
            Dim saved As String() = doc.SelectNodes("//TFREE_TASK").Cast(Of Xml.XmlNode)().Select(Function(n) n("FREET_STATUS").InnerText & "/" & n("FREET_COMMENTS").InnerText & "/" & n("FREET_AUDIT_USER").InnerText).ToArray()
            If answer = 1 Then
                ' On agreement the first step is marked done with the comment and name, and the
                ' second moves to in progress. The next task takes kind CASH, headship H1 and the
                ' remark from FREET_TYPE.
                Assert.Equal({"已处理/完成/李四", "进行中...//"}, saved)
                Dim nextTask As DataRow = Open(bill).Single()
                Assert.Equal({"0000", "CASH", "▓H1▓", "付款"}, Cols(nextTask, "TASK_PROCESS_ID", "TASK_KIND", "TASK_HEADSHIP", "TASK_REMARK"))
                Assert.Equal("1", Tasks(bill).Single(Function(r) r("TASK_ID").ToString() = first)("TASK_FLAG").ToString())
                Assert.Equal({"CASH", "▓H1▓"}, Cols(BillRow(bill), "BILL_FLAG", "BILL_CURRENT_HEADSHIP"))
            Else
                ' On refusal the first step is marked refused and the second stopped. No task is
                ' added and the bill gets flag NO.
                Assert.Equal({"已驳回/驳回/李四", "中止//"}, saved)
                Assert.Single(Tasks(bill))
                Assert.Equal({"NO", ""}, Cols(BillRow(bill), "BILL_FLAG", "BILL_CURRENT_HEADSHIP"))
            End If
        Next
    End Sub

    <Fact>
    Public Sub E5_GetMemberUserMailFindsTheMailOfHeadshipsTheirStandInsAndUsers()
        ' wangwu holds H2 from yesterday to tomorrow; zhangsan held it until last week.
        DBBase.AppDB.AddNew(p, "TUSER_AUTH", "", {"USERA_ID〓U0003", "USERA_AUTH_HEADSHIP〓H2", "USERA_AUTH_TIME〓" & Today.AddDays(-1).ToString("yyyy-MM-dd"), "USERA_UNAUTH_TIME〓" & Today.AddDays(1).ToString("yyyy-MM-dd")})
        DBBase.AppDB.AddNew(p, "TUSER_AUTH", "", {"USERA_ID〓U0001", "USERA_AUTH_HEADSHIP〓H2", "USERA_AUTH_TIME〓" & Today.AddDays(-30).ToString("yyyy-MM-dd"), "USERA_UNAUTH_TIME〓" & Today.AddDays(-7).ToString("yyyy-MM-dd")})
        Dim who As String = ""
        ' For H2 at S0001, U0002 is found through the headship and U0003 through the current
        ' authorisation. U0001's authorisation ended last week, so that user is left out. Both
        ' lists end with a trailing ';'.
        Assert.Equal("lisi@example.com;wangwu@example.com;", engine.getMemberUserMail(p, "▓H2▓", "S0001", "", who))
        Assert.Equal("U0002;U0003;", who)
        ' who is reset so that the next check sees only the second lookup's ids.
        who = ""
        ' With no headship, the ▓-wrapped user list alone decides who is mailed, in the list's
        ' order.
        Assert.Equal("zhangsan@example.com;wangwu@example.com;", engine.getMemberUserMail(p, "", "S0001", "▓U0001▓▓U0003▓", who))
        Assert.Equal("U0001;U0003;", who)
        ' The same headship at site S0002 yields no mail.
        Assert.Equal("", engine.getMemberUserMail(p, "▓H2▓", "S0002", "", who))
    End Sub

    <Fact>
    Public Sub AStepsConditionsAreCombinedWithAndOrAndAFalseOneSkipsTheStep()
        Dim results As New List(Of String)
        For Each relation As String In {"and", "or"}
            Dim kind As String = Template({"S1", "APP", "H2"}, {"S2", "ADT", "H1"})
            Dim s1 As String = Node(kind, "S1")
            Dim conditions As New AC.BConditionList()
            ' Both conditions name the bill through G_FORM_ID. The first always finds it; the
            ' second finds it only when the amount is over 1000, and it is 500.
            conditions.Add_CONDITION_LIST(p, s1, "本单", "SELECT BILL_ID FROM TBILL WHERE BILL_ID = 'G_FORM_ID'", "SQL", "True", "", "", "", "", "", "and", "", "")
            ' The relation joins the two results. "and" gives true and false, so false, and S1 is
            ' skipped to S2 (H1). "or" gives true, so S1 (H2) opens.
            conditions.Add_CONDITION_LIST(p, s1, "金额过千", "SELECT BILL_ID FROM TBILL WHERE BILL_ID = 'G_FORM_ID' AND BILL_AMOUNT > 1000", "SQL", "True", "", "", "", "", "", relation, "", "")
            Dim bill As String = NewBill(kind)
            Cycle()
            results.Add(Open(bill).Single()("TASK_HEADSHIP").ToString())
            If relation = "and" Then
                ' The skipped step is noted on the start task, and its chart element greyed.
                Dim start As DataRow = Tasks(bill).First()
                ' The skip shows on the start task as status I, with S1's node id and flag 1.
                Assert.Equal({"I", s1, "1"}, Cols(start, "TASK_STATUS", "TASK_CONDTION_G_ID", "TASK_FLAG"))
            End If
        Next
        Assert.Equal({"▓H1▓", "▓H2▓"}, results)
    End Sub

    <Fact>
    Public Sub HandlersAreFoundByWalkingUpTheHeadshipsFromAboveTheBillsOwn()
        ' The bill's headship is H3: S1 (H3 itself) is never reached and is passed over; S2's H1 is
        ' found two levels up, above H2.
        Dim kind As String = Template({"S1", "APP", "H3"}, {"S2", "ADT", "H1"})
        Dim bill As String = NewBill(kind)
        Cycle()
        ' The single open task belongs to S2 with H1, so the task for S1 was never created.
        Assert.Equal({"▓H1▓", Node(kind, "S2")}, Cols(Open(bill).Single(), "TASK_HEADSHIP", "TASK_CONDTION_G_ID"))
    End Sub

    <Fact>
    Public Sub ARefusalClosesTheSiblingTasksAndRefusesTheBill()
        ' S1 names no headship: its handlers are the result's, one task each.
        Dim kind As String = Template({"S1", "APP", "", "1", "0", "▓H2▓▓H1▓"}, {"S2", "ADT", "H1"})
        Dim bill As String = NewBill(kind)
        Cycle()
        ' S1 has mode 1 and handlers on its result, so one task is opened per handler, H2 then H1.
        Dim atS1() As DataRow = Open(bill)
        Assert.Equal({"▓H2▓", "▓H1▓"}, atS1.Select(Function(r) r("TASK_HEADSHIP").ToString()).ToArray())
        ' U0002 refuses the first of the two tasks.
        Answer("U0002", atS1(0), False)
        Cycle()
        ' The refused task ends with flag 1 and its sibling with flag 2. Each row is looked up
        ' again by id because atS1 holds the old rows.
        Assert.Equal({"1", "2"}, atS1.Select(Function(r) Tasks(bill).Single(Function(t) t("TASK_ID").ToString() = r("TASK_ID").ToString())("TASK_FLAG").ToString()).ToArray())
        Assert.Equal({"NO", "", "待确定"}, Cols(BillRow(bill), "BILL_FLAG", "BILL_CURRENT_HEADSHIP", "BILL_OK"))
        ' No task is left open, so S2 is never reached.
        Assert.Empty(Open(bill))
    End Sub

    <Fact>
    Public Sub ATakeBackTaskClosesTheBillOnlyWhenItIsTheLastOpenOne()
        ' S1's tasks are of mode 2: each, agreed, closes the bill if no other task is open.
        Dim kind As String = Template({"S1", "APP", "", "2", "0", "▓H2▓▓H1▓"}, {"S2", "ADT", "H1"})
        Dim bill As String = NewBill(kind)
        Cycle()
        Dim atS1() As DataRow = Open(bill)
        ' Mode 2 on the node appears as TASK_DOWITH 2 on each task.
        Assert.Equal({"2", "2"}, atS1.Select(Function(r) r("TASK_DOWITH").ToString()).ToArray())
        Answer("U0002", atS1(0), True)
        Cycle()
        ' One agreement leaves the bill at APP because the sibling is still open, while the agreed
        ' task itself gets flag 1.
        Assert.Equal("APP", BillRow(bill)("BILL_FLAG").ToString())
        Assert.Equal("1", Tasks(bill).Single(Function(t) t("TASK_ID").ToString() = atS1(0)("TASK_ID").ToString())("TASK_FLAG").ToString())
        Answer("U0003", atS1(1), True)
        Cycle()
        ' The last open task's agreement closes the bill at once.
        Assert.Equal({"CLOSE", ""}, Cols(BillRow(bill), "BILL_FLAG", "BILL_CURRENT_HEADSHIP"))
        Assert.All(Tasks(bill), Sub(r) Assert.Equal("1", r("TASK_FLAG").ToString()))
        ' S2 gets no task, since the bill closed from S1.
        Assert.DoesNotContain(Node(kind, "S2"), Tasks(bill).Select(Function(r) r("TASK_CONDTION_G_ID").ToString()))
    End Sub

End Class
