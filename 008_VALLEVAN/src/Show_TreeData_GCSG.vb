' Fills the tree grid newTreeDataValue with a two-level contract report: one bold top node per
' distinct contract BILL_NO among the HTMXD rows of ds, and under it one child row per distinct
' SUBJECTF_ID recorded against that contract. Each child row holds four groups of figures: the
' contract figures taken from ds; planned figures computed from the contract's CB-ZJF rows and the
' other-cost rate read from its CBCSB-HZ form; actual costs summed with getSumResult from the
' LWRGFBX, CLFK and GC_QTBX lines fetched once into tds_Content; and profit figures derived from
' these. Per-contract totals are accumulated while the children are added and are written into the
' contract row once its children are done. Rows are addressed through a running count, iRows, so
' nodes must be added in display order.
Imports DBBase

Partial Public Class Show_TreeData
    ''' <summary>
    ''' Clears and rebuilds both the columns and the rows of newTreeDataValue on every call, so
    ''' nothing from a previous report survives. The first table of ds must hold three kinds of
    ''' rows: the HTMXD contract rows, the item rows that share a contract's BILL_NO, and the CB-ZJF
    ''' rows whose BILL_APPLY points at that contract. sysParams goes to AppDB.getDataSet for the
    ''' extra database queries.
    ''' </summary>
    Private Sub TreeData_GC_LRFXMX_HT(ByVal sysParams() As String, ByVal ds As DataSet, ByVal sYear As String, ByVal sRoles As String)
        ' Fill mode keeps the columns sized to the grid while rows are being added; at the end it
        ' is switched to None and fixed widths are set.
        newTreeDataValue.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        newTreeDataValue.Rows.Clear()
        newTreeDataValue.Columns.Clear()
        ' The source DataSet is kept on the grid's Tag, so it stays reachable from the grid after
        ' this method returns.
        newTreeDataValue.Tag = ds

        ' DoEvents handles pending window messages, letting the emptied grid repaint before the
        ' database queries start; any other queued UI event can also run at this point.
        Application.DoEvents()
        ' Any exception ends the build where it stands. Rows already added stay in the grid, and the
        ' error is shown in a message box.
        Try
            ' iRows counts the grid rows added so far, so Rows(iRows - 1) is the row of the node
            ' just added.
            Dim iRows As Integer = 0
            ' One bold font is derived from the grid's default font and shared by the contract
            ' rows and the emphasised detail cells.
            Dim boldFont As Font = New System.Drawing.Font(newTreeDataValue.DefaultCellStyle.Font, FontStyle.Bold)
            ' Column 0 is the tree column, so it carries the node text and the expand glyphs;
            ' every other column is plain text.
            newTreeDataValue.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {New AdvancedDataGridView.TreeGridColumn})

            ' Columns are named "1" to "26" by position, but the code below reaches every cell by
            ' index, so inserting or reordering a column shifts all later Cells(n) references.
            newTreeDataValue.Columns(0).Name = "1"
            newTreeDataValue.Columns(0).HeaderText = "合同 "

            newTreeDataValue.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {New DataGridViewTextBoxColumn})

            newTreeDataValue.Columns(1).Name = "2"
            newTreeDataValue.Columns(1).HeaderText = "项目编码"
            ' Every text column from 1 to 25 is right-aligned, header included; the same pair of
            ' alignment lines repeats for each column.
            newTreeDataValue.Columns(1).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            newTreeDataValue.Columns(1).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight

            newTreeDataValue.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {New DataGridViewTextBoxColumn})
            newTreeDataValue.Columns(2).Name = "3"
            newTreeDataValue.Columns(2).HeaderText = "项目名称"
            newTreeDataValue.Columns(2).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            newTreeDataValue.Columns(2).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight

            newTreeDataValue.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {New DataGridViewTextBoxColumn})
            newTreeDataValue.Columns(3).Name = "4"
            newTreeDataValue.Columns(3).HeaderText = "项目特征描述"
            newTreeDataValue.Columns(3).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            newTreeDataValue.Columns(3).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight

            newTreeDataValue.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {New DataGridViewTextBoxColumn})
            newTreeDataValue.Columns(4).Name = "5"
            newTreeDataValue.Columns(4).HeaderText = "计量规则"
            newTreeDataValue.Columns(4).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            newTreeDataValue.Columns(4).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight

            newTreeDataValue.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {New DataGridViewTextBoxColumn})
            newTreeDataValue.Columns(5).Name = "6"
            newTreeDataValue.Columns(5).HeaderText = "劳务发包范围界定"
            newTreeDataValue.Columns(5).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            newTreeDataValue.Columns(5).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight

            newTreeDataValue.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {New DataGridViewTextBoxColumn})
            newTreeDataValue.Columns(6).Name = "7"
            newTreeDataValue.Columns(6).HeaderText = "工种"
            newTreeDataValue.Columns(6).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            newTreeDataValue.Columns(6).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight


            newTreeDataValue.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {New DataGridViewTextBoxColumn})

            newTreeDataValue.Columns(7).Name = "8"
            newTreeDataValue.Columns(7).HeaderText = "计量单位"
            newTreeDataValue.Columns(7).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            newTreeDataValue.Columns(7).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight

            newTreeDataValue.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {New DataGridViewTextBoxColumn})

            newTreeDataValue.Columns(8).Name = "9"
            newTreeDataValue.Columns(8).HeaderText = "工程量"
            newTreeDataValue.Columns(8).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            newTreeDataValue.Columns(8).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight

            newTreeDataValue.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {New DataGridViewTextBoxColumn})
            newTreeDataValue.Columns(9).Name = "10"
            newTreeDataValue.Columns(9).HeaderText = "(合同)直接费综合单价"
            newTreeDataValue.Columns(9).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            newTreeDataValue.Columns(9).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight

            newTreeDataValue.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {New DataGridViewTextBoxColumn})
            newTreeDataValue.Columns(10).Name = "11"
            newTreeDataValue.Columns(10).HeaderText = "(合同)其他费用费率"
            newTreeDataValue.Columns(10).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            newTreeDataValue.Columns(10).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight

            newTreeDataValue.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {New DataGridViewTextBoxColumn})
            newTreeDataValue.Columns(11).Name = "12"
            newTreeDataValue.Columns(11).HeaderText = "(合同)全费用综合单价"
            newTreeDataValue.Columns(11).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            newTreeDataValue.Columns(11).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight

            newTreeDataValue.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {New DataGridViewTextBoxColumn})
            newTreeDataValue.Columns(12).Name = "13"
            newTreeDataValue.Columns(12).HeaderText = "(合同)合价"
            newTreeDataValue.Columns(12).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            newTreeDataValue.Columns(12).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight

            newTreeDataValue.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {New DataGridViewTextBoxColumn})
            newTreeDataValue.Columns(13).Name = "14"
            newTreeDataValue.Columns(13).HeaderText = "(计划)直接费综合单价"
            newTreeDataValue.Columns(13).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            newTreeDataValue.Columns(13).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight

            newTreeDataValue.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {New DataGridViewTextBoxColumn})
            newTreeDataValue.Columns(14).Name = "15"
            newTreeDataValue.Columns(14).HeaderText = "(计划)其他费用费率"
            newTreeDataValue.Columns(14).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            newTreeDataValue.Columns(14).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight


            newTreeDataValue.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {New DataGridViewTextBoxColumn})
            newTreeDataValue.Columns(15).Name = "16"
            newTreeDataValue.Columns(15).HeaderText = "(计划)全费用综合单价"
            newTreeDataValue.Columns(15).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            newTreeDataValue.Columns(15).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight

            newTreeDataValue.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {New DataGridViewTextBoxColumn})
            newTreeDataValue.Columns(16).Name = "17"
            newTreeDataValue.Columns(16).HeaderText = "(计划)合价"
            newTreeDataValue.Columns(16).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            newTreeDataValue.Columns(16).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight

            newTreeDataValue.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {New DataGridViewTextBoxColumn})
            newTreeDataValue.Columns(17).Name = "18"
            newTreeDataValue.Columns(17).HeaderText = "(实际)人工费"
            newTreeDataValue.Columns(17).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            newTreeDataValue.Columns(17).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight

            newTreeDataValue.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {New DataGridViewTextBoxColumn})
            newTreeDataValue.Columns(18).Name = "19"
            newTreeDataValue.Columns(18).HeaderText = "(实际)材料费"
            newTreeDataValue.Columns(18).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            newTreeDataValue.Columns(18).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight

            newTreeDataValue.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {New DataGridViewTextBoxColumn})
            newTreeDataValue.Columns(19).Name = "20"
            newTreeDataValue.Columns(19).HeaderText = "(实际)其他费"
            newTreeDataValue.Columns(19).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            newTreeDataValue.Columns(19).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight

            newTreeDataValue.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {New DataGridViewTextBoxColumn})
            newTreeDataValue.Columns(20).Name = "21"
            newTreeDataValue.Columns(20).HeaderText = "(实际)合价"
            newTreeDataValue.Columns(20).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            newTreeDataValue.Columns(20).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight

            newTreeDataValue.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {New DataGridViewTextBoxColumn})
            newTreeDataValue.Columns(21).Name = "22"
            newTreeDataValue.Columns(21).HeaderText = "(计划)利润单价"
            newTreeDataValue.Columns(21).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            newTreeDataValue.Columns(21).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight

            newTreeDataValue.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {New DataGridViewTextBoxColumn})
            newTreeDataValue.Columns(22).Name = "23"
            newTreeDataValue.Columns(22).HeaderText = "(计划)利润合价"
            newTreeDataValue.Columns(22).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            newTreeDataValue.Columns(22).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight

            newTreeDataValue.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {New DataGridViewTextBoxColumn})
            newTreeDataValue.Columns(23).Name = "24"
            newTreeDataValue.Columns(23).HeaderText = "(实际)利润单价"
            newTreeDataValue.Columns(23).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            newTreeDataValue.Columns(23).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight

            newTreeDataValue.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {New DataGridViewTextBoxColumn})
            newTreeDataValue.Columns(24).Name = "25"
            newTreeDataValue.Columns(24).HeaderText = "(实际)利润合价"
            newTreeDataValue.Columns(24).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            newTreeDataValue.Columns(24).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight

            newTreeDataValue.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {New DataGridViewTextBoxColumn})
            newTreeDataValue.Columns(25).Name = "26"
            newTreeDataValue.Columns(25).HeaderText = "备注"
            newTreeDataValue.Columns(25).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            newTreeDataValue.Columns(25).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight

            Dim tds_Content As DataSet = Nothing
            Dim strSQLContent As String
            '  明细费用行合计
            strSQLContent = "select form_code,BILL_ID ,SUBJECTF_ID,SUBJECTF_NAME,BILLC_CURR_AMOUNT,bill_apply from VBILL_CONTENT_TITLE where bill_flag  not in ('no','cancel') and form_code in ('LWRGFBX','CLFK','GC_QTBX') "


            ' tds_Content is loaded once, before any contract is processed, and holds only lines
            ' whose bill_flag is neither 'no' nor 'cancel'. Every actual-cost sum below filters
            ' this same set by SUBJECTF_ID, bill_apply and form_code.
            tds_Content = AppDB.getDataSet(sysParams, strSQLContent)
            ' vSUBJECTF_001 is a '|'-terminated list of the contract numbers already shown, used
            ' to skip repeated HTMXD rows for the same BILL_NO.
            Dim vSUBJECTF_001 As String
            vSUBJECTF_001 = ""
            Dim vIndex_HT As Integer = 0

            ' Each HTMXD row is a candidate contract; only the first row met for a given BILL_NO
            ' produces a node, in the order Select returns the rows.
            For Each rowHT As DataRow In ds.Tables(0).Select("form_code ='HTMXD'")
                ' Prefixing '|' to the list leaves every entry bounded by '|' on both sides, so
                ' only whole numbers match. With the list "A1|A12|", searching for "|A1|" in
                ' "|A1|A12|" finds it, while "|A|" is not found even though "A" is a substring.
                If ("|" & vSUBJECTF_001).IndexOf("|" & rowHT.Item("BILL_NO").ToString & "|") = -1 Then
                    '===有了目录
                    vSUBJECTF_001 = vSUBJECTF_001 & rowHT.Item("BILL_NO").ToString & "|"

                    ' Contracts are numbered 1, 2, 3 in the order they are first met, and that
                    ' number appears in the node text.
                    vIndex_HT = vIndex_HT + 1

                    Dim indexSubTotal As Integer = 0

                    ' The contract node shows BILL_EX_STR001, BILL_EX_STR007 and BILL_EX_STR008 in
                    ' columns 1 to 3; its figure columns stay blank until the totals are written
                    ' after its children.
                    Dim nodeSubTotal As AdvancedDataGridView.TreeGridNode = newTreeDataValue.Nodes.Add("合同：" & vIndex_HT.ToString, rowHT.Item("BILL_EX_STR001").ToString, rowHT.Item("BILL_EX_STR007").ToString, rowHT.Item("BILL_EX_STR008").ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

                    nodeSubTotal.DefaultCellStyle.BackColor = Color.Tan
                    nodeSubTotal.DefaultCellStyle.Font = boldFont
                    nodeSubTotal.ImageIndex = 0
                    iRows = iRows + 1
                    ' indexSubTotal keeps this contract row's position (row indexSubTotal - 1),
                    ' because iRows moves on as children are added and the totals are written back
                    ' to this row afterwards.
                    indexSubTotal = iRows

                    ' Counting rows with iRows assumes each child appears as a grid row directly
                    ' after the rows already counted, which relies on its parent node being
                    ' expanded before the children are added.
                    nodeSubTotal.Expand()
                    ' These Single accumulators are declared inside the contract loop and zeroed
                    ' here, so each contract's totals start from 0; they grow with every child row
                    ' and are written to the contract row at the end.
                    Dim vTotal_ZjzhdjCLDJTotal, vTotal_ZjzhdjCLSHTotal, vTotal_ZjzhdjFYSHTotal As Single
                    Dim vTotal_ZhdjFYSHTotal, vTotal_ClhjTotal, vTotal_ClzjTotal, vTotal_ZjzhdzfeiTotal As Single
                    Dim vTotal_Qtfyfeilv, vTotal_Htglfeilv, vTotal_Rglfeilv As Single
                    Dim vTotal_SdfEXTotal, vTotal_GcqtbxTotal, vTotal_SjhjTotal As Single
                    Dim vTotal_ZjzhdzfeiTotal_JH, vTotal_ZhdjFYSHTotal_JH, vTotal_ZhdjFYSHTotal_SJ As Single
                    vTotal_ZjzhdjCLDJTotal = 0
                    vTotal_ZjzhdjFYSHTotal = 0
                    vTotal_ZjzhdjCLSHTotal = 0
                    vTotal_ClhjTotal = 0
                    vTotal_ZjzhdzfeiTotal = 0
                    vTotal_ZhdjFYSHTotal = 0
                    vTotal_Htglfeilv = 0
                    vTotal_Qtfyfeilv = 0
                    vTotal_Rglfeilv = 0
                    vTotal_SdfEXTotal = 0
                    vTotal_GcqtbxTotal = 0
                    vTotal_SjhjTotal = 0
                    vTotal_ZjzhdzfeiTotal_JH = 0
                    vTotal_ZhdjFYSHTotal_JH = 0
                    vTotal_ZhdjFYSHTotal_SJ = 0
                    vTotal_ClzjTotal = 0
                    Dim vHT_QTFyfeilv As Single '合同的其他费用费率
                    Dim vHT_BILLID As String = ""

                    Dim ds_HTCBCSBHZ As DataSet = Nothing
                    ' vHT_QTFyfeilv is the contract's other-cost rate, used as a fraction in (1 +
                    ' rate); it stays 0 when no usable rate is found.
                    vHT_QTFyfeilv = 0.00
                    ' The contract number is quoted into the SQL with each ' doubled, so a number
                    ' containing an apostrophe still yields a valid string literal.
                    Dim strSQL_HTCBCSBHZ As String = "select BILL_EX_NUM003,BILL_NO from VBILL_FORM where BILL_APPLY='" & rowHT.Item("BILL_NO").ToString.Replace("'", "''") & "' and form_code='CBCSB-HZ'"
                    ds_HTCBCSBHZ = AppDB.getDataSet(sysParams, strSQL_HTCBCSBHZ)
                    ' Only the first CBCSB-HZ form found is used. When there is none, the rate
                    ' stays 0 and vHT_BILLID stays empty, so the actual-cost filters below look
                    ' for bill_apply = ''.
                    If ds_HTCBCSBHZ.Tables(0).Rows.Count > 0 Then
                        ' IsNumeric guards the conversion: a blank or non-numeric BILL_EX_NUM003
                        ' leaves the rate at 0 instead of throwing, while vHT_BILLID is still
                        ' taken.
                        If IsNumeric(ds_HTCBCSBHZ.Tables(0).Rows(0).Item("BILL_EX_NUM003").ToString) Then
                            vHT_QTFyfeilv = ds_HTCBCSBHZ.Tables(0).Rows(0).Item("BILL_EX_NUM003").ToString
                        End If
                        ' vHT_BILLID is the form's own BILL_NO. The cost lines in tds_Content are
                        ' matched against it through bill_apply, not against the contract number.
                        vHT_BILLID = ds_HTCBCSBHZ.Tables(0).Rows(0).Item("BILL_NO").ToString
                    End If

                    Dim vIDX As Integer
                    ' vIDX numbers the child rows 1, 2, 3 within this contract and restarts for
                    ' the next one.
                    vIDX = 1
                    ' Every row of the first table that carries this contract's BILL_NO is
                    ' scanned, whatever its form_code.
                    Dim sFilter_SUBJECTF_ID As String = "BILL_NO='" & rowHT.Item("BILL_NO").ToString & "'"
                    Dim vALLSUBJECTF_ID As String
                    vALLSUBJECTF_ID = ""
                    For Each row As DataRow In ds.Tables(0).Select(sFilter_SUBJECTF_ID)
                        ' This is the same '|'-list check used for contracts, now applied to
                        ' SUBJECTF_ID and reset for each contract. Each item therefore gets one
                        ' child row even when several rows carry it, and the first such row
                        ' supplies the displayed contract values.
                        If ("|" & vALLSUBJECTF_ID).IndexOf("|" & row.Item("SUBJECTF_ID").ToString & "|") = -1 Then

                            vALLSUBJECTF_ID = vALLSUBJECTF_ID & row.Item("SUBJECTF_ID").ToString & "|"
                            Dim vDM_GC_HT_GZ As String = ""
                            Dim vDM_GC_HT_GCL As Single = 0
                            Dim vDM_ZJZHDJ As Single = 0
                            Dim vDM_ZHDJ_QFYF As Single = 0  '全费用
                            Dim vDM_ZHDJ As Single = 0

                            Dim vDM_ZJF_COUNT As Integer = 0
                            ' The CB-ZJF rows linked to this item (BILL_APPLY equal to the
                            ' contract number, EX_GC_HT_FEE_ID equal to the item's SUBJECTF_ID)
                            ' make up its planned direct cost. With no such rows, the planned
                            ' figures stay 0.
                            For Each rowCB_ZJF As DataRow In ds.Tables(0).Select("BILL_APPLY='" & rowHT.Item("BILL_NO").ToString & "' and form_code='CB-ZJF' and EX_GC_HT_FEE_ID='" & row.Item("SUBJECTF_ID").ToString & "'")

                                ' Each CB-ZJF row adds one line, ended by vbCrLf, to the text
                                ' later set as the tooltip of this item's column-13 cell. The line
                                ' lists the row's code, name, work type, unit, quantity and
                                ' ZJZHDJ, the rate, and ZJZHDJ × (1 + rate).
                                vDM_GC_HT_GZ = vDM_GC_HT_GZ & rowCB_ZJF.Item("SUBJECTF_CODE").ToString & "|" & rowCB_ZJF.Item("SUBJECTF_NAME").ToString & rowCB_ZJF.Item("SUBJECTF_03").ToString & "|" & rowCB_ZJF.Item("SUBJECTF_04").ToString & "|" & rowCB_ZJF.Item("EX_GC_HT_GZ").ToString & "|" & rowCB_ZJF.Item("EX_GC_HT_DW").ToString & "|" & rowCB_ZJF.Item("EX_GC_HT_GCL").ToString & "|" & rowCB_ZJF.Item("ZJZHDJ").ToString & vHT_QTFyfeilv.ToString & (CSng(rowCB_ZJF.Item("ZJZHDJ").ToString) * (1 + vHT_QTFyfeilv)).ToString & "|" & CStr(CSng(rowCB_ZJF.Item("EX_GC_HT_GCL").ToString)) & vbCrLf
                                ' CSng throws on a blank or non-numeric ZJZHDJ or EX_GC_HT_GCL.
                                ' The unit prices and quantities of all linked rows are simply
                                ' added together.
                                vDM_ZJZHDJ = vDM_ZJZHDJ + CSng(rowCB_ZJF.Item("ZJZHDJ").ToString)
                                vDM_GC_HT_GCL = vDM_GC_HT_GCL + CSng(rowCB_ZJF.Item("EX_GC_HT_GCL").ToString)
                                vDM_ZJF_COUNT = vDM_ZJF_COUNT + 1

                            Next
                            ' The planned full-cost unit price is the ZJZHDJ sum × (1 + rate),
                            ' rounded to two decimals by Format and converted back to Single. For
                            ' CB-ZJF prices of 100 and 50 and a rate of 0.1, 150 × 1.1 gives
                            ' "165.00", which is stored as 165.
                            vDM_ZHDJ_QFYF = Format(vDM_ZJZHDJ * (vHT_QTFyfeilv + 1), "0.00")
                            ' The planned total price is the rounded unit price times the summed
                            ' quantity: with quantities of 2 and 3, 165 × 5 = 825.
                            vDM_ZHDJ = Format(vDM_ZHDJ_QFYF * vDM_GC_HT_GCL, "0.00")

                            Dim vTotal_BILLC_CURR_AMOUNT_ALL As Single
                            vTotal_BILLC_CURR_AMOUNT_ALL = CSng(getSumResult(tds_Content, "SUBJECTF_ID='" & row.Item("SUBJECTF_ID").ToString & "' and bill_apply ='" & vHT_BILLID & "'", "BILLC_CURR_AMOUNT", "", "", False))

                            ' Child row layout: columns 1 to 3 hold the code, name and
                            ' SUBJECTF_03; column 4 is blank; columns 5 to 8 hold SUBJECTF_04,
                            ' work type, unit and quantity; columns 9 to 12 hold the contract
                            ' EX_GC_HT_CLDJ, EX_GC_HT_CLSH, ZJZHDJ and CLHJ to two decimals;
                            ' columns 13 to 16 hold the planned figures just computed; columns 17
                            ' to 24 are filled in below; column 25 holds the remark.
                            Dim nodeSubTotal_mx As AdvancedDataGridView.TreeGridNode = nodeSubTotal.Nodes.Add(vIDX.ToString, row.Item("SUBJECTF_CODE").ToString, row.Item("SUBJECTF_NAME").ToString, row.Item("SUBJECTF_03").ToString, "", row.Item("SUBJECTF_04").ToString, row.Item("EX_GC_HT_GZ").ToString, row.Item("EX_GC_HT_DW").ToString, row.Item("EX_GC_HT_GCL").ToString, Format(CSng(row.Item("EX_GC_HT_CLDJ").ToString), "0.00"), Format(CSng(row.Item("EX_GC_HT_CLSH").ToString), "0.00"), Format(CSng(row.Item("ZJZHDJ").ToString), "0.00"), Format(CSng(row.Item("CLHJ").ToString), "0.00"), vDM_ZJZHDJ.ToString, vHT_QTFyfeilv.ToString, vDM_ZHDJ_QFYF.ToString, vDM_ZHDJ.ToString, "", "", "", "", "", "", "", "", row.Item("EX_GC_HT_REMARK").ToString)

                            nodeSubTotal_mx.DefaultCellStyle.BackColor = Color.Wheat
                            iRows = iRows + 1

                            ' Each child's contract figures (columns 9 to 12) and planned figures
                            ' are added into the per-contract totals as plain sums.
                            vTotal_ZjzhdjCLDJTotal = vTotal_ZjzhdjCLDJTotal + CSng(row.Item("EX_GC_HT_CLDJ").ToString)
                            vTotal_ZjzhdjFYSHTotal = vTotal_ZjzhdjFYSHTotal + CSng(row.Item("ZJZHDJ").ToString)
                            vTotal_ClhjTotal = vTotal_ClhjTotal + CSng(row.Item("CLHJ").ToString)
                            vTotal_ZjzhdjCLSHTotal = vTotal_ZjzhdjCLSHTotal + CSng(row.Item("EX_GC_HT_CLSH").ToString)
                            vTotal_ZjzhdzfeiTotal = vTotal_ZjzhdzfeiTotal + vDM_ZJZHDJ
                            vTotal_ZhdjFYSHTotal = vTotal_ZhdjFYSHTotal + vDM_ZHDJ_QFYF
                            ' vTotal_Qtfyfeilv collects the planned total price vDM_ZHDJ and is
                            ' written to column 16 of the contract row.
                            vTotal_Qtfyfeilv = vTotal_Qtfyfeilv + vDM_ZHDJ
                            vTotal_Htglfeilv = vTotal_Htglfeilv + vHT_QTFyfeilv

                            '-------明细合价=================================
                            Dim vBILL_LINE_ID_REN As String
                            vBILL_LINE_ID_REN = "bill_id"

                            Dim vTotal_BILLC_CURR_AMOUNT_REN As String
                            ' Actual labour cost is the sum of the LWRGFBX lines in tds_Content
                            ' for this item whose bill_apply is the CBCSB-HZ form's BILL_NO. The
                            ' result is kept as a string for the cell and converted with CSng
                            ' wherever it is added.
                            vTotal_BILLC_CURR_AMOUNT_REN = getSumResult(tds_Content, "SUBJECTF_ID='" & row.Item("SUBJECTF_ID").ToString & "' and bill_apply ='" & vHT_BILLID & "' and form_code='LWRGFBX'", "BILLC_CURR_AMOUNT", vBILL_LINE_ID_REN, "bill_id", False)

                            Dim vBILL_LINE_ID_CLFK As String
                            vBILL_LINE_ID_CLFK = "bill_id"
                            Dim vTotal_BILLC_CURR_AMOUNT_CLFK As String
                            ' Material cost comes from the CLFK lines, filtered the same way.
                            vTotal_BILLC_CURR_AMOUNT_CLFK = getSumResult(tds_Content, "SUBJECTF_ID='" & row.Item("SUBJECTF_ID").ToString & "' and bill_apply ='" & vHT_BILLID & "' and form_code='CLFK'", "BILLC_CURR_AMOUNT", vBILL_LINE_ID_CLFK, "bill_id", False)


                            Dim vBILL_LINE_ID_GC_QTBX As String
                            vBILL_LINE_ID_GC_QTBX = "bill_id"
                            Dim vTotal_BILLC_CURR_AMOUNT_GC_QTBX As String
                            ' tds_Content holds the LWRGFBX, CLFK and GC_QTBX lines, so this
                            ' filter runs against that set.
                            vTotal_BILLC_CURR_AMOUNT_GC_QTBX = getSumResult(tds_Content, "SUBJECTF_ID='" & row.Item("SUBJECTF_ID").ToString & "' and bill_apply ='" & vHT_BILLID & "' and form_code='GC_QTBX'", "BILLC_CURR_AMOUNT", vBILL_LINE_ID_GC_QTBX, "bill_id", False)

                            Dim vTotal_BILLC_CURR_AMOUNT As Single
                            ' The actual total is the sum of the three parts, for example 400 +
                            ' 250 + 50 = 700. Any part that is not numeric text makes CSng throw.
                            vTotal_BILLC_CURR_AMOUNT = CSng(vTotal_BILLC_CURR_AMOUNT_REN) + CSng(vTotal_BILLC_CURR_AMOUNT_CLFK) + CSng(vTotal_BILLC_CURR_AMOUNT_GC_QTBX)

                            Dim vTotal_BILLC_CURR_AMOUNTStr As String
                            vTotal_BILLC_CURR_AMOUNTStr = vTotal_BILLC_CURR_AMOUNT.ToString

                            ' Rows(iRows - 1) is the child row just added. Each actual-cost cell
                            ' also gets a Tag of the form " and bill_id in (...) ", built from the
                            ' variable handed to getSumResult, so the cell holds a SQL condition
                            ' alongside its amount.
                            newTreeDataValue.Rows(iRows - 1).Cells(17).Value = vTotal_BILLC_CURR_AMOUNT_REN
                            newTreeDataValue.Rows(iRows - 1).Cells(17).Tag = " and bill_id in (" & vBILL_LINE_ID_REN & ") "
                            newTreeDataValue.Rows(iRows - 1).Cells(18).Value = vTotal_BILLC_CURR_AMOUNT_CLFK
                            newTreeDataValue.Rows(iRows - 1).Cells(18).Tag = " and bill_id in (" & vBILL_LINE_ID_CLFK & ") "
                            newTreeDataValue.Rows(iRows - 1).Cells(19).Value = vTotal_BILLC_CURR_AMOUNT_GC_QTBX
                            newTreeDataValue.Rows(iRows - 1).Cells(19).Tag = " and bill_id in (" & vBILL_LINE_ID_GC_QTBX & ") "
                            newTreeDataValue.Rows(iRows - 1).Cells(20).Value = vTotal_BILLC_CURR_AMOUNTStr

                            vTotal_Rglfeilv = vTotal_Rglfeilv + CSng(vTotal_BILLC_CURR_AMOUNT_REN)
                            vTotal_SdfEXTotal = vTotal_SdfEXTotal + CSng(vTotal_BILLC_CURR_AMOUNT_CLFK)
                            vTotal_GcqtbxTotal = vTotal_GcqtbxTotal + CSng(vTotal_BILLC_CURR_AMOUNT_GC_QTBX)
                            ' Adding the string vTotal_BILLC_CURR_AMOUNTStr to a Single relies on
                            ' implicit conversion back to a number.
                            vTotal_SjhjTotal = vTotal_SjhjTotal + vTotal_BILLC_CURR_AMOUNTStr

                            '------设置计划的单价和合价
                            Dim vLRDJ_JH, vCBDJ_SJ, vLRHJ_JH, vLRHJ_SJ As Single
                            ' Planned unit profit (column 21) is the planned full-cost unit price
                            ' minus the row's ZJZHDJ: 165 − 150 = 15.
                            vLRDJ_JH = CSng(Format((vDM_ZHDJ_QFYF - CSng(row.Item("ZJZHDJ").ToString)), "0.00"))
                            ' Planned total profit (column 22) is the planned total price minus
                            ' the row's CLHJ: 825 − 750 = 75. vCBDJ_SJ on the next line uses the
                            ' same formula.
                            vLRHJ_JH = CSng(Format((vDM_ZHDJ - CSng(row.Item("CLHJ").ToString)), "0.00"))
                            vCBDJ_SJ = CSng(Format((vDM_ZHDJ - CSng(row.Item("CLHJ").ToString)), "0.00"))
                            ' Actual total profit (column 24) is the actual total minus CLHJ, and
                            ' it can be negative: 700 − 750 = −50. This value is drawn in bold
                            ' red.
                            vLRHJ_SJ = CSng(Format((vTotal_BILLC_CURR_AMOUNTStr - CSng(row.Item("CLHJ").ToString)), "0.00"))

                            vTotal_ZjzhdzfeiTotal_JH = vTotal_ZjzhdzfeiTotal_JH + vLRDJ_JH
                            vTotal_ZhdjFYSHTotal_JH = vTotal_ZhdjFYSHTotal_JH + vLRHJ_JH
                            vTotal_ZhdjFYSHTotal_SJ = vTotal_ZhdjFYSHTotal_SJ + vCBDJ_SJ
                            vTotal_ClzjTotal = vTotal_ClzjTotal + vLRHJ_SJ
                            newTreeDataValue.Rows(iRows - 1).Cells(21).Value = vLRDJ_JH.ToString
                            newTreeDataValue.Rows(iRows - 1).Cells(22).Value = vLRHJ_JH.ToString
                            ' No actual unit profit is computed, so column 23 shows "-" here and
                            ' on the contract row.
                            newTreeDataValue.Rows(iRows - 1).Cells(23).Value = "-"
                            newTreeDataValue.Rows(iRows - 1).Cells(24).Value = vLRHJ_SJ.ToString

                            ' Cell colours group the figures: Lavender for the contract columns 9
                            ' to 12, Khaki for the planned columns 13 to 16, LightGreen for the
                            ' actual columns 17 to 20, and Bisque for the profit columns 21 to 24.
                            ' The total column of each group is bold.
                            newTreeDataValue.Rows(iRows - 1).Cells(9).Style.BackColor = Color.Lavender
                            newTreeDataValue.Rows(iRows - 1).Cells(10).Style.BackColor = Color.Lavender
                            newTreeDataValue.Rows(iRows - 1).Cells(11).Style.BackColor = Color.Lavender
                            newTreeDataValue.Rows(iRows - 1).Cells(12).Style.BackColor = Color.Lavender
                            newTreeDataValue.Rows(iRows - 1).Cells(12).Style.Font = boldFont
                            newTreeDataValue.Rows(iRows - 1).Cells(13).Style.BackColor = Color.Khaki
                            newTreeDataValue.Rows(iRows - 1).Cells(14).Style.BackColor = Color.Khaki
                            newTreeDataValue.Rows(iRows - 1).Cells(15).Style.BackColor = Color.Khaki
                            newTreeDataValue.Rows(iRows - 1).Cells(16).Style.BackColor = Color.Khaki
                            newTreeDataValue.Rows(iRows - 1).Cells(16).Style.Font = boldFont
                            newTreeDataValue.Rows(iRows - 1).Cells(17).Style.BackColor = Color.LightGreen
                            newTreeDataValue.Rows(iRows - 1).Cells(18).Style.BackColor = Color.LightGreen
                            newTreeDataValue.Rows(iRows - 1).Cells(19).Style.BackColor = Color.LightGreen
                            newTreeDataValue.Rows(iRows - 1).Cells(20).Style.BackColor = Color.LightGreen
                            newTreeDataValue.Rows(iRows - 1).Cells(20).Style.Font = boldFont
                            newTreeDataValue.Rows(iRows - 1).Cells(21).Style.BackColor = Color.Bisque
                            newTreeDataValue.Rows(iRows - 1).Cells(22).Style.BackColor = Color.Bisque
                            newTreeDataValue.Rows(iRows - 1).Cells(23).Style.BackColor = Color.Bisque
                            newTreeDataValue.Rows(iRows - 1).Cells(24).Style.BackColor = Color.Bisque
                            newTreeDataValue.Rows(iRows - 1).Cells(24).Style.ForeColor = Color.Red
                            newTreeDataValue.Rows(iRows - 1).Cells(24).Style.Font = boldFont
                            newTreeDataValue.Rows(iRows - 1).Cells(13).ToolTipText = vDM_GC_HT_GZ
                            ' Red text in column 13 marks an item whose planned cost comes from at
                            ' least one CB-ZJF row; the tooltip then lists those rows.
                            If vDM_ZJF_COUNT > 0 Then
                                newTreeDataValue.Rows(iRows - 1).Cells(13).Style.ForeColor = Color.Red
                            End If
                            vIDX = vIDX + 1
                            nodeSubTotal_mx.ImageIndex = 2
                            nodeSubTotal_mx.DefaultCellStyle.ForeColor = Color.Black
                            nodeSubTotal_mx.Expand()

                        End If

                    Next
                    ' Once every child of the contract has been added, its totals go into the
                    ' contract row saved in indexSubTotal, not into Rows(iRows - 1), which by now
                    ' is the last child.
                    newTreeDataValue.Rows(indexSubTotal - 1).Cells(9).Value = vTotal_ZjzhdjCLDJTotal
                    newTreeDataValue.Rows(indexSubTotal - 1).Cells(10).Value = vTotal_ZjzhdjCLSHTotal
                    newTreeDataValue.Rows(indexSubTotal - 1).Cells(11).Value = vTotal_ZjzhdjFYSHTotal
                    newTreeDataValue.Rows(indexSubTotal - 1).Cells(12).Value = vTotal_ClhjTotal

                    newTreeDataValue.Rows(indexSubTotal - 1).Cells(13).Value = vTotal_ZjzhdzfeiTotal
                    ' Column 14 of the contract row shows the contract's rate itself rather than a
                    ' sum over its items.
                    newTreeDataValue.Rows(indexSubTotal - 1).Cells(14).Value = vHT_QTFyfeilv
                    newTreeDataValue.Rows(indexSubTotal - 1).Cells(15).Value = vTotal_ZhdjFYSHTotal
                    newTreeDataValue.Rows(indexSubTotal - 1).Cells(16).Value = vTotal_Qtfyfeilv

                    newTreeDataValue.Rows(indexSubTotal - 1).Cells(17).Value = vTotal_Rglfeilv
                    newTreeDataValue.Rows(indexSubTotal - 1).Cells(18).Value = vTotal_SdfEXTotal
                    newTreeDataValue.Rows(indexSubTotal - 1).Cells(19).Value = vTotal_GcqtbxTotal
                    newTreeDataValue.Rows(indexSubTotal - 1).Cells(20).Value = vTotal_SjhjTotal

                    newTreeDataValue.Rows(indexSubTotal - 1).Cells(21).Value = vTotal_ZjzhdzfeiTotal_JH
                    newTreeDataValue.Rows(indexSubTotal - 1).Cells(22).Value = vTotal_ZhdjFYSHTotal_JH
                    newTreeDataValue.Rows(indexSubTotal - 1).Cells(23).Value = "-"
                    ' Column 24 of the contract row is the sum of the children's actual profits,
                    ' so items with a negative profit reduce it.
                    newTreeDataValue.Rows(indexSubTotal - 1).Cells(24).Value = vTotal_ClzjTotal
                End If
            Next

            ' Fill mode is turned off once all rows are in, so the fixed widths set below hold and
            ' the user may resize columns freely.
            newTreeDataValue.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
            '设置列宽
            newTreeDataValue.Columns(0).Width = 100
            newTreeDataValue.Columns(1).Width = 120
            newTreeDataValue.Columns(2).Width = 120
            newTreeDataValue.Columns(3).Width = 120
            ' Every column from 4 onward gets the same width of 80 pixels.
            For iColCount As Integer = 4 To newTreeDataValue.ColumnCount - 1
                newTreeDataValue.Columns(iColCount).Width = 80
            Next
            newTreeDataValue.AllowUserToResizeColumns = True
        Catch ex As Exception
            ' Only ex.Message is shown, so the message does not say which contract or item was
            ' being processed when the build stopped.
            MessageBox.Show(ex.Message)
        End Try

    End Sub

End Class
