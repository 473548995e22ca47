' Builds a budget tree grid from a parent/child subject table and fills each row's month columns
' with amounts summed from a second detail DataSet. getTreeViewFee walks the hierarchy depth-first
' and appends one row per subject; getChildFeeText collects a subject's descendant IDs so each row
' can total its whole subtree. show_Detail adds department, subject or bill rows under the current
' row on demand. It reads its amounts from the DataSet held in newTreeDataValue.Tag, and each
' row's Tag says what that row represents.
Imports System.Data
Imports System.Windows.Forms
Imports System.Drawing

Partial Public Class Show_TreeData
    ''' <summary>
    ''' Adds one row for each record in ds.Tables(0) whose FieldParent equals ParentID, then
    ''' recurses on that record's ID, so all descendants are added depth-first. iRows is shared
    ''' ByRef across the recursion and always holds the count of rows added so far. It is used to
    ''' address the row just created, so every node must be expanded, as it is here, for grid row
    ''' indexes to match the order of insertion.
    ''' </summary>
    Sub getTreeViewFee(ByRef iRows As Integer, ByVal ParentID As String, ByVal pNode As AdvancedDataGridView.TreeGridNode, ByVal FieldParent As String, ByVal FieldName As String, ByVal FieldID As String, ByVal FieldCode As String, ByVal ds As DataSet, ByVal dse As DataSet, ByVal ctlTree As AdvancedDataGridView.TreeGridView, Optional ByVal tag As String = "", Optional ByVal orderField As String = "", Optional ByVal desc As String = "", Optional ByVal query As String = "")

        ' An empty subject table adds nothing, and the recursion stops the same way.
        If ds.Tables(0).Rows.Count = 0 Then Exit Sub
        With ds.Tables(0)
            ' query is appended right after the equality test, so it must begin with its own
            ' connector, such as " and ...". Sorting applies only at this level, because the
            ' recursive calls pass an empty orderField and desc.
            For Each dr As DataRow In .Select(FieldParent & " = '" & ParentID & "'" & query, (orderField & " " & desc).Trim)

                Dim nextNode As AdvancedDataGridView.TreeGridNode
                ' No parent node means a top-level subject: bold text and image 0. Otherwise the
                ' row goes under pNode with a light green background and image 1.
                If pNode Is Nothing Then
                    nextNode = ctlTree.Nodes.Add(dr(FieldName).ToString & "(" & dr(FieldCode).ToString & ")")
                    With nextNode
                        .Tag = dr(FieldID).ToString
                        .ImageIndex = 0
                        .DefaultCellStyle.Font = New Font(newTreeDataValue.DefaultCellStyle.Font, FontStyle.Bold)
                    End With

                    ' The new node is the last visible row, so its grid index is iRows - 1 once
                    ' the counter is bumped.
                    iRows += 1
                    nextNode.Expand()
                    ctlTree.Rows(iRows - 1).Cells(0).Tag = dr(FieldID).ToString

                    Dim rowPrent As DataRow
                    ' Builds a quoted, comma-separated ID list of this subject and everything
                    ' beneath it. For A with child B and grandchild C, the loops produce
                    ' 'A','B','C','C','C', because descendants can be appended more than once.
                    ' That does not change the total, since an IN filter matches each detail row
                    ' once.
                    Dim aFeeText As String = "'" & dr(FieldID).ToString & "',"
                    Dim partentChild As String = dr(FieldID).ToString
                    ' Repeats while the current subject has children. The outer loop moves
                    ' partentChild down to the first child each time.
                    While ds.Tables(0).Select(FieldParent & "='" & partentChild & "'").Length > 0


                        For Each rowPrent In ds.Tables(0).Select(FieldParent & "='" & partentChild & "'")
                            aFeeText &= "'" & rowPrent(FieldID).ToString & "'," & getChildFeeText(ds, FieldParent, FieldID, rowPrent(FieldID).ToString)
                            Dim aNextPartent As String = rowPrent(FieldID).ToString

                            While ds.Tables(0).Select(FieldParent & "='" & aNextPartent & "'").Length > 0
                                For Each nextPartent As DataRow In ds.Tables(0).Select(FieldParent & "='" & aNextPartent & "'")
                                    aFeeText &= "'" & nextPartent(FieldID).ToString & "',"
                                Next
                                ' Follows only the first child's chain downward. The loop ends
                                ' when that chain reaches a subject with no children.
                                aNextPartent = ds.Tables(0).Select(FieldParent & "='" & aNextPartent & "'")(0)(FieldID).ToString
                            End While
                        Next
                        partentChild = ds.Tables(0).Select(FieldParent & "='" & partentChild & "'")(0)(FieldID).ToString
                    End While

                    If aFeeText <> "" Then
                        ' aFeeText always holds at least the node's own ID, so the trailing comma
                        ' is stripped and the list wrapped, e.g. "('A','B','C')".
                        aFeeText = "(" & Left(aFeeText, aFeeText.Length - 1) & ")"
                    End If
                    ' Column 0 holds the name. Column j shows month j - 1, so column 1 is month 0.
                    For j As Integer = 1 To ctlTree.ColumnCount - 1
                        ' The sum covers every detail row whose subject is anywhere in this
                        ' subtree, for that one month.
                        ctlTree.Rows(iRows - 1).Cells(j).Value = getSumResult(dse, "BUDGETD_SUBJECT_BUDGET in" & aFeeText & " and budgetd_month=" & (j - 1).ToString, "budgetd_amount", "", "", True)
                        ' The cell tag keeps the month and the ID list as "month|(ids)", e.g.
                        ' "0|('A','B')", so the cell's source rows can be found again later.
                        ctlTree.Rows(iRows - 1).Cells(j).Tag = (j - 1).ToString & "|" & aFeeText
                    Next


                    ' OrangeRed marks a subject with detail rows posted directly to its own ID,
                    ' not only to descendants. Top-level subjects without them turn DarkGreen.
                    If dse.Tables(0).Select("BUDGETD_SUBJECT_BUDGET='" & dr(FieldID).ToString & "'").Length > 0 Then
                        nextNode.DefaultCellStyle.ForeColor = Color.OrangeRed
                    Else
                        nextNode.DefaultCellStyle.ForeColor = Color.DarkGreen
                    End If
                    ' Recurses with this subject as the parent. The sort is reset to empty, while
                    ' query still narrows every level.
                    getTreeViewFee(iRows, dr(FieldID).ToString, nextNode, FieldParent, FieldName, FieldID, FieldCode, ds, dse, ctlTree, tag, "", "", query)
                Else
                    ' Child branch: same rollup and month sums as above, but with a green
                    ' background, image 1, and no DarkGreen fallback colour.
                    nextNode = pNode.Nodes.Add(dr(FieldName).ToString & "(" & dr(FieldCode).ToString & ")")
                    With nextNode
                        .Tag = dr(FieldID).ToString
                        .DefaultCellStyle.BackColor = System.Drawing.Color.FromArgb(204, 255, 204)
                        .ImageIndex = 1

                    End With

                    iRows += 1
                    nextNode.Expand()
                    ctlTree.Rows(iRows - 1).Cells(0).Tag = dr(FieldID).ToString

                    Dim rowPrent As DataRow

                    Dim aFeeName As String = dr(FieldName).ToString
                    Dim aFeeText As String = "'" & dr(FieldID).ToString & "',"
                    Dim partentChild As String = dr(FieldID).ToString
                    While ds.Tables(0).Select(FieldParent & "='" & partentChild & "'").Length > 0


                        For Each rowPrent In ds.Tables(0).Select(FieldParent & "='" & partentChild & "'")
                            aFeeText &= "'" & rowPrent(FieldID).ToString & "'," & getChildFeeText(ds, FieldParent, FieldID, rowPrent(FieldID).ToString)
                            Dim aNextPartent As String = rowPrent(FieldID).ToString

                            While ds.Tables(0).Select(FieldParent & "='" & aNextPartent & "'").Length > 0
                                For Each nextPartent As DataRow In ds.Tables(0).Select(FieldParent & "='" & aNextPartent & "'")
                                    aFeeText &= "'" & nextPartent(FieldID).ToString & "',"
                                Next
                                aNextPartent = ds.Tables(0).Select(FieldParent & "='" & aNextPartent & "'")(0)(FieldID).ToString
                            End While
                        Next
                        partentChild = ds.Tables(0).Select(FieldParent & "='" & partentChild & "'")(0)(FieldID).ToString
                    End While

                    If aFeeText <> "" Then
                        aFeeText = "(" & Left(aFeeText, aFeeText.Length - 1) & ")"
                    End If
                    For j As Integer = 1 To ctlTree.ColumnCount - 1
                        ctlTree.Rows(iRows - 1).Cells(j).Value = getSumResult(dse, "BUDGETD_SUBJECT_BUDGET in" & aFeeText & " and budgetd_month=" & (j - 1).ToString, "budgetd_amount", "", "", True)
                        ctlTree.Rows(iRows - 1).Cells(j).Tag = (j - 1).ToString & "|" & aFeeText
                    Next


                    ' Only direct postings change a child's colour; otherwise it keeps the default
                    ' text colour.
                    If dse.Tables(0).Select("BUDGETD_SUBJECT_BUDGET='" & dr(FieldID).ToString & "'").Length > 0 Then
                        nextNode.DefaultCellStyle.ForeColor = Color.OrangeRed
                    End If
                    getTreeViewFee(iRows, dr(FieldID).ToString, nextNode, FieldParent, FieldName, FieldID, FieldCode, ds, dse, ctlTree, tag, "", "", query)
                    ' Processes pending window messages after each child subtree, so the form
                    ' repaints during a long build.
                    System.Windows.Forms.Application.DoEvents()
                End If

            Next
        End With
    End Sub
    ''' <summary>
    ''' Returns every descendant ID of ParentID depth-first as "'id'," fragments, each with a
    ''' trailing comma. It returns an empty string when ParentID has no children.
    ''' </summary>
    Private Function getChildFeeText(ByVal ds As DataSet, ByVal FieldParent As String, ByVal FieldID As String, ByVal ParentID As String) As String
        Dim sText As String = ""
        For Each aChild As DataRow In ds.Tables(0).Select(FieldParent & "='" & ParentID & "'")
            sText &= "'" & aChild(FieldID).ToString & "'," & getChildFeeText(ds, FieldParent, FieldID, aChild(FieldID).ToString)
        Next
        Return sText
    End Function
    ''' <summary>
    ''' Expands the current grid row by one level of detail, driven by sType. "Dept" lists
    ''' departments under a subject, "Fee" lists subjects under a department, and a "nextFee|..." or
    ''' "nextDept|..." tag lists bills. The return value is always the empty string; the effect is
    ''' the rows added to the tree.
    ''' </summary>
    Function show_Detail(ByVal sType As String) As String


        show_Detail = ""

        Try
            ' The row holding the current cell is the one expanded.
            Dim parentRow As Integer = newTreeDataValue.CurrentCell.RowIndex
            Dim pNode As AdvancedDataGridView.TreeGridNode = newTreeDataValue.Rows(parentRow)
            Dim aRowsData() As String
            ' A cleared Tag marks a row that has already been expanded, or that has nothing to
            ' expand, so a second call adds nothing.
            If pNode.Tag Is Nothing Then Exit Function
            Select Case sType
                Case "Dept"
                    ' The detail DataSet is expected in the grid's Tag. Its rows carry subject,
                    ' department, bill, month and amount columns.
                    With CType(newTreeDataValue.Tag, DataSet)
                        Dim aDept As String = ""
                        For Each aRow As DataRow In .Tables(0).Select("BUDGETD_SUBJECT_BUDGET='" & pNode.Tag.ToString & "'")
                            ' aDept keeps the departments seen so far as "D1|D2|". A leading "|"
                            ' is added so that only whole entries match: "|D1|D2|" contains "|D2|"
                            ' but not "|D|".
                            If ("|" & aDept).IndexOf("|" & aRow("BUDGETD_DEPARTMENT").ToString & "|") = -1 Then
                                aDept &= aRow("BUDGETD_DEPARTMENT").ToString & "|"
                                Dim aDataRow As String = ""
                                For j As Integer = 1 To newTreeDataValue.ColumnCount - 1
                                    ' One sum per month column, filtered to this subject and
                                    ' department, each followed by "|".
                                    aDataRow &= getSumResult(CType(newTreeDataValue.Tag, DataSet), "BUDGETD_SUBJECT_BUDGET='" & pNode.Tag.ToString & "' and BUDGETD_DEPARTMENT ='" & aRow("BUDGETD_DEPARTMENT").ToString & "' and budgetd_month=" & (j - 1).ToString, "budgetd_amount", "", "", True) & "|"
                                Next
                                ' Splitting "v0|v1|...|" gives ColumnCount entries, the last of
                                ' them empty.
                                aRowsData = aDataRow.Split("|"c)

                                Dim nextNode As AdvancedDataGridView.TreeGridNode
                                ' Reads entries 0 to 12, so the grid needs at least 13 columns.
                                ' With fewer, the index error is caught below and swallowed, and
                                ' the row keeps its Tag.
                                nextNode = pNode.Nodes.Add(aRow("DEPARTMENT_NAME").ToString, aRowsData(0), aRowsData(1), aRowsData(2), aRowsData(3), aRowsData(4), aRowsData(5), aRowsData(6), aRowsData(7), aRowsData(8), aRowsData(9), aRowsData(10), aRowsData(11), aRowsData(12))
                                With nextNode
                                    ' The tag "nextDept|subject|dept" lets a later call with this
                                    ' tag list this department's bills for this subject.
                                    .Tag = "nextDept|" & pNode.Tag.ToString & "|" & aRow("BUDGETD_DEPARTMENT").ToString
                                    .DefaultCellStyle.BackColor = System.Drawing.Color.Snow
                                    .DefaultCellStyle.ForeColor = System.Drawing.Color.CadetBlue
                                    .ImageIndex = 2
                                End With
                                parentRow += 1
                                pNode.Expand()
                            End If
                        Next

                    End With
                Case "Fee"
                    With CType(newTreeDataValue.Tag, DataSet)
                        Dim aFee As String = ""
                        ' Mirror of the "Dept" case: the current row's Tag is a department ID, and
                        ' each distinct subject posted to it becomes a child row.
                        For Each aRow As DataRow In .Tables(0).Select("BUDGETD_DEPARTMENT='" & pNode.Tag.ToString & "'")
                            If ("|" & aFee).IndexOf("|" & aRow("BUDGETD_SUBJECT_BUDGET").ToString & "|") = -1 Then
                                aFee &= aRow("BUDGETD_SUBJECT_BUDGET").ToString & "|"
                                Dim aDataRow As String = ""
                                For j As Integer = 1 To newTreeDataValue.ColumnCount - 1
                                    aDataRow &= getSumResult(CType(newTreeDataValue.Tag, DataSet), "BUDGETD_DEPARTMENT='" & pNode.Tag.ToString & "' and BUDGETD_SUBJECT_BUDGET ='" & aRow("BUDGETD_SUBJECT_BUDGET").ToString & "' and budgetd_month=" & (j - 1).ToString, "budgetd_amount", "", "", True) & "|"
                                Next
                                aRowsData = aDataRow.Split("|"c)

                                Dim nextNode As AdvancedDataGridView.TreeGridNode
                                nextNode = pNode.Nodes.Add(aRow("SUBJECTB_NAME").ToString, aRowsData(0), aRowsData(1), aRowsData(2), aRowsData(3), aRowsData(4), aRowsData(5), aRowsData(6), aRowsData(7), aRowsData(8), aRowsData(9), aRowsData(10), aRowsData(11), aRowsData(12))
                                With nextNode
                                    ' The tag "nextFee|dept|subject" reverses the order used by
                                    ' "nextDept" tags; the bill cases below read the parts to
                                    ' match.
                                    .Tag = "nextFee|" & pNode.Tag.ToString & "|" & aRow("BUDGETD_SUBJECT_BUDGET").ToString
                                    .DefaultCellStyle.BackColor = System.Drawing.Color.Snow
                                    .DefaultCellStyle.ForeColor = System.Drawing.Color.CadetBlue
                                    .ImageIndex = 2
                                End With
                                parentRow += 1
                                pNode.Expand()
                            End If
                        Next
                    End With
                Case Else
                    ' For a drill-down tag, part 0 is the kind and parts 1 and 2 are the two IDs.
                    Dim BillTemp As String() = sType.Split("|"c)
                    Dim FeeArray() As String
                    Dim DeptArray() As String
                    Select Case BillTemp(0)
                        Case "nextFee"
                            With CType(newTreeDataValue.Tag, DataSet)
                                Dim aBill As String = ""
                                ' In a "nextFee" tag, part 1 is the department and part 2 is the
                                ' subject.
                                For Each aRow As DataRow In .Tables(0).Select("BUDGETD_DEPARTMENT='" & BillTemp(1) & "' and BUDGETD_SUBJECT_BUDGET='" & BillTemp(2) & "'")
                                    If ("|" & aBill).IndexOf("|" & aRow("BILL_NO").ToString & "|") = -1 Then
                                        aBill &= aRow("BILL_NO").ToString & "|"
                                        Dim aDataRow As String = ""
                                        For j As Integer = 1 To newTreeDataValue.ColumnCount - 1
                                            ' One row per distinct BILL_NO, with month totals
                                            ' limited to that bill within the department and
                                            ' subject.
                                            aDataRow &= getSumResult(CType(newTreeDataValue.Tag, DataSet), "BILL_NO='" & aRow("BILL_NO").ToString & "' and BUDGETD_DEPARTMENT='" & BillTemp(1) & "' and BUDGETD_SUBJECT_BUDGET ='" & BillTemp(2) & "' and budgetd_month=" & (j - 1).ToString, "budgetd_amount", "", "", True) & "|"
                                        Next
                                        FeeArray = aDataRow.Split("|"c)

                                        Dim nextNode As AdvancedDataGridView.TreeGridNode
                                        nextNode = pNode.Nodes.Add(aRow("BILL_NO").ToString & "(" & aRow("BILL_REMARK").ToString & ")", FeeArray(0), FeeArray(1), FeeArray(2), FeeArray(3), FeeArray(4), FeeArray(5), FeeArray(6), FeeArray(7), FeeArray(8), FeeArray(9), FeeArray(10), FeeArray(11), FeeArray(12))
                                        With nextNode
                                            ' The bill row's tag embeds the whole sType, e.g.
                                            ' "nextBillNo|nextFee|D1|S1|B7". A tag like this
                                            ' matches neither drill-down case, so it adds no rows.
                                            .Tag = "nextBillNo|" & sType & "|" & aRow("BILL_NO").ToString
                                            .DefaultCellStyle.BackColor = System.Drawing.Color.MintCream
                                            .DefaultCellStyle.ForeColor = System.Drawing.Color.DarkGray
                                            .ImageIndex = 3
                                        End With
                                        parentRow += 1
                                        pNode.Expand()
                                    End If
                                Next
                            End With
                        Case "nextDept"
                            With CType(newTreeDataValue.Tag, DataSet)
                                Dim aBill As String = ""
                                ' In a "nextDept" tag the order is reversed: part 1 is the subject
                                ' and part 2 is the department.
                                For Each aRow As DataRow In .Tables(0).Select("BUDGETD_DEPARTMENT='" & BillTemp(2) & "' and BUDGETD_SUBJECT_BUDGET='" & BillTemp(1) & "'")
                                    If ("|" & aBill).IndexOf("|" & aRow("BILL_NO").ToString & "|") = -1 Then
                                        aBill &= aRow("BILL_NO").ToString & "|"
                                        Dim aDataRow As String = ""
                                        For j As Integer = 1 To newTreeDataValue.ColumnCount - 1
                                            aDataRow &= getSumResult(CType(newTreeDataValue.Tag, DataSet), "BILL_NO='" & aRow("BILL_NO").ToString & "' and BUDGETD_DEPARTMENT='" & BillTemp(2) & "' and BUDGETD_SUBJECT_BUDGET ='" & BillTemp(1) & "' and budgetd_month=" & (j - 1).ToString, "budgetd_amount", "", "", True) & "|"
                                        Next
                                        DeptArray = aDataRow.Split("|"c)

                                        Dim nextNode As AdvancedDataGridView.TreeGridNode
                                        nextNode = pNode.Nodes.Add(aRow("BILL_NO").ToString & "(" & aRow("BILL_REMARK").ToString & ")", DeptArray(0), DeptArray(1), DeptArray(2), DeptArray(3), DeptArray(4), DeptArray(5), DeptArray(6), DeptArray(7), DeptArray(8), DeptArray(9), DeptArray(10), DeptArray(11), DeptArray(12))
                                        With nextNode
                                            .Tag = "nextBillNo|" & sType & "|" & aRow("BILL_NO").ToString
                                            .DefaultCellStyle.BackColor = System.Drawing.Color.MintCream
                                            .DefaultCellStyle.ForeColor = System.Drawing.Color.DarkGray
                                            .ImageIndex = 3
                                        End With
                                        parentRow += 1
                                        pNode.Expand()
                                    End If
                                Next
                            End With
                        ' Any other kind, including "nextBillNo", adds nothing, but still reaches
                        ' the Tag reset below.
                        Case Else

                    End Select
            End Select


            ' Clearing the Tag after a successful expansion makes the check at the top stop repeat
            ' calls, so child rows are never added twice.
            pNode.Tag = Nothing
        Catch ex As Exception

        End Try


    End Function
End Class
