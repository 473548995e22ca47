' Grants or revokes one role's access to UI entries in the TUI table, with all edits inside one
' transaction. SetPrivilege walks the rows it is given, and EditModulePrivilege chooses grant or
' revoke from each row's UI_ROW_STATE. UpdateModulePrivilege then loads the matching TUI row by
' module, submodule and site (sysParams(0)), edits its UI_RIGHT role list and saves it. When that
' row is of type P or S, UpdatePageFieldPrivilege makes the same change on every F or L row whose
' UI_MID equals that submodule ID.
Imports System
Imports System.Data
Imports System.Transactions
Imports DBCommon

Public Class Privilege
    Inherits DBase
    ''' <summary>
    ''' Each role ID in UI_RIGHT is wrapped on both sides by this character, so role R1 is stored as
    ''' ▓R1▓. Because the delimiters are part of the match, removing R1 leaves ▓R12▓ untouched.
    ''' </summary>
    Public Const SPLIT_CHAR As Char = CType("▓", Char)

    Public Sub New()
        MyBase.New("TUI")
        Me.m_TableName = "TUI"
    End Sub

    '设置角色权限（角色ID，DataSet {TUI表中的数据}）
    '返回值： TRUE  成功
    '         FALSE 失败
    Public Function SetPrivilege(ByVal sysParams() As String, ByVal ds As DataSet, ByVal roleID As String) As Boolean
        Dim retStatus As Boolean
        Dim currentRow As DataRow

        Using tse As New TransactionScope
            Try
                retStatus = False
                For Each currentRow In ds.Tables(0).Rows
                    EditModulePrivilege(sysParams, currentRow, roleID)
                Next
                retStatus = True
                ' Complete is reached only when every row was processed without an exception.
                ' Otherwise the scope is disposed at End Using without completing.
                tse.Complete()
            Catch e As Exception
                ' The error is logged here before it is rethrown to the caller.
                PreHandleBllException(sysParams, Me, "public bool SetPrivilege(string[] sysParams, DataSet ds)", e)
                Throw e
            End Try
            Return retStatus
        End Using
    End Function

    '修改角色的页面权限 (参数sysParams,模块ID ，子模块ID，功能ID， TRUE添加 ，FALSE删除)
    '返回值 TRUE成功  FALSE失败
    Private Function UpdateModulePrivilege(ByVal sysParams() As String, ByVal moduleID As String, ByVal subModuleID As String, _
                                            ByVal roleID As String, ByVal type As Boolean) As Boolean
        Dim ds As DataSet
        Initialize(sysParams)
        ds = GetModulePrivilege(sysParams, moduleID, subModuleID)
        ' When no TUI row matches the key, nothing is written and False is returned.
        ' EditModulePrivilege ignores this result, so such rows are skipped silently.
        If ds.Tables(0).Rows.Count > 0 Then
            ds.Tables(0).Rows(0).BeginEdit()
            If type = True Then
                ' Granting appends the wrapped ID to the trimmed list, so ▓A▓ becomes ▓A▓▓R1▓.
                ' There is no presence check, so granting twice stores two copies.
                ds.Tables(0).Rows(0).Item("UI_RIGHT") = ds.Tables(0).Rows(0).Item("UI_RIGHT").ToString.Trim & _
                        SPLIT_CHAR.ToString & roleID & SPLIT_CHAR.ToString
            Else
                ' String.Replace removes every occurrence of the wrapped ID, including duplicates.
                ds.Tables(0).Rows(0).Item("UI_RIGHT") = ds.Tables(0).Rows(0).Item("UI_RIGHT").ToString.Trim.Replace(SPLIT_CHAR.ToString & roleID & SPLIT_CHAR.ToString, "")
            End If
            ' The saved row gets UI_ROW_STATE 0 instead of keeping the state flag that drove this
            ' edit.
            ds.Tables(0).Rows(0).Item("UI_ROW_STATE") = 0
            ds.Tables(0).Rows(0).EndEdit()

            MyBase.Update(sysParams, ds)

            ' UI_TYPE is read from the same in-memory row after saving. Only P or S entries
            ' cascade, and the submodule ID serves as the children's UI_MID.
            If ds.Tables(0).Rows(0).Item("UI_TYPE").ToString.Trim.ToUpper = "P" OrElse _
                ds.Tables(0).Rows(0).Item("UI_TYPE").ToString.Trim.ToUpper = "S" Then
                UpdatePageFieldPrivilege(sysParams, subModuleID, roleID, type)
            End If

            Return True
        Else
            Return False
        End If

    End Function

    '取得TUI表中的权限设置的数据
    Private Function GetModulePrivilege(ByVal sysParams() As String, ByVal moduleID As String, ByVal subModuleID As String) As DataSet
        Dim ff As FieldCollection = New FieldCollection
        Dim fld As Field
        fld = New Field
        fld.FldName = "UI_MID"
        fld.FldDataType = FieldDataType.FldString
        fld.FldValue = moduleID
        ff.Add(fld)

        fld = New Field
        fld.FldName = "UI_SID"
        fld.FldDataType = FieldDataType.FldString
        fld.FldValue = subModuleID
        ff.Add(fld)

        fld = New Field
        fld.FldName = "UI_SITE"
        fld.FldDataType = FieldDataType.FldString
        fld.FldValue = sysParams(0)
        ff.Add(fld)

        GetModulePrivilege = MyBase.GetItemByKey(sysParams, ff)
    End Function

    '修改页面权限，同时修改子页面权限
    Private Sub EditModulePrivilege(ByVal sysParams() As String, ByVal row As DataRow, ByVal roleID As String)
        ' Hold rows change nothing. Any state value outside the three cases is also ignored.
        Select Case Convert.ToInt32(row.Item("UI_ROW_STATE"))
            Case RowState.Hold
            Case RowState.Edit
                UpdateModulePrivilege(sysParams, row.Item("UI_MID").ToString, row.Item("UI_SID").ToString, roleID, True)
            Case RowState.Del
                UpdateModulePrivilege(sysParams, row.Item("UI_MID").ToString, row.Item("UI_SID").ToString, roleID, False)
        End Select
    End Sub

    '修改页面权限，同时修改子页面权限
    Private Sub UpdatePageFieldPrivilege(ByVal sysParams() As String, ByVal pageID As String, ByVal roleID As String, ByVal type As Boolean)
        Dim cond As ConditionCollection = New ConditionCollection
        Dim condItem As ConditionItem
        Dim ds As DataSet
        Dim dr As DataRow
        Dim i As Integer
        condItem = New ConditionItem
        condItem.FldName = "UI_MID"
        condItem.FldDataType = FieldDataType.FldString
        condItem.FldValue = pageID
        condItem.CompareOp = CompareOp.Equal
        condItem.LogicOp = LogicOp.And
        cond.Add(condItem)

        condItem = New ConditionItem
        condItem.FldName = "UI_SITE"
        condItem.FldDataType = FieldDataType.FldString
        condItem.FldValue = sysParams(0)
        condItem.CompareOp = CompareOp.Equal
        condItem.LogicOp = LogicOp.And
        cond.Add(condItem)

        condItem = New ConditionItem
        condItem.FldName = "UI_TYPE"
        condItem.FldDataType = FieldDataType.FldString
        ' With the In operator the value is an IN list, selecting child rows of type F or L.
        condItem.FldValue = "('F','L')"
        condItem.CompareOp = CompareOp.In
        condItem.LogicOp = LogicOp.And
        cond.Add(condItem)

        ' Returns the F and L rows on the current site that belong to this page.
        ds = Search(sysParams, cond)
        If ds.Tables(0).Rows.Count > 0 Then
            ' Each child row gets the same append or remove as its parent, with the same delimiter
            ' wrapping.
            For i = 0 To ds.Tables(0).Rows.Count - 1
                dr = ds.Tables(0).Rows(i)
                dr.BeginEdit()
                If type = True Then
                    dr.Item("UI_RIGHT") = dr.Item("UI_RIGHT").ToString.Trim & _
                        SPLIT_CHAR.ToString & roleID & SPLIT_CHAR.ToString
                Else
                    dr.Item("UI_RIGHT") = dr.Item("UI_RIGHT").ToString.Trim.Replace(SPLIT_CHAR.ToString & roleID & SPLIT_CHAR.ToString, "")
                End If
                dr.Item("UI_ROW_STATE") = 0
                dr.EndEdit()
            Next
            ' One Update call saves all edited child rows together.
            MyBase.Update(sysParams, ds)
        End If
    End Sub
End Class
