' VALLEVAN's jobs V1-V9: a window with the tree grid and a button, the tree of one report UIID built
' by Show_TreeData.ShowTreeData, then every grid row printed with its level and cells.
' V1-V3 and V9 read their DataSet from the budget view VBUDGET_DATA_NEW over rows this module puts
' in (departments, subjects, budgets of 2024 by month, bills and what they take from the budgets);
' V4-V8 get DataSets made here. Input: V1, V2, V4 the roles (give eb379d69-6dd1-496e-9c97-c2560cda196f
' to open the off-budget columns); V3 and V9 the view, Dept or Fee.
Imports System.Windows.Forms
Imports AdvancedDataGridView
Imports VALLEVAN

Module Vallevan

    Private ReadOnly UIIDs As New Dictionary(Of String, String) From {
        {"V1", "TreeData_YSSJTJBB"}, {"V2", "TreeData_YSSJTJYD"}, {"V3", "TreeData_YSSJTJ"}, {"V4", "TreeData_BMFYTJB"},
        {"V5", "TreeData_XMHTYSTJ"}, {"V6", "TreeData_XMHTSZTJ"}, {"V7", "TreeData_GWCQJH"}, {"V8", "TreeData_GC_LRFXMX_HT"}, {"V9", "TreeData_YSSJTJ"}}

    Function Run(ByVal job As String, ByVal args() As String) As Boolean
        If Not UIIDs.ContainsKey(job) Then Return False
        Dim p() As String = Params()
        Dim arg As String = If(args.Length > 0, args(0), "")
        Dim ds As DataSet
        Select Case job
            Case "V1", "V2", "V3", "V9"
                PutBudgets(p)
                ds = BudgetData(p, 2024)
            Case "V8"
                PutCosts(p)
                ds = Contracts()
            Case "V4" : ds = DeptFees()
            Case "V5" : ds = ProjectContracts()
            Case "V6" : ds = IncomeContracts()
            Case Else : ds = CarBookings()
        End Select
        Dim form As New Form() With {.Width = 1200, .Height = 600}
        Dim grid As New TreeGridView() With {.Dock = DockStyle.Fill}
        Dim bar As New ToolStrip()
        Dim button As New ToolStripButton("")
        bar.Items.Add(button)
        form.Controls.Add(grid)
        form.Controls.Add(bar)
        form.Show()
        Dim tree As New Show_TreeData() With {.NewTreeData = grid, .NewButton = button}
        Dim view As String = If(arg = "", If(job = "V9", "Fee", "Dept"), arg)
        tree.ShowTreeData(p, ds, UIIDs(job), "2024", arg, view)
        If job = "V9" Then
            ' Drill down from the first row with budgets of its own, then from the first row it added.
            Console.WriteLine("tree (" & view & "), then " & button.Tag.ToString() & " under the first row with budgets of its own:")
            Dim first As TreeGridNode = grid.Rows.Cast(Of TreeGridNode)().First(Function(n) n.DefaultCellStyle.ForeColor = Drawing.Color.OrangeRed)
            grid.CurrentCell = first.Cells(0)
            tree.show_Detail(button.Tag.ToString())
            Dim detail As TreeGridNode = first.Nodes(0)
            Dim tag As String = detail.Tag.ToString()
            Console.WriteLine("then " & tag & " under " & detail.Cells(0).Value.ToString() & ":")
            grid.CurrentCell = detail.Cells(0)
            tree.show_Detail(tag)
        ElseIf job = "V3" Then
            Console.WriteLine("button: " & button.Text & " (" & button.Tag.ToString() & ")")
        End If
        Print(grid, job = "V7")
        form.Close()
        Return True
    End Function

    ''' <summary>Prints each grid row: its level, then its cells (V7: one mark a day, # confirmed, + booked, . weekend).</summary>
    Sub Print(ByVal grid As TreeGridView, ByVal days As Boolean)
        Console.WriteLine(String.Join(" | ", grid.Columns.Cast(Of DataGridViewColumn)().Select(Function(c) c.HeaderText.Trim())))
        For Each node As TreeGridNode In grid.Rows
            Dim cells = node.Cells.Cast(Of DataGridViewCell)()
            Dim text As String
            If days Then
                text = node.Cells(0).Value.ToString() & " " & String.Concat(cells.Skip(1).Select(Function(c) Mark(c.Style.BackColor)))
            Else
                text = String.Join(" | ", cells.Select(Function(c) If(c.Value Is Nothing, "", c.Value.ToString())))
            End If
            Console.WriteLine(New String(" "c, 2 * (node.Level - 1)) & "L" & node.Level & " " & text)
        Next
    End Sub

    Private Function Mark(ByVal c As Drawing.Color) As String
        If c = Drawing.Color.Orange Then Return "#"
        If c = Drawing.Color.GreenYellow OrElse c = Drawing.Color.LightGreen Then Return "+"
        Return If(c = Drawing.Color.WhiteSmoke, ".", "-")
    End Function

    Function Params() As String()
        Return Program.SysParams()
    End Function

    ''' <summary>Puts one row in (replacing the row of the same key): "FIELD〓value" pairs, the key first.</summary>
    Sub Put(ByVal p() As String, ByVal table As String, ByVal ParamArray fields() As String)
        PutRows(p, table, {fields})
    End Sub

    ''' <summary>Puts rows in as Put does, deleting the rows of every key first, so that rows sharing a key all stand.</summary>
    Sub PutRows(ByVal p() As String, ByVal table As String, ByVal rows As IEnumerable(Of String()))
        For Each pair As String In rows.Select(Function(f) f(0)).Distinct()
            Dim key() As String = pair.Split("〓"c)
            DBBase.AppDB.DelData(p, table, key(0), key(1))
        Next
        For Each fields As String() In rows
            DBBase.AppDB.AddNew(p, table, "", fields)
        Next
    End Sub

    ''' <summary>Rows of one table, given as "A|B|..." each: the columns' names, ":n" a number, ":d" a date.</summary>
    Function Table(ByVal columns As String, ByVal ParamArray rows() As String) As DataSet
        Dim dt As New DataTable("T")
        For Each c As String In columns.Split(" "c)
            Dim part() As String = c.Split(":"c)
            dt.Columns.Add(part(0), If(part.Length = 1, GetType(String), If(part(1) = "n", GetType(Decimal), GetType(DateTime))))
        Next
        For Each r As String In rows
            Dim v() As String = r.Split("|"c)
            Dim row As DataRow = dt.NewRow()
            For i As Integer = 0 To v.Length - 1
                If v(i) <> "" OrElse dt.Columns(i).DataType Is GetType(String) Then row(i) = v(i)
            Next
            dt.Rows.Add(row)
        Next
        Dim ds As New DataSet()
        ds.Tables.Add(dt)
        Return ds
    End Function

    ''' <summary>The year's budget rows, as the host reads them from VBUDGET_DATA_NEW.</summary>
    Function BudgetData(ByVal p() As String, ByVal year As Integer) As DataSet
        Dim all As DataTable = DBBase.AppDB.getDataSet(p, "select * from VBUDGET_DATA_NEW order by BUDGETD_ID").Tables(0)
        Dim ds As New DataSet()
        ds.Tables.Add(all.Clone())
        For Each r As DataRow In all.Select("BUDGETD_YEAR=" & year, "BUDGETD_ID")
            ds.Tables(0).ImportRow(r)
        Next
        Return ds
    End Function

    ' Departments 总公司 > 市场部, 研发部 > 测试组; budget subjects 费用 > 差旅费, 办公费; budgets of 2024
    ' (and one of 2023); expense bills: BX-001 and BX-004 closed, BX-002 in progress, BX-003 cancelled;
    ' BX-005 with off-budget lines, JK-001 a loan (left out of the off-budget sums).
    Sub PutBudgets(ByVal p() As String)
        For Each d As String In {"D0|00|总公司|", "D1|01|市场部|D0", "D2|02|研发部|D0", "D3|03|测试组|D2"}
            Dim v() As String = d.Split("|"c)
            Put(p, "TDEPARTMENT", "DEPARTMENT_ID〓" & v(0), "DEPARTMENT_CODE〓" & v(1), "DEPARTMENT_NAME〓" & v(2), "DEPARTMENT_PARENT_DEPT〓" & v(3))
        Next
        For Each s As String In {"S0|6601|费用|", "S1|660101|差旅费|S0", "S2|660102|办公费|S0"}
            Dim v() As String = s.Split("|"c)
            Put(p, "TSUBJECT_BUDGET", "SUBJECTB_ID〓" & v(0), "SUBJECTB_CODE〓" & v(1), "SUBJECTB_NAME〓" & v(2), "SUBJECTB_PARENT_SUBJECT〓" & v(3))
        Next
        For Each b As String In {"YB1|YS-001|bmysbzlr|CLOSE|市场部年度预算", "YB2|YS-002|bmysbzlr|CLOSE|研发部年度预算", "YB3|YS-003|bmysbzlr|CLOSE|测试组预算",
                                 "YB4|YS-004|bmysbzlr|CLOSE|市场部追加", "B1|BX-001|bxd|CLOSE|机票", "B2|BX-002|bxd|SUBMIT|文具",
                                 "B3|BX-003|bxd|CANCEL|作废", "B4|BX-004|bxd|CLOSE|机票", "B5|BX-005|bxd|CLOSE|预算外", "B6|JK-001|jkd|CLOSE|借款"}
            Dim v() As String = b.Split("|"c)
            Put(p, "TBILL", "BILL_ID〓" & v(0), "BILL_NO〓" & v(1), "FORM_CODE〓" & v(2), "BILL_FLAG〓" & v(3), "BILL_REMARK〓" & v(4))
        Next
        ' id (the table numbers its rows), budget bill, department, subject, year, month, amount
        Dim budgets As New List(Of String())
        For Each d As String In {"BD01|YB1|D1|S1|2024|0|12000", "BD02|YB1|D1|S2|2024|0|6000", "BD03|YB2|D2|S1|2024|0|8000", "BD04|YB1|D1|S1|2024|1|1000",
                                 "BD05|YB1|D1|S1|2024|2|1500", "BD06|YB1|D1|S2|2024|1|500", "BD07|YB2|D2|S1|2024|1|700", "BD08|YB3|D3|S2|2024|0|3000",
                                 "BD09|YB3|D3|S2|2024|3|250", "BD10|YB4|D1|S1|2024|2|300", "BD11|YB1|D1|S1|2023|0|9999"}
            Dim v() As String = d.Split("|"c)
            budgets.Add({"BUDGETD_BILL_ID〓" & v(1), "BUDGETD_DEPARTMENT〓" & v(2), "BUDGETD_SUBJECT_BUDGET〓" & v(3), "BUDGETD_YEAR〓" & v(4), "BUDGETD_MONTH〓" & v(5), "BUDGETD_AMOUNT〓" & v(6)})
        Next
        PutRows(p, "TBUDGET_DATA", budgets)
        ' id, bill, fee subject, budget subject, amount, department, month (each bill takes from the year and the month)
        For Each e As String In {"E1|B1|F1|S1|800|D1|0", "E2|B1|F1|S1|800|D1|1", "E3|B2|F2|S2|300|D1|0", "E4|B2|F2|S2|300|D1|1",
                                 "E5|B3|F1|S1|999|D1|0", "E6|B4|F1|S1|450|D2|0", "E7|B4|F1|S1|450|D2|1"}
            Dim v() As String = e.Split("|"c)
            Put(p, "TBUDGET_EXECUTE", "BDE_ID〓" & v(0), "BDE_BILL_ID〓" & v(1), "BDE_FEE〓" & v(2), "BDE_BUDGET〓" & v(3), "BDE_AMOUNT〓" & v(4), "BDE_DEPARTMENT〓" & v(5), "BDE_YEAR〓2024", "BDE_MONTH〓" & v(6))
        Next
        ' id, bill, budget subject, in budget, budget department, month, date, amount
        For Each c As String In {"C1|B5|S2|N|D1|1|2024-01-15|120", "C2|B5|S1|N|D1|2|2024-02-10|80", "C3|B6|S1|N|D1|2|2024-02-11|500", "C4|B1|S1|Y|D1|1|2024-01-05|800"}
            Dim v() As String = c.Split("|"c)
            Put(p, "TBILL_CONTENT", "BILLC_ID〓" & v(0), "BILLC_BILL_ID〓" & v(1), "BILLC_SUBJECT_BUDGET〓" & v(2), "BILLC_SUBJECT_ISBUDGET〓" & v(3), "BILLC_DEPARTMENT_BUDGET〓" & v(4), "BILLC_BUDGET_MONTH〓" & v(5), "BILLC_FACT_DATE〓" & v(6), "BILLC_AMOUNT〓" & v(7), "BILLC_CURR_AMOUNT〓" & v(7))
        Next
    End Sub

    ' V4: expense lines of two departments (in budget Y / off budget N; CLOSE done, else in progress).
    Function DeptFees() As DataSet
        Return Table("DEPARTMENT_ID DEPARTMENT_NAME SUBJECTF_ID SUBJECTF_NAME bill_id bill_flag BILLC_SUBJECT_ISBUDGET BILLC_AMOUNT:n BILLC_FACT_DATE:d iMonth:n",
                     "D1|市场部|F1|机票|B1|CLOSE|Y|800|2024-01-05|1", "D1|市场部|F1|机票|B2|SUBMIT|Y|200|2024-01-20|1",
                     "D1|市场部|F2|文具|B5|CLOSE|N|120|2024-01-15|1", "D1|市场部|F1|机票|B7|SUBMIT|N|80|2024-02-10|2",
                     "D2|研发部|F1|机票|B4|CLOSE|Y|450|2024-01-08|1")
    End Function

    ' V5: contracts HT1 (10000: 机票 6000, 文具 4000) and HT2 (5000: 材料费) of project 光明大厦, and the
    ' expense bills against them (BILL_TITLE_FEE).
    Function ProjectContracts() As DataSet
        Return Table("form_code PROJECT_ID PROJECT_NAME bill_id BILL_AMOUNT:n BILLC_AMOUNT:n bill_flag BILL_TITLE_FEE BILL_EX_STR001 BILL_EX_STR007 SUBJECTF_ID SUBJECTF_NAME",
                     "HTJYSD|P1|光明大厦|HT1|10000|6000|CLOSE||一标段|HT-2024-01|F1|机票", "HTJYSD|P1|光明大厦|HT1|10000|4000|CLOSE||一标段|HT-2024-01|F2|文具",
                     "HTJYSD|P1|光明大厦|HT2|5000|5000|CLOSE||二标段|HT-2024-02|F3|材料费",
                     "bxd|P1|光明大厦|X1|1500|1500|CLOSE|HT1|||F1|机票", "bxd|P1|光明大厦|X2|500|500|SUBMIT|HT1|||F2|文具",
                     "bxd|P1|光明大厦|X3|1000|1000|CLOSE|HT2|||F3|材料费")
    End Function

    ' V6: contract SZ1 of project 滨江工程: income budget 20000 (收入 line 'in'), expense budget 12000
    ' (机票 7000, 文具 5000 'out'); income bill I1 (T-I) and expense bills X4, X5.
    Function IncomeContracts() As DataSet
        Return Table("form_code form_type PROJECT_ID PROJECT_NAME bill_id BILL_STRICK_AMOUNT:n BILL_AMOUNT:n BILL_EX_STR008 BILLC_AMOUNT:n bill_flag BILL_TITLE_FEE BILL_EX_STR001 BILL_EX_STR007 SUBJECTF_ID SUBJECTF_NAME",
                     "HTSZYSD|T-C|P2|滨江工程|SZ1|20000|12000|in|20000|CLOSE||滨江总包|SZ-2024-01|F9|工程款",
                     "HTSZYSD|T-C|P2|滨江工程|SZ1|20000|12000|out|7000|CLOSE||滨江总包|SZ-2024-01|F1|机票",
                     "HTSZYSD|T-C|P2|滨江工程|SZ1|20000|12000|out|5000|CLOSE||滨江总包|SZ-2024-01|F2|文具",
                     "srd|T-I|P2|滨江工程|I1|||in|8000|CLOSE|SZ1|||F9|工程款",
                     "bxd|T-E|P2|滨江工程|X4|||out|3000|CLOSE|SZ1|||F1|机票", "bxd|T-E|P2|滨江工程|X5|||out|1000|SUBMIT|SZ1|||F2|文具")
    End Function

    ' V7: this month's car bookings: 张三 days 3-5 confirmed, 李四 days 10-12 and 20 not yet.
    Function CarBookings() As DataSet
        Dim m As String = Format(Today, "yyyy-MM-")
        Return Table("USER_ID USER_NAME BILLCE_FROM_DATE:d BILLCE_TO_DATE:d BILL_FLAG PROJECT_NAME BILLCE_REMARK USER_NAME_S",
                     "U1|张三|" & m & "03|" & m & "05|CLOSE|光明大厦|现场|王五", "U2|李四|" & m & "10|" & m & "12|SUBMIT|滨江工程|验收|王五",
                     "U2|李四|" & m & "20|" & m & "20|SUBMIT|滨江工程|复查|王五")
    End Function

    ' V8: contract HTMX-001 with items G1 土方开挖 and G2 混凝土浇筑 (HTMXD rows), its planned direct costs
    ' (CB-ZJF rows: G1 80 x 6 and 10 x 4, G2 250 x 5); in the database its cost sheet CS-001 (rate 0.1)
    ' and the labour (LWRGFBX) and material (CLFK) bills booked against that sheet.
    Function Contracts() As DataSet
        Return Table("form_code BILL_NO BILL_APPLY BILL_EX_STR001 BILL_EX_STR007 BILL_EX_STR008 SUBJECTF_ID SUBJECTF_CODE SUBJECTF_NAME SUBJECTF_03 SUBJECTF_04 EX_GC_HT_GZ EX_GC_HT_DW EX_GC_HT_GCL EX_GC_HT_CLDJ EX_GC_HT_CLSH ZJZHDJ CLHJ EX_GC_HT_REMARK EX_GC_HT_FEE_ID",
                     "HTMXD|HTMX-001||滨江一标|甲方A|2024|G1|010101|土方开挖|人工开挖|按实计量|普工|m3|10|100|0.1|110|1100|无|",
                     "HTMXD|HTMX-001||滨江一标|甲方A|2024|G2|010201|混凝土浇筑|C30|按图计量|混凝土工|m3|5|300|0.05|315|1575||",
                     "CB-ZJF|CB-001|HTMX-001||||Z1|020101|挖土|人工|按实|普工|m3|6|0|0|80|0||G1",
                     "CB-ZJF|CB-001|HTMX-001||||Z2|020102|运土|机械|按实|司机|m3|4|0|0|10|0||G1",
                     "CB-ZJF|CB-001|HTMX-001||||Z3|020201|浇筑|人工|按图|混凝土工|m3|5|0|0|250|0||G2")
    End Function

    Sub PutCosts(ByVal p() As String)
        Put(p, "TSUBJECT_FEE", "SUBJECTF_ID〓G1", "SUBJECTF_NAME〓土方开挖")
        Put(p, "TSUBJECT_FEE", "SUBJECTF_ID〓G2", "SUBJECTF_NAME〓混凝土浇筑")
        Put(p, "TBILL", "BILL_ID〓CS1", "BILL_NO〓CS-001", "FORM_CODE〓CBCSB-HZ", "BILL_FLAG〓CLOSE", "BILL_APPLY〓HTMX-001", "BILL_EX_NUM003〓0.1")
        ' bill, bill no, form, flag; then its line: id, fee subject, amount
        For Each b As String In {"L1|LW-001|LWRGFBX|CLOSE|LC1|G1|400", "L2|CL-001|CLFK|CLOSE|LC2|G1|300", "L3|LW-002|LWRGFBX|SUBMIT|LC3|G2|600",
                                 "L4|CL-002|CLFK|CLOSE|LC4|G2|900", "L5|CL-003|CLFK|NO|LC5|G2|777"}
            Dim v() As String = b.Split("|"c)
            Put(p, "TBILL", "BILL_ID〓" & v(0), "BILL_NO〓" & v(1), "FORM_CODE〓" & v(2), "BILL_FLAG〓" & v(3), "BILL_APPLY〓CS-001")
            Put(p, "TBILL_CONTENT", "BILLC_ID〓" & v(4), "BILLC_BILL_ID〓" & v(0), "BILLC_SUBJECT_FEE〓" & v(5), "BILLC_AMOUNT〓" & v(6), "BILLC_CURR_AMOUNT〓" & v(6))
        Next
    End Sub

End Module
