' Fills the form's tree grid with one of two reports built from DataSet rows. The first is a month
' calendar with one row per user, where each day cell is coloured and given a tip from booking
' rows whose from/to range covers that day. The second is a budget table with a year column and
' twelve month columns. In that table, each department node shows sums over itself and the
' departments found beneath it, built by recursive calls that add nodes in depth-first order. Both
' fills clear the grid first and keep the source DataSet in its Tag. A button is relabelled so the
' other budget view can be requested.
Imports System.Data

Imports DBBase

Imports AdvancedDataGridView

Partial Public Class Show_TreeData

    ''' <summary>
    ''' 单元转换成科目列表显示
    ''' </summary>
    ''' <param name="sysParams"></param>
    ''' <param name="ds"></param>
    ''' <param name="sYear"></param>
    ''' <param name="RolesID"></param>
    ''' <param name="dDate"></param>
    Private Sub TreeData_GWCQJH(ByVal sysParams As String(), ByVal ds As Data.DataSet, ByVal sYear As String, ByVal RolesID As String, ByVal dDate As DateTime)
        ' Rebuilds the grid as a calendar for the month of dDate: a tree column, then one column
        ' per day, then one bold top-level node per distinct USER_ID in ds.Tables(0).
        newTreeDataValue.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        newTreeDataValue.Rows.Clear()
        newTreeDataValue.Columns.Clear()
        newTreeDataValue.Tag = ds
        ' Lets the cleared grid repaint before the fill starts.
        Application.DoEvents()
        ' Any exception ends the fill quietly, leaving whatever columns and rows were already
        ' added.
        Try
            Dim intRow As Integer = 0
            Dim fontBold As Font = New Font(newTreeDataValue.DefaultCellStyle.Font, FontStyle.Bold)
            newTreeDataValue.Columns.AddRange(New DataGridViewColumn() {New AdvancedDataGridView.TreeGridColumn})
            newTreeDataValue.Columns(0).Name = "1"
            newTreeDataValue.Columns(0).HeaderText = "顾问 "
            ' A 30-day month gives day columns 1 to 30. Each column name is year-month-day without
            ' zero padding, so it can later be read as a date by Weekday and in the Select filter.
            Dim nMaxDay As Integer = Date.DaysInMonth(Year(dDate), Month(dDate))
            For i As Integer = 1 To nMaxDay
                newTreeDataValue.Columns.AddRange(New DataGridViewColumn() {New DataGridViewTextBoxColumn()})
                newTreeDataValue.Columns(i).Name = Year(dDate) & "-" & Month(dDate) & "-" & i.ToString
                newTreeDataValue.Columns(i).HeaderText = i.ToString
                newTreeDataValue.Columns(i).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                newTreeDataValue.Columns(i).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight

            Next
            ' Pipe-delimited list of user ids already given a node, starting with a lone "|".
            ' After ids 4 and 9 it is "|4|9|", so a search for "|4|" cannot match inside "|14|".
            Dim DepartRows As String = "|"
            For Each row As DataRow In ds.Tables(0).Rows '循环写入数据
                Dim pNode As TreeGridNode
                If (DepartRows).IndexOf("|" & row("USER_ID").ToString & "|") = -1 Then
                    DepartRows = DepartRows & row("USER_ID").ToString & "|"
                    pNode = newTreeDataValue.Nodes.Add(row("USER_NAME").ToString)
                    pNode.Tag = row("USER_ID").ToString
                    ' Every node is top-level and has no children, so intRow before the increment
                    ' equals the new node's grid row index.
                    newTreeDataValue.Rows(intRow).Cells(0).Tag = row("USER_ID").ToString
                    pNode.DefaultCellStyle.Font = fontBold
                    pNode.ImageIndex = 0
                    intRow = intRow + 1
                    pNode.Expand()
                    For i As Integer = 1 To newTreeDataValue.ColumnCount - 1
                        newTreeDataValue.Rows(intRow - 1).Cells(i).Value = ""

                        ' Weekday parses the column name as a date; with the default first day, 1
                        ' is Sunday and 7 is Saturday, which get a light grey background.
                        If Weekday(newTreeDataValue.Columns(i).Name) = 1 Or Weekday(newTreeDataValue.Columns(i).Name) = 7 Then
                            newTreeDataValue.Rows(intRow - 1).Cells(i).Style.BackColor = Color.WhiteSmoke
                        End If
                        ' Any row of this user whose from/to range covers the day marks the cell,
                        ' and the first such row gives its colour and tip. The column name is the
                        ' date used in the filter.
                        Dim dayRows() As DataRow = ds.Tables(0).Select("USER_ID='" & row("USER_ID").ToString & "' and BILLCE_TO_DATE >='" & newTreeDataValue.Columns(i).Name & "' and BILLCE_FROM_DATE<='" & newTreeDataValue.Columns(i).Name & "'")
                        If dayRows.Length > 0 Then
                            ' A "CLOSE" flag marks the day orange as confirmed. Any other flag
                            ' marks it green as unconfirmed, and this overrides the weekend grey.
                            If dayRows(0)("BILL_FLAG").ToString = "CLOSE" Then
                                newTreeDataValue.Rows(intRow - 1).Cells(i).Style.BackColor = Color.Orange
                                newTreeDataValue.Rows(intRow - 1).Cells(i).ToolTipText = "已确定" & vbCrLf & dayRows(0)("PROJECT_NAME").ToString() & vbCrLf & dayRows(0)("BILLCE_REMARK").ToString & vbCrLf & dayRows(0)("USER_NAME_S").ToString()
                            Else
                                ' Unconfirmed weekend days use a paler green than weekdays, so
                                ' weekends stay distinguishable.
                                If Weekday(newTreeDataValue.Columns(i).Name) = 1 Or Weekday(newTreeDataValue.Columns(i).Name) = 7 Then
                                    newTreeDataValue.Rows(intRow - 1).Cells(i).Style.BackColor = Color.LightGreen
                                Else
                                    newTreeDataValue.Rows(intRow - 1).Cells(i).Style.BackColor = Color.GreenYellow
                                End If
                                newTreeDataValue.Rows(intRow - 1).Cells(i).ToolTipText = "未确定" & vbCrLf & dayRows(0)("PROJECT_NAME").ToString() & vbCrLf & dayRows(0)("BILLCE_REMARK").ToString & vbCrLf & dayRows(0)("USER_NAME_S").ToString()
                            End If
                        End If

                    Next
                End If
            Next
            newTreeDataValue.Columns(0).Width = 120
        Catch ex As Exception


        End Try
    End Sub
    ''' <summary>
    ''' Walks the node tree depth-first, expanding each node before descending into its children.
    ''' </summary>
    Private Sub getTraverseNode(ByVal nodelist As TreeGridNodeCollection)
        For Each tnode As TreeGridNode In nodelist
            If Not tnode.Expand Then
                tnode.Expand()
            End If
            getTraverseNode(tnode.Nodes)
        Next
    End Sub
    ''' <summary>
    ''' 预算审批个人汇总表
    ''' </summary>
    ''' <param name="sysParams"></param>
    ''' <param name="ds"></param>
    ''' <param name="sYear"></param>
    ''' <param name="sRoles"></param>
    Private Sub TreeData_YSSJTJB(ByVal sysParams As String(), ByVal ds As Data.DataSet, ByVal sYear As String, ByVal sRoles As String, ByVal sType As String)
        ' Rebuilds the grid as a budget table whose tree column lists departments or budget
        ' subjects, as chosen by sType. Any other sType leaves the header blank and adds no rows.
        newTreeDataValue.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        newTreeDataValue.Rows.Clear()
        newTreeDataValue.Columns.Clear()
        newTreeDataValue.Tag = ds
        Application.DoEvents()
        Try
            Dim intRow As Integer = 0
            Dim fontBold As Font = New Font(newTreeDataValue.DefaultCellStyle.Font, FontStyle.Bold)

            newTreeDataValue.Columns.AddRange(New DataGridViewColumn() {New AdvancedDataGridView.TreeGridColumn})
            ' Column names run "-1", "0", "1".."12". Grid column i carries month value i-1, so the
            ' year column sums rows whose budgetd_month is 0.
            newTreeDataValue.Columns(0).Name = "-1"
            Select Case sType
                Case "Dept"
                    newTreeDataValue.Columns(0).HeaderText = "部门名称"
                Case "Fee"
                    newTreeDataValue.Columns(0).HeaderText = "预算科目"
            End Select


            newTreeDataValue.Columns(0).DefaultCellStyle.BackColor = Color.FromArgb(255, 223, 223)
            '==============年==============
            newTreeDataValue.Columns.AddRange(New DataGridViewColumn() {New DataGridViewTextBoxColumn()})
            newTreeDataValue.Columns(1).Name = "0"
            newTreeDataValue.Columns(1).HeaderText = sYear & "年"
            newTreeDataValue.Columns(1).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            newTreeDataValue.Columns(1).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
            newTreeDataValue.Columns(1).DefaultCellStyle.BackColor = Color.Bisque

            '=============月=========================================
            For i = 1 To 12

                newTreeDataValue.Columns.AddRange(New DataGridViewColumn() {New DataGridViewTextBoxColumn()})
                newTreeDataValue.Columns(i + 1).Name = i.ToString
                newTreeDataValue.Columns(i + 1).HeaderText = i.ToString & "月"
                newTreeDataValue.Columns(i + 1).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                newTreeDataValue.Columns(i + 1).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
                If i Mod 2 = 1 Then
                    newTreeDataValue.Columns(i + 1).DefaultCellStyle.BackColor = Color.AliceBlue
                Else
                    newTreeDataValue.Columns(i + 1).DefaultCellStyle.BackColor = Color.Linen
                End If

            Next
            Select Case sType
                Case "Dept"
                    Dim dsDept As DataSet = Nothing
                    Dim DeptSql As String = "SELECT DEPARTMENT_ID, DEPARTMENT_CODE, DEPARTMENT_NAME, DEPARTMENT_PARENT_DEPT FROM TDEPARTMENT order by DEPARTMENT_NAME"
                    dsDept = DBBase.AppDB.getDataSet(sysParams, DeptSql)
                    If dsDept.Tables(0).Rows.Count > 0 Then
                        ' Starts the recursion with an empty parent id, so the top level holds
                        ' departments whose parent column equals "". An empty department table
                        ' leaves the grid with headers only.
                        getTreeViewDept(intRow, "", Nothing, "DEPARTMENT_PARENT_DEPT", "DEPARTMENT_NAME", "DEPARTMENT_ID", "DEPARTMENT_CODE", dsDept, ds, newTreeDataValue)
                    End If
                    ' The button's Tag names the other view, so each click can rebuild the table
                    ' in the opposite grouping.
                    newButtonValue.Text = "转换为科目预算"
                    newButtonValue.Tag = "Fee"
                Case "Fee"
                    Dim dsFee As DataSet = Nothing
                    Dim FeeSql As String = "SELECT SUBJECTB_ID, SUBJECTB_CODE, SUBJECTB_NAME, SUBJECTB_PARENT_SUBJECT FROM TSUBJECT_BUDGET order by SUBJECTB_NAME"
                    dsFee = DBBase.AppDB.getDataSet(sysParams, FeeSql)
                    If dsFee.Tables(0).Rows.Count > 0 Then
                        getTreeViewFee(intRow, "", Nothing, "SUBJECTB_PARENT_SUBJECT", "SUBJECTB_NAME", "SUBJECTB_ID", "SUBJECTB_CODE", dsFee, ds, newTreeDataValue, "", "", "", "")
                    End If
                    newButtonValue.Text = "转换为部门预算"
                    newButtonValue.Tag = "Dept"
            End Select


            newTreeDataValue.Columns(0).Width = 220
        Catch ex As Exception


        End Try
    End Sub
    ''' <summary>
    ''' Adds one node per row whose parent column equals ParentID, fills its month cells, then
    ''' recurses for its children. iRows is passed ByRef and counts rows added so far. Because each
    ''' node is expanded and its children are added before its next sibling, the node just added is
    ''' always grid row iRows-1. The query text is appended directly after the parent condition.
    ''' </summary>
    Public Sub getTreeViewDept(ByRef iRows As Integer, ByVal ParentID As String, ByVal pNode As TreeGridNode, ByVal FieldParent As String, ByVal FieldName As String, ByVal FieldID As String, ByVal FieldCode As String, ByVal ds As DataSet, ByVal dse As DataSet, ByVal ctlTree As TreeGridView, Optional ByVal tag As String = "", Optional ByVal orderField As String = "", Optional ByVal desc As String = "", Optional ByVal query As String = "")
        Dim rNode As TreeGridNode
        Dim rows As DataRow()
        If ds.Tables(0).Rows.Count > 0 Then
            ' With empty orderField and desc, the sort string trims to "", and Select returns rows
            ' in table order, which here follows the SQL's name ordering.
            rows = ds.Tables(0).Select(FieldParent & " = '" & ParentID & "'" & query, (orderField & " " & desc).Trim())
            For Each row As DataRow In rows
                ' Top-level nodes get bold text and image 0; nested nodes get a light green
                ' background and image 1.
                If pNode Is Nothing Then
                    rNode = ctlTree.Nodes.Add(row(FieldName).ToString() & "(" & row(FieldCode).ToString() & ")")
                    rNode.Tag = row(FieldID).ToString()
                    rNode.ImageIndex = 0


                    rNode.DefaultCellStyle.Font = New Font(newTreeDataValue.DefaultCellStyle.Font, FontStyle.Bold)
                    iRows += 1
                    rNode.Expand()

                    ctlTree.Rows(iRows - 1).Cells(0).Tag = row(FieldID).ToString()
                    ' Builds a quoted, comma-terminated id list for the IN filter, starting with
                    ' this department's own id.
                    Dim InDeptID As String = "'" & row(FieldID).ToString() & "',"
                    Dim sID As String = row(FieldID).ToString()
                    Dim rrow() As DataRow
                    ' Walks down the department table through the first child of each level, using
                    ' the DEPARTMENT_PARENT_DEPT column directly rather than FieldParent. At each
                    ' level every child id is appended, followed by the text that getChildFeeText
                    ' returns for it. The same id can appear more than once; an IN list does not
                    ' double-count it.
                    Do While ds.Tables(0).Select("DEPARTMENT_PARENT_DEPT='" & sID & "'").Length > 0 '有子节点

                        rrow = ds.Tables(0).Select("DEPARTMENT_PARENT_DEPT='" & sID & "'")
                        For Each rw In rrow
                            InDeptID = InDeptID & "'" & rw(FieldID).ToString() & "'," & getChildFeeText(ds, FieldParent, FieldID, rw(FieldID).ToString())
                            Dim sID2 As String = rw(FieldID).ToString()
                            ' For each child, follows that child's first-child chain and appends
                            ' every child found at each step.
                            Do While ds.Tables(0).Select("DEPARTMENT_PARENT_DEPT='" & sID2 & "'").Length > 0
                                For Each rw1 As DataRow In ds.Tables(0).Select("DEPARTMENT_PARENT_DEPT='" & sID2 & "'")
                                    InDeptID = InDeptID & "'" & rw1(FieldID).ToString() & "',"
                                Next



                                sID2 = ds.Tables(0).Select("DEPARTMENT_PARENT_DEPT='" & sID2 & "'")(0)(FieldID).ToString()
                            Loop
                        Next
                        ' Moves the outer walk to the first child of the current level; the loop
                        ' stops at a department with no children.
                        sID = ds.Tables(0).Select("DEPARTMENT_PARENT_DEPT='" & sID & "'")(0)(FieldID).ToString()
                    Loop
                    If InDeptID <> "" Then
                        ' Drops the trailing comma and wraps the list: "'5','7','8'," becomes
                        ' "('5','7','8')".
                        InDeptID = "(" & Strings.Left(InDeptID, InDeptID.Length - 1) & ")"
                    End If

                    ' For each data column, passes getSumResult a filter on the id list and month
                    ' i-1, with budgetd_amount as the field. For example, column 4 uses
                    ' budgetd_month=3.
                    For i As Integer = 1 To ctlTree.ColumnCount - 1
                        ctlTree.Rows(iRows - 1).Cells(i).Value = getSumResult(dse, "budgetd_department in" & InDeptID & " and budgetd_month=" & (i - 1).ToString, "budgetd_amount", "", "", True)
                        ' The cell Tag keeps the month and id list, e.g. "3|('5','7')", so later
                        ' code can rebuild the same filter.
                        ctlTree.Rows(iRows - 1).Cells(i).Tag = (i - 1).ToString & "|" & InDeptID
                    Next
                    ' OrangeRed means this department itself has budget rows; sums drawn only from
                    ' its descendants do not count. Otherwise the top-level node is dark green.
                    If dse.Tables(0).Select("budgetd_department='" & row(FieldID).ToString() & "'").Length > 0 Then
                        rNode.DefaultCellStyle.ForeColor = Color.OrangeRed
                    Else
                        rNode.DefaultCellStyle.ForeColor = Color.DarkGreen
                    End If
                    ' Recurses with this department as parent, keeping tag and query but clearing
                    ' the sort. Children therefore follow table order.
                    getTreeViewDept(iRows, row(FieldID).ToString(), rNode, FieldParent, FieldName, FieldID, FieldCode, ds, dse, ctlTree, tag, "", "", query)
                Else
                    rNode = pNode.Nodes.Add(row(FieldName).ToString() & "(" & row(FieldCode).ToString() & ")")
                    rNode.Tag = row(FieldID).ToString()
                    rNode.DefaultCellStyle.BackColor = Color.FromArgb(204, 255, 204)
                    rNode.ImageIndex = 1
                    iRows += 1
                    rNode.Expand()

                    ctlTree.Rows(iRows - 1).Cells(0).Tag = row(FieldID).ToString()
                    Dim sPROJETName As String = row(FieldName).ToString()
                    Dim sInprojetID As String = "'" & row(FieldID).ToString() & "',"
                    Dim rowv() As DataRow
                    Dim sID As String = row(FieldID).ToString()
                    ' Collects the same id list as the top-level branch, so nested nodes also
                    ' total their own department plus those found beneath it.
                    Do While ds.Tables(0).Select("DEPARTMENT_PARENT_DEPT='" & sID & "'").Length > 0 '有子节点

                        rowv = ds.Tables(0).Select("DEPARTMENT_PARENT_DEPT='" & sID & "'")
                        For Each rw As DataRow In rowv
                            sInprojetID = sInprojetID & "'" & rw(FieldID).ToString() & "'," & getChildFeeText(ds, FieldParent, FieldID, rw(FieldID).ToString())
                            Dim sID2 As String = rw(FieldID).ToString()
                            Do While ds.Tables(0).Select("DEPARTMENT_PARENT_DEPT='" & sID2 & "'").Length > 0
                                For Each rw1 As DataRow In ds.Tables(0).Select("DEPARTMENT_PARENT_DEPT='" & sID2 & "'")
                                    sInprojetID = sInprojetID & "'" & rw1(FieldID).ToString() & "',"
                                Next
                                sID2 = ds.Tables(0).Select("DEPARTMENT_PARENT_DEPT='" & sID2 & "'")(0)(FieldID).ToString()
                            Loop
                        Next
                        sID = ds.Tables(0).Select("DEPARTMENT_PARENT_DEPT='" & sID & "'")(0)(FieldID).ToString()
                    Loop
                    If sInprojetID <> "" Then
                        sInprojetID = "(" & Strings.Left(sInprojetID, sInprojetID.Length - 1) & ")"
                    End If
                    For i As Integer = 1 To ctlTree.ColumnCount - 1

                        ctlTree.Rows(iRows - 1).Cells(i).Value = getSumResult(dse, "budgetd_department in" + sInprojetID + " and budgetd_month=" & (i - 1).ToString, "budgetd_amount", "", "", True)
                        ctlTree.Rows(iRows - 1).Cells(i).Tag = (i - 1).ToString & "|" & sInprojetID
                    Next
                    ' Nested nodes only turn OrangeRed; without direct budget rows they keep the
                    ' grid's default text colour.
                    If dse.Tables(0).Select("budgetd_department='" & row(FieldID).ToString() & "'").Length > 0 Then
                        rNode.DefaultCellStyle.ForeColor = Color.OrangeRed
                    End If
                    getTreeViewDept(iRows, row(FieldID).ToString(), rNode, FieldParent, FieldName, FieldID, FieldCode, ds, dse, ctlTree, tag, "", "", query)
                    ' Yields to the message loop after each nested subtree so the form stays
                    ' responsive during long fills.
                    Application.DoEvents()
                End If
            Next
        End If

    End Sub

End Class
