' Routes a UI identifier to the matching tree-building routine and offers a helper that totals one
' column over the filtered rows of a DataSet's first table. ShowTreeData passes the system
' parameters, data, year and roles through unchanged, plus a type or the current time for two
' branches. No branch assigns strValue, so callers always get it back unchanged. The two
' properties only hold a tree grid and a toolbar button.
Imports System.Data.SqlClient

Partial Public Class Show_TreeData
    ''' <summary>
    ''' 新树
    ''' </summary>
    Private newTreeDataValue As AdvancedDataGridView.TreeGridView
    Public Property NewTreeData() As AdvancedDataGridView.TreeGridView
        Get
            Return newTreeDataValue
        End Get
        Set(ByVal Value As AdvancedDataGridView.TreeGridView)
            newTreeDataValue = Value
        End Set
    End Property
    ''' <summary>
    ''' 新按钮
    ''' </summary>
    Private newButtonValue As ToolStripButton
    Public Property NewButton() As ToolStripButton
        Get
            Return newButtonValue
        End Get
        Set(ByVal Value As ToolStripButton)
            newButtonValue = Value
        End Set
    End Property
    ''' <summary>
    ''' 创建树结构
    ''' </summary>
    Public Function ShowTreeData(ByVal sysParams() As String, _
                                 ByVal ds As DataSet, _
                                 ByVal UIID As String, _
                                 ByVal sYear As String, _
                                 ByVal sRoles As String, _
                                 ByVal sType As String) As String
        Dim strValue As String = ""

        ' Matching is exact and case-sensitive; an unknown UIID runs nothing.
        Select Case UIID
            Case "TreeData_YSSJTJBB"
                ' 全部预算部门预算万户数据统计汇总
                TreeData_YSSJTJBB(sysParams, ds, sYear, sRoles)
            Case "TreeData_YSSJTJ"
                ' 各预算部门万户数据统计
                TreeData_YSSJTJB(sysParams, ds, sYear, sRoles, sType)
            Case "TreeData_YSSJTJYD"
                ' 全部预算数据统计月度统计
                TreeData_YSSJTJYD(sysParams, ds, sYear)
            Case "TreeData_BMFYTJB"
                ' 部门费用统计表所采用树
                TreeData_DeptFeeData(sysParams, ds, sYear, sRoles)
            Case "TreeData_XMHTYSTJ"
                ' 项目合同预算统计表树
                TreeData_XMHTYSTJ(sysParams, ds, sYear, sRoles)
            Case "TreeData_XMHTSZTJ"
                ' 项目合同收支统计表树
                TreeData_XMHTSZTJ(sysParams, ds, sYear, sRoles)
            Case "TreeData_GWCQJH"
                ' 工务用车情况登记表树
                TreeData_GWCQJH(sysParams, ds, sYear, sRoles, Now)
            Case "TreeData_GC_LRFXMX_HT"
                ' 利润分析明细表（按合同统计）
                TreeData_GC_LRFXMX_HT(sysParams, ds, sYear, sRoles)
            Case Else

        End Select

        Return strValue
    End Function

    ''' <summary>
    ''' 获取总和
    ''' </summary>
    Private Function getSumResult(ByVal ds As DataSet, _
                                   ByVal sQuery As String, _
                                   ByRef sField As String, _
                                   Optional ByRef Bill_ID As String = "", _
                                   Optional ByVal sReField As String = "", _
                                   Optional ByVal booInt As Boolean = False) As String
        ' Sums sField over rows matching sQuery, skipping non-numeric values. When Bill_ID names a
        ' column, that column's values from the summed rows are collected and written back through
        ' Bill_ID as a quoted list.
        Dim oneDr As DataRow
        Dim dr As DataRow
        Dim strValue As String = ""
        ' The total is a Double, so large or many-decimal sums keep their precision.
        Dim fltValue As Double = 0.0
        Dim strID As String = ""
        Dim reValue As String = "|"
        ' Any exception, such as a bad filter or column name, is passed on to the caller.
        If ds.Tables(0).Select(sQuery).Length > 0 Then
            If sReField = "" Then
                For Each oneDr In ds.Tables(0).Select(sQuery)
                    ' Values whose text is not numeric, such as an empty cell, are left out, and
                    ' their IDs are not collected.
                    If IsNumeric(oneDr.Item(sField).ToString) Then
                        fltValue += CDbl(oneDr.Item(sField).ToString)
                        If Bill_ID <> "" Then
                            strID += "'" + oneDr.Item(Bill_ID).ToString + "',"
                        End If
                    End If
                Next
            Else
                For Each dr In ds.Tables(0).Select(sQuery)
                    ' Only the first row for each sReField value is looked at; pipes around each
                    ' key stop "1" matching inside "|12|". If that first row is non-numeric, later
                    ' rows with the same key are still skipped.
                    If reValue.IndexOf("|" + dr.Item(sReField).ToString + "|") = -1 Then
                        reValue += dr.Item(sReField).ToString + "|"
                        If IsNumeric(dr.Item(sField).ToString) Then
                            fltValue += CDbl(dr.Item(sField).ToString)
                            If Bill_ID <> "" Then
                                strID += "'" + dr.Item(Bill_ID).ToString + "',"
                            End If
                        End If
                    End If
                Next
            End If
        End If

        ' When nothing was collected, Bill_ID keeps the column name it came in with.
        If strID <> "" Then
            If Right(strID, 1) = "," Then
                ' For example "'7','9'," becomes "'7','9'".
                strID = Left(strID, strID.Length - 1)
            End If
            Bill_ID = strID
        End If
        If booInt Then
            ' CInt rounds halves to even, so 2.5 gives 2 and 3.5 gives 4, and it throws
            ' OverflowException beyond the Int32 range.
            strValue = CInt(fltValue)
        Else
            ' The Double is turned into text using the current culture's format.
            strValue = fltValue
        End If

        Return strValue
    End Function
End Class
