Imports System
Imports DBCommon

''' <summary>
''' Data access for TFORM_CONFIG form field definitions.
''' </summary>
Public Class TFORM_CONFIG
    Inherits DBCommon.DBase
    Public Sub New()
        ' Passes the table name to the DBase constructor. No other state is set here, so each
        ' method below depends only on its arguments and on what the base class holds.
        MyBase.New("TFORM_CONFIG")
    End Sub

    ''' <summary>
    ''' Each filter is added only when its argument is non-empty. With both empty, every definition
    ''' in the table is returned. The two filters are combined with And.
    ''' </summary>
    Public Function Get_TFORM_CONFIG(ByVal sysParams As String(), ByVal FC_CODE As String, ByVal FC_TYPE As String) As DataSet
        Dim Retval As DataSet
        Try
            ' Initialize 
            MyBase.Initialize(sysParams)
            ' The collection starts empty and each filter adds at most one item. For example,
            ' FC_CODE "F01" with FC_TYPE "" yields a single condition, FC_CODE = F01.
            Dim conds As New ConditionCollection()
            Dim CondItem As New ConditionItem()
            '该表单ID下的控件
            If Not (FC_CODE = "") Then
                ' Comparing Nothing to "" with = is True in VB, so a Nothing argument also skips
                ' this filter, just like an empty string.
                CondItem = New ConditionItem
                CondItem.FldName = "FC_CODE"
                CondItem.FldDataType = DBCommon.FieldDataType.FldString
                CondItem.FldValue = FC_CODE
                CondItem.CompareOp = DBCommon.CompareOp.Equal
                ' Each item is marked And, so with both arguments set, the two Equal conditions
                ' narrow the search together rather than widening it.
                CondItem.LogicOp = DBCommon.LogicOp.And
                conds.Add(CondItem)
            End If
            If Not (FC_TYPE = "") Then
                CondItem = New ConditionItem
                CondItem.FldName = "FC_TYPE"
                CondItem.FldDataType = DBCommon.FieldDataType.FldString
                CondItem.FldValue = FC_TYPE
                CondItem.CompareOp = DBCommon.CompareOp.Equal
                CondItem.LogicOp = DBCommon.LogicOp.And
                conds.Add(CondItem)
            End If
            ' The DataSet from the base Search is returned exactly as received, with no check on
            ' how many rows it holds.
            Retval = MyBase.Search(sysParams, conds)
        Catch ex As Exception
            Dim exVB As Exception = ex
            ' This fixed text, together with Me and the caught exception, is what
            ' PreHandleBllException receives to identify where the failure happened.
            Dim strMsg As String = "Public Function Get_TFORM_CONFIG(ByVal sysParams As String(), ByVal FC_CODE As String) As DataSet" '
            MyBase.PreHandleBllException(sysParams, Me, strMsg, exVB)
            ' Rethrows after the base handler runs, so callers still see the failure. Retval is
            ' never returned on the error path.
            Throw ex
        End Try
        Return Retval
    End Function
    ''' <summary>
    ''' Adds one definition from string arguments. A typed column converts the string on assignment
    ''' and throws if it cannot. Nothing is returned, and errors are not logged here.
    ''' </summary>
    Public Sub AddTFORM_CONFIG(ByVal sysParams As String(), ByVal FC_CODE As String, ByVal FC_NAME As String, ByVal FC_TYPE As String, _
        ByVal FC_FORM_TYPE As String, ByVal FC_TABLE As String, ByVal FC_FIELD As String, ByVal FC_FIELD_UI As String, _
        ByVal FC_FIELD_SIZE As String, ByVal FC_TABLE_KEY As String, ByVal FC_CTL_NAME As String, ByVal FC_CTL_LABEL As String, ByVal FC_CTL_TYPE As String, _
        ByVal FC_CTL_VALUE As String, ByVal FC_CTL_CODE As String, ByVal FC_VALUE_TABLE As String, ByVal FC_VALUE_ID As String, ByVal FC_VALUE_VALUE As String, _
        ByVal FC_CODE_ID As String, ByVal FC_CODE_VALUE As String, ByVal FC_CODE_NAME As String, _
        ByVal FC_DATA_TYPE As String, ByVal FC_COMPAREOP As String, ByVal FC_EMPTY_CHECK As String, ByVal FC_QUERY As String, _
            ByVal FC_ROW As String, ByVal FC_COL As String, ByVal FC_ACTIVE As String, ByVal FC_REMARK As String)
        Dim Retval As DataSet
        Dim newRow As DataRow
        ' GetStruct supplies the DataSet whose first table serves as the row template, so that
        ' table must exist for NewRow to work.
        Retval = MyBase.GetStruct(sysParams)
        ' NewRow builds a row with the table's columns but leaves it detached. Nothing reaches the
        ' DataSet until Rows.Add below.
        newRow = Retval.Tables(0).NewRow()
        ' Each name must match a column in the template table. The DataRow indexer throws for an
        ' unknown column name.
        newRow("FC_CODE") = FC_CODE
        newRow("FC_NAME") = FC_NAME
        newRow("FC_TYPE") = FC_TYPE
        newRow("FC_FORM_TYPE") = FC_FORM_TYPE
        newRow("FC_TABLE") = FC_TABLE
        newRow("FC_FIELD") = FC_FIELD
        newRow("FC_FIELD_UI") = FC_FIELD_UI
        newRow("FC_FIELD_SIZE") = FC_FIELD_SIZE
        newRow("FC_TABLE_KEY") = FC_TABLE_KEY
        newRow("FC_CTL_NAME") = FC_CTL_NAME
        newRow("FC_CTL_LABEL") = FC_CTL_LABEL
        newRow("FC_CTL_TYPE") = FC_CTL_TYPE
        newRow("FC_CTL_VALUE") = FC_CTL_VALUE
        newRow("FC_CTL_CODE") = FC_CTL_CODE
        newRow("FC_VALUE_TABLE") = FC_VALUE_TABLE
        newRow("FC_VALUE_ID") = FC_VALUE_ID
        newRow("FC_VALUE_VALUE") = FC_VALUE_VALUE
        newRow("FC_CODE_ID") = FC_CODE_ID
        newRow("FC_CODE_VALUE") = FC_CODE_VALUE
        newRow("FC_CODE_NAME") = FC_CODE_NAME
        newRow("FC_DATA_TYPE") = FC_DATA_TYPE
        newRow("FC_COMPAREOP") = FC_COMPAREOP
        newRow("FC_EMPTY_CHECK") = FC_EMPTY_CHECK
        newRow("FC_QUERY") = FC_QUERY
        newRow("FC_ROW") = FC_ROW
        newRow("FC_COL") = FC_COL
        newRow("FC_ACTIVE") = FC_ACTIVE
        newRow("FC_REMARK") = FC_REMARK

        ' Attaching the row is what puts it into the DataSet handed to MyBase.Add. Without this
        ' step, the base Add would receive only the empty structure.
        Retval.Tables(0).Rows.Add(newRow)
        ' The DataSet returned by the base Add replaces Retval but is then discarded when the Sub
        ' ends.
        Retval = MyBase.Add(sysParams, Retval)
    End Sub

    ''' <summary>
    ''' Deletes by FC_ID and returns what the base Delete reports. Errors are logged and rethrown.
    ''' </summary>
    Public Function del_TFORM_CONFIG(ByVal sysParams As String(), ByVal FC_ID As String) As Boolean
        Dim Retval As Boolean
        Try
            ' Delete takes a FieldCollection of key fields rather than the ConditionCollection
            ' used for searching. Here it holds just the one FC_ID field.
            Dim fldcol As New FieldCollection()
            Dim FldItem As Field
            FldItem = New Field
            FldItem.FldName = "FC_ID"
            ' The ID is typed as a string field, so FC_ID is passed through as given, with no
            ' numeric parsing here.
            FldItem.FldDataType = FieldDataType.FldString
            FldItem.FldValue = FC_ID
            fldcol.Add(FldItem)
            ' The Boolean comes straight from the base Delete. This method adds no check of its
            ' own on whether a row matched.
            Retval = MyBase.Delete(sysParams, fldcol)

        Catch ex As Exception
            Dim exVB As Exception = ex
            Dim strMsg As String = "Public Function del_TFORM_CONFIG(ByVal sysParams As String(), ByVal FC_ID As String) As Boolean" '
            MyBase.PreHandleBllException(sysParams, Me, strMsg, exVB)
            Throw ex
        End Try
        ' Reached only when Delete did not throw, since the catch block always rethrows.
        Return Retval
    End Function
End Class
