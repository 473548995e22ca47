Imports System.Windows.Forms
Imports AdvancedDataGridView
Imports VALLEVAN
Imports Xunit

' V1-V9: Show_TreeData's report trees in the tree grid, as the host builds them: the grid and the
' button set, ShowTreeData by UIID, show_Detail on the current row. The database rows (V1-V3, V8,
' V9) are put in by each test with keys and years of its own.
Public Class VallevanTests

    ''' <summary>
    ''' A role id passed inside the roles string. With it, V1 and V4 fill their off-budget columns.
    ''' </summary>
    Private Const Role As String = "eb379d69-6dd1-496e-9c97-c2560cda196f"

    ''' <summary>
    ''' The first string lists the field names, split on spaces. Each further string is one row of
    ''' "|"-separated values, matched to the fields by position and sent to AppDB.AddNew as
    ''' "name〓value" with no key column, so the keys are written as given.
    ''' </summary>
    Private Shared Sub Put(ByVal table As String, ByVal ParamArray rows() As String)
        Dim fields() As String = rows(0).Split(" "c)
        For Each r As String In rows.Skip(1)
            Dim v() As String = r.Split("|"c)
            DBBase.AppDB.AddNew(Sys.Params(), table, "", fields.Select(Function(f, i) f & "〓" & v(i)).ToArray())
        Next
    End Sub

    ' One table from "A|B|..." rows; ":n" marks a number column, ":d" a date column.
    Private Shared Function Table(ByVal columns As String, ByVal ParamArray rows() As String) As DataSet
        Dim dt As New DataTable("T")
        For Each c As String In columns.Split(" "c)
            Dim part() As String = c.Split(":"c)
            ' A column without ":" is String. ":n" makes it Decimal, and any other suffix makes it
            ' DateTime.
            dt.Columns.Add(part(0), If(part.Length = 1, GetType(String), If(part(1) = "n", GetType(Decimal), GetType(DateTime))))
        Next
        For Each r As String In rows
            Dim v() As String = r.Split("|"c)
            Dim row As DataRow = dt.NewRow()
            For i As Integer = 0 To v.Length - 1
                ' An empty value in a number or date column stays DBNull, while a string column
                ' takes "". Columns past the end of a row's values also stay DBNull.
                If v(i) <> "" OrElse dt.Columns(i).DataType Is GetType(String) Then row(i) = v(i)
            Next
            dt.Rows.Add(row)
        Next
        Dim ds As New DataSet()
        ds.Tables.Add(dt)
        Return ds
    End Function

    ''' <summary>
    ''' Sets up one report the way the host does: a form with a docked TreeGridView and a toolbar
    ''' button, then ShowTreeData.
    ''' </summary>
    Private Class Report
        Public Form As New Form()
        Public Grid As New TreeGridView() With {.Dock = DockStyle.Fill}
        Public Button As New ToolStripButton("")
        Public Tree As New Show_TreeData()

        Sub New(ByVal ds As DataSet, ByVal uiid As String, ByVal year As String, ByVal roles As String, Optional ByVal type As String = "")
            Dim bar As New ToolStrip()
            bar.Items.Add(Button)
            Form.Controls.Add(Grid)
            Form.Controls.Add(bar)
            Form.Show()
            ' The grid and the button are assigned before ShowTreeData, which fills that grid and
            ' sets the button's Tag to the other view.
            Tree.NewTreeData = Grid
            Tree.NewButton = Button
            Tree.ShowTreeData(Sys.Params(), ds, uiid, year, roles, type)
        End Sub

        ' Each row as "L<level> cell|cell|...", the first cells only.
        Function Lines(Optional ByVal cells As Integer = 100) As String()
            ' A row reads like "L2 差旅|1100|0": the level, then the first cells joined by "|", with
            ' "" for a cell holding Nothing.
            Return Grid.Rows.Cast(Of TreeGridNode)().Select(Function(n) "L" & n.Level & " " & String.Join("|", n.Cells.Cast(Of DataGridViewCell)().Take(cells).Select(Function(c) If(c.Value Is Nothing, "", c.Value.ToString())))).ToArray()
        End Function

        Function Row(ByVal name As String) As TreeGridNode
            ' Returns the first node whose first cell starts with the name. Callers add "(" to
            ' tell Q二部(92) from Q二部一组(93).
            Return Grid.Rows.Cast(Of TreeGridNode)().First(Function(n) n.Cells(0).Value.ToString().StartsWith(name))
        End Function
    End Class

    <Fact>
    Public Sub V1_YearBudgetTreeSumsDepartmentAndSubjects()
        ' T1B2 is SUBMIT, T1B3 is CANCEL and T1B5 is of form jkd. The rest are closed bxd bills.
        Put("TBILL", "BILL_ID BILL_NO FORM_CODE BILL_FLAG", "T1B1|T1-1|bxd|CLOSE", "T1B2|T1-2|bxd|SUBMIT", "T1B3|T1-3|bxd|CANCEL", "T1B4|T1-4|bxd|CLOSE", "T1B5|T1-5|jkd|CLOSE")
        Put("TBUDGET_DATA", "BUDGETD_DEPARTMENT BUDGETD_SUBJECT_BUDGET BUDGETD_YEAR BUDGETD_MONTH BUDGETD_AMOUNT", "A1|K1|2031|0|1000")
        Put("TBUDGET_EXECUTE", "BDE_ID BDE_BILL_ID BDE_BUDGET BDE_AMOUNT BDE_DEPARTMENT BDE_YEAR BDE_MONTH",
            "T1E1|T1B1|K1|300|A1|2031|0", "T1E2|T1B2|K2|50|A1|2031|0", "T1E3|T1B3|K1|999|A1|2031|0", "T1E4|T1B1|K1|77|A1|2031|1")
        Put("TBILL_CONTENT", "BILLC_ID BILLC_BILL_ID BILLC_SUBJECT_BUDGET BILLC_SUBJECT_ISBUDGET BILLC_DEPARTMENT_BUDGET BILLC_FACT_DATE BILLC_CURR_AMOUNT",
            "T1C1|T1B4|K1|N|A1|2031-03-01|60", "T1C2|T1B4|K2|N|A1|2031-03-01|40", "T1C3|T1B5|K1|N|A1|2031-03-02|500")
        ' The budget comes from ds and the spending from the rows put in. Without a role, 甲部's
        ' budget is 1000 + 400 + 100 = 1500. In progress is 50, from T1E2 on the SUBMIT bill. Paid
        ' is 300, from T1E1; T1E3's 999 on the CANCEL bill and T1E4's 77 in month 1 stay out. In
        ' budget is 350, available is 1500 - 350 = 1150, off budget is 0 and the total is 350.
        Dim ds As DataSet = Table("BUDGETD_DEPARTMENT DEPARTMENT_NAME BUDGETD_SUBJECT_BUDGET SUBJECTB_NAME BUDGETD_MONTH:n BUDGETD_AMOUNT:n",
                                  "A1|甲部|K1|差旅|0|1000", "A1|甲部|K2|办公|0|400", "A1|甲部|K1|差旅|1|100")
        ' budget, in progress, paid, in budget, available, off budget, total
        Assert.Equal({"L1 甲部|1500|50|300|350|1150|0|350", "L2 差旅|1100|0|300|300|800|0|300", "L2 办公|400|50|0|50|350|0|50"},
                     New Report(ds, "TreeData_YSSJTJBB", "2031", "").Lines())
        ' With Role anywhere in the ";"-separated roles, off budget is filled. It shows 60 from
        ' T1C1 on the closed T1B4, while T1C3's 500 on the jkd bill stays out, so each affected
        ' total rises by 60.
        Dim r As New Report(ds, "TreeData_YSSJTJBB", "2031", "r0;" & Role)
        Assert.Equal({"L1 甲部|1500|50|300|350|1150|60|410", "L2 差旅|1100|0|300|300|800|60|360", "L2 办公|400|50|0|50|350|0|50"}, r.Lines())
        ' Row 1 is 差旅. The Tag of its paid cell holds the SQL used to drill into that figure,
        ' limited to department A1.
        Assert.Contains("BDE_DEPARTMENT='A1'", r.Grid.Rows(1).Cells(3).Tag.ToString())
        ' The year goes into the SQL only as a whole number: any other stops the build before a row.
        Assert.Empty(New Report(ds, "TreeData_YSSJTJBB", "2031 or 1=1", Role).Lines())
    End Sub

    <Fact>
    Public Sub V2_MonthTreeSplitsDepartmentByMonthAndSubject()
        Put("TBILL", "BILL_ID BILL_NO FORM_CODE BILL_FLAG", "T2B1|T2-1|bxd|CLOSE", "T2B2|T2-2|bxd|SUBMIT", "T2B3|T2-3|bxd|CLOSE")
        Put("TBUDGET_DATA", "BUDGETD_DEPARTMENT BUDGETD_SUBJECT_BUDGET BUDGETD_YEAR BUDGETD_MONTH BUDGETD_AMOUNT", "A2|K1|2032|1|200")
        Put("TBUDGET_EXECUTE", "BDE_ID BDE_BILL_ID BDE_BUDGET BDE_AMOUNT BDE_DEPARTMENT BDE_YEAR BDE_MONTH",
            "T2E1|T2B1|K1|80|A2|2032|1", "T2E2|T2B2|K2|30|A2|2032|1", "T2E3|T2B1|K1|500|A2|2032|0")
        Put("TBILL_CONTENT", "BILLC_ID BILLC_BILL_ID BILLC_SUBJECT_BUDGET BILLC_SUBJECT_ISBUDGET BILLC_DEPARTMENT_BUDGET BILLC_BUDGET_MONTH BILLC_FACT_DATE BILLC_CURR_AMOUNT",
            "T2C1|T2B3|K1|N|A2|1|2032-01-10|25")
        ' 乙部's budget is 1000 + 200 + 100 + 50 = 1350. The month-0 row counts for the department
        ' but gets no month node, so 1月 is 200 + 100 = 300 and 2月 is 50. Locked is 30, from T2E2
        ' on the SUBMIT bill. Deducted is 80, from T2E1 in month 1, while T2E3's 500 is in month
        ' 0. Used is 110, available is 1350 - 110 = 1240, and 1月 has 300 - 110 = 190 available.
        ' Off budget is 25, from T2C1.
        Dim ds As DataSet = Table("BUDGETD_DEPARTMENT DEPARTMENT_NAME BUDGETD_SUBJECT_BUDGET SUBJECTB_NAME BUDGETD_MONTH:n BUDGETD_AMOUNT:n",
                                  "A2|乙部|K1|差旅|0|1000", "A2|乙部|K1|差旅|1|200", "A2|乙部|K2|办公|1|100", "A2|乙部|K1|差旅|2|50")
        ' budget, locked, deducted, used, available, off budget
        Assert.Equal({"L1 乙部|1350|30|80|110|1240|25", "L2 1月|300|30|80|110|190|25", "L3 差旅|200|0|80|80|120|25", "L3 办公|100|30|0|30|70|0",
                      "L2 2月|50|0|0|0|50|0", "L3 差旅|50|0|0|0|50|0"}, New Report(ds, "TreeData_YSSJTJYD", "2032", "").Lines())
    End Sub

    ' Departments Q0 > Q1, Q2 > Q3, Q4 > Q5, Q6 > Q7 and subjects KQ0 > KQ1, KQ2 (put in once); budget rows by
    ' month (0 = the year).
    Private Shared qPut As Boolean
    ''' <summary>
    ''' qPut is Shared, so within one run only the first caller puts in the department and subject
    ''' rows, while every call returns a fresh budget table.
    ''' </summary>
    Private Shared Function QBudgets() As DataSet
        ' Inactive, so that lists of active departments stay as other tests expect; the tree lists all.
        If Not qPut Then Put("TDEPARTMENT", "DEPARTMENT_ID DEPARTMENT_CODE DEPARTMENT_NAME DEPARTMENT_PARENT_DEPT DEPARTMENT_ACTIVE",
            "Q0|90|Q总部||N", "Q1|91|Q一部|Q0|N", "Q2|92|Q二部|Q0|N", "Q3|93|Q二部一组|Q2|N",
            "Q4|94|Q二部二组|Q2|N", "Q5|95|Q二部二组A|Q4|N", "Q6|96|Q二部二组B|Q4|N", "Q7|97|Q二部二组B甲|Q6|N")
        If Not qPut Then Put("TSUBJECT_BUDGET", "SUBJECTB_ID SUBJECTB_CODE SUBJECTB_NAME SUBJECTB_PARENT_SUBJECT", "KQ0|80|Q费用||", "KQ1|81|QA差旅|KQ0", "KQ2|82|QB办公|KQ0")
        qPut = True
        ' Q1 has a year row of 1000 and January rows of 100 and 50 on two bills. Q3 has a year row
        ' of 400 and a December row of 40. Q2 has a year row of 300.
        Return Table("BUDGETD_DEPARTMENT DEPARTMENT_NAME BUDGETD_SUBJECT_BUDGET SUBJECTB_NAME BUDGETD_MONTH:n BUDGETD_AMOUNT:n BILL_NO BILL_REMARK",
                     "Q1|Q一部|KQ1|QA差旅|0|1000|YS1|年度", "Q1|Q一部|KQ1|QA差旅|1|100|YS1|年度", "Q1|Q一部|KQ1|QA差旅|1|50|YS2|追加",
                     "Q3|Q二部一组|KQ2|QB办公|0|400|YS3|年度", "Q3|Q二部一组|KQ2|QB办公|12|40|YS3|年度", "Q2|Q二部|KQ1|QA差旅|0|300|YS4|年度")
    End Function

    ' A row's level, name and its year, January and December sums.
    Private Shared Function Sums(ByVal n As TreeGridNode) As String
        ' Cells 1, 2 and 13 are the year, January and December columns of the 14-column tree.
        Return "L" & n.Level & " " & n.Cells(0).Value.ToString() & " " & n.Cells(1).Value.ToString() & "/" & n.Cells(2).Value.ToString() & "/" & n.Cells(13).Value.ToString()
    End Function

    <Fact>
    Public Sub V3_DepartmentAndSubjectTreesSumTheirSubtreesByMonth()
        Dim ds As DataSet = QBudgets()
        Dim d As New Report(ds, "TreeData_YSSJTJ", "2033", "", "Dept")
        ' The 14 columns are the name, the year and twelve months. Q总部's year is Q一部 1000 + Q二部
        ' 300 + Q二部一组 400 = 1700, January is 100 + 50 = 150, and December is 40 from Q3. The year
        ' column takes only the month-0 rows, so Q一部 shows 1000, not 1150.
        Assert.Equal(14, d.Grid.ColumnCount)
        Assert.Equal({"L1 Q总部(90) 1700/150/40", "L2 Q一部(91) 1000/150/0", "L2 Q二部(92) 700/0/40", "L3 Q二部一组(93) 400/0/40"},
                     {"Q总部", "Q一部", "Q二部(", "Q二部一组"}.Select(Function(n) Sums(d.Row(n))).ToArray())
        Assert.Equal("Fee", d.Button.Tag)
        ' A department below second children counts in the sums of each of its ancestors.
        Dim deep As New Report(Table("BUDGETD_DEPARTMENT BUDGETD_MONTH:n BUDGETD_AMOUNT:n", "Q7|0|5"), "TreeData_YSSJTJ", "2033", "", "Dept")
        ' Q7's 5 shows on Q6, Q4, Q2 and Q0.
        Assert.Equal({"5", "5", "5", "5"}, {"Q总部", "Q二部(", "Q二部二组(", "Q二部二组B("}.Select(Function(n) deep.Row(n).Cells(1).Value.ToString()))
        ' The button's tag is the other view: the host builds it in the same grid.
        d.Tree.ShowTreeData(Sys.Params(), ds, "TreeData_YSSJTJ", "2033", "", d.Button.Tag.ToString())
        ' In the subject view, QA差旅's 1300 is Q一部's 1000 + Q二部's 300, QB办公 takes Q3's 400, and Q费用
        ' sums both.
        Assert.Equal({"L1 Q费用(80) 1700/150/40", "L2 QA差旅(81) 1300/150/0", "L2 QB办公(82) 400/0/40"},
                     {"Q费用", "QA差旅", "QB办公"}.Select(Function(n) Sums(d.Row(n))).ToArray())
        ' The rebuild clears the department rows from the grid, and the button's Tag swaps back to
        ' "Dept".
        Assert.DoesNotContain(d.Lines(1), Function(l) l.Contains("Q总部"))
        Assert.Equal("Dept", d.Button.Tag)
    End Sub

    <Fact>
    Public Sub V9_DrillDownAddsDepartmentsUnderTheSubjectThenItsBills()
        ' This is built as the subject view, so the button's Tag is "Dept".
        Dim f As New Report(QBudgets(), "TreeData_YSSJTJ", "2033", "", "Fee")
        Dim subject As TreeGridNode = f.Row("QA差旅")
        f.Grid.CurrentCell = subject.Cells(0)
        ' With the subject row current, this inserts below it, one level deeper, one row for each
        ' department budgeted on that subject.
        f.Tree.show_Detail(f.Button.Tag.ToString())
        Dim rows = f.Grid.Rows.Cast(Of TreeGridNode)().ToList()
        Dim at As Integer = rows.IndexOf(subject)
        Assert.Equal({"L2 QA差旅(81) 1300/150/0", "L3 Q一部 1000/150/0", "L3 Q二部 300/0/0", "L2 QB办公(82) 400/0/40"},
                     rows.Skip(at).Take(4).Select(Function(n) Sums(n)).ToArray())
        ' The inserted row's Tag names the next step, the subject and the department.
        Assert.Equal("nextDept|KQ1|Q1", rows(at + 1).Tag)
        Dim count As Integer = f.Grid.RowCount
        f.Tree.show_Detail("Dept")
        ' Expanding the same subject a second time adds no rows.
        Assert.Equal(count, f.Grid.RowCount)

        f.Grid.CurrentCell = rows(at + 1).Cells(0)
        ' The department row's Tag drills down to its budget bills, one row per bill shown as
        ' BILL_NO(BILL_REMARK). YS1 holds the year's 1000 and January's 100, and YS2 holds only
        ' January's 50.
        f.Tree.show_Detail(rows(at + 1).Tag.ToString())
        Assert.Equal({"L3 Q一部 1000/150/0", "L4 YS1(年度) 1000/100/0", "L4 YS2(追加) 0/50/0", "L3 Q二部 300/0/0"},
                     f.Grid.Rows.Cast(Of TreeGridNode)().Skip(at + 1).Take(4).Select(Function(n) Sums(n)).ToArray())
    End Sub

    <Fact>
    Public Sub V4_DepartmentFeeTreeOpensOffBudgetColumnsForTheRole()
        ' B1 is closed in budget (800), B2 is submitted in budget (200), B5 is closed off budget
        ' (120) and B7 is submitted off budget (80) in February.
        Dim ds As DataSet = Table("DEPARTMENT_ID DEPARTMENT_NAME SUBJECTF_ID SUBJECTF_NAME bill_id bill_flag BILLC_SUBJECT_ISBUDGET BILLC_AMOUNT:n BILLC_FACT_DATE:d iMonth:n",
                                  "D1|市场部|F1|机票|B1|CLOSE|Y|800|2024-01-05|1", "D1|市场部|F1|机票|B2|SUBMIT|Y|200|2024-01-20|1",
                                  "D1|市场部|F2|文具|B5|CLOSE|N|120|2024-01-15|1", "D1|市场部|F1|机票|B7|SUBMIT|N|80|2024-02-10|2")
        Assert.Equal({"L1 市场部|1200|1000|200|800|||", "L2 机票|1080|1000|200|800|||", "L3 1月|1000|1000|200|800|||", "L3 2月|80|0|0|0|||",
                      "L2 文具|120|0|0|0|||", "L3 1月|120|0|0|0|||"}, New Report(ds, "TreeData_BMFYTJB", "2024", "").Lines())
        ' Without a role the last three columns stay empty. The total is 800 + 200 + 120 + 80 =
        ' 1200, and in budget is 1000, split 200 submitted and 800 closed. With Role, off budget
        ' shows 200, split 80 submitted and 120 closed, and 2月 holds only B7.
        Dim r As New Report(ds, "TreeData_BMFYTJB", "2024", Role)
        Assert.Equal({"L1 市场部|1200|1000|200|800|200|80|120", "L2 机票|1080|1000|200|800|80|80|0", "L3 1月|1000|1000|200|800|0|0|0",
                      "L3 2月|80|0|0|0|80|80|0", "L2 文具|120|0|0|0|120|0|120", "L3 1月|120|0|0|0|120|0|120"}, r.Lines())
        ' The Tag of the top row's in-budget cell holds the SQL filter on the bills behind that
        ' figure.
        Assert.Equal("  and bill_id in ('B1','B2') ", r.Grid.Rows(0).Cells(2).Tag)
    End Sub

    <Fact>
    Public Sub V5_ContractBudgetTreeByProjectContractAndSubject()
        ' HT1 and HT2 are HTJYSD contracts, with BILL_AMOUNT per contract and BILLC_AMOUNT per
        ' subject. The bxd bills point to their contract through BILL_TITLE_FEE.
        Dim ds As DataSet = Table("form_code PROJECT_ID PROJECT_NAME bill_id BILL_AMOUNT:n BILLC_AMOUNT:n bill_flag BILL_TITLE_FEE BILL_EX_STR001 BILL_EX_STR007 SUBJECTF_ID SUBJECTF_NAME",
                                  "HTJYSD|P1|光明|HT1|10000|6000|CLOSE||一标|H1|F1|机票", "HTJYSD|P1|光明|HT1|10000|4000|CLOSE||一标|H1|F2|文具",
                                  "HTJYSD|P1|光明|HT2|5000|5000|CLOSE||二标|H2|F3|材料", "bxd|P1|光明|X1|1500|1500|CLOSE|HT1|||F1|机票",
                                  "bxd|P1|光明|X2|500|500|SUBMIT|HT1|||F2|文具", "bxd|P1|光明|X3|1000|1000|CLOSE|HT2|||F3|材料")
        ' HT1's 10000 counts once even though it has two subject rows, so the project's amount is
        ' 10000 + 5000 = 15000. Spent is 1500 + 500 + 1000 = 3000, of which X2's 500 is submitted
        ' and 2500 is closed, and 3000 / 15000 is 20.00%. For the subjects, 机票 is 1500 / 6000 =
        ' 25.00% and 文具 is 500 / 4000 = 12.50%.
        Assert.Equal({"L1 项目：光明|15000|3000|500|2500|20.00%", "L2 合同：一标(H1)|10000|2000|500|1500|20.00%", "L3 机票|6000|1500|0|1500|25.00%",
                      "L3 文具|4000|500|500|0|12.50%", "L2 合同：二标(H2)|5000|1000|0|1000|20.00%", "L3 材料|5000|1000|0|1000|20.00%"},
                     New Report(ds, "TreeData_XMHTYSTJ", "2024", "").Lines())
    End Sub

    <Fact>
    Public Sub V6_ContractIncomeAndExpenseTree()
        ' SZ1's BILL_STRICK_AMOUNT of 20000 is its income plan and its BILL_AMOUNT of 12000 its
        ' expense plan. BILL_EX_STR008 set to in or out puts each subject under income or expense.
        Dim ds As DataSet = Table("form_code form_type PROJECT_ID PROJECT_NAME bill_id BILL_STRICK_AMOUNT:n BILL_AMOUNT:n BILL_EX_STR008 BILLC_AMOUNT:n bill_flag BILL_TITLE_FEE BILL_EX_STR001 BILL_EX_STR007 SUBJECTF_ID SUBJECTF_NAME",
                                  "HTSZYSD|T-C|P2|滨江|SZ1|20000|12000|in|20000|CLOSE||总包|S1|F9|工程款", "HTSZYSD|T-C|P2|滨江|SZ1|20000|12000|out|7000|CLOSE||总包|S1|F1|机票",
                                  "HTSZYSD|T-C|P2|滨江|SZ1|20000|12000|out|5000|CLOSE||总包|S1|F2|文具", "srd|T-I|P2|滨江|I1|||in|8000|CLOSE|SZ1|||F9|工程款",
                                  "bxd|T-E|P2|滨江|X4|||out|3000|CLOSE|SZ1|||F1|机票", "bxd|T-E|P2|滨江|X5|||out|1000|SUBMIT|SZ1|||F2|文具")
        ' Income is 8000 of 20000 = 40.00%. Expense is 3000 + 1000 = 4000 of 12000 = 33.33%, with
        ' 机票 at 3000 / 7000 = 42.86%. The last two columns split the expense into submitted (X5's
        ' 1000) and closed (X4's 3000). A subject with no plan shows an empty rate.
        Assert.Equal({"L1 项目：滨江|20000|8000|40.00%|12000|4000|33.33%|1000|3000", "L2 合同：总包(S1)|20000|8000|40.00%|12000|4000|33.33%|1000|3000",
                      "L3 工程款 (收入)|20000|8000|40.00%|0|0||0|0", "L3 机票 (支出)|0|0||7000|3000|42.86%|0|3000", "L3 文具 (支出)|0|0||5000|1000|20.00%|1000|0"},
                     New Report(ds, "TreeData_XMHTSZTJ", "2024", "").Lines())
    End Sub

    <Fact>
    Public Sub V7_CarBookingsMarkTheirDaysOfThisMonth()
        ' The bookings are dated in the current month, because the grid shows today's month
        ' whatever year is passed.
        Dim m As String = Format(Today, "yyyy-MM-")
        Dim ds As DataSet = Table("USER_ID USER_NAME BILLCE_FROM_DATE:d BILLCE_TO_DATE:d BILL_FLAG PROJECT_NAME BILLCE_REMARK USER_NAME_S",
                                  "U1|张三|" & m & "03|" & m & "05|CLOSE|光明|现场|王五", "U2|李四|" & m & "10|" & m & "10|SUBMIT|滨江|验收|王五",
                                  "U1|张三|" & m & "12|" & m & "12|SUBMIT|滨江|复查|王五")
        Dim r As New Report(ds, "TreeData_GWCQJH", "2024", "")
        ' One column for each day of the month, plus the name column.
        Assert.Equal(Date.DaysInMonth(Today.Year, Today.Month) + 1, r.Grid.ColumnCount)
        ' One row per person, so 张三's two bookings share a single row.
        Assert.Equal({"L1 张三", "L1 李四"}, r.Lines(1))
        ' The closed booking from day 3 to day 5 colours cells 3, 4 and 5 orange, and day 6 stays
        ' uncoloured.
        Assert.Equal({Drawing.Color.Orange, Drawing.Color.Orange, Drawing.Color.Orange}, {3, 4, 5}.Select(Function(i) r.Grid.Rows(0).Cells(i).Style.BackColor))
        Assert.StartsWith("已确定", r.Grid.Rows(0).Cells(3).ToolTipText)
        Assert.NotEqual(Drawing.Color.Orange, r.Grid.Rows(0).Cells(6).Style.BackColor)
        ' Weekday gives 1 for Sunday and 7 for Saturday, and both give 1 under Mod 6, while Monday
        ' to Friday give 2 to 6. An unconfirmed weekend day is LightGreen and an unconfirmed
        ' weekday GreenYellow.
        Dim weekend As Boolean = Weekday(New Date(Today.Year, Today.Month, 10)) Mod 6 = 1
        Assert.Equal(If(weekend, Drawing.Color.LightGreen, Drawing.Color.GreenYellow), r.Grid.Rows(1).Cells(10).Style.BackColor)
        Assert.StartsWith("未确定", r.Grid.Rows(1).Cells(10).ToolTipText)
        ' Each day takes its own booking's state and tip, not the person's first booking.
        Assert.Equal("未确定" & vbCrLf & "滨江" & vbCrLf & "复查" & vbCrLf & "王五", r.Grid.Rows(0).Cells(12).ToolTipText)
        Assert.NotEqual(Drawing.Color.Orange, r.Grid.Rows(0).Cells(12).Style.BackColor)
    End Sub

    <Fact>
    Public Sub V8_ContractProfitTreeSumsItemsPlannedAndActualCosts()
        ' Cost sheet CS-T8 applies to contract HT-T8, with the rate 0.1 held in BILL_EX_NUM003.
        Put("TBILL", "BILL_ID BILL_NO FORM_CODE BILL_FLAG BILL_APPLY BILL_EX_NUM003", "T8S|CS-T8|CBCSB-HZ|CLOSE|HT-T8|0.1")
        ' Labour (LWRGFBX), material (CLFK) and other (GC_QTBX) bills apply to the cost sheet.
        ' T8L3 is SUBMIT and T8L5 has the flag NO.
        Put("TBILL", "BILL_ID BILL_NO FORM_CODE BILL_FLAG BILL_APPLY", "T8L1|T8-1|LWRGFBX|CLOSE|CS-T8", "T8L2|T8-2|CLFK|CLOSE|CS-T8", "T8L3|T8-3|LWRGFBX|SUBMIT|CS-T8",
            "T8L4|T8-4|CLFK|CLOSE|CS-T8", "T8L5|T8-5|CLFK|NO|CS-T8", "T8L6|T8-6|GC_QTBX|CLOSE|CS-T8")
        Put("TBILL_CONTENT", "BILLC_ID BILLC_BILL_ID BILLC_SUBJECT_FEE BILLC_CURR_AMOUNT",
            "T8C1|T8L1|G1|400", "T8C2|T8L2|G1|300", "T8C3|T8L3|G2|600", "T8C4|T8L4|G2|900", "T8C5|T8L5|G2|777", "T8C6|T8L6|G1|50")
        ' The HTMXD rows are the contract items G1 and G2. The CB-ZJF rows are planned costs, each
        ' tied to an item by EX_GC_HT_FEE_ID.
        Dim ds As DataSet = Table("form_code BILL_NO BILL_APPLY BILL_EX_STR001 BILL_EX_STR007 BILL_EX_STR008 SUBJECTF_ID SUBJECTF_CODE SUBJECTF_NAME SUBJECTF_03 SUBJECTF_04 EX_GC_HT_GZ EX_GC_HT_DW EX_GC_HT_GCL EX_GC_HT_CLDJ EX_GC_HT_CLSH ZJZHDJ CLHJ EX_GC_HT_REMARK EX_GC_HT_FEE_ID",
                                  "HTMXD|HT-T8||一标|甲方|2024|G1|01|土方|人工|按实|普工|m3|10|100|0.1|110|1100|无|",
                                  "HTMXD|HT-T8||一标|甲方|2024|G2|02|浇筑|C30|按图|砼工|m3|5|300|0.05|315|1575||",
                                  "CB-ZJF|CB-T8|HT-T8||||Z1|11|挖|人工|按实|普工|m3|6|0|0|80|0||G1", "CB-ZJF|CB-T8|HT-T8||||Z2|12|运|机械|按实|司机|m3|4|0|0|10|0||G1",
                                  "CB-ZJF|CB-T8|HT-T8||||Z3|21|浇|人工|按图|砼工|m3|5|0|0|250|0||G2")
        Dim r As New Report(ds, "TreeData_GC_LRFXMX_HT", "2024", "")
        ' columns 9-24: contract unit, rate, full unit, total; planned the same; actual labour, material,
        ' other, total; planned profit unit, total; actual profit unit, total
        Dim cols = Function(n As TreeGridNode) String.Join("|", Enumerable.Range(9, 16).Select(Function(i) n.Cells(i).Value.ToString()))
        Dim rows = r.Grid.Rows.Cast(Of TreeGridNode)().ToArray()
        Assert.Equal({"L1 合同：1", "L2 1", "L2 2"}, rows.Select(Function(n) "L" & n.Level & " " & n.Cells(0).Value.ToString()))
        ' For G1, the contract unit is 100, at the rate 0.1 it is 110, and times 10 it is 1100.
        ' The planned unit is 80 + 10 = 90, at the sheet's 0.1 it is 99, and times 10 it is 990.
        ' Actual is 400 + 300 + 50 = 750. Planned profit is 99 - 110 = -11 per unit and 990 - 1100
        ' = -110 in total. Actual profit is 750 - 1100 = -350, with no unit figure.
        Assert.Equal("100.00|0.10|110.00|1100.00|90|0.1|99|990|400|300|50|750|-11|-110|-|-350", cols(rows(1)))
        ' For G2, the planned unit is 250, at 0.1 it is 275, and times 5 it is 1375. Material is
        ' 900, leaving out T8L5's 777, while the submitted T8L3's 600 counts as labour. Planned
        ' profit is 1375 - 1575 = -200 and actual profit 1500 - 1575 = -75.
        Assert.Equal("300.00|0.05|315.00|1575.00|250|0.1|275|1375|600|900|0|1500|-40|-200|-|-75", cols(rows(2)))
        ' The contract row adds up its items' columns, for example 1100 + 1575 = 2675 and -350 +
        ' -75 = -425.
        Assert.Equal("400|0.15|425|2675|340|0.1|374|2365|1000|1200|50|2250|-51|-310|-|-425", cols(rows(0)))
    End Sub

End Class
