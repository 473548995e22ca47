' Builds a three-level expense summary in the newTreeDataValue tree grid from the first table of
' the given DataSet: departments at the top, fee subjects under each department, and months under
' each subject. Each node carries eight columns: a name, a total, the budgeted
' (BILLC_SUBJECT_ISBUDGET='Y') total with its open and closed parts, and the same three for
' unbudgeted rows. The unbudgeted columns are filled only when RolesID contains one fixed role id.
' Every figure is the text returned by getSumResult for a DataTable filter expression over
' BILLC_AMOUNT. Each cell also gets a filter fragment in its Tag, and a running node count maps
' each new node to its grid row.
Partial Public Class Show_TreeData

    '部门费用汇总
    Private Sub TreeData_DeptFeeData(ByVal sysParams() As String, ByVal ds As DataSet, ByVal sYear As String, ByVal RolesID As String)
        ' Fill mode stretches the eight columns across the grid width, so only the first column
        ' gets an explicit width once the tree is built.
        newTreeDataValue.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        newTreeDataValue.Rows.Clear()
        newTreeDataValue.Columns.Clear()
        ' The source DataSet is kept on the grid so code that handles the grid later can reach the
        ' same rows these totals were computed from.
        newTreeDataValue.Tag = ds
        ' Lets pending window messages run after the grid is emptied and before the long build
        ' below begins, so the cleared grid can repaint.
        System.Windows.Forms.Application.DoEvents()
        ' Any exception stops the build, shows its message, and leaves the grid holding only the
        ' nodes added so far.
        Try
            ' Counts every node added at all three levels. After each Add, nodeCount - 1 is the
            ' grid row index used to set that node's cell Tags and tooltips.
            Dim nodeCount As Integer = 0

            '-----专供制表使用------
            Dim CurrentFont As New Drawing.Font(newTreeDataValue.DefaultCellStyle.Font, FontStyle.Bold)
            '-------------

            newTreeDataValue.Columns.AddRange(New DataGridViewColumn() {New AdvancedDataGridView.TreeGridColumn})
            ' Columns are named "1" to "8" in order. The first is the tree column that draws
            ' indentation, expand glyphs and node images; it holds the department, subject or
            ' month label.
            newTreeDataValue.Columns(0).Name = "1"
            newTreeDataValue.Columns(0).HeaderText = "部门名称 "

            ' The headers read fee total, budgeted total, budgeted in progress, budgeted
            ' completed, unbudgeted total, unbudgeted in progress and unbudgeted completed. "In
            ' progress" matches bill_flag<>'CLOSE' and "completed" matches bill_flag='CLOSE' in
            ' the filters below.
            newTreeDataValue.Columns.AddRange(New DataGridViewColumn() {New DataGridViewTextBoxColumn})
            newTreeDataValue.Columns(1).Name = "2"
            newTreeDataValue.Columns(1).HeaderText = "费用合计"
            ' Each numeric column right-aligns both its cells and its header so amounts line up
            ' under their titles.
            newTreeDataValue.Columns(1).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            newTreeDataValue.Columns(1).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight


            newTreeDataValue.Columns.AddRange(New DataGridViewColumn() {New DataGridViewTextBoxColumn})
            newTreeDataValue.Columns(2).Name = "3"
            newTreeDataValue.Columns(2).HeaderText = "预算内合计"
            newTreeDataValue.Columns(2).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            newTreeDataValue.Columns(2).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight

            newTreeDataValue.Columns.AddRange(New DataGridViewColumn() {New DataGridViewTextBoxColumn})
            newTreeDataValue.Columns(3).Name = "4"
            newTreeDataValue.Columns(3).HeaderText = "预算内在途"
            newTreeDataValue.Columns(3).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            newTreeDataValue.Columns(3).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight

            newTreeDataValue.Columns.AddRange(New DataGridViewColumn() {New DataGridViewTextBoxColumn})
            newTreeDataValue.Columns(4).Name = "5"
            newTreeDataValue.Columns(4).HeaderText = "预算内完成"
            newTreeDataValue.Columns(4).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            newTreeDataValue.Columns(4).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight

            newTreeDataValue.Columns.AddRange(New DataGridViewColumn() {New DataGridViewTextBoxColumn})
            newTreeDataValue.Columns(5).Name = "6"
            newTreeDataValue.Columns(5).HeaderText = "预算外合计"
            newTreeDataValue.Columns(5).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            newTreeDataValue.Columns(5).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight

            newTreeDataValue.Columns.AddRange(New DataGridViewColumn() {New DataGridViewTextBoxColumn})
            newTreeDataValue.Columns(6).Name = "7"
            newTreeDataValue.Columns(6).HeaderText = "预算外在途"
            newTreeDataValue.Columns(6).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            newTreeDataValue.Columns(6).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight


            newTreeDataValue.Columns.AddRange(New DataGridViewColumn() {New DataGridViewTextBoxColumn})
            newTreeDataValue.Columns(7).Name = "8"
            newTreeDataValue.Columns(7).HeaderText = "预算外完成"
            newTreeDataValue.Columns(7).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            newTreeDataValue.Columns(7).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight

            '--------以下是形成部门列表--------------
            Dim s1 As String = ""
            ' Walks every bill row but builds one department node per distinct DEPARTMENT_ID, in
            ' the order each id first appears in the table.
            For Each dr As DataRow In ds.Tables(0).Rows
                ' Distinct ids are tracked in a pipe-delimited string. With s1 = "D1|D2|", the
                ' lookup for D1 searches "|D1|D2|" for "|D1|" and finds it. Padding both sides
                ' with "|" stops D1 from matching inside an id such as D10.
                If ("|" & s1).IndexOf("|" & dr("DEPARTMENT_ID").ToString & "|") = -1 Then
                    s1 &= dr("DEPARTMENT_ID").ToString & "|"

                    ' Each key variable starts as "bill_id" and is passed to getSumResult next to
                    ' the summed column. Its value after the call is placed inside the "bill_id in
                    ' (...)" Tag fragment of the matching cell.
                    Dim fkey As String = "bill_id", fSumColumns As String = "BILLC_AMOUNT"
                    ' Department total: every row of this department, whatever its budget flag or
                    ' bill state.
                    Dim dep_all As String = getSumResult(ds, "DEPARTMENT_ID='" & dr("DEPARTMENT_ID").ToString & "'", fSumColumns, fkey, "", False)

                    Dim fkey1 As String = "bill_id", fSumColumns1 As String = "BILLC_AMOUNT"
                    ' Budgeted rows only. The next two filters split them by bill_flag: a row
                    ' whose flag is 'CLOSE' matches the completed filter, and any other flag value
                    ' matches the in-progress filter.
                    Dim dep_yb As String = getSumResult(ds, "DEPARTMENT_ID='" & dr("DEPARTMENT_ID").ToString & "' and BILLC_SUBJECT_ISBUDGET='Y'", fSumColumns1, fkey1, "", False)

                    Dim fkey2 As String = "bill_id", fSumColumns2 As String = "BILLC_AMOUNT"
                    Dim dep_yb2 As String = getSumResult(ds, "DEPARTMENT_ID='" & dr("DEPARTMENT_ID").ToString & "' and BILLC_SUBJECT_ISBUDGET='Y' and bill_flag<>'CLOSE'", fSumColumns2, fkey2, "", False)

                    Dim fkey4 As String = "bill_id", fSumColumns4 As String = "BILLC_AMOUNT"
                    Dim dep_yb3 As String = getSumResult(ds, "DEPARTMENT_ID='" & dr("DEPARTMENT_ID").ToString & "' and BILLC_SUBJECT_ISBUDGET='Y' and bill_flag='CLOSE'", fSumColumns4, fkey4, "", False)

                    ' The unbudgeted values and keys default to empty strings. Without the role
                    ' below, those three columns show blank text, and their Tags wrap an empty key
                    ' as "bill_id in () ".
                    Dim fkey3 As String = "", dep_ynb As String = "", fkey_4 As String = "", dep_ynb2 As String = ""
                    Dim fkey_5 As String = "", dep_ynb3 As String = ""
                    ' The unbudgeted sums are computed only when the role id appears anywhere in
                    ' RolesID, as a substring search. The same test guards the subject and month
                    ' levels, so all three levels agree on which columns are visible.
                    If RolesID.IndexOf("eb379d69-6dd1-496e-9c97-c2560cda196f") > -1 Then
                        fkey3 = "bill_id"
                        Dim fSumColumns3 As String = "BILLC_AMOUNT"
                        dep_ynb = getSumResult(ds, "DEPARTMENT_ID='" & dr("DEPARTMENT_ID").ToString & "' and BILLC_SUBJECT_ISBUDGET='N'", fSumColumns3, fkey3, "", False)
                        fkey_4 = "bill_id"
                        Dim fSumColumns_4 As String = "BILLC_AMOUNT"
                        dep_ynb2 = getSumResult(ds, "DEPARTMENT_ID='" & dr("DEPARTMENT_ID").ToString & "' and BILLC_SUBJECT_ISBUDGET='N' and bill_flag<>'CLOSE'", fSumColumns_4, fkey_4, "", False)
                        fkey_5 = "bill_id"
                        Dim fSumColumns_5 As String = "BILLC_AMOUNT"
                        dep_ynb3 = getSumResult(ds, "DEPARTMENT_ID='" & dr("DEPARTMENT_ID").ToString & "' and BILLC_SUBJECT_ISBUDGET='N'and bill_flag='CLOSE'", fSumColumns_5, fkey_5, "", False)
                    End If

                    ' Nodes.Add takes the label followed by the seven amounts in column order.
                    ' Swapping arguments here would put amounts under the wrong headers.
                    Dim Node_1 = newTreeDataValue.Nodes.Add(dr("DEPARTMENT_NAME").ToString, dep_all, dep_yb, dep_yb2, dep_yb3, dep_ynb, dep_ynb2, dep_ynb3)
                    ' Department rows get a pink background and the bold font created above, so
                    ' they stand out from subject and month rows.
                    Node_1.DefaultCellStyle.BackColor = Drawing.Color.FromArgb(255, 223, 223)
                    Node_1.DefaultCellStyle.Font = CurrentFont

                    ' Image slots 0, 1 and 2 mark department, subject and month nodes. The image
                    ' list is attached to the grid elsewhere.
                    Node_1.ImageIndex = 0 'DeptImage
                    nodeCount += 1
                    ' Expanding each node right after adding it keeps every row visible in
                    ' insertion order. That is what makes nodeCount - 1 equal to the new node's
                    ' row index; a collapsed node would hide its children and shift the lookups.
                    Node_1.Expand()
                    ' The label cell's Tag is a condition fragment that starts with " and ", ready
                    ' to be appended to an existing WHERE clause. At this level it limits bills to
                    ' the department id.
                    newTreeDataValue.Rows(nodeCount - 1).Cells(0).Tag = " and BILL_DEPARTMENT='" & dr("DEPARTMENT_ID").ToString & "'"
                    newTreeDataValue.Rows(nodeCount - 1).Cells(0).ToolTipText = "双击查看相关数据"

                    ' Amount cells get "bill_id in (key)" fragments built from the key variable of
                    ' their own getSumResult call. Columns 1 to 7 of each node use the keys in the
                    ' same order as its amount arguments.
                    newTreeDataValue.Rows(nodeCount - 1).Cells(1).Tag = "  and bill_id in (" & fkey & ") "
                    newTreeDataValue.Rows(nodeCount - 1).Cells(1).ToolTipText = "双击查看相关数据"
                    newTreeDataValue.Rows(nodeCount - 1).Cells(1).Style.BackColor = Color.OldLace

                    newTreeDataValue.Rows(nodeCount - 1).Cells(2).Tag = "  and bill_id in (" & fkey1 & ") "
                    newTreeDataValue.Rows(nodeCount - 1).Cells(2).ToolTipText = "双击查看相关数据"
                    newTreeDataValue.Rows(nodeCount - 1).Cells(2).Style.BackColor = Color.AliceBlue

                    newTreeDataValue.Rows(nodeCount - 1).Cells(3).Tag = "  and bill_id in (" & fkey2 & ") "
                    newTreeDataValue.Rows(nodeCount - 1).Cells(3).ToolTipText = "双击查看相关数据"
                    newTreeDataValue.Rows(nodeCount - 1).Cells(3).Style.BackColor = Color.LightYellow

                    newTreeDataValue.Rows(nodeCount - 1).Cells(4).Tag = "  and bill_id in (" & fkey4 & ") "
                    newTreeDataValue.Rows(nodeCount - 1).Cells(4).ToolTipText = "双击查看相关数据"
                    newTreeDataValue.Rows(nodeCount - 1).Cells(4).Style.BackColor = Color.OldLace

                    ' The unbudgeted cells use the keys set inside the role check, so without the
                    ' role their fragments contain an empty list.
                    newTreeDataValue.Rows(nodeCount - 1).Cells(5).Tag = "  and bill_id in (" & fkey3 & ") "
                    newTreeDataValue.Rows(nodeCount - 1).Cells(5).ToolTipText = "双击查看相关数据"
                    newTreeDataValue.Rows(nodeCount - 1).Cells(5).Style.BackColor = Color.AliceBlue

                    newTreeDataValue.Rows(nodeCount - 1).Cells(6).Tag = "  and bill_id in (" & fkey_4 & ") "
                    newTreeDataValue.Rows(nodeCount - 1).Cells(6).ToolTipText = "双击查看相关数据"
                    newTreeDataValue.Rows(nodeCount - 1).Cells(6).Style.BackColor = Color.LightYellow

                    newTreeDataValue.Rows(nodeCount - 1).Cells(7).Tag = "  and bill_id in (" & fkey_5 & ") "
                    newTreeDataValue.Rows(nodeCount - 1).Cells(7).ToolTipText = "双击查看相关数据"
                    newTreeDataValue.Rows(nodeCount - 1).Cells(7).Style.BackColor = Color.OldLace

                    '--------------以上是加载部门-------------------
                    '------------加载科目费用---------------
                    Dim xmWhere1 = "DEPARTMENT_ID='" & dr("DEPARTMENT_ID").ToString & "'"
                    ' s2 tracks distinct subjects within the current department and s3 tracks
                    ' distinct subject-and-month pairs. Both restart for each department, so the
                    ' same subject or month can reappear under another department.
                    Dim s2 As String = ""
                    Dim s3 As String = ""
                    ' Only this department's rows are scanned for subjects. Subject nodes follow
                    ' the order in which each SUBJECTF_ID first appears among those rows.
                    For Each dr1 In ds.Tables(0).Select(xmWhere1)
                        ' Same pipe-delimited lookup as for departments, keyed by SUBJECTF_ID
                        ' within one department.
                        If ("|" & s2).IndexOf("|" & dr1("SUBJECTF_ID").ToString & "|") = -1 Then
                            s2 &= dr1("SUBJECTF_ID").ToString & "|"

                            Dim fkey_02 As String = "bill_id", fSumColumns_02 As String = "BILLC_AMOUNT"
                            ' Subject-level filters repeat the department filters with an extra
                            ' SUBJECTF_ID condition, so every figure is narrowed to one department
                            ' and one subject.
                            Dim fee_yb1 As String = getSumResult(ds, "DEPARTMENT_ID='" & dr("DEPARTMENT_ID").ToString & "' and SUBJECTF_ID='" & dr1("SUBJECTF_ID").ToString & "'", fSumColumns_02, fkey_02, "", False)

                            Dim fkey_03 As String = "bill_id", fSumColumns_03 As String = "BILLC_AMOUNT"
                            Dim fee_yb2 As String = getSumResult(ds, "DEPARTMENT_ID='" & dr("DEPARTMENT_ID").ToString & "' and BILLC_SUBJECT_ISBUDGET='Y' and SUBJECTF_ID='" & dr1("SUBJECTF_ID").ToString & "'", fSumColumns_03, fkey_03, "", False)

                            Dim fkey_04 As String = "bill_id", fSumColumns_04 As String = "BILLC_AMOUNT"
                            Dim fee_yb3 As String = getSumResult(ds, "DEPARTMENT_ID='" & dr("DEPARTMENT_ID").ToString & "' and BILLC_SUBJECT_ISBUDGET='Y' and bill_flag<>'CLOSE' and SUBJECTF_ID='" & dr1("SUBJECTF_ID").ToString & "'", fSumColumns_04, fkey_04, "", False)

                            Dim fkey_05 As String = "bill_id", fSumColumns_05 As String = "BILLC_AMOUNT"
                            Dim fee_yb4 As String = getSumResult(ds, "DEPARTMENT_ID='" & dr("DEPARTMENT_ID").ToString & "' and BILLC_SUBJECT_ISBUDGET='Y' and bill_flag='CLOSE' and SUBJECTF_ID='" & dr1("SUBJECTF_ID").ToString & "'", fSumColumns_05, fkey_05, "", False)

                            Dim fkey_ As String = "", fee_ynb As String = ""
                            Dim fkey_7 As String = "", fee_ynb2 As String = ""
                            Dim fkey_8 As String = "", fee_ynb3 As String = ""
                            ' Same role test as the department level. Without it, the subject's
                            ' unbudgeted amounts and keys stay empty.
                            If RolesID.IndexOf("eb379d69-6dd1-496e-9c97-c2560cda196f") > -1 Then
                                fkey_ = "bill_id"
                                Dim fSumColumns_ As String = "BILLC_AMOUNT"
                                fee_ynb = getSumResult(ds, "DEPARTMENT_ID='" & dr("DEPARTMENT_ID").ToString & "' and BILLC_SUBJECT_ISBUDGET='N' and SUBJECTF_ID='" & dr1("SUBJECTF_ID").ToString & "'", fSumColumns_, fkey_, "", False)
                                fkey_7 = "bill_id"
                                Dim fSumColumns_7 As String = "BILLC_AMOUNT"
                                fee_ynb2 = getSumResult(ds, "DEPARTMENT_ID='" & dr("DEPARTMENT_ID").ToString & "' and BILLC_SUBJECT_ISBUDGET='N' and bill_flag<>'CLOSE' and SUBJECTF_ID='" & dr1("SUBJECTF_ID").ToString & "'", fSumColumns_7, fkey_7, "", False)
                                fkey_8 = "bill_id"
                                Dim fSumColumns_8 As String = "BILLC_AMOUNT"
                                fee_ynb3 = getSumResult(ds, "DEPARTMENT_ID='" & dr("DEPARTMENT_ID").ToString & "' and BILLC_SUBJECT_ISBUDGET='N'and bill_flag='CLOSE' and SUBJECTF_ID='" & dr1("SUBJECTF_ID").ToString & "'", fSumColumns_8, fkey_8, "", False)

                            End If

                            ' The subject node becomes a child of the department node. Its row
                            ' appears right after the rows already added, which keeps the
                            ' nodeCount index correct.
                            Dim Node_12 = Node_1.Nodes.Add(dr1("SUBJECTF_NAME").ToString, fee_yb1, fee_yb2, fee_yb3, fee_yb4, fee_ynb, fee_ynb2, fee_ynb3)
                            Node_12.DefaultCellStyle.BackColor = Drawing.Color.FromArgb(225, 224, 192)
                            Node_12.ImageIndex = 1 'FeeImage
                            Node_12.DefaultCellStyle.ForeColor = Drawing.Color.Black

                            nodeCount += 1
                            Node_12.Expand()
                            ' This label Tag matches the fee name by LIKE on the subject name, not
                            ' by subject id. Single quotes in the name are doubled so the name
                            ' cannot end the quoted literal early.
                            newTreeDataValue.Rows(nodeCount - 1).Cells(0).Tag = " and BILL_DEPARTMENT='" & dr("DEPARTMENT_ID").ToString & "' and BILL_FEE_NAME like '%" & dr1("SUBJECTF_NAME").ToString.Replace("'", "''") & "%'"
                            newTreeDataValue.Rows(nodeCount - 1).Cells(0).ToolTipText = "双击查看相关数据"

                            newTreeDataValue.Rows(nodeCount - 1).Cells(1).Tag = "  and bill_id in (" & fkey_02 & ") "
                            newTreeDataValue.Rows(nodeCount - 1).Cells(1).ToolTipText = "双击查看相关数据"

                            newTreeDataValue.Rows(nodeCount - 1).Cells(2).Tag = "  and bill_id in (" & fkey_03 & ") "
                            newTreeDataValue.Rows(nodeCount - 1).Cells(2).ToolTipText = "双击查看相关数据"

                            newTreeDataValue.Rows(nodeCount - 1).Cells(3).Tag = "  and bill_id in (" & fkey_04 & ") "
                            newTreeDataValue.Rows(nodeCount - 1).Cells(3).ToolTipText = "双击查看相关数据"

                            newTreeDataValue.Rows(nodeCount - 1).Cells(4).Tag = "  and bill_id in (" & fkey_05 & ") "
                            newTreeDataValue.Rows(nodeCount - 1).Cells(4).ToolTipText = "双击查看相关数据"

                            newTreeDataValue.Rows(nodeCount - 1).Cells(5).Tag = "  and bill_id in (" & fkey_ & ") "
                            newTreeDataValue.Rows(nodeCount - 1).Cells(5).ToolTipText = "双击查看相关数据"

                            newTreeDataValue.Rows(nodeCount - 1).Cells(6).Tag = "  and bill_id in (" & fkey_7 & ") "
                            newTreeDataValue.Rows(nodeCount - 1).Cells(6).ToolTipText = "双击查看相关数据"

                            newTreeDataValue.Rows(nodeCount - 1).Cells(7).Tag = "  and bill_id in (" & fkey_8 & ") "
                            newTreeDataValue.Rows(nodeCount - 1).Cells(7).ToolTipText = "双击查看相关数据"
                            '--------查询每月数据----------------
                            Dim whereStr1 As String = "DEPARTMENT_ID='" & dr("DEPARTMENT_ID").ToString & "' and SUBJECTF_ID='" & dr1("SUBJECTF_ID").ToString & "'"
                            ' Scans this department-and-subject's rows to create one month node
                            ' per distinct iMonth value.
                            For Each dr2 In ds.Tables(0).Select(whereStr1)
                                ' The key joins subject id and month with a tab. For subject S7 in
                                ' month 3, the entry is "S7<tab>3|", which is distinct from other
                                ' subjects' entries for the same month.
                                If ("|" & s3).IndexOf("|" & dr1("SUBJECTF_ID").ToString & vbTab & dr2("iMonth").ToString & "|") = -1 Then
                                    s3 &= dr1("SUBJECTF_ID").ToString & vbTab & dr2("iMonth").ToString & "|"
                                    '计算科目的每月累计
                                    Dim fkey_11 As String = "bill_id", fSumColumns_11 As String = "BILLC_AMOUNT"
                                    ' The month filter comes from the row's BILLC_FACT_DATE, not
                                    ' from iMonth. The date is formatted as "MM" and converted to
                                    ' an integer, so a March fact date gives "03", then 3, and the
                                    ' filter ends "iMonth=3". CDate throws on an empty or
                                    ' unparsable date, which ends the whole build through the
                                    ' Catch.
                                    Dim fee_all_m As String = getSumResult(ds, "DEPARTMENT_ID='" & dr("DEPARTMENT_ID").ToString & "' and SUBJECTF_ID='" & dr1("SUBJECTF_ID").ToString & "' and iMonth=" & CInt(Format(CDate(dr2("BILLC_FACT_DATE").ToString), "MM")), fSumColumns_11, fkey_11, "", False)

                                    '获得预算内费用累计
                                    Dim fkey_12 As String = "bill_id", fSumColumns_12 As String = "BILLC_AMOUNT"
                                    Dim fee_yb_m As String = getSumResult(ds, "DEPARTMENT_ID='" & dr("DEPARTMENT_ID").ToString & "' and BILLC_SUBJECT_ISBUDGET='Y' and SUBJECTF_ID='" & dr1("SUBJECTF_ID").ToString & "' and iMonth=" & CInt(Format(CDate(dr2("BILLC_FACT_DATE").ToString), "MM")), fSumColumns_12, fkey_12, "", False)
                                    '获得预算内在途
                                    Dim fee_yb_w As String = "", fkey_18 As String = "bill_id", fSumColumns_18 As String = "BILLC_AMOUNT"
                                    ' The open and closed budgeted figures for the month use the
                                    ' same bill_flag split as the department and subject levels.
                                    fee_yb_w = getSumResult(ds, "DEPARTMENT_ID='" & dr("DEPARTMENT_ID").ToString & "' and BILLC_SUBJECT_ISBUDGET='Y' and SUBJECTF_ID='" & dr1("SUBJECTF_ID").ToString & "' and bill_flag<>'CLOSE' and iMonth=" & CInt(Format(CDate(dr2("BILLC_FACT_DATE").ToString), "MM")), fSumColumns_18, fkey_18, "", False)

                                    '计算预算内完成
                                    Dim fee_yb_w2 As String = "", fkey_16 As String = "bill_id", fSumColumns_16 As String = "BILLC_AMOUNT"
                                    fee_yb_w2 = getSumResult(ds, "DEPARTMENT_ID='" & dr("DEPARTMENT_ID").ToString & "' and BILLC_SUBJECT_ISBUDGET='Y' and SUBJECTF_ID='" & dr1("SUBJECTF_ID").ToString & "' and bill_flag='CLOSE'  and iMonth=" & CInt(Format(CDate(dr2("BILLC_FACT_DATE").ToString), "MM")), fSumColumns_16, fkey_16, "", False)


                                    '计算非预算内费用
                                    Dim fkey_2 As String = "", fee_nb_m As String = ""
                                    Dim fkey_6 As String = "", fee_nb_m2 As String = ""
                                    Dim fkey_9 As String = "", fee_nb_m3 As String = ""
                                    ' The month level repeats the role test. All three unbudgeted
                                    ' month figures are left blank without the role.
                                    If RolesID.IndexOf("eb379d69-6dd1-496e-9c97-c2560cda196f") > -1 Then
                                        fkey_2 = "bill_id"
                                        Dim fSumColumns_2 As String = "BILLC_AMOUNT"
                                        fee_nb_m = getSumResult(ds, "DEPARTMENT_ID='" & dr("DEPARTMENT_ID").ToString & "' and BILLC_SUBJECT_ISBUDGET='N' and SUBJECTF_ID='" & dr1("SUBJECTF_ID").ToString & "' and iMonth=" & CInt(Format(CDate(dr2("BILLC_FACT_DATE").ToString), "MM")), fSumColumns_2, fkey_2, "", False)

                                        fkey_6 = "bill_id"
                                        Dim fSumColumns_6 As String = "BILLC_AMOUNT"
                                        fee_nb_m2 = getSumResult(ds, "DEPARTMENT_ID='" & dr("DEPARTMENT_ID").ToString & "' and BILLC_SUBJECT_ISBUDGET='N' and SUBJECTF_ID='" & dr1("SUBJECTF_ID").ToString & "' and bill_flag<>'CLOSE' and iMonth=" & CInt(Format(CDate(dr2("BILLC_FACT_DATE").ToString), "MM")), fSumColumns_6, fkey_6, "", False)

                                        fkey_9 = "bill_id"
                                        Dim fSumColumns_9 As String = "BILLC_AMOUNT"
                                        fee_nb_m3 = getSumResult(ds, "DEPARTMENT_ID='" & dr("DEPARTMENT_ID").ToString & "' and BILLC_SUBJECT_ISBUDGET='N' and SUBJECTF_ID='" & dr1("SUBJECTF_ID").ToString & "' and bill_flag='CLOSE' and iMonth=" & CInt(Format(CDate(dr2("BILLC_FACT_DATE").ToString), "MM")), fSumColumns_9, fkey_9, "", False)
                                    End If
                                    Dim ym As String
                                    ' The month label is the raw iMonth value followed by the
                                    ' character for month, for example "3月".
                                    ym = dr2("iMonth").ToString & "月"
                                    ' Month nodes are leaves. They are added under the subject
                                    ' node in the order each month first appears in the table, so
                                    ' months are not sorted.
                                    Dim Node_13 = Node_12.Nodes.Add(ym, fee_all_m, fee_yb_m, fee_yb_w, fee_yb_w2, fee_nb_m, fee_nb_m2, fee_nb_m3)
                                    Node_13.DefaultCellStyle.BackColor = Drawing.Color.FromArgb(204, 255, 204)
                                    Node_13.ImageIndex = 2 'MonthImage
                                    Node_13.DefaultCellStyle.ForeColor = Drawing.Color.Black
                                    nodeCount += 1
                                    Node_13.Expand()

                                    ' The month label Tag adds a month condition on
                                    ' BILL_SUBMIT_DATETIME using iMonth. This is a different date
                                    ' field from the fact date used in the figures above.
                                    newTreeDataValue.Rows(nodeCount - 1).Cells(0).Tag = " and BILL_DEPARTMENT='" & dr("DEPARTMENT_ID").ToString & "' and BILL_FEE_NAME like '%" & dr1("SUBJECTF_NAME").ToString.Replace("'", "''") & "%' and month(BILL_SUBMIT_DATETIME)=" & dr2("iMonth").ToString
                                    newTreeDataValue.Rows(nodeCount - 1).Cells(0).ToolTipText = "双击查看相关数据"

                                    ' Month amount cells pair with their own keys: fkey_11,
                                    ' fkey_12, fkey_18 and fkey_16 for the total and budgeted
                                    ' columns, then fkey_2, fkey_6 and fkey_9 for the unbudgeted
                                    ' ones.
                                    newTreeDataValue.Rows(nodeCount - 1).Cells(1).Tag = "  and bill_id in (" & fkey_11 & ") "
                                    newTreeDataValue.Rows(nodeCount - 1).Cells(1).ToolTipText = "双击查看相关数据"

                                    newTreeDataValue.Rows(nodeCount - 1).Cells(2).Tag = "  and bill_id in (" & fkey_12 & ") "
                                    newTreeDataValue.Rows(nodeCount - 1).Cells(2).ToolTipText = "双击查看相关数据"

                                    newTreeDataValue.Rows(nodeCount - 1).Cells(3).Tag = "  and bill_id in (" & fkey_18 & ") "
                                    newTreeDataValue.Rows(nodeCount - 1).Cells(3).ToolTipText = "双击查看相关数据"

                                    newTreeDataValue.Rows(nodeCount - 1).Cells(4).Tag = "  and bill_id in (" & fkey_16 & ") "
                                    newTreeDataValue.Rows(nodeCount - 1).Cells(4).ToolTipText = "双击查看相关数据"

                                    newTreeDataValue.Rows(nodeCount - 1).Cells(5).Tag = "  and bill_id in (" & fkey_2 & ") "
                                    newTreeDataValue.Rows(nodeCount - 1).Cells(5).ToolTipText = "双击查看相关数据"

                                    newTreeDataValue.Rows(nodeCount - 1).Cells(6).Tag = "  and bill_id in (" & fkey_6 & ") "
                                    newTreeDataValue.Rows(nodeCount - 1).Cells(6).ToolTipText = "双击查看相关数据"

                                    newTreeDataValue.Rows(nodeCount - 1).Cells(7).Tag = "  and bill_id in (" & fkey_9 & ") "
                                    newTreeDataValue.Rows(nodeCount - 1).Cells(7).ToolTipText = "双击查看相关数据"
                                End If
                            Next
                        End If
                    Next


                End If
            Next

            ' Set after all nodes are added, this gives the label column a fixed width of 120.
            newTreeDataValue.Columns(0).Width = 120
        Catch ex As Exception
            ' Only the exception text is shown. Nodes added before the failure stay in the grid,
            ' and the font created for department rows is not disposed on either path.
            System.Windows.Forms.MessageBox.Show(ex.Message)
        End Try

    End Sub

End Class
