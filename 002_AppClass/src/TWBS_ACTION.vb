Imports System
Imports DBCommon
''' <summary>
''' Data access for TWBS_ACTION records.
''' </summary>
Public Class TWBS_ACTION
    Inherits DBCommon.DBase
    Public Sub New()
        ' Gives the base class the table name used by every method below.
        MyBase.New("TWBS_ACTION")
    End Sub
    ''' <summary>
    ''' Unlike the config lookups, the code filter is always added, even when BACTION_CODE is empty.
    ''' </summary>
    Public Function Get_TWBS_ACTION(ByVal sysParams As String(), ByVal BACTION_CODE As String) As DataSet
        Dim Retval As DataSet
        Try
            ' Initialize 
            MyBase.Initialize(sysParams)
            Dim conds As New ConditionCollection()
            ' Unlike the optional filters elsewhere, this item is filled in directly rather than
            ' replaced, because exactly one condition is always built.
            Dim CondItem As New ConditionItem()
            '关卡
            CondItem.FldName = "BACTION_CODE"
            CondItem.FldDataType = DBCommon.FieldDataType.FldString
            ' An empty or Nothing BACTION_CODE is still sent as an Equal condition, so the search
            ' is never unfiltered.
            CondItem.FldValue = BACTION_CODE
            CondItem.CompareOp = DBCommon.CompareOp.Equal
            CondItem.LogicOp = DBCommon.LogicOp.And
            conds.Add(CondItem)
            ' The DataSet holds whatever the base Search matches, which may be more than one row
            ' if codes repeat.
            Retval = MyBase.Search(sysParams, conds)

        Catch ex As Exception
            Dim exVB As Exception = ex
            Dim strMsg As String = "Public Function Get_TWBS_ACTION(ByVal sysParams As String(), ByVal BACTION_CODE As String) As DataSet" '
            MyBase.PreHandleBllException(sysParams, Me, strMsg, exVB)
            ' Rethrows after logging, so no partial DataSet is ever returned.
            Throw ex
        End Try
        Return Retval
    End Function
    ''' <summary>
    ''' Same as Get_TWBS_ACTION but filtered on BACTION_PC_ID, which is always added.
    ''' </summary>
    Public Function Get_BACTION_PC_ID(ByVal sysParams As String(), ByVal BACTION_PC_ID As String) As DataSet
        Dim Retval As DataSet
        Try
            ' Initialize 
            MyBase.Initialize(sysParams)
            Dim conds As New ConditionCollection()
            Dim CondItem As New ConditionItem()
            '关卡
            CondItem.FldName = "BACTION_PC_ID"
            CondItem.FldDataType = DBCommon.FieldDataType.FldString
            ' As in Get_TWBS_ACTION, the value is used as given. An empty BACTION_PC_ID is still
            ' sent as an Equal condition.
            CondItem.FldValue = BACTION_PC_ID
            CondItem.CompareOp = DBCommon.CompareOp.Equal
            CondItem.LogicOp = DBCommon.LogicOp.And
            conds.Add(CondItem)
            ' The result can list several actions for one BACTION_PC_ID, since nothing here limits
            ' the match to one row.
            Retval = MyBase.Search(sysParams, conds)

        Catch ex As Exception
            Dim exVB As Exception = ex
            Dim strMsg As String = "Public Function Get_BACTION_PC_ID(ByVal sysParams As String(), ByVal BACTION_PC_ID As String) As DataSet" '
            MyBase.PreHandleBllException(sysParams, Me, strMsg, exVB)
            Throw ex
        End Try
        Return Retval
    End Function
    ''' <summary>
    ''' Adds one action row. There is no Try block, so errors reach the caller unlogged, and nothing
    ''' is returned.
    ''' </summary>
    Public Sub Add_TWBS_ACTION(ByVal sysParams As String(), ByVal BACTION_CODE As String, ByVal BACTION_PC_ID As String, ByVal BACTION_NAME As String, _
        ByVal BACTION_ACTION As String, ByVal BACTION_MAIL_TRUE As String, ByVal BACTION_MAIL_AUDIT As String, _
        ByVal BACTION_MAIL_CONTENT As String, ByVal BACTION_REMARK As String)
        Dim Retval As DataSet
        Dim newRow As DataRow
        ' The first table of the structure returned by GetStruct is the template, so it must
        ' contain every BACTION_ column assigned below.
        Retval = MyBase.GetStruct(sysParams)
        newRow = Retval.Tables(0).NewRow()
        ' A column name missing from the template makes the DataRow indexer throw before anything
        ' is added.
        newRow("BACTION_CODE") = BACTION_CODE
        newRow("BACTION_PC_ID") = BACTION_PC_ID
        newRow("BACTION_NAME") = BACTION_NAME
        newRow("BACTION_ACTION") = BACTION_ACTION
        newRow("BACTION_MAIL_TRUE") = BACTION_MAIL_TRUE
        newRow("BACTION_MAIL_AUDIT") = BACTION_MAIL_AUDIT
        newRow("BACTION_MAIL_CONTENT") = BACTION_MAIL_CONTENT
        newRow("BACTION_REMARK") = BACTION_REMARK
        ' Attaching the row puts it into the DataSet that the base Add receives. A detached row
        ' would not be included.
        Retval.Tables(0).Rows.Add(newRow)
        ' The DataSet returned by the base Add is assigned and then dropped when the Sub returns.
        Retval = MyBase.Add(sysParams, Retval)
    End Sub
End Class
