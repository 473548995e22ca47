' Fills the tree grid with a three-level contract income and expense report built from the first
' table of a DataSet: one bold row per project, one row per contract bill under it, and one row
' per subject under each contract. Each row shows budget income, actual income and income rate,
' then budget expense, actual expense and expense rate, then expense split by whether bill_flag is
' 'CLOSE'. Nearly every figure comes from a getSumResult call with a DataTable filter expression,
' and clickable cells get a filter fragment in their Tag plus a double-click tooltip. Rows are
' reached through a running counter, so nodes must be added and expanded in the order the loops
' use. Pipe-delimited strings record the project, contract and subject keys already placed, so
' repeated rows in the table add no extra tree rows.
Imports AdvancedDataGridView

Partial Public Class Show_TreeData
    Private Sub TreeData_XMHTSZTJ(ByVal sysParams() As String, ByVal ds As DataSet, ByVal sYear As String, ByVal RolesID As String)
        ' Fill mode shares the grid width among the columns; only column 0 gets a fixed width,
        ' after the tree is complete.
        Me.newTreeDataValue.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill

        ' Rows and columns are both cleared so the method can run again on the same grid; the nine
        ' columns are rebuilt below on every call.
        Me.newTreeDataValue.Rows.Clear()
        Me.newTreeDataValue.Columns.Clear()

        ' The whole source DataSet stays on the grid's Tag, so it can still be reached from the
        ' grid after this method returns.
        newTreeDataValue.Tag = ds

        ' DoEvents lets the cleared grid repaint and pending messages run before the fill, which
        ' then runs on the UI thread without yielding again.
        Application.DoEvents()
        ' Any exception ends the fill where it is. Rows already added stay in the grid, and
        ' the error message is shown to the user. One way this happens is CSng failing on a sum
        ' that is not numeric.
        Try

            Dim j As Integer
            Dim OldFontStyle As System.Drawing.FontStyle
            Dim OldFont As Font
            OldFontStyle = System.Drawing.FontStyle.Bold
            ' A bold copy of the grid's default font, applied only to project rows so they stand
            ' out from contract and subject rows.
            OldFont = New Font(newTreeDataValue.DefaultCellStyle.Font, OldFontStyle)

            j = 0
            Dim cate1 As String
            cate1 = ""
            '顶头的
            Dim tempRows() As DataRow
            ' Only rows whose form_code is 'HTSZYSD' seed the tree. A project that appears only on
            ' other documents gets no row, and the project order follows the first appearance of
            ' each PROJECT_ID in this selection.
            tempRows = ds.Tables(0).Select("form_code='HTSZYSD'")

            ' Columns are added one at a time and afterwards reached only by index. This order
            ' decides where each value passed to Nodes.Add lands: column 0 is the tree column
            ' holding the node label, followed by the eight figures in header order.
            Me.newTreeDataValue.Columns.AddRange(New DataGridViewColumn() {New TreeGridColumn})
            newTreeDataValue.Columns(0).Name = "1"
            newTreeDataValue.Columns(0).HeaderText = "合同名称 "

            Me.newTreeDataValue.Columns.AddRange(New DataGridViewColumn() {New DataGridViewTextBoxColumn})
            newTreeDataValue.Columns(1).Name = "2"
            newTreeDataValue.Columns(1).HeaderText = "预算收入"
            newTreeDataValue.Columns(1).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            newTreeDataValue.Columns(1).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight


            Me.newTreeDataValue.Columns.AddRange(New DataGridViewColumn() {New DataGridViewTextBoxColumn})
            ' Column Names repeat ("2" and "3" occur more than once); nothing in this method looks
            ' a column up by Name, only by index.
            newTreeDataValue.Columns(2).Name = "2"
            newTreeDataValue.Columns(2).HeaderText = "实际收入"
            newTreeDataValue.Columns(2).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            newTreeDataValue.Columns(2).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight

            Me.newTreeDataValue.Columns.AddRange(New DataGridViewColumn() {New DataGridViewTextBoxColumn})
            newTreeDataValue.Columns(3).Name = "6"
            newTreeDataValue.Columns(3).HeaderText = "收入率"
            newTreeDataValue.Columns(3).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            newTreeDataValue.Columns(3).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight

            Me.newTreeDataValue.Columns.AddRange(New DataGridViewColumn() {New DataGridViewTextBoxColumn})
            newTreeDataValue.Columns(4).Name = "3"
            newTreeDataValue.Columns(4).HeaderText = "预算支出"
            newTreeDataValue.Columns(4).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            newTreeDataValue.Columns(4).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight


            Me.newTreeDataValue.Columns.AddRange(New DataGridViewColumn() {New DataGridViewTextBoxColumn})
            newTreeDataValue.Columns(5).Name = "3"
            newTreeDataValue.Columns(5).HeaderText = "实际支出"
            newTreeDataValue.Columns(5).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            newTreeDataValue.Columns(5).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight

            Me.newTreeDataValue.Columns.AddRange(New DataGridViewColumn() {New DataGridViewTextBoxColumn})
            newTreeDataValue.Columns(6).Name = "3"
            newTreeDataValue.Columns(6).HeaderText = "支出率"
            newTreeDataValue.Columns(6).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            newTreeDataValue.Columns(6).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight

            Me.newTreeDataValue.Columns.AddRange(New DataGridViewColumn() {New DataGridViewTextBoxColumn})
            newTreeDataValue.Columns(7).Name = "4"
            newTreeDataValue.Columns(7).HeaderText = "在途支出"
            newTreeDataValue.Columns(7).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            newTreeDataValue.Columns(7).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight

            Me.newTreeDataValue.Columns.AddRange(New DataGridViewColumn() {New DataGridViewTextBoxColumn})
            newTreeDataValue.Columns(8).Name = "5"
            newTreeDataValue.Columns(8).HeaderText = "已完成支出"
            newTreeDataValue.Columns(8).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            newTreeDataValue.Columns(8).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight

            ' These strings are reused at all three levels. Each sum, and the ID string paired
            ' with it, is reassigned right before use, so a value never carries over from a
            ' previous row.
            Dim Node As TreeGridNode
            Dim ID As String, qncaiItems As String, sqncaiItems As String, sjtotal As String
            Dim hjsjtotal As String, hjsjqnc As String, zb As String, ncbl As String
            Dim jfclhjzb, jfcllishuzb, jfcllishujzb As String
            Dim usedSubjectfID As String, closedSubjectfID As String
            Dim sjtotalID As String, sjzc As String, sjzcID As String

            Dim tempRow As DataRow, tempRows2() As DataRow, tempRow2 As DataRow
            Dim tempRow3 As DataRow, tempRow4 As DataRow

            Dim Node2 As TreeGridNode, Node3 As TreeGridNode
            Dim cate2 As String
            cate2 = ""

            For Each tempRow In tempRows
                ' Keys are kept as "A|B|" and checked with a leading pipe, so whole keys are
                ' matched. With cate1 "P1|P12|", "|P1|" is found inside "|P1|P12|" at index 0 and
                ' P1 is skipped, while "|2|" is not found, so project 2 is still added.
                If ("|" & cate1).IndexOf("|" & tempRow("PROJECT_ID").ToString & "|") = -1 Then

                    cate1 &= tempRow("PROJECT_ID").ToString & "|"

                    ' Each ID variable is set to "bill_id" before its getSumResult call, and
                    ' whatever it holds afterwards becomes the inside of an "in (...)" list in a
                    ' cell Tag.
                    ID = "bill_id"
                    ' Budget income for the project: BILL_STRICK_AMOUNT summed over its 'HTSZYSD'
                    ' rows with BILL_EX_STR008 = 'in'.
                    zb = getSumResult(ds, "PROJECT_ID='" & tempRow("PROJECT_ID").ToString & "' and form_code='HTSZYSD' and BILL_EX_STR008='in'", "BILL_STRICK_AMOUNT", ID, "bill_id", False)

                    sjtotalID = "bill_id"
                    ' Actual income for the project: BILLC_AMOUNT summed over rows that are not
                    ' 'HTSZYSD' and have form_type 'T-I'.
                    sjtotal = getSumResult(ds, "PROJECT_ID='" & tempRow("PROJECT_ID").ToString & "' and form_code<>'HTSZYSD' and form_type='T-I'", "BILLC_AMOUNT", sjtotalID, "", False)
                    ncbl = ""
                    ' The rate is shown only when the budget is positive, which avoids dividing by
                    ' zero. For example, a budget of 200 and an actual of 50 give 50 / 200 * 100 =
                    ' 25, shown as "25.00%". A zero or negative budget leaves the cell blank, and
                    ' a non-numeric sum makes CSng throw into the Catch.
                    If CSng(zb) > 0 Then
                        ncbl = Format(CSng(sjtotal) / CSng(zb) * 100, "0.00") & "%"
                    End If

                    hjsjtotal = "bill_id"
                    ' Budget expense for the project: BILL_AMOUNT summed over every 'HTSZYSD' row
                    ' of the project, with no 'in' or 'out' filter. Its ID string is held in
                    ' hjsjtotal.
                    qncaiItems = getSumResult(ds, "PROJECT_ID='" & tempRow("PROJECT_ID").ToString & "' and form_code='HTSZYSD'", "BILL_AMOUNT", hjsjtotal, "bill_id", False)

                    sqncaiItems = "bill_id"
                    ' Actual expense: rows that are not 'HTSZYSD' and whose form_type is not
                    ' 'T-I'. The later two sums split this same set by bill_flag, closed ('CLOSE')
                    ' against everything else.
                    hjsjqnc = getSumResult(ds, "PROJECT_ID='" & tempRow("PROJECT_ID").ToString & "' and form_code<>'HTSZYSD'  and form_type<>'T-I'", "BILLC_AMOUNT", sqncaiItems, "", False)
                    jfclhjzb = ""
                    If CSng(qncaiItems) > 0 Then
                        jfclhjzb = Format(CSng(hjsjqnc) / CSng(qncaiItems) * 100, "0.00") & "%"
                    End If


                    usedSubjectfID = "bill_id"
                    jfcllishuzb = getSumResult(ds, "PROJECT_ID='" & tempRow("PROJECT_ID").ToString & "' and form_code<>'HTSZYSD' and bill_flag<>'CLOSE' and form_type<>'T-I'", "BILLC_AMOUNT", usedSubjectfID, "", False)

                    closedSubjectfID = "bill_id"
                    jfcllishujzb = getSumResult(ds, "PROJECT_ID='" & tempRow("PROJECT_ID").ToString & "' and form_code<>'HTSZYSD' and bill_flag='CLOSE' and form_type<>'T-I'", "BILLC_AMOUNT", closedSubjectfID, "", False)

                    ' Values are passed in column order: label, budget income, actual income,
                    ' income rate, budget expense, actual expense, expense rate, bill_flag not
                    ' 'CLOSE' expense, then 'CLOSE' expense.
                    Node = newTreeDataValue.Nodes.Add("项目：" & tempRow("PROJECT_NAME").ToString, zb, sjtotal, ncbl, qncaiItems, hjsjqnc, jfclhjzb, jfcllishuzb, jfcllishujzb)
                    Node.DefaultCellStyle.BackColor = Color.FromArgb(255, 223, 223)
                    Node.DefaultCellStyle.Font = OldFont
                    Node.ImageIndex = 0
                    ' j counts the rows added so far, so Rows(j - 1) is taken as the row of the
                    ' node just added. This holds because nodes are added depth first and each
                    ' node is expanded right after it is added, keeping every new child directly
                    ' below the rows before it.
                    j = j + 1

                    Node.Expand()
                    ' Cell Tags hold filter fragments that start with " and ", so they can be
                    ' appended to an existing condition. Cell 0 narrows by project, and the other
                    ' cells narrow by the ID list returned with each sum.
                    newTreeDataValue.Rows(j - 1).Cells(0).Tag = " and PROJECT_ID='" & tempRow("PROJECT_ID").ToString & "'" '&   当前的条件
                    newTreeDataValue.Rows(j - 1).Cells(0).ToolTipText = "双击查看相关数据"
                    newTreeDataValue.Rows(j - 1).Cells(1).Tag = "  and bill_id in (" & ID & ") " '&   当前的条件
                    newTreeDataValue.Rows(j - 1).Cells(1).ToolTipText = "双击查看相关数据"
                    newTreeDataValue.Rows(j - 1).Cells(1).Style.BackColor = Color.OldLace
                    newTreeDataValue.Rows(j - 1).Cells(2).Tag = "  and bill_id in (" & sjtotalID & ") " '&   当前的条件
                    newTreeDataValue.Rows(j - 1).Cells(2).ToolTipText = "双击查看相关数据"
                    newTreeDataValue.Rows(j - 1).Cells(2).Style.BackColor = Color.AliceBlue
                    ' Cells 3 and 7 both take the list from the bill_flag not 'CLOSE' sum, and
                    ' cells 6 and 8 both take the list from the 'CLOSE' sum.
                    newTreeDataValue.Rows(j - 1).Cells(3).Tag = "  and bill_id in (" & usedSubjectfID & ") " '&   当前的条件
                    newTreeDataValue.Rows(j - 1).Cells(3).ToolTipText = "双击查看相关数据"
                    newTreeDataValue.Rows(j - 1).Cells(3).Style.BackColor = Color.LightYellow
                    newTreeDataValue.Rows(j - 1).Cells(4).Tag = "  and bill_id in (" & hjsjtotal & ") " '&   当前的条件
                    newTreeDataValue.Rows(j - 1).Cells(4).ToolTipText = "双击查看相关数据"
                    newTreeDataValue.Rows(j - 1).Cells(4).Style.BackColor = Color.OldLace
                    newTreeDataValue.Rows(j - 1).Cells(5).Tag = "  and bill_id in (" & sqncaiItems & ") " '&   当前的条件
                    newTreeDataValue.Rows(j - 1).Cells(5).ToolTipText = "双击查看相关数据"
                    newTreeDataValue.Rows(j - 1).Cells(5).Style.BackColor = Color.AliceBlue
                    newTreeDataValue.Rows(j - 1).Cells(6).Tag = "  and bill_id in (" & closedSubjectfID & ") " '&   当前的条件
                    newTreeDataValue.Rows(j - 1).Cells(6).ToolTipText = "双击查看相关数据"
                    newTreeDataValue.Rows(j - 1).Cells(6).Style.BackColor = Color.LightYellow
                    newTreeDataValue.Rows(j - 1).Cells(7).Tag = "  and bill_id in (" & usedSubjectfID & ") " '&   当前的条件
                    newTreeDataValue.Rows(j - 1).Cells(7).ToolTipText = "双击查看相关数据"
                    newTreeDataValue.Rows(j - 1).Cells(7).Style.BackColor = Color.AliceBlue
                    newTreeDataValue.Rows(j - 1).Cells(8).Tag = "  and bill_id in (" & closedSubjectfID & ") " '&   当前的条件
                    newTreeDataValue.Rows(j - 1).Cells(8).ToolTipText = "双击查看相关数据"
                    newTreeDataValue.Rows(j - 1).Cells(8).Style.BackColor = Color.LightYellow

                    Dim TempCon5 As String
                    ' Contracts of the project are taken from the same 'HTSZYSD' rows that
                    ' produced the project row.
                    TempCon5 = "PROJECT_ID='" & tempRow("PROJECT_ID").ToString & "' and form_code='HTSZYSD'"
                    Dim tempRows2cate As String
                    tempRows2cate = ""
                    ' The list of subjects already shown is reset for each contract, so a subject
                    ' gets one row under every contract where it shows up.
                    Dim SUBJECTF_ID As String
                    SUBJECTF_ID = ""
                    tempRows2 = ds.Tables(0).Select(TempCon5)
                    For Each tempRow2 In tempRows2


                        ' Contracts are keyed by BILL_ID. Several rows sharing one BILL_ID yield a
                        ' single contract row, whose direct amounts come from the first such row
                        ' met.
                        If ("|" & tempRows2cate).IndexOf("|" & tempRow2("BILL_ID").ToString & "|") = -1 Then
                            tempRows2cate &= tempRow2("BILL_ID").ToString & "|"
                            SUBJECTF_ID = ""

                            ID = "bill_id"
                            ' Budget income here is read straight from the contract row, not
                            ' summed. A null value turns into an empty string, which the IsNumeric
                            ' check below keeps away from CSng.
                            qncaiItems = tempRow2("BILL_STRICK_AMOUNT").ToString
                            hjsjtotal = "bill_id"
                            ' Documents belong to a contract when their BILL_TITLE_FEE equals the
                            ' contract's bill_id. Here, 'T-I' documents give the actual income.
                            hjsjqnc = getSumResult(ds, "BILL_TITLE_FEE='" & tempRow2("bill_id").ToString & "' and form_type='T-I'", "BILLC_AMOUNT", hjsjtotal, "", False)
                            jfclhjzb = ""
                            If IsNumeric(qncaiItems) AndAlso CSng(qncaiItems) > 0 Then
                                jfclhjzb = Format(CSng(hjsjqnc) / CSng(qncaiItems) * 100, "0.00") & "%"
                            End If


                            sqncaiItems = "bill_id"
                            ' Budget expense is likewise read directly from BILL_AMOUNT. There is
                            ' no IsNumeric guard before the CSng below, so an empty or non-numeric
                            ' value throws and ends the fill through the Catch.
                            sjtotal = tempRow2("BILL_AMOUNT").ToString
                            sjzcID = "bill_id"
                            sjzc = getSumResult(ds, "BILL_TITLE_FEE='" & tempRow2("bill_id").ToString & "'  and form_type<>'T-I'", "BILLC_AMOUNT", sjzcID, "", False)
                            ncbl = ""
                            If CSng(sjtotal) > 0 Then
                                ncbl = Format(CSng(sjzc) / CSng(sjtotal) * 100, "0.00") & "%"
                            End If

                            usedSubjectfID = "bill_id"
                            ' The expense linked to this contract, split by bill_flag in the same
                            ' way as at project level.
                            jfcllishuzb = getSumResult(ds, "BILL_TITLE_FEE='" & tempRow2("bill_id").ToString & "' and bill_flag<>'CLOSE' and form_type<>'T-I'", "BILLC_AMOUNT", usedSubjectfID, "", False)

                            closedSubjectfID = "bill_id"
                            jfcllishujzb = getSumResult(ds, "BILL_TITLE_FEE='" & tempRow2("bill_id").ToString & "'   and bill_flag='CLOSE' and form_type<>'T-I'", "BILLC_AMOUNT", closedSubjectfID, "", False)


                            ' Labelled with BILL_EX_STR001 and BILL_EX_STR007 in brackets. The
                            ' values use the same column order as the project row.
                            Node2 = Node.Nodes.Add("合同：" & tempRow2("BILL_EX_STR001").ToString & "(" & tempRow2("BILL_EX_STR007").ToString & ")", qncaiItems, hjsjqnc, jfclhjzb, sjtotal, sjzc, ncbl, jfcllishuzb, jfcllishujzb)
                            Node2.DefaultCellStyle.BackColor = Color.FromArgb(225, 224, 192)
                            Node2.ImageIndex = 1
                            Node2.DefaultCellStyle.ForeColor = Color.Black
                            j = j + 1
                            Node2.Expand()
                            ' Contract rows get Tags and tooltips only on cells 0 to 4; cells 5 to
                            ' 8 get neither. Cell 1 points at the contract bill itself.
                            newTreeDataValue.Rows(j - 1).Cells(0).Tag = " and BILL_TITLE_FEE='" & tempRow2("bill_id").ToString & "'" '&   当前的条件
                            newTreeDataValue.Rows(j - 1).Cells(0).ToolTipText = "双击查看相关数据"
                            newTreeDataValue.Rows(j - 1).Cells(1).Tag = "  and bill_id in ('" & tempRow2("bill_id").ToString & "') " '&   当前的条件
                            newTreeDataValue.Rows(j - 1).Cells(1).ToolTipText = "双击查看相关数据"
                            newTreeDataValue.Rows(j - 1).Cells(2).Tag = "  and bill_id in (" & hjsjtotal & ") " '&   当前的条件
                            newTreeDataValue.Rows(j - 1).Cells(2).ToolTipText = "双击查看相关数据"
                            newTreeDataValue.Rows(j - 1).Cells(3).Tag = "  and bill_id in (" & usedSubjectfID & ") " '&   当前的条件
                            newTreeDataValue.Rows(j - 1).Cells(3).ToolTipText = "双击查看相关数据"
                            newTreeDataValue.Rows(j - 1).Cells(4).Tag = "  and bill_id in (" & closedSubjectfID & ") " '&   当前的条件
                            newTreeDataValue.Rows(j - 1).Cells(4).ToolTipText = "双击查看相关数据"

                            Dim TempCon As String
                            ' First subject pass: subjects found on documents linked to this
                            ' contract through BILL_TITLE_FEE.
                            TempCon = "BILL_TITLE_FEE='" & tempRow2("bill_id").ToString & "' "

                            Dim tempRows3() As DataRow
                            tempRows3 = ds.Tables(0).Select(TempCon)
                            For Each tempRow3 In tempRows3
                                ' SUBJECTF_ID was cleared when this contract started and is shared
                                ' by both subject passes. Each subject therefore gets one row per
                                ' contract, and the second pass skips any subject the first pass
                                ' already placed.
                                If ("|" & SUBJECTF_ID).IndexOf("|" & tempRow3("SUBJECTF_ID").ToString & "|") = -1 Then
                                    SUBJECTF_ID &= tempRow3("SUBJECTF_ID").ToString & "|"

                                    ID = "bill_id"
                                    ' Per-subject budgets come from the contract's own lines:
                                    ' BILLC_AMOUNT with BILL_EX_STR008 = 'in' gives budget income,
                                    ' and with 'out' (below) gives budget expense. Actuals come
                                    ' from the linked documents for the same subject.
                                    qncaiItems = getSumResult(ds, "bill_id='" & tempRow2("bill_id").ToString & "'  and BILL_EX_STR008='in' and SUBJECTF_ID='" & tempRow3("SUBJECTF_ID").ToString & "'", "BILLC_AMOUNT", ID, "", False)

                                    hjsjtotal = "bill_id"
                                    hjsjqnc = getSumResult(ds, "BILL_TITLE_FEE='" & tempRow2("bill_id").ToString & "' and SUBJECTF_ID='" & tempRow3("SUBJECTF_ID").ToString & "' and form_type='T-I'", "BILLC_AMOUNT", hjsjtotal, "", False)
                                    jfclhjzb = ""
                                    If CSng(qncaiItems) > 0 Then
                                        jfclhjzb = Format(CSng(hjsjqnc) / CSng(qncaiItems) * 100, "0.00") & "%"
                                    End If

                                    sqncaiItems = "bill_id"
                                    sjtotal = getSumResult(ds, "bill_id='" & tempRow2("bill_id").ToString & "' and BILL_EX_STR008='out'  and SUBJECTF_ID='" & tempRow3("SUBJECTF_ID").ToString & "'", "BILLC_AMOUNT", sqncaiItems, "", False)

                                    sjzcID = "bill_id"
                                    sjzc = getSumResult(ds, "BILL_TITLE_FEE='" & tempRow2("bill_id").ToString & "' and SUBJECTF_ID='" & tempRow3("SUBJECTF_ID").ToString & "' and form_type<>'T-I'", "BILLC_AMOUNT", sjzcID, "", False)
                                    ncbl = ""
                                    If CSng(sjtotal) > 0 Then
                                        ncbl = Format(CSng(sjzc) / CSng(sjtotal) * 100, "0.00") & "%"
                                    End If


                                    usedSubjectfID = "bill_id"
                                    jfcllishuzb = getSumResult(ds, "BILL_TITLE_FEE='" & tempRow2("bill_id").ToString & "' and SUBJECTF_ID='" & tempRow3("SUBJECTF_ID").ToString & "' and bill_flag<>'CLOSE' and form_type<>'T-I'", "BILLC_AMOUNT", usedSubjectfID, "", False)

                                    closedSubjectfID = "bill_id"
                                    jfcllishujzb = getSumResult(ds, "BILL_TITLE_FEE='" & tempRow2("bill_id").ToString & "'  and SUBJECTF_ID='" & tempRow3("SUBJECTF_ID").ToString & "'  and bill_flag='CLOSE' and form_type<>'T-I'", "BILLC_AMOUNT", closedSubjectfID, "", False)


                                    ' The label gets an income suffix when the subject's budget
                                    ' income is above zero, and an expense suffix otherwise. If
                                    ' the sum is not numeric, the label stays empty.
                                    cate2 = ""
                                    If IsNumeric(qncaiItems) = True Then
                                        If CSng(qncaiItems) > 0 Then
                                            cate2 = tempRow3("SUBJECTF_NAME").ToString & " (收入)"
                                        Else
                                            cate2 = tempRow3("SUBJECTF_NAME").ToString & " (支出)"
                                        End If
                                    End If

                                    ' The default background is light green, switched to
                                    ' PapayaWhip for income subjects, so the colour matches the
                                    ' label suffix.
                                    Node3 = Node2.Nodes.Add(cate2, qncaiItems, hjsjqnc, jfclhjzb, sjtotal, sjzc, ncbl, jfcllishuzb, jfcllishujzb)
                                    Node3.DefaultCellStyle.BackColor = Color.FromArgb(204, 255, 204)
                                    If IsNumeric(qncaiItems) = True Then
                                        If CSng(qncaiItems) > 0 Then
                                            Node3.DefaultCellStyle.BackColor = Color.PapayaWhip
                                        End If
                                    End If

                                    Node3.ImageIndex = 2
                                    j = j + 1
                                    Node3.Expand()
                                    ' On subject rows, cell 0 narrows to the contract bill rather
                                    ' than to the subject, and only cells 0 to 4 are tagged.
                                    newTreeDataValue.Rows(j - 1).Cells(0).Tag = " and bill_id='" & tempRow2("bill_id").ToString & "' " '&   当前的条件
                                    newTreeDataValue.Rows(j - 1).Cells(0).ToolTipText = "双击查看相关数据"
                                    newTreeDataValue.Rows(j - 1).Cells(1).Tag = "  and bill_id in (" & ID & ") " '&   当前的条件
                                    newTreeDataValue.Rows(j - 1).Cells(1).ToolTipText = "双击查看相关数据"
                                    newTreeDataValue.Rows(j - 1).Cells(2).Tag = "  and bill_id in (" & hjsjtotal & ") " '&   当前的条件
                                    newTreeDataValue.Rows(j - 1).Cells(2).ToolTipText = "双击查看相关数据"
                                    newTreeDataValue.Rows(j - 1).Cells(3).Tag = "  and bill_id in (" & usedSubjectfID & ") " '&   当前的条件
                                    newTreeDataValue.Rows(j - 1).Cells(3).ToolTipText = "双击查看相关数据"
                                    newTreeDataValue.Rows(j - 1).Cells(4).Tag = "  and bill_id in (" & closedSubjectfID & ") " '&   当前的条件
                                    newTreeDataValue.Rows(j - 1).Cells(4).ToolTipText = "双击查看相关数据"

                                End If
                            Next


                            ' Second subject pass: subjects on the contract bill's own lines that
                            ' no linked document carried, so budgeted subjects with no activity
                            ' still get a row.
                            TempCon = "BILL_ID='" & tempRow2("bill_id").ToString & "' "
                            Dim tempRows4() As DataRow
                            tempRows4 = ds.Tables(0).Select(TempCon)
                            For Each tempRow4 In tempRows4
                                If ("|" & SUBJECTF_ID).IndexOf("|" & tempRow4("SUBJECTF_ID").ToString & "|") = -1 Then
                                    SUBJECTF_ID &= tempRow4("SUBJECTF_ID").ToString & "|"

                                    ID = "bill_id"
                                    ' The figures are computed exactly as in the first pass, only
                                    ' with the subject taken from this row.
                                    qncaiItems = getSumResult(ds, "bill_id='" & tempRow2("bill_id").ToString & "'  and BILL_EX_STR008='in' and SUBJECTF_ID='" & tempRow4("SUBJECTF_ID").ToString & "'", "BILLC_AMOUNT", ID, "", False)

                                    hjsjtotal = "bill_id"
                                    hjsjqnc = getSumResult(ds, "BILL_TITLE_FEE='" & tempRow2("bill_id").ToString & "' and SUBJECTF_ID='" & tempRow4("SUBJECTF_ID").ToString & "' and form_type='T-I'", "BILLC_AMOUNT", hjsjtotal, "", False)
                                    jfclhjzb = ""
                                    If CSng(qncaiItems) > 0 Then
                                        jfclhjzb = Format(CSng(hjsjqnc) / CSng(qncaiItems) * 100, "0.00") & "%"
                                    End If


                                    sqncaiItems = "bill_id"
                                    sjtotal = getSumResult(ds, "bill_id='" & tempRow2("bill_id").ToString & "'  and BILL_EX_STR008='out'  and SUBJECTF_ID='" & tempRow4("SUBJECTF_ID").ToString & "'", "BILLC_AMOUNT", sqncaiItems, "", False)

                                    sjzcID = "bill_id"
                                    sjzc = getSumResult(ds, "BILL_TITLE_FEE='" & tempRow2("bill_id").ToString & "' and SUBJECTF_ID='" & tempRow4("SUBJECTF_ID").ToString & "' and form_type<>'T-I'", "BILLC_AMOUNT", sjzcID, "", False)
                                    ncbl = ""
                                    If CSng(sjtotal) > 0 Then
                                        ncbl = Format(CSng(sjzc) / CSng(sjtotal) * 100, "0.00") & "%"
                                    End If


                                    usedSubjectfID = "bill_id"
                                    jfcllishuzb = getSumResult(ds, "BILL_TITLE_FEE='" & tempRow2("bill_id").ToString & "' and SUBJECTF_ID='" & tempRow4("SUBJECTF_ID").ToString & "' and bill_flag<>'CLOSE' and form_type<>'T-I'", "BILLC_AMOUNT", usedSubjectfID, "", False)

                                    closedSubjectfID = "bill_id"
                                    jfcllishujzb = getSumResult(ds, "BILL_TITLE_FEE='" & tempRow2("bill_id").ToString & "'  and SUBJECTF_ID='" & tempRow4("SUBJECTF_ID").ToString & "'  and bill_flag='CLOSE' and form_type<>'T-I'", "BILLC_AMOUNT", closedSubjectfID, "", False)


                                    ' The label and colour rules are the same as in the first
                                    ' pass: income when budget income is above zero, expense
                                    ' otherwise, and an empty label when the sum is not numeric.
                                    cate2 = ""
                                    If IsNumeric(qncaiItems) = True Then
                                        If CSng(qncaiItems) > 0 Then
                                            cate2 = tempRow4("SUBJECTF_NAME").ToString & " (收入)"
                                        Else
                                            cate2 = tempRow4("SUBJECTF_NAME").ToString & " (支出)"
                                        End If
                                    End If

                                    Node3 = Node2.Nodes.Add(cate2, qncaiItems, hjsjqnc, jfclhjzb, sjtotal, sjzc, ncbl, jfcllishuzb, jfcllishujzb)
                                    Node3.DefaultCellStyle.BackColor = Color.FromArgb(204, 255, 204)
                                    If IsNumeric(qncaiItems) = True Then
                                        If CSng(qncaiItems) > 0 Then
                                            Node3.DefaultCellStyle.BackColor = Color.PapayaWhip
                                        End If
                                    End If

                                    Node3.ImageIndex = 2
                                    ' Unlike the first pass, rows added here also get an explicit
                                    ' black text colour.
                                    Node3.DefaultCellStyle.ForeColor = Color.Black
                                    j = j + 1
                                    Node3.Expand()
                                    newTreeDataValue.Rows(j - 1).Cells(0).Tag = " and bill_id='" & tempRow2("bill_id").ToString & "' " '&   当前的条件
                                    newTreeDataValue.Rows(j - 1).Cells(0).ToolTipText = "双击查看相关数据"
                                    newTreeDataValue.Rows(j - 1).Cells(1).Tag = "  and bill_id in (" & ID & ") " '&   当前的条件
                                    newTreeDataValue.Rows(j - 1).Cells(1).ToolTipText = "双击查看相关数据"
                                    newTreeDataValue.Rows(j - 1).Cells(2).Tag = "  and bill_id in (" & hjsjtotal & ") " '&   当前的条件
                                    newTreeDataValue.Rows(j - 1).Cells(2).ToolTipText = "双击查看相关数据"
                                    newTreeDataValue.Rows(j - 1).Cells(3).Tag = "  and bill_id in (" & usedSubjectfID & ") " '&   当前的条件
                                    newTreeDataValue.Rows(j - 1).Cells(3).ToolTipText = "双击查看相关数据"
                                    newTreeDataValue.Rows(j - 1).Cells(4).Tag = "  and bill_id in (" & closedSubjectfID & ") " '&   当前的条件
                                    newTreeDataValue.Rows(j - 1).Cells(4).ToolTipText = "双击查看相关数据"

                                End If
                            Next
                        End If
                    Next
                End If
            Next

            ' Column 0 is widened only after all rows exist. If an exception stops the fill, the
            ' jump to the Catch skips this line.
            Me.newTreeDataValue.Columns(0).Width = 300
        Catch ex As Exception
            ' Only the exception message is shown; nothing is logged or rethrown, and the rows
            ' already added stay in the grid.
            MessageBox.Show(ex.Message)
        End Try


    End Sub

End Class
