' Reads and writes rows of the TWFE_CONFIG table through the DBCommon.DBase base class, which is
' given the table name once at construction. Every method passes the caller's sysParams array on
' to the base calls. Adding fills a blank row taken from the table's structure and hands it to the
' base Add. Lookup filters by configuration ID, or not at all when the ID is empty. Modification
' loads one row by primary key, changes only the value column and writes the row back.
Imports System
Imports DBCommon
Public Class TConfig
    Inherits DBCommon.DBase
    Public Sub New()
        ' The table name goes to the base class, so every GetStruct, Add, Search, GetItemByKey and
        ' Update made through this instance acts on TWFE_CONFIG.
        MyBase.New("TWFE_CONFIG")
    End Sub
    Public Function Add_Config(ByVal sysParams As String(), ByVal TWFE_CONFIG_NAME As String, ByVal TWFE_CONFIG_VALUE As String) As DataSet
        Dim Retval As DataSet
        Dim newRow As DataRow
        ' GetStruct supplies a DataSet shaped like the table, so the two column names set below
        ' must exist in its first table. There is no Try block here, so a failure in GetStruct or
        ' Add reaches the caller unchanged.
        Retval = MyBase.GetStruct(sysParams)
        newRow = Retval.Tables(0).NewRow()
        newRow("TWFE_CONFIG_NAME") = TWFE_CONFIG_NAME
        newRow("TWFE_CONFIG_VALUE") = TWFE_CONFIG_VALUE
        Retval.Tables(0).Rows.Add(newRow)
        ' Retval is replaced by whatever the base Add returns, so the caller receives that DataSet
        ' rather than the one built above.
        Retval = MyBase.Add(sysParams, Retval)
        Return Retval
    End Function
    Public Function Get_Config(ByVal sysParams As String(), ByVal TWFE_CONFIG_ID As String) As DataSet
        Dim Retval As DataSet = Nothing
        Try
            MyBase.Initialize(sysParams)
            Dim CD As New ConditionCollection
            Dim CI As New ConditionItem
            '条件可自动追加，此处可删除或增加
            If TWFE_CONFIG_ID <> "" Then
                ' With an empty ID no condition is added and Search runs with an empty collection,
                ' so the lookup is not narrowed by ID.
                CI = New ConditionItem
                CI.FldName = "TWFE_CONFIG_ID"
                CI.FldDataType = DBCommon.FieldDataType.FldString
                CI.FldValue = TWFE_CONFIG_ID
                CI.CompareOp = DBCommon.CompareOp.Equal
                CI.LogicOp = DBCommon.LogicOp.And
                CD.Add(CI)
            End If

            Retval = MyBase.Search(sysParams, CD)
        Catch ex As Exception
            ' Unlike modify_Config there is no rethrow, so if PreHandleBllException returns
            ' normally this method returns Retval, which is still Nothing when the failure came
            ' before Search finished.
            Dim exVB As Exception = ex
            Dim strMsg As String = "Public Function Get_Config(ByVal sysParams As String(), ByVal TWFE_CONFIG_ID As String) As DataSet"
            MyBase.PreHandleBllException(sysParams, Me, strMsg, exVB)
        End Try
        Return Retval
    End Function
    Public Sub modify_Config(ByVal sysParams As String(), ByVal TWFE_CONFIG_ID As String, ByVal TWFE_CONFIG_VALUE As String)
        Try
            Dim DS As DataSet
            '#Primary Key code here
            Dim fldcol As New FieldCollection()
            Dim FldItem As Field
            FldItem = New Field
            '#Primary Key field adding here
            FldItem.FldName = "TWFE_CONFIG_ID"
            FldItem.FldDataType = FieldDataType.FldString
            FldItem.FldValue = TWFE_CONFIG_ID
            fldcol.Add(FldItem)
            ' The key lookup is expected to return at most one row, and only Rows(0) is edited.
            DS = MyBase.GetItemByKey(sysParams, fldcol)
            '@Only one record must be searched based on primary key.

            If DS.Tables(0).Rows.Count > 0 Then
                ' BeginEdit and EndEdit bracket the change so that the row holds a single modified
                ' version for Update to write.
                DS.Tables(0).Rows(0).BeginEdit()

                '#Field adding for updating here
                DS.Tables(0).Rows(0).Item("TWFE_CONFIG_VALUE") = TWFE_CONFIG_VALUE

                DS.Tables(0).Rows(0).EndEdit()
                MyBase.Update(sysParams, DS)

            Else
                '@Throw error no record was found.
                Throw New DBCommon.ACException(sysParams, "01.002.00003")
            End If
        Catch ex As Exception
            ' The ACException thrown for a missing row is caught by this same block, so it also
            ' goes through PreHandleBllException before being rethrown.
            Dim exVB As Exception = ex
            Dim strMsg As String = "Public Sub modify_Config(ByVal sysParams As String()" '
            MyBase.PreHandleBllException(sysParams, Me, strMsg, exVB)
            Throw ex
        End Try
    End Sub

End Class
