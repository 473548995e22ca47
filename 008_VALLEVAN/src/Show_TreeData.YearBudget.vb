' Builds a two-level budget report in the tree grid newTreeDataValue for one year, with a
' department row on top and a row for each of its budget subjects underneath. Budget amounts come
' from the caller's dataset. Execution amounts come from VBUDGET_EXECUTE and outside-budget bill
' lines from vbill_content_detail, both queried once through DBBase.AppDB.getDataSet. Each figure
' is reduced with getSumResult using a row filter. Every clickable cell also gets a SQL condition
' fragment in its Tag, scoped to the row's year, department and subject.
Imports DBBase
Imports System.Windows.Forms
Imports System.Drawing
Imports AdvancedDataGridView


Partial Public Class Show_TreeData

    ''' <summary>
    ''' Expects ds.Tables(0) to carry BUDGETD_DEPARTMENT, DEPARTMENT_NAME, BUDGETD_AMOUNT,
    ''' BUDGETD_MONTH, BUDGETD_SUBJECT_BUDGET and SUBJECTB_NAME columns. sYear must parse as an
    ''' integer, and sRoles is only searched for one role id. Any exception inside the Try is
    ''' swallowed, so a failure leaves the grid with whatever columns and rows were added before it.
    ''' </summary>
    Private Sub TreeData_YSSJTJBB(ByVal sysParams As String(), ByVal ds As DataSet, ByVal sYear As String, ByVal sRoles As String)
        Dim sql As String
        Dim MYds As DataSet
        Dim iCount As Integer
        Dim fontValue As Font
        Dim sl As String
        Dim sl1 As String
        Dim sYSNDJE As String
        Dim sYSNFYHJ As String
        Dim sYSWFY As String
        Dim sZJFY As String
        Dim arr() As DataRow

        Dim sZCFY As String   '20200817
        Dim sSum As String

        ' Rows and columns are cleared first, so repeated calls rebuild the grid from scratch
        ' instead of appending to the previous report.
        With newTreeDataValue
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
            .Rows.Clear()
            .Columns.Clear()

            ' Keeps the caller's budget dataset on the grid itself, alongside the per-cell Tag
            ' conditions set below.
            newTreeDataValue.Tag = ds

            ' Lets pending UI messages run so the cleared grid can repaint before the database
            ' queries block the thread.
            Application.DoEvents()

            Try
                iCount = 0

                ' One bold font is created up front and shared by every department row, rather
                ' than one per row.
                fontValue = New Font(newTreeDataValue.DefaultCellStyle.Font, FontStyle.Bold)

                '加载一级树
                .Columns.AddRange(New DataGridViewColumn() {New AdvancedDataGridView.TreeGridColumn()})
                ' Column 0 is a TreeGridColumn, which draws the expand/collapse tree; columns 1 to
                ' 7 are plain right-aligned numeric text columns whose order matches the argument
                ' order of the Nodes.Add calls below.
                newTreeDataValue.Columns(0).Name = "1"
                newTreeDataValue.Columns(0).HeaderText = "部门名称 "

                .Columns.AddRange(New DataGridViewColumn() {New DataGridViewTextBoxColumn()})
                newTreeDataValue.Columns(1).Name = "2"
                newTreeDataValue.Columns(1).HeaderText = "预算额"
                newTreeDataValue.Columns(1).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                newTreeDataValue.Columns(1).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight

                .Columns.AddRange(New DataGridViewColumn() {New DataGridViewTextBoxColumn()})
                newTreeDataValue.Columns(2).Name = "3"
                newTreeDataValue.Columns(2).HeaderText = "在途费用"
                newTreeDataValue.Columns(2).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                newTreeDataValue.Columns(2).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight

                .Columns.AddRange(New DataGridViewColumn() {New DataGridViewTextBoxColumn()})
                newTreeDataValue.Columns(3).Name = "4"
                newTreeDataValue.Columns(3).HeaderText = "已付费用"
                newTreeDataValue.Columns(3).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                newTreeDataValue.Columns(3).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight

                .Columns.AddRange(New DataGridViewColumn() {New DataGridViewTextBoxColumn()})
                newTreeDataValue.Columns(4).Name = "5"
                newTreeDataValue.Columns(4).HeaderText = "预算内费用合计"
                newTreeDataValue.Columns(4).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                newTreeDataValue.Columns(4).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight

                .Columns.AddRange(New DataGridViewColumn() {New DataGridViewTextBoxColumn()})
                newTreeDataValue.Columns(5).Name = "6"
                newTreeDataValue.Columns(5).HeaderText = "可用预算"
                newTreeDataValue.Columns(5).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                newTreeDataValue.Columns(5).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight

                ' Column 6 is only filled with a real value for users holding the role checked
                ' below; otherwise it shows "0".
                .Columns.AddRange(New DataGridViewColumn() {New DataGridViewTextBoxColumn()}) '20200817
                newTreeDataValue.Columns(6).Name = "7"
                newTreeDataValue.Columns(6).HeaderText = "预算外费用"
                newTreeDataValue.Columns(6).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                newTreeDataValue.Columns(6).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight '20200817

                .Columns.AddRange(New DataGridViewColumn() {New DataGridViewTextBoxColumn()})
                newTreeDataValue.Columns(7).Name = "8"
                newTreeDataValue.Columns(7).HeaderText = "总计费用"
                newTreeDataValue.Columns(7).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                newTreeDataValue.Columns(7).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight

                MYds = Nothing
                ' Round-tripping through Integer.Parse means only a plain integer is concatenated
                ' into the SQL text. For example, " 2021 " becomes "2021", while non-numeric input
                ' throws and ends in the Catch.
                sYear = Integer.Parse(sYear, Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture)
                ' One query fetches every year-level (month 0) execution row not flagged CANCEL or
                ' NO. The loops then split it in memory: flag CLOSE feeds column 3, and all other
                ' flags feed column 2.
                sql = "SELECT SUBJECTB_ID,BDE_ID, BDE_BC_ID, BDE_BILL_ID, BDE_FEE, BDE_BUDGET, BDE_AMOUNT, BDE_USER, BDE_DEPARTMENT, BDE_PROJECT, BDE_YEAR,BDE_MONTH, BILL_NO, BILL_FLAG FROM VBUDGET_EXECUTE where bill_flag not in ('CANCEL','NO') and BDE_YEAR=" & sYear & " and BDE_MONTH=0"
                MYds = DBBase.AppDB.getDataSet(sysParams, sql)

                Dim ds1 As DataSet
                Dim strSql As String
                ds1 = Nothing
                ' Bill lines for the year, by fact date, excluding three form codes and limited to
                ' subjects that have month-0 budget data that year; the loops sum
                ' BILLC_CURR_AMOUNT from it for column 6.
                strSql = "select * from vbill_content_detail where bill_flag  not in ('no','cancel') and form_code not in ('jkd','bmysbzlr','zply') and year(BILLC_FACT_DATE)=" & sYear & " and SUBJECTB_ID in (SELECT BUDGETD_SUBJECT_BUDGET FROM TBUDGET_DATA WHERE (BUDGETD_YEAR =" & sYear & ") AND (BUDGETD_MONTH = 0))"
                ds1 = DBBase.AppDB.getDataSet(sysParams, strSql)


                sl = ""
                ' The outer loop yields one top-level node per distinct department in the order
                ' departments first appear in ds.
                For Each dr As DataRow In ds.Tables(0).Rows
                    ' Deduplicates with a pipe-delimited list. With sl = "A|B|", checking B
                    ' searches "|A|B|" for "|B|", finds it and skips the row. The leading pipe
                    ' keeps "AB" from matching inside another id.
                    If ("|" & sl).IndexOf("|" & dr("BUDGETD_DEPARTMENT").ToString & "|") = -1 Then
                        sl = sl & dr("BUDGETD_DEPARTMENT").ToString & "|"
                        Dim sDeptId As String = dr("BUDGETD_DEPARTMENT").ToString.Replace("'", "''")
                        ' Column 1 value: the department's BUDGETD_AMOUNT over all its rows in ds,
                        ' regardless of month.
                        sYSNDJE = getSumResult(ds, "BUDGETD_DEPARTMENT='" & dr("BUDGETD_DEPARTMENT").ToString & "'", "BUDGETD_AMOUNT", "", "", False)
                        ' Column 2 value: execution amounts for this department whose flag is
                        ' anything but CLOSE, within the already-filtered MYds.
                        sYSNFYHJ = getSumResult(MYds, "BDE_DEPARTMENT='" & dr("BUDGETD_DEPARTMENT").ToString & "' and bill_flag not in ('CLOSE')", "BDE_AMOUNT", "", "", False)
                        ' Column 3 value: the same execution rows restricted to flag CLOSE.
                        sZCFY = getSumResult(MYds, "BDE_DEPARTMENT='" & dr("BUDGETD_DEPARTMENT").ToString & "' and bill_flag in ('CLOSE')", "BDE_AMOUNT", "", "", False)
                        sZJFY = "0"
                        ' Outside-budget spending is only computed when sRoles contains this role
                        ' id. Without it sZJFY stays "0" and column 7 equals column 4.
                        If sRoles.IndexOf("eb379d69-6dd1-496e-9c97-c2560cda196f") > -1 Then
                            sZJFY = getSumResult(ds1, "BILLC_SUBJECT_ISBUDGET='N' and BILLC_DEPARTMENT_BUDGET='" & dr("BUDGETD_DEPARTMENT").ToString & "'", "BILLC_CURR_AMOUNT", "", "", False)
                        End If
                        ' Column 7 adds all three spend figures. For example, 100 in column 2, 50
                        ' in column 3 and 20 in column 6 give 170. The strings are converted to
                        ' Single, so getSumResult must return numeric text.
                        sSum = (CType(sYSNFYHJ, Single) + CType(sZCFY, Single) + CType(sZJFY, Single)).ToString
                        ' Column 4 is column 2 plus column 3, and column 5 is column 1 minus both.
                        ' With a budget of 1000, 100 and 50 give 150 and 850; column 5 goes
                        ' negative when spending exceeds the budget.
                        Dim yaTreeNode1 As TreeGridNode = .Nodes.Add(dr("DEPARTMENT_NAME").ToString, sYSNDJE, sYSNFYHJ, sZCFY, (CType(sYSNFYHJ, Single) + CType(sZCFY, Single)).ToString, (CType(sYSNDJE, Single) - CType(sYSNFYHJ, Single) - CType(sZCFY, Single)).ToString, sZJFY, sSum)
                        ' Department rows are tinted and bolded to stand apart from the subject
                        ' rows added under them.
                        yaTreeNode1.DefaultCellStyle.BackColor = Color.FromArgb(255, 223, 223)
                        yaTreeNode1.DefaultCellStyle.Font = fontValue
                        yaTreeNode1.ImageIndex = 0
                        iCount += 1
                        ' Expanding at once makes each child's grid row appear directly after its
                        ' parent as it is added. That keeps row index iCount - 1 pointing at the
                        ' node just created; a collapsed node would break this mapping.
                        yaTreeNode1.Expand()
                        ' Each Tag holds a SQL condition fragment for this department and year,
                        ' and the tooltip invites a double-click. sDeptId has single quotes
                        ' doubled so the id stays one SQL string literal.
                        newTreeDataValue.Rows(iCount - 1).Cells(0).Tag = " and DEPARTMENT_ID='" & sDeptId & "' and BDE_YEAR=" & sYear & " and BDE_MONTH=0"
                        newTreeDataValue.Rows(iCount - 1).Cells(0).ToolTipText = "双击查看相关数据"

                        ' Column 1 condition selects bills whose ids appear in VBUDGET_DATA_NEW
                        ' for this department and year.
                        newTreeDataValue.Rows(iCount - 1).Cells(1).Tag = " and bill_id in (select BUDGETD_BILL_ID from VBUDGET_DATA_NEW where BUDGETD_YEAR=" & sYear & " and  BUDGETD_DEPARTMENT='" & sDeptId & "')"
                        newTreeDataValue.Rows(iCount - 1).Cells(1).ToolTipText = "双击查看相关数据"
                        newTreeDataValue.Rows(iCount - 1).Cells(1).Style.BackColor = Color.OldLace

                        ' Column 2 condition mirrors the non-CLOSE execution filter used for the
                        ' column 2 figure, applied at the database rather than in memory.
                        newTreeDataValue.Rows(iCount - 1).Cells(2).Tag = "and bill_id in (SELECT BDE_BILL_ID FROM VBUDGET_EXECUTE where bill_flag not in ('CANCEL','NO','CLOSE') and BDE_YEAR=" & sYear & " and BDE_DEPARTMENT='" & sDeptId & "')"
                        newTreeDataValue.Rows(iCount - 1).Cells(2).ToolTipText = "双击查看相关数据"
                        newTreeDataValue.Rows(iCount - 1).Cells(2).Style.BackColor = Color.AliceBlue

                        newTreeDataValue.Rows(iCount - 1).Cells(3).Tag = "and bill_id in (SELECT BDE_BILL_ID FROM VBUDGET_EXECUTE where bill_flag in ('CLOSE')  and BDE_YEAR=" & sYear & " and BDE_DEPARTMENT='" & sDeptId & "')"
                        newTreeDataValue.Rows(iCount - 1).Cells(3).ToolTipText = "双击查看相关数据"
                        newTreeDataValue.Rows(iCount - 1).Cells(3).Style.BackColor = Color.OldLace

                        ' Column 4 condition covers both CLOSE and non-CLOSE execution bills,
                        ' matching column 4 being the sum of columns 2 and 3.
                        newTreeDataValue.Rows(iCount - 1).Cells(4).Tag = "and bill_id in (SELECT BDE_BILL_ID FROM VBUDGET_EXECUTE where bill_flag not in ('CANCEL','NO') and BDE_YEAR=" & sYear & " and BDE_DEPARTMENT='" & sDeptId & "')"
                        newTreeDataValue.Rows(iCount - 1).Cells(4).ToolTipText = "双击查看相关数据"
                        newTreeDataValue.Rows(iCount - 1).Cells(4).Style.BackColor = Color.AliceBlue

                        ' Column 6 condition repeats the bill-line filters of the ds1 query for
                        ' this department and outside-budget lines. It is set even when the role
                        ' check left the figure at "0".
                        newTreeDataValue.Rows(iCount - 1).Cells(6).Tag = "and bill_id in (select bill_id from vbill_content_detail where BILLC_SUBJECT_ISBUDGET='N' and bill_flag  not in ('no','cancel') and form_code not in ('jkd','bmysbzlr','zply') and year(BILLC_FACT_DATE)=" & sYear & " and BILLC_DEPARTMENT_BUDGET='" & sDeptId & "')"
                        newTreeDataValue.Rows(iCount - 1).Cells(6).ToolTipText = "双击查看相关数据"
                        newTreeDataValue.Rows(iCount - 1).Cells(6).Style.BackColor = Color.LightYellow

                        ' Column 5 has no Tag, only green styling; column 7 gets neither.
                        newTreeDataValue.Rows(iCount - 1).Cells(5).Style.BackColor = Color.PaleGreen
                        newTreeDataValue.Rows(iCount - 1).Cells(5).Style.ForeColor = Color.Green


                        ' Subject rows come only from month-0 budget rows of this department, so
                        ' other months add no extra subjects.
                        sYSWFY = "BUDGETD_DEPARTMENT='" & dr("BUDGETD_DEPARTMENT").ToString & "' and BUDGETD_MONTH=0"
                        sl1 = ""
                        arr = ds.Tables(0).Select(sYSWFY)
                        For Each dr1 As DataRow In arr
                            ' Same pipe-list deduplication as the department loop, but reset per
                            ' department, so one subject can appear under several departments.
                            If ("|" & sl1).IndexOf("|" & dr1("BUDGETD_SUBJECT_BUDGET").ToString & "|") = -1 Then
                                sl1 = sl1 & dr1("BUDGETD_SUBJECT_BUDGET").ToString & "|"
                                Dim sSubjectId As String = dr1("BUDGETD_SUBJECT_BUDGET").ToString.Replace("'", "''")
                                ' Each subject figure uses the department filter plus a subject
                                ' filter. In MYds and ds1 the subject is matched on SUBJECTB_ID,
                                ' while in ds it is matched on BUDGETD_SUBJECT_BUDGET.
                                sYSNDJE = getSumResult(ds, "BUDGETD_SUBJECT_BUDGET='" & dr1("BUDGETD_SUBJECT_BUDGET").ToString & "' and BUDGETD_DEPARTMENT='" & dr("BUDGETD_DEPARTMENT").ToString & "'", "BUDGETD_AMOUNT", "", "", False)
                                sYSNFYHJ = getSumResult(MYds, "SUBJECTB_ID='" & dr1("BUDGETD_SUBJECT_BUDGET").ToString & "' and BDE_DEPARTMENT='" & dr("BUDGETD_DEPARTMENT").ToString & "' and bill_flag not in ('CLOSE')", "BDE_AMOUNT", "", "", False)
                                'zcfy
                                sZCFY = getSumResult(MYds, "SUBJECTB_ID='" & dr1("BUDGETD_SUBJECT_BUDGET").ToString & "' and BDE_DEPARTMENT='" & dr("BUDGETD_DEPARTMENT").ToString & "' and bill_flag in ('CLOSE')", "BDE_AMOUNT", "", "", False)
                                sZJFY = "0"
                                ' The same role gate applies per subject, so hidden outside-budget
                                ' amounts stay zero at both levels.
                                If sRoles.IndexOf("eb379d69-6dd1-496e-9c97-c2560cda196f") > -1 Then
                                    sZJFY = getSumResult(ds1, "SUBJECTB_ID='" & dr1("BUDGETD_SUBJECT_BUDGET").ToString & "' and BILLC_SUBJECT_ISBUDGET='N' and BILLC_DEPARTMENT_BUDGET='" & dr("BUDGETD_DEPARTMENT").ToString & "'", "BILLC_CURR_AMOUNT", "", "", False)
                                End If

                                sSum = (CType(sYSNFYHJ, Single) + CType(sZCFY, Single) + CType(sZJFY, Single)).ToString
                                ' Adding through yaTreeNode1.Nodes nests the subject under its
                                ' expanded department, so its row follows the parent's row and the
                                ' earlier subjects.
                                Dim yaTreeNode2 As TreeGridNode = yaTreeNode1.Nodes.Add(dr1("SUBJECTB_NAME").ToString, sYSNDJE, sYSNFYHJ, sZCFY, (CType(sYSNFYHJ, Single) + CType(sZCFY, Single)).ToString, (CType(sYSNDJE, Single) - CType(sYSNFYHJ, Single) - CType(sZCFY, Single)).ToString, sZJFY, sSum)
                                yaTreeNode2.DefaultCellStyle.BackColor = Color.FromArgb(204, 255, 204)
                                yaTreeNode2.ImageIndex = 2
                                yaTreeNode2.DefaultCellStyle.ForeColor = Color.Black
                                ' Incremented after every node add, department or subject, so
                                ' iCount - 1 remains the index of the newest grid row.
                                iCount += 1
                                yaTreeNode2.Expand()

                                ' Subject-level Tags repeat the department conditions with an
                                ' added SUBJECTB_ID or BUDGETD_SUBJECT_BUDGET clause using the
                                ' escaped sSubjectId.
                                newTreeDataValue.Rows(iCount - 1).Cells(0).Tag = "and SUBJECTB_ID='" & sSubjectId & "' and DEPARTMENT_ID='" & sDeptId & "' and BDE_YEAR=" & sYear & " and BDE_MONTH=0"
                                newTreeDataValue.Rows(iCount - 1).Cells(0).ToolTipText = "双击查看相关数据"
                                newTreeDataValue.Rows(iCount - 1).Cells(1).Tag = " and bill_id in (select BUDGETD_BILL_ID from VBUDGET_DATA_NEW where BUDGETD_YEAR=" & sYear & " and  BUDGETD_DEPARTMENT='" & sDeptId & "' and BUDGETD_SUBJECT_BUDGET='" & sSubjectId & "')"
                                newTreeDataValue.Rows(iCount - 1).Cells(1).ToolTipText = "双击查看相关数据"
                                newTreeDataValue.Rows(iCount - 1).Cells(2).Tag = "and bill_id in (SELECT BDE_BILL_ID FROM VBUDGET_EXECUTE where bill_flag not in ('CANCEL','NO','CLOSE') and BDE_YEAR=" & sYear & " and BDE_DEPARTMENT='" & sDeptId & "' and SUBJECTB_ID='" & sSubjectId & "')"
                                newTreeDataValue.Rows(iCount - 1).Cells(2).ToolTipText = "双击查看相关数据"
                                newTreeDataValue.Rows(iCount - 1).Cells(3).Tag = "and bill_id in (SELECT BDE_BILL_ID FROM VBUDGET_EXECUTE where bill_flag  in ('CLOSE')  and BDE_YEAR=" & sYear & " and BDE_DEPARTMENT='" & sDeptId & "' and SUBJECTB_ID='" & sSubjectId & "')"
                                newTreeDataValue.Rows(iCount - 1).Cells(3).ToolTipText = "双击查看相关数据"
                                newTreeDataValue.Rows(iCount - 1).Cells(4).Tag = "and bill_id in (SELECT BDE_BILL_ID FROM VBUDGET_EXECUTE where bill_flag not in ('CANCEL','NO') and BDE_YEAR=" & sYear & " and BDE_DEPARTMENT='" & sDeptId & "' and SUBJECTB_ID='" & sSubjectId & "')"
                                newTreeDataValue.Rows(iCount - 1).Cells(4).ToolTipText = "双击查看相关数据"
                                newTreeDataValue.Rows(iCount - 1).Cells(6).Tag = "and bill_id in (select bill_id from vbill_content_detail where BILLC_SUBJECT_ISBUDGET='N' and bill_flag  not in ('no','cancel') and form_code not in ('jkd','bmysbzlr','zply') and year(BILLC_FACT_DATE)=" & sYear & " and BILLC_DEPARTMENT_BUDGET='" & sDeptId & "' and SUBJECTB_ID='" & sSubjectId & "')"
                                newTreeDataValue.Rows(iCount - 1).Cells(6).ToolTipText = "双击查看相关数据"
                            End If
                        Next
                    End If
                Next
                ' The tree column width is set only after all rows are built, and it is skipped if
                ' anything above threw.
                newTreeDataValue.Columns(0).Width = 120

            Catch ex As Exception

            End Try
        End With
    End Sub

End Class
