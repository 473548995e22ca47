' Builds a three-level tree grid of one year's budget figures: department rows, then a row for
' each month under them, then a row for each budget subject under each month. The method rebuilds
' the grid's seven columns and loads the year's execution rows and bill content rows into
' DataSets. It then walks the first table of the passed-in budget DataSet, using pipe-delimited
' strings to visit each department, department-month and month-subject only once. At every level
' it sums amounts with getSumResult over the in-memory DataSets and stores a SQL filter fragment
' in each clickable cell's Tag. A running row counter, conRow, links each new node to its grid
' row; the fill relies on nodes being added depth-first and expanded as they are added.
Partial Public Class Show_TreeData
    ''' <summary>
    ''' 显示授权预算金额
    ''' </summary>
    Private Sub TreeData_YSSJTJYD(ByVal sysParams() As String, ByVal ds As System.Data.DataSet, ByVal sYear As String)
        newTreeDataValue.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        newTreeDataValue.Rows.Clear()
        newTreeDataValue.Columns.Clear()
        ' The source DataSet stays on the grid's Tag so code that handles the grid later can reach
        ' the rows behind it.
        newTreeDataValue.Tag = ds
        ' Lets pending window messages run, such as repainting the now empty grid, before the
        ' database queries below block the UI thread.
        Application.DoEvents()
        Try
            ' Counts the nodes added so far, so conRow - 1 is the grid row of the node just added.
            ' This holds only while each node is expanded as soon as it is added and children are
            ' added right after their parent, so rows appear in the order they are added.
            Dim conRow As Integer = 0
            ' Bold font used only for the department-level rows.
            Dim bcFont As New Font(newTreeDataValue.DefaultCellStyle.Font, FontStyle.Bold)
            ' Column 0 is the tree column that draws the hierarchy and holds node text; columns 1
            ' to 6 are plain text columns whose values come from the Nodes.Add calls below, in the
            ' same order.
            newTreeDataValue.Columns.AddRange(New DataGridViewColumn() {New AdvancedDataGridView.TreeGridColumn})
            newTreeDataValue.Columns(0).Name = "1"
            newTreeDataValue.Columns(0).HeaderText = "部门名称 "
            newTreeDataValue.Columns.AddRange(New DataGridViewColumn() {New DataGridViewTextBoxColumn})
            newTreeDataValue.Columns(1).Name = "2"
            newTreeDataValue.Columns(1).HeaderText = "预算额"
            ' Amount columns are right-aligned in both the header and the cells; the same four
            ' lines repeat for each amount column.
            newTreeDataValue.Columns(1).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            newTreeDataValue.Columns(1).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
            newTreeDataValue.Columns.AddRange(New DataGridViewColumn() {New DataGridViewTextBoxColumn})
            newTreeDataValue.Columns(2).Name = "3"
            newTreeDataValue.Columns(2).HeaderText = "锁定额"
            newTreeDataValue.Columns(2).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            newTreeDataValue.Columns(2).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
            newTreeDataValue.Columns.AddRange(New DataGridViewColumn() {New DataGridViewTextBoxColumn})
            newTreeDataValue.Columns(3).Name = "4"
            newTreeDataValue.Columns(3).HeaderText = "扣除额"
            newTreeDataValue.Columns(3).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            newTreeDataValue.Columns(3).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
            newTreeDataValue.Columns.AddRange(New DataGridViewColumn() {New DataGridViewTextBoxColumn})
            newTreeDataValue.Columns(4).Name = "5"
            newTreeDataValue.Columns(4).HeaderText = "总共使用额"
            newTreeDataValue.Columns(4).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            newTreeDataValue.Columns(4).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
            newTreeDataValue.Columns.AddRange(New DataGridViewColumn() {New DataGridViewTextBoxColumn})
            newTreeDataValue.Columns(5).Name = "6"
            newTreeDataValue.Columns(5).HeaderText = "可用预算"
            newTreeDataValue.Columns(5).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            newTreeDataValue.Columns(5).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
            newTreeDataValue.Columns.AddRange(New DataGridViewColumn() {New DataGridViewTextBoxColumn})
            newTreeDataValue.Columns(6).Name = "7"
            newTreeDataValue.Columns(6).HeaderText = "预算外费用"
            newTreeDataValue.Columns(6).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            newTreeDataValue.Columns(6).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight

            Dim yearValue As Integer
            ' A year that does not parse as an Integer exits here, after the columns are built, so
            ' the grid is left with headers and no rows.
            If Not Integer.TryParse(sYear, yearValue) Then Exit Sub

            Dim dsExecute As System.Data.DataSet = Nothing
            ' Loads execution rows for the year with a month above 0, dropping CANCEL and NO
            ' flags. CLOSE rows are kept here so the sums below can split them off: column 2 sums
            ' the non-CLOSE rows and column 3 the CLOSE rows.
            Dim strWhereExecute As String = "SELECT SUBJECTB_ID,BDE_ID, BDE_BC_ID, BDE_BILL_ID, BDE_FEE, BDE_BUDGET, BDE_AMOUNT, BDE_USER, BDE_DEPARTMENT, BDE_PROJECT, BDE_YEAR,BDE_MONTH, BILL_NO, BILL_FLAG FROM VBUDGET_EXECUTE where bill_flag not in ('CANCEL','NO') and BDE_YEAR=" & sYear & " and BDE_MONTH>0"

            dsExecute = DBBase.AppDB.getDataSet(sysParams, strWhereExecute)
            Dim dsOut As System.Data.DataSet = Nothing
            ' Loads bill content rows dated in the year, leaving out the listed flags and form
            ' codes, and only for subjects that have a budget line with a month above 0. Column 6
            ' later sums the rows whose subject is flagged ISBUDGET='N'.
            Dim strOutBudget As String = "select * from vbill_content_detail where bill_flag  not in ('no','cancel') and form_code not in ('jkd','bmysbzlr','zply') and year(BILLC_FACT_DATE)=" & sYear & " and SUBJECTB_ID in (SELECT BUDGETD_SUBJECT_BUDGET FROM TBUDGET_DATA WHERE (BUDGETD_YEAR =" & sYear & ") AND (BUDGETD_MONTH> 0))"
            dsOut = DBBase.AppDB.getDataSet(sysParams, strOutBudget)

            ' Set of departments already built, kept as "|id|id|". The leading pipe wraps every
            ' entry in pipes, so a search for "|A1|" in "|A1|A12|" matches only A1 and never a
            ' longer id.
            Dim strValue As String = "|"
            For Each trm As System.Data.DataRow In ds.Tables(0).Rows
                ' A department has one row in ds for each of its budget lines. Only its first row
                ' builds the department's subtree, so departments are shown in the order they
                ' first appear.
                If strValue.IndexOf("|" & trm("BUDGETD_DEPARTMENT").ToString() & "|") = -1 Then
                    strValue += trm("BUDGETD_DEPARTMENT").ToString() & "|"
                    ' Unlike the month and subject sums below, this filter has no month condition,
                    ' so every budget line of the department is counted here.
                    Dim strBudget As String = getSumResult(ds, "BUDGETD_DEPARTMENT='" & trm("BUDGETD_DEPARTMENT").ToString() & "'", "BUDGETD_AMOUNT", "", "", False)

                    ' The execution sums are returned as strings and go through CSng in the
                    ' Nodes.Add call, so they must convert to numbers or the Catch below is
                    ' reached.
                    Dim strExecute As String = getSumResult(dsExecute, "BDE_DEPARTMENT='" & trm("BUDGETD_DEPARTMENT").ToString() & "' and bill_flag not in ('CLOSE')", "BDE_AMOUNT", "", "", False)
                    Dim strExecuteClose As String = getSumResult(dsExecute, "BDE_DEPARTMENT='" & trm("BUDGETD_DEPARTMENT").ToString() & "' and bill_flag in ('CLOSE')", "BDE_AMOUNT", "", "", False)
                    Dim strOut As String = getSumResult(dsOut, "BILLC_SUBJECT_ISBUDGET='N' and BILLC_DEPARTMENT_BUDGET='" & trm("BUDGETD_DEPARTMENT").ToString() & "'", "BILLC_CURR_AMOUNT", "", "", False)

                    ' Total used is locked plus deducted, and available is budget minus both. For
                    ' example, budget 1000, locked 300 and deducted 200 give 500 used and 500
                    ' available. The values are worked out as Single and stored as text.
                    Dim nodes As AdvancedDataGridView.TreeGridNode = newTreeDataValue.Nodes.Add(trm("DEPARTMENT_NAME").ToString(), strBudget, strExecute, strExecuteClose, (CSng(strExecute) + CSng(strExecuteClose)).ToString(), (CSng(strBudget) - CSng(strExecute) - CSng(strExecuteClose)).ToString(), strOut)
                    nodes.DefaultCellStyle.BackColor = Color.FromArgb(255, 223, 223)
                    nodes.DefaultCellStyle.Font = bcFont
                    ' Image index 0 marks department rows; month rows use 1 and subject rows 2.
                    nodes.ImageIndex = 0
                    conRow += 1
                    ' Expanding right away keeps this node's children as the rows that follow it,
                    ' which conRow depends on.
                    nodes.Expand()
                    ' Each cell's Tag holds a SQL condition fragment scoped to this department and
                    ' year. Cell 5, the computed available amount, gets no Tag or tooltip.
                    newTreeDataValue.Rows(conRow - 1).Cells(0).Tag = " and DEPARTMENT_ID='" & trm("BUDGETD_DEPARTMENT").ToString() & "' and BDE_YEAR=" & sYear & " and BDE_MONTH=0"
                    newTreeDataValue.Rows(conRow - 1).Cells(0).ToolTipText = "双击查看相关数据"
                    newTreeDataValue.Rows(conRow - 1).Cells(1).Tag = " and bill_id in (select BUDGETD_BILL_ID from VBUDGET_DATA_NEW where BUDGETD_YEAR=" & sYear & " and  BUDGETD_DEPARTMENT='" & trm("BUDGETD_DEPARTMENT").ToString() & "')"
                    newTreeDataValue.Rows(conRow - 1).Cells(1).ToolTipText = "双击查看相关数据"
                    newTreeDataValue.Rows(conRow - 1).Cells(1).Style.BackColor = Color.OldLace
                    ' The Tag fragments for cells 2, 3 and 4 use the same flag split as the sums:
                    ' non-CLOSE, CLOSE only, and both together.
                    newTreeDataValue.Rows(conRow - 1).Cells(2).Tag = "and bill_id in (SELECT BDE_BILL_ID FROM VBUDGET_EXECUTE where bill_flag not in ('CANCEL','NO','CLOSE') and BDE_YEAR=" & sYear & " and BDE_DEPARTMENT='" & trm("BUDGETD_DEPARTMENT").ToString() & "')"
                    newTreeDataValue.Rows(conRow - 1).Cells(2).ToolTipText = "双击查看相关数据"
                    newTreeDataValue.Rows(conRow - 1).Cells(2).Style.BackColor = Color.AliceBlue
                    newTreeDataValue.Rows(conRow - 1).Cells(3).Tag = "and bill_id in (SELECT BDE_BILL_ID FROM VBUDGET_EXECUTE where bill_flag in ('CLOSE')  and BDE_YEAR=" & sYear & " and BDE_DEPARTMENT='" & trm("BUDGETD_DEPARTMENT").ToString() & "')"
                    newTreeDataValue.Rows(conRow - 1).Cells(3).ToolTipText = "双击查看相关数据"
                    newTreeDataValue.Rows(conRow - 1).Cells(3).Style.BackColor = Color.OldLace
                    newTreeDataValue.Rows(conRow - 1).Cells(4).Tag = "and bill_id in (SELECT BDE_BILL_ID FROM VBUDGET_EXECUTE where bill_flag not in ('CANCEL','NO') and BDE_YEAR=" & sYear & " and BDE_DEPARTMENT='" & trm("BUDGETD_DEPARTMENT").ToString() & "')"
                    newTreeDataValue.Rows(conRow - 1).Cells(4).ToolTipText = "双击查看相关数据"
                    newTreeDataValue.Rows(conRow - 1).Cells(4).Style.BackColor = Color.AliceBlue

                    ' The cell 6 fragment repeats the bill content filters used to load dsOut,
                    ' narrowed to off-budget subjects of this department.
                    newTreeDataValue.Rows(conRow - 1).Cells(6).Tag = "and bill_id in (select bill_id from vbill_content_detail where BILLC_SUBJECT_ISBUDGET='N' and bill_flag  not in ('no','cancel') and form_code not in ('jkd','bmysbzlr','zply') and year(BILLC_FACT_DATE)=" & sYear & " and BILLC_DEPARTMENT_BUDGET='" & trm("BUDGETD_DEPARTMENT").ToString() & "')"
                    newTreeDataValue.Rows(conRow - 1).Cells(6).ToolTipText = "双击查看相关数据"
                    newTreeDataValue.Rows(conRow - 1).Cells(6).Style.BackColor = Color.LightYellow
                    ' Available amounts are green by default.
                    newTreeDataValue.Rows(conRow - 1).Cells(5).Style.BackColor = Color.PaleGreen
                    newTreeDataValue.Rows(conRow - 1).Cells(5).Style.ForeColor = Color.Green
                    ' A negative available amount turns the amount and the name cell red. For
                    ' example, 1000 - 700 - 500 = -200 marks the row. IsNumeric guards the CSng on
                    ' the stored text.
                    If IsNumeric(newTreeDataValue.Rows(conRow - 1).Cells(5).Value.ToString()) Then
                        If CSng(newTreeDataValue.Rows(conRow - 1).Cells(5).Value.ToString()) < 0 Then
                            newTreeDataValue.Rows(conRow - 1).Cells(5).Style.BackColor = Color.PaleGreen
                            newTreeDataValue.Rows(conRow - 1).Cells(5).Style.ForeColor = Color.Red
                            newTreeDataValue.Rows(conRow - 1).Cells(0).Style.ForeColor = Color.Red
                            newTreeDataValue.Rows(conRow - 1).Cells(0).Style.BackColor = Color.PaleGreen

                        End If
                    End If
                    ' Selects this department's budget lines with a month above 0, which are used
                    ' to build one node for each distinct month.
                    Dim strWhereSum As String = "BUDGETD_DEPARTMENT='" & trm("BUDGETD_DEPARTMENT").ToString() & "' and BUDGETD_MONTH>0"
                    ' Both sets are reset for each department, so months and month-subject pairs
                    ' are only kept unique within one department.
                    Dim strSumMonth As String = "|"
                    Dim strSumMonthSubject As String = "|"
                    Dim arrRow() As System.Data.DataRow = ds.Tables(0).Select(strWhereSum)
                    For Each trmSub As System.Data.DataRow In arrRow
                        ' Visits each month once, in the order months first appear among the
                        ' department's rows.
                        If strSumMonth.IndexOf("|" & trmSub("BUDGETD_MONTH").ToString() & "|") = -1 Then
                            strSumMonth += trmSub("BUDGETD_MONTH").ToString() & "|"
                            ' Month-level sums use the department filters with the month added;
                            ' the execution filters compare BDE_MONTH to the budget month.
                            Dim strBudgetMonth As String = getSumResult(ds, "budgetd_month=" & trmSub("BUDGETD_MONTH").ToString() & " and BUDGETD_DEPARTMENT='" & trm("BUDGETD_DEPARTMENT").ToString() & "'", "BUDGETD_AMOUNT", "", "", False)
                            Dim strExecuteMonth As String = getSumResult(dsExecute, "BDE_MONTH=" & trmSub("BUDGETD_MONTH").ToString() & " and BDE_DEPARTMENT='" & trm("BUDGETD_DEPARTMENT").ToString() & "' and bill_flag not in ('CLOSE')", "BDE_AMOUNT", "", "", False)
                            Dim strExecuteCloseMonth As String = getSumResult(dsExecute, "BDE_MONTH=" & trmSub("BUDGETD_MONTH").ToString() & " and BDE_DEPARTMENT='" & trm("BUDGETD_DEPARTMENT").ToString() & "' and bill_flag in ('CLOSE')", "BDE_AMOUNT", "", "", False)
                            Dim strOutMonth As String = getSumResult(dsOut, "BUDGETD_MONTH=" & trmSub("BUDGETD_MONTH").ToString() & " and BILLC_SUBJECT_ISBUDGET='N' and BILLC_DEPARTMENT_BUDGET='" & trm("BUDGETD_DEPARTMENT").ToString() & "'", "BILLC_CURR_AMOUNT", "", "", False)
                            ' Node text is the month number with the month character added; the
                            ' amount columns are worked out as on the department row.
                            Dim nodesMonth As AdvancedDataGridView.TreeGridNode = nodes.Nodes.Add(trmSub("BUDGETD_MONTH").ToString() & "月", strBudgetMonth, strExecuteMonth, strExecuteCloseMonth, (CSng(strExecuteMonth) + CSng(strExecuteCloseMonth)).ToString(), (CSng(strBudgetMonth) - CSng(strExecuteMonth) - CSng(strExecuteCloseMonth)).ToString(), strOutMonth)
                            nodesMonth.DefaultCellStyle.BackColor = Color.FromArgb(225, 224, 192)
                            nodesMonth.ImageIndex = 1
                            nodesMonth.DefaultCellStyle.ForeColor = Color.Black
                            conRow += 1
                            nodesMonth.Expand()
                            ' Month-row Tags add the month to each department fragment.
                            newTreeDataValue.Rows(conRow - 1).Cells(0).Tag = "and budgetd_month=" & trmSub("BUDGETD_MONTH").ToString() & " and DEPARTMENT_ID='" & trm("BUDGETD_DEPARTMENT").ToString() & "' and BDE_YEAR=" & sYear & " and BDE_MONTH=0"
                            newTreeDataValue.Rows(conRow - 1).Cells(0).ToolTipText = "双击查看相关数据"
                            newTreeDataValue.Rows(conRow - 1).Cells(1).Tag = " and bill_id in (select BUDGETD_BILL_ID from VBUDGET_DATA_NEW where BUDGETD_YEAR=" & sYear & " and  BUDGETD_DEPARTMENT='" & trm("BUDGETD_DEPARTMENT").ToString() & "' and BUDGETD_MONTH=" & trmSub("BUDGETD_MONTH").ToString() & ")"
                            newTreeDataValue.Rows(conRow - 1).Cells(1).ToolTipText = "双击查看相关数据"

                            newTreeDataValue.Rows(conRow - 1).Cells(2).Tag = "and bill_id in (SELECT BDE_BILL_ID FROM VBUDGET_EXECUTE where bill_flag not in ('CANCEL','NO','CLOSE') and BDE_YEAR=" & sYear & " and BDE_DEPARTMENT='" & trm("BUDGETD_DEPARTMENT").ToString() & "' and BDE_MONTH=" & trmSub("BUDGETD_MONTH").ToString() & ")"
                            newTreeDataValue.Rows(conRow - 1).Cells(2).ToolTipText = "双击查看相关数据"
                            newTreeDataValue.Rows(conRow - 1).Cells(3).Tag = "and bill_id in (SELECT BDE_BILL_ID FROM VBUDGET_EXECUTE where bill_flag  in ('CLOSE')  and BDE_YEAR=" & sYear & " and BDE_DEPARTMENT='" & trm("BUDGETD_DEPARTMENT").ToString() & "' and BDE_MONTH=" & trmSub("BUDGETD_MONTH").ToString() & ")"
                            newTreeDataValue.Rows(conRow - 1).Cells(3).ToolTipText = "双击查看相关数据"
                            newTreeDataValue.Rows(conRow - 1).Cells(4).Tag = "and bill_id in (SELECT BDE_BILL_ID FROM VBUDGET_EXECUTE where bill_flag not in ('CANCEL','NO') and BDE_YEAR=" & sYear & " and BDE_DEPARTMENT='" & trm("BUDGETD_DEPARTMENT").ToString() & "' and BDE_MONTH=" & trmSub("BUDGETD_MONTH").ToString() & ")"
                            newTreeDataValue.Rows(conRow - 1).Cells(4).ToolTipText = "双击查看相关数据"
                            newTreeDataValue.Rows(conRow - 1).Cells(6).Tag = "and bill_id in (select bill_id from vbill_content_detail where BILLC_SUBJECT_ISBUDGET='N' and bill_flag  not in ('no','cancel') and form_code not in ('jkd','bmysbzlr','zply') and year(BILLC_FACT_DATE)=" & sYear & " and BILLC_DEPARTMENT_BUDGET='" & trm("BUDGETD_DEPARTMENT").ToString() & "' and BUDGETD_MONTH=" & trmSub("BUDGETD_MONTH").ToString() & ")"
                            newTreeDataValue.Rows(conRow - 1).Cells(6).ToolTipText = "双击查看相关数据"
                            ' Same negative check as the department row, applied to the month row
                            ' just added.
                            If IsNumeric(newTreeDataValue.Rows(conRow - 1).Cells(5).Value.ToString()) Then
                                If CSng(newTreeDataValue.Rows(conRow - 1).Cells(5).Value.ToString()) < 0 Then
                                    newTreeDataValue.Rows(conRow - 1).Cells(5).Style.BackColor = Color.PaleGreen
                                    newTreeDataValue.Rows(conRow - 1).Cells(5).Style.ForeColor = Color.Red
                                    newTreeDataValue.Rows(conRow - 1).Cells(0).Style.ForeColor = Color.Red
                                    newTreeDataValue.Rows(conRow - 1).Cells(0).Style.BackColor = Color.PaleGreen

                                End If
                            End If

                            ' All budget lines of this department in this month, used to build one
                            ' subject node for each distinct subject.
                            Dim strWhereSum1 As String = "BUDGETD_DEPARTMENT='" & trm("BUDGETD_DEPARTMENT").ToString() & "' and BUDGETD_MONTH=" & trmSub("BUDGETD_MONTH").ToString()
                            Dim arrRowSbj As System.Data.DataRow() = ds.Tables(0).Select(strWhereSum1)
                            For Each trmSub1 As System.Data.DataRow In arrRowSbj
                                ' The key joins the subject id and the month with a tab between them,
                                ' and strSumMonthSubject is never reset between months. The month
                                ' in the key is what lets one subject appear again under each
                                ' month.
                                If strSumMonthSubject.IndexOf("|" & trmSub1("BUDGETD_SUBJECT_BUDGET").ToString() & vbTab & trmSub("BUDGETD_MONTH").ToString() & "|") = -1 Then
                                    ' For example, subject S1 in month 3 adds "S1", a tab, "3" and
                                    ' a pipe, so the set contains that subject and month wrapped
                                    ' in pipes.
                                    strSumMonthSubject += trmSub1("BUDGETD_SUBJECT_BUDGET").ToString() & vbTab & trmSub("BUDGETD_MONTH").ToString() & "|"
                                    ' Subject-level sums filter on month, subject and department.
                                    ' The execution and bill content rows match the budget subject
                                    ' through SUBJECTB_ID.
                                    Dim strBudgetMonthSubject As String = getSumResult(ds, "budgetd_month=" & trmSub("BUDGETD_MONTH").ToString() & " and BUDGETD_SUBJECT_BUDGET='" & trmSub1("BUDGETD_SUBJECT_BUDGET").ToString() & "' and BUDGETD_DEPARTMENT='" & trm("BUDGETD_DEPARTMENT").ToString() & "'", "BUDGETD_AMOUNT", "", "", False)
                                    Dim strExecuteMonthSubject As String = getSumResult(dsExecute, "BDE_MONTH=" & trmSub("BUDGETD_MONTH").ToString() & " and SUBJECTB_ID='" & trmSub1("BUDGETD_SUBJECT_BUDGET").ToString() & "' and BDE_DEPARTMENT='" & trm("BUDGETD_DEPARTMENT").ToString() & "' and bill_flag not in ('CLOSE')", "BDE_AMOUNT", "", "", False)
                                    Dim strExecuteMonthSubjectClose As String = getSumResult(dsExecute, "BDE_MONTH=" & trmSub("BUDGETD_MONTH").ToString() & " and SUBJECTB_ID='" & trmSub1("BUDGETD_SUBJECT_BUDGET").ToString() & "' and BDE_DEPARTMENT='" & trm("BUDGETD_DEPARTMENT").ToString() & "' and bill_flag in ('CLOSE')", "BDE_AMOUNT", "", "", False)
                                    Dim strOutSubject As String = getSumResult(dsOut, "BUDGETD_MONTH=" & trmSub("BUDGETD_MONTH").ToString() & " and SUBJECTB_ID='" & trmSub1("BUDGETD_SUBJECT_BUDGET").ToString() & "' and BILLC_SUBJECT_ISBUDGET='N' and BILLC_DEPARTMENT_BUDGET='" & trm("BUDGETD_DEPARTMENT").ToString() & "'", "BILLC_CURR_AMOUNT", "", "", False)

                                    ' The node text is SUBJECTB_NAME from the first budget line of
                                    ' this subject in the month; later lines of the same subject
                                    ' only add to the sums.
                                    Dim nodesSubject As AdvancedDataGridView.TreeGridNode = nodesMonth.Nodes.Add(trmSub1("SUBJECTB_NAME").ToString(), strBudgetMonthSubject, strExecuteMonthSubject, strExecuteMonthSubjectClose, (CSng(strExecuteMonthSubject) + CSng(strExecuteMonthSubjectClose)).ToString(), (CSng(strBudgetMonthSubject) - CSng(strExecuteMonthSubject) - CSng(strExecuteMonthSubjectClose)).ToString(), strOutSubject)

                                    nodesSubject.DefaultCellStyle.BackColor = Color.FromArgb(204, 255, 204)
                                    nodesSubject.ImageIndex = 2
                                    nodesSubject.DefaultCellStyle.ForeColor = Color.Black
                                    conRow += 1
                                    nodesSubject.Expand()

                                    ' The cell 1 fragment filters by department and subject but
                                    ' not by month, while the fragments for cells 2 to 4 and 6
                                    ' also filter by month.
                                    newTreeDataValue.Rows(conRow - 1).Cells(0).Tag = "budgetd_month=" & trmSub("BUDGETD_MONTH").ToString() & " and SUBJECTB_ID='" & trmSub1("BUDGETD_SUBJECT_BUDGET").ToString() & "' and DEPARTMENT_ID='" & trm("BUDGETD_DEPARTMENT").ToString() & "' and BDE_YEAR=" & sYear & " and BDE_MONTH=0"
                                    newTreeDataValue.Rows(conRow - 1).Cells(0).ToolTipText = "双击查看相关数据"
                                    newTreeDataValue.Rows(conRow - 1).Cells(1).Tag = " and bill_id in (select BUDGETD_BILL_ID from VBUDGET_DATA_NEW where BUDGETD_YEAR=" & sYear & " and  BUDGETD_DEPARTMENT='" & trm("BUDGETD_DEPARTMENT").ToString() & "' and BUDGETD_SUBJECT_BUDGET='" & trmSub1("BUDGETD_SUBJECT_BUDGET").ToString() & "')"
                                    newTreeDataValue.Rows(conRow - 1).Cells(1).ToolTipText = "双击查看相关数据"
                                    newTreeDataValue.Rows(conRow - 1).Cells(2).Tag = "and bill_id in (SELECT BDE_BILL_ID FROM VBUDGET_EXECUTE where bill_flag not in ('CANCEL','NO','CLOSE') and BDE_YEAR=" & sYear & " and BDE_DEPARTMENT='" & trm("BUDGETD_DEPARTMENT").ToString() & "' and SUBJECTB_ID='" & trmSub1("BUDGETD_SUBJECT_BUDGET").ToString() & "'and BDE_MONTH=" & trmSub("BUDGETD_MONTH").ToString() & ")"
                                    newTreeDataValue.Rows(conRow - 1).Cells(2).ToolTipText = "双击查看相关数据"
                                    newTreeDataValue.Rows(conRow - 1).Cells(3).Tag = "and bill_id in (SELECT BDE_BILL_ID FROM VBUDGET_EXECUTE where bill_flag  in ('CLOSE')  and BDE_YEAR=" & sYear & " and BDE_DEPARTMENT='" & trm("BUDGETD_DEPARTMENT").ToString() & "' and SUBJECTB_ID='" & trmSub1("BUDGETD_SUBJECT_BUDGET").ToString() & "'and BDE_MONTH=" & trmSub("BUDGETD_MONTH").ToString() & ")"
                                    newTreeDataValue.Rows(conRow - 1).Cells(3).ToolTipText = "双击查看相关数据"
                                    newTreeDataValue.Rows(conRow - 1).Cells(4).Tag = "and bill_id in (SELECT BDE_BILL_ID FROM VBUDGET_EXECUTE where bill_flag not in ('CANCEL','NO') and BDE_YEAR=" & sYear & " and BDE_DEPARTMENT='" & trm("BUDGETD_DEPARTMENT").ToString() & "' and SUBJECTB_ID='" & trmSub1("BUDGETD_SUBJECT_BUDGET").ToString() & "'and BDE_MONTH=" & trmSub("BUDGETD_MONTH").ToString() & ")"
                                    newTreeDataValue.Rows(conRow - 1).Cells(4).ToolTipText = "双击查看相关数据"
                                    newTreeDataValue.Rows(conRow - 1).Cells(6).Tag = "and bill_id in (select bill_id from vbill_content_detail where BILLC_SUBJECT_ISBUDGET='N' and bill_flag  not in ('no','cancel') and form_code not in ('jkd','bmysbzlr','zply') and year(BILLC_FACT_DATE)=" & sYear & " and BILLC_DEPARTMENT_BUDGET='" & trm("BUDGETD_DEPARTMENT").ToString() & "' and SUBJECTB_ID='" & trmSub1("BUDGETD_SUBJECT_BUDGET").ToString() & "' and BUDGETD_MONTH=" & trmSub("BUDGETD_MONTH").ToString() & ")"
                                    newTreeDataValue.Rows(conRow - 1).Cells(6).ToolTipText = "双击查看相关数据"
                                    ' Same negative check, applied to the subject row.
                                    If IsNumeric(newTreeDataValue.Rows(conRow - 1).Cells(5).Value.ToString()) Then
                                        If CSng(newTreeDataValue.Rows(conRow - 1).Cells(5).Value.ToString()) < 0 Then
                                            newTreeDataValue.Rows(conRow - 1).Cells(5).Style.BackColor = Color.PaleGreen
                                            newTreeDataValue.Rows(conRow - 1).Cells(5).Style.ForeColor = Color.Red
                                            newTreeDataValue.Rows(conRow - 1).Cells(0).Style.ForeColor = Color.Red
                                            newTreeDataValue.Rows(conRow - 1).Cells(0).Style.BackColor = Color.PaleGreen
                                        End If
                                    End If
                                End If


                            Next
                        End If

                    Next

                End If

            Next

            ' Set only after the whole tree is built, so it is skipped when an exception stops the
            ' fill.
            newTreeDataValue.Columns(0).Width = 120
        Catch ex As Exception
            ' Any failure while querying or building shows only its message; rows added before the
            ' failure stay in the grid.
            MessageBox.Show(ex.Message)
        End Try
    End Sub

End Class
