' Fills the newTreeDataValue tree grid with a three-level budget view built from the first table
' of the passed DataSet: projects, then the contracts under each project, then the cost subjects
' under each contract. Each row shows a budget, a cost total, that total split into in-transit
' (bill_flag not CLOSE) and completed (bill_flag CLOSE) parts, and a cost-to-budget percentage,
' with most figures coming from getSumResult over a DataTable.Select filter. Rows with form_code
' HTJYSD act as the contract bills, and cost rows point to their contract through BILL_TITLE_FEE.
' Pipe-delimited id strings keep a project, contract or subject from being listed twice. Each
' written cell gets a filter fragment in its Tag plus a double-click tooltip.
Partial Public Class Show_TreeData

    ''' <summary>
    ''' Rebuilds the grid from scratch on each call: rows and columns are cleared first, so a second
    ''' call does not stack another six columns. Tree order at every level follows the order in
    ''' which ds.Tables(0).Select returns rows.
    ''' </summary>
    Private Sub TreeData_XMHTYSTJ(ByVal sysParams() As String, ByVal ds As DataSet, ByVal sYear As String, ByVal RolesID As String)

        newTreeDataValue.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        ' Columns are then re-added at fixed indexes 0 to 5, and all later code addresses them by
        ' those numbers.
        newTreeDataValue.Rows.Clear()
        newTreeDataValue.Columns.Clear()

        ' The whole DataSet is kept on the grid's Tag, next to the per-cell filter fragments set
        ' further down.
        newTreeDataValue.Tag = ds
        ' Lets pending window messages run so the cleared grid can repaint before the fill loop.
        Application.DoEvents()

        ' Any exception ends the fill. Rows added so far stay, and the error is shown in a message box.
        Try
            Dim row As DataRow
            Dim newRow As AdvancedDataGridView.TreeGridNode
            ' i counts the nodes added so far, and Rows(i - 1) is used to reach the row of the
            ' node just added. This finds that node only because every node is expanded right
            ' after it is added, which keeps visible rows in insertion order.
            Dim i As Integer = 0
            ' Used only for project-level rows, which are the only ones set to bold.
            Dim aFont As New Font(newTreeDataValue.DefaultCellStyle.Font, FontStyle.Bold)
            '1层 项目或者过程名称
            '2层 任务类型明细
            '3层 人名

            newTreeDataValue.Columns.AddRange(New AdvancedDataGridView.TreeGridColumn())
            ' Column 0 is the tree column holding the labels. Columns 1 to 5 take, in order, the
            ' five values passed after the label in every Nodes.Add call: budget, cost total,
            ' in-transit cost, completed cost and ratio.
            newTreeDataValue.Columns(0).Name = "1"
            newTreeDataValue.Columns(0).HeaderText = "合同名称 "

            newTreeDataValue.Columns.AddRange(New DataGridViewTextBoxColumn())
            newTreeDataValue.Columns(1).Name = "2"
            newTreeDataValue.Columns(1).HeaderText = "预算值"
            newTreeDataValue.Columns(1).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            newTreeDataValue.Columns(1).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight

            newTreeDataValue.Columns.AddRange(New DataGridViewTextBoxColumn())
            newTreeDataValue.Columns(2).Name = "3"
            newTreeDataValue.Columns(2).HeaderText = "费用合计"
            newTreeDataValue.Columns(2).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            newTreeDataValue.Columns(2).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight

            newTreeDataValue.Columns.AddRange(New DataGridViewTextBoxColumn())
            newTreeDataValue.Columns(3).Name = "4"
            newTreeDataValue.Columns(3).HeaderText = "在途费用"
            newTreeDataValue.Columns(3).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            newTreeDataValue.Columns(3).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight

            newTreeDataValue.Columns.AddRange(New DataGridViewTextBoxColumn())
            newTreeDataValue.Columns(4).Name = "5"
            newTreeDataValue.Columns(4).HeaderText = "已完成费用"
            newTreeDataValue.Columns(4).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            newTreeDataValue.Columns(4).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight

            '增加一列
            newTreeDataValue.Columns.AddRange(New DataGridViewTextBoxColumn())
            ' The ratio column is the only value column that never gets a Tag or tooltip below.
            newTreeDataValue.Columns(5).Name = "6"
            newTreeDataValue.Columns(5).HeaderText = "费用预算比例"
            newTreeDataValue.Columns(5).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            newTreeDataValue.Columns(5).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight

            'HTJY
            Dim sPidStr As String
            ' Ids are stored as "|A|B|" and searched as "|id|", so the id 1 is not mistaken for
            ' 12. With "|A|B|", checking B searches for "|B|", which is found, so that project is
            ' skipped.
            sPidStr = "|"
            ' Projects come only from HTJYSD rows. A project whose rows all carry other form codes
            ' gets no node, even if it has costs.
            For Each row In ds.Tables(0).Select("form_code='HTJYSD'")
                If (sPidStr.IndexOf("|" & row("PROJECT_ID").ToString() & "|") = -1) Then '防止重复
                    sPidStr += row("PROJECT_ID").ToString() & "|"
                    '项目预算
                    Dim prtsumSD As String
                    '计算预算
                    Dim prtsumC As String
                    '计算签约金额
                    Dim prtsumCS As String
                    '账务金额
                    Dim prtsumCE As String

                    Dim territoryRate, sumSD, sumC, sumCS, sumCE As String

                    ' sumSD starts as the text bill_id and is passed into getSumResult. Whatever
                    ' it holds after the call becomes the "bill_id in (...)" list in the budget
                    ' cell's Tag.
                    sumSD = "bill_id"
                    ' The project budget is BILL_AMOUNT over the project's HTJYSD rows.
                    prtsumSD = getSumResult(ds, "PROJECT_ID='" & row("PROJECT_ID").ToString & "' and form_code='HTJYSD'", "BILL_AMOUNT", sumSD, "bill_id", False)
                    '费用预算计算占比
                    sumC = "bill_id"
                    ' The project cost total is BILLC_AMOUNT over the project's rows of any other
                    ' form code. The next two calls use the same filter split by bill_flag:
                    ' in-transit takes the rows that are not CLOSE, and completed takes the CLOSE
                    ' rows.
                    prtsumC = getSumResult(ds, "PROJECT_ID='" & row("PROJECT_ID").ToString & "' and form_code<>'HTJYSD'", "BILLC_AMOUNT", sumC, "", False)

                    sumCS = "bill_id"
                    prtsumCS = getSumResult(ds, "PROJECT_ID='" & row("PROJECT_ID").ToString & "' and form_code<>'HTJYSD' and bill_flag<>'CLOSE'", "BILLC_AMOUNT", sumCS, "", False)

                    sumCE = "bill_id"
                    prtsumCE = getSumResult(ds, "PROJECT_ID='" & row("PROJECT_ID").ToString & "' and form_code<>'HTJYSD' and bill_flag='CLOSE'", "BILLC_AMOUNT", sumCE, "", False)

                    territoryRate = ""
                    ' The ratio is left empty when the budget is zero or below, which avoids
                    ' dividing by zero. With a cost of 250 and a budget of 1000, 250/1000*100
                    ' gives "25.00%". CSng throws on text that is not a number, and that ends the
                    ' whole fill through the Catch.
                    If CSng(prtsumSD) > 0 Then
                        territoryRate = Format(CSng(prtsumC) / CSng(prtsumSD) * 100, "0.00") + "%"
                    End If

                    ' Adds a top-level node whose label gets a project prefix. The five values
                    ' fill columns 1 to 5.
                    newRow = newTreeDataValue.Nodes.Add("项目：" + row("PROJECT_NAME").ToString, prtsumSD, prtsumC, prtsumCS, prtsumCE, territoryRate)
                    newRow.DefaultCellStyle.BackColor = Color.FromArgb(255, 223, 223)


                    newRow.DefaultCellStyle.Font = aFont
                    newRow.ImageIndex = 0
                    i = i + 1
                    ' Expanding right away puts the new node's children directly under its row,
                    ' which keeps the Rows(i - 1) indexing in step.
                    newRow.Expand()

                    ' Every Tag fragment begins with "and", so it only forms a valid condition
                    ' when appended after another condition. The project label cell narrows to the
                    ' project id.
                    newTreeDataValue.Rows(i - 1).Cells(0).Tag = " and PROJECT_ID='" + row("PROJECT_ID").ToString + "'"
                    newTreeDataValue.Rows(i - 1).Cells(0).ToolTipText = "双击查看相关数据"

                    newTreeDataValue.Rows(i - 1).Cells(1).Tag = "  and bill_id in (" + sumSD + ") "
                    newTreeDataValue.Rows(i - 1).Cells(1).ToolTipText = "双击查看相关数据"
                    newTreeDataValue.Rows(i - 1).Cells(1).Style.BackColor = Color.OldLace

                    newTreeDataValue.Rows(i - 1).Cells(2).Tag = "  and bill_id in (" + sumC + ") "
                    newTreeDataValue.Rows(i - 1).Cells(2).ToolTipText = "双击查看相关数据"
                    newTreeDataValue.Rows(i - 1).Cells(2).Style.BackColor = Color.AliceBlue

                    newTreeDataValue.Rows(i - 1).Cells(3).Tag = "  and bill_id in (" + sumCS + ") "
                    newTreeDataValue.Rows(i - 1).Cells(3).ToolTipText = "双击查看相关数据"
                    newTreeDataValue.Rows(i - 1).Cells(3).Style.BackColor = Color.LightYellow

                    newTreeDataValue.Rows(i - 1).Cells(4).Tag = "  and bill_id in (" + sumCE + ") "
                    newTreeDataValue.Rows(i - 1).Cells(4).ToolTipText = "双击查看相关数据"
                    newTreeDataValue.Rows(i - 1).Cells(4).Style.BackColor = Color.OldLace
                    '业务计划
                    Dim sSqlHT, bill_id_ht, bill_id_praxis As String

                    ' Walks the same HTJYSD rows of this project again, this time one contract
                    ' bill at a time.
                    sSqlHT = "PROJECT_ID='" & row("PROJECT_ID").ToString & "' and form_code='HTJYSD'"

                    bill_id_ht = "|"
                    ' bill_id_ht is reset per project and bill_id_praxis per contract. bill_id_praxis is shared
                    ' by the two subject loops below, so a subject id is listed at most once per
                    ' contract.
                    bill_id_praxis = "|"

                    Dim row1 As DataRow

                    For Each row1 In ds.Tables(0).Select(sSqlHT)
                        ' Contracts are deduplicated by BILL_ID. A contract spread over several
                        ' HTJYSD rows is listed once, using the amount and labels of the first
                        ' such row.
                        If (bill_id_ht.IndexOf("|" & row1("BILL_ID").ToString() & "|") = -1) Then '防止重复
                            bill_id_ht += row1("BILL_ID").ToString() & "|"
                            bill_id_praxis = "|"
                            '项目预算
                            Dim prtsumSD1 As String
                            '计算预算
                            Dim prtsumC1 As String
                            '计算签约金额
                            Dim prtsumCS1 As String
                            '账务金额
                            Dim prtsumCE1 As String

                            Dim territoryRate1, sumSD1, sumC1, sumCS1, sumCE1 As String

                            sumSD1 = "bill_id"
                            ' The contract budget is read straight from that single row, not
                            ' summed. sumSD1 is never passed anywhere, so the budget cell's Tag
                            ' keeps the literal bill_id inside the parentheses.
                            prtsumSD1 = row1("BILL_AMOUNT").ToString

                            sumC1 = "bill_id"
                            ' The contract's cost figures sum BILLC_AMOUNT over the rows whose
                            ' BILL_TITLE_FEE equals this contract's bill_id. They are split by
                            ' bill_flag in the same way as at project level.
                            prtsumC1 = getSumResult(ds, "BILL_TITLE_FEE='" & row1("bill_id").ToString & "'", "BILLC_AMOUNT", sumC1, "", False)

                            sumCS1 = "bill_id"
                            prtsumCS1 = getSumResult(ds, "BILL_TITLE_FEE='" & row1("bill_id").ToString & "' and bill_flag<>'CLOSE'", "BILLC_AMOUNT", sumCS1, "", False)

                            sumCE1 = "bill_id"
                            prtsumCE1 = getSumResult(ds, "BILL_TITLE_FEE='" & row1("bill_id").ToString & "' and bill_flag='CLOSE'", "BILLC_AMOUNT", sumCE1, "", False)

                            '费用预算计算占比

                            territoryRate1 = ""
                            If CSng(prtsumSD1) > 0 Then
                                territoryRate1 = Format(CSng(prtsumC1) / CSng(prtsumSD1) * 100, "0.00") + "%"
                            End If

                            Dim newRowHT As AdvancedDataGridView.TreeGridNode
                            ' Adds the contract node under the project node. Its label joins
                            ' BILL_EX_STR001 with BILL_EX_STR007 in parentheses.
                            newRowHT = newRow.Nodes.Add("合同：" + row1("BILL_EX_STR001").ToString + "(" + row1("BILL_EX_STR007").ToString + ")", prtsumSD1, prtsumC1, prtsumCS1, prtsumCE1, territoryRate1)
                            newRowHT.DefaultCellStyle.BackColor = Color.FromArgb(225, 224, 192)
                            newRowHT.ImageIndex = 1
                            newRowHT.DefaultCellStyle.ForeColor = Color.Black
                            i = i + 1
                            newRowHT.Expand()

                            ' The contract label cell narrows to the cost rows that point at this
                            ' contract.
                            newTreeDataValue.Rows(i - 1).Cells(0).Tag = " and BILL_TITLE_FEE='" + row1("bill_id").ToString + "'"
                            newTreeDataValue.Rows(i - 1).Cells(0).ToolTipText = "双击查看相关数据"

                            newTreeDataValue.Rows(i - 1).Cells(1).Tag = "  and bill_id in (" + sumSD1 + ") "
                            newTreeDataValue.Rows(i - 1).Cells(1).ToolTipText = "双击查看相关数据"

                            newTreeDataValue.Rows(i - 1).Cells(2).Tag = "  and bill_id in (" + sumC1 + ") "
                            newTreeDataValue.Rows(i - 1).Cells(2).ToolTipText = "双击查看相关数据"

                            newTreeDataValue.Rows(i - 1).Cells(3).Tag = "  and bill_id in (" + sumCS1 + ") "
                            newTreeDataValue.Rows(i - 1).Cells(3).ToolTipText = "双击查看相关数据"

                            newTreeDataValue.Rows(i - 1).Cells(4).Tag = "  and bill_id in (" + sumCE1 + ") "
                            newTreeDataValue.Rows(i - 1).Cells(4).ToolTipText = "双击查看相关数据"

                            '费用计划
                            sSqlHT = "BILL_TITLE_FEE='" & row1("bill_id").ToString & "' "
                            Dim row2 As DataRow

                            ' First subject pass: every distinct SUBJECTF_ID found on the cost
                            ' rows of this contract.
                            For Each row2 In ds.Tables(0).Select(sSqlHT)
                                If (bill_id_praxis.IndexOf("|" & row2("SUBJECTF_ID").ToString() & "|") = -1) Then '防止重复
                                    bill_id_praxis += row2("SUBJECTF_ID").ToString() & "|"
                                    Dim prtsumC2 As String
                                    '计算签约金额
                                    Dim prtsumCS2 As String
                                    '账务金额
                                    Dim prtsumCE2 As String
                                    '预算金额
                                    Dim prtsumSD2 As String
                                    Dim territoryRate2, sumC2, sumCS2, sumCE2, sumSD2 As String

                                    sumSD2 = "bill_id"
                                    ' The subject budget sums BILLC_AMOUNT over the contract's own
                                    ' rows for this subject. Its costs sum over the cost rows for
                                    ' the same subject. A subject that appears only in costs gets
                                    ' a zero budget and an empty ratio.
                                    prtsumSD2 = getSumResult(ds, "bill_id='" & row1("bill_id").ToString & "' and SUBJECTF_ID='" & row2("SUBJECTF_ID").ToString & "'", "BILLC_AMOUNT", sumSD2, "", False)

                                    sumC2 = "bill_id"
                                    prtsumC2 = getSumResult(ds, "BILL_TITLE_FEE='" & row1("bill_id").ToString & "' and SUBJECTF_ID='" & row2("SUBJECTF_ID").ToString & "'", "BILLC_AMOUNT", sumC2, "", False)

                                    sumCS2 = "bill_id"
                                    prtsumCS2 = getSumResult(ds, "BILL_TITLE_FEE='" & row1("bill_id").ToString & "' and SUBJECTF_ID='" & row2("SUBJECTF_ID").ToString & "' and bill_flag<>'CLOSE'", "BILLC_AMOUNT", sumCS2, "", False)

                                    sumCE2 = "bill_id"
                                    prtsumCE2 = getSumResult(ds, "BILL_TITLE_FEE='" & row1("bill_id").ToString & "' and SUBJECTF_ID='" & row2("SUBJECTF_ID").ToString & "' and bill_flag='CLOSE'", "BILLC_AMOUNT", sumCE2, "", False)

                                    '费用预算计算占比

                                    territoryRate2 = ""
                                    If CSng(prtsumSD2) > 0 Then
                                        territoryRate2 = Format(CSng(prtsumC2) / CSng(prtsumSD2) * 100, "0.00") + "%"
                                    End If

                                    Dim newRow1 As AdvancedDataGridView.TreeGridNode
                                    ' Subject nodes go under the contract node and are labelled
                                    ' with SUBJECTF_NAME only.
                                    newRow1 = newRowHT.Nodes.Add(row2("SUBJECTF_NAME").ToString, prtsumSD2, prtsumC2, prtsumCS2, prtsumCE2, territoryRate2)
                                    newRow1.DefaultCellStyle.BackColor = Color.FromArgb(204, 255, 204)
                                    newRow1.ImageIndex = 2
                                    newRow1.DefaultCellStyle.ForeColor = Color.Black
                                    i = i + 1
                                    newRow1.Expand()

                                    ' The subject label cell narrows to the contract's bill id
                                    ' alone, not to the subject.
                                    newTreeDataValue.Rows(i - 1).Cells(0).Tag = " and bill_id='" + row1("bill_id").ToString + "' "
                                    newTreeDataValue.Rows(i - 1).Cells(0).ToolTipText = "双击查看相关数据"

                                    newTreeDataValue.Rows(i - 1).Cells(1).Tag = "  and bill_id in (" + sumSD2 + ") "
                                    newTreeDataValue.Rows(i - 1).Cells(1).ToolTipText = "双击查看相关数据"

                                    newTreeDataValue.Rows(i - 1).Cells(2).Tag = "  and bill_id in (" + sumC2 + ") "
                                    newTreeDataValue.Rows(i - 1).Cells(2).ToolTipText = "双击查看相关数据"

                                    newTreeDataValue.Rows(i - 1).Cells(3).Tag = "  and bill_id in (" + sumCS2 + ") "
                                    newTreeDataValue.Rows(i - 1).Cells(3).ToolTipText = "双击查看相关数据"

                                    newTreeDataValue.Rows(i - 1).Cells(4).Tag = "  and bill_id in (" + sumCE2 + ") "
                                    newTreeDataValue.Rows(i - 1).Cells(4).ToolTipText = "双击查看相关数据"
                                End If
                            Next

                            ' Second subject pass: the contract's own rows.
                            sSqlHT = "BILL_ID='" & row1("bill_id").ToString & "' "
                            Dim row3 As DataRow

                            ' bill_id_praxis already holds the subjects from the first pass. So
                            ' this loop adds only subjects that appear on the contract's rows but
                            ' on none of its cost rows, and their cost sums are taken with the
                            ' same filters as in the first pass.
                            For Each row3 In ds.Tables(0).Select(sSqlHT)
                                If (bill_id_praxis.IndexOf("|" & row3("SUBJECTF_ID").ToString() & "|") = -1) Then '防止重复
                                    bill_id_praxis += row3("SUBJECTF_ID").ToString() & "|"
                                    Dim prtsumC3 As String
                                    '计算签约金额
                                    Dim prtsumCS3 As String
                                    '账务金额
                                    Dim prtsumCE3 As String
                                    '预算金额
                                    Dim prtsumSD3 As String
                                    Dim territoryRate3, sumC3, sumCS3, sumCE3, sumSD3 As String

                                    sumSD3 = "bill_id"
                                    ' The same formulas as the first pass apply, so the budget
                                    ' comes from the contract's rows and the costs from the cost
                                    ' rows for this subject.
                                    prtsumSD3 = getSumResult(ds, "bill_id='" & row1("bill_id").ToString & "' and SUBJECTF_ID='" & row3("SUBJECTF_ID").ToString & "'", "BILLC_AMOUNT", sumSD3, "", False)

                                    sumC3 = "bill_id"
                                    prtsumC3 = getSumResult(ds, "BILL_TITLE_FEE='" & row1("bill_id").ToString & "' and SUBJECTF_ID='" & row3("SUBJECTF_ID").ToString & "'", "BILLC_AMOUNT", sumC3, "", False)

                                    sumCS3 = "bill_id"
                                    prtsumCS3 = getSumResult(ds, "BILL_TITLE_FEE='" & row1("bill_id").ToString & "' and SUBJECTF_ID='" & row3("SUBJECTF_ID").ToString & "' and bill_flag<>'CLOSE'", "BILLC_AMOUNT", sumCS3, "", False)

                                    sumCE3 = "bill_id"
                                    prtsumCE3 = getSumResult(ds, "BILL_TITLE_FEE='" & row1("bill_id").ToString & "' and SUBJECTF_ID='" & row3("SUBJECTF_ID").ToString & "' and bill_flag='CLOSE'", "BILLC_AMOUNT", sumCE3, "", False)

                                    '费用预算计算占比

                                    territoryRate3 = ""
                                    If CSng(prtsumSD3) > 0 Then
                                        territoryRate3 = Format(CSng(prtsumC3) / CSng(prtsumSD3) * 100, "0.00") + "%"
                                    End If

                                    Dim newRow2 As AdvancedDataGridView.TreeGridNode
                                    newRow2 = newRowHT.Nodes.Add(row3("SUBJECTF_NAME").ToString, prtsumSD3, prtsumC3, prtsumCS3, prtsumCE3, territoryRate3)
                                    newRow2.DefaultCellStyle.BackColor = Color.FromArgb(204, 255, 204)
                                    newRow2.ImageIndex = 2
                                    ' The orange-red text is the only visual difference that marks
                                    ' a subject found through the contract's own rows rather than
                                    ' through its cost rows.
                                    newRow2.DefaultCellStyle.ForeColor = Color.OrangeRed
                                    i = i + 1
                                    newRow2.Expand()

                                    ' As in the first pass, the label cell's Tag narrows only to
                                    ' the contract bill, not to the subject.
                                    newTreeDataValue.Rows(i - 1).Cells(0).Tag = " and bill_id='" + row1("bill_id").ToString + "' "
                                    newTreeDataValue.Rows(i - 1).Cells(0).ToolTipText = "双击查看相关数据"

                                    newTreeDataValue.Rows(i - 1).Cells(1).Tag = "  and bill_id in (" + sumSD3 + ") "
                                    newTreeDataValue.Rows(i - 1).Cells(1).ToolTipText = "双击查看相关数据"

                                    newTreeDataValue.Rows(i - 1).Cells(2).Tag = "  and bill_id in (" + sumC3 + ") "
                                    newTreeDataValue.Rows(i - 1).Cells(2).ToolTipText = "双击查看相关数据"

                                    newTreeDataValue.Rows(i - 1).Cells(3).Tag = "  and bill_id in (" + sumCS3 + ") "
                                    newTreeDataValue.Rows(i - 1).Cells(3).ToolTipText = "双击查看相关数据"

                                    newTreeDataValue.Rows(i - 1).Cells(4).Tag = "  and bill_id in (" + sumCE3 + ") "
                                    newTreeDataValue.Rows(i - 1).Cells(4).ToolTipText = "双击查看相关数据"
                                End If
                            Next
                        End If

                    Next
                End If

            Next

            ' This is reached only when the fill finished without an exception. It sets the tree
            ' column's width after all rows exist.
            newTreeDataValue.Columns(0).Width = 320

        Catch ex As Exception
            ' Shows only the exception's message. The grid keeps whatever columns and rows were
            ' built before the failure.
            MessageBox.Show(ex.Message)
        End Try


    End Sub
End Class
