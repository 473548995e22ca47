Imports System
Imports DBCommon
''' <summary>
''' Read-only access to TSYS_DATA_DEFINITION.
''' </summary>
Public Class TSYS_DATA_DEFINITION
    Inherits DBCommon.DBase
    Public Sub New()
        ' Gives the base class the table name. The class keeps no fields of its own.
        MyBase.New("TSYS_DATA_DEFINITION")
    End Sub
    ''' <summary>
    ''' An empty SDD_COL adds no condition, so every row is returned.
    ''' </summary>
    Public Function Get_SYS_DATA(ByVal sysParams As String(), ByVal SDD_COL As String) As DataSet
        Dim Retval As DataSet
        Try
            ' Initialize 
            MyBase.Initialize(sysParams)
            Dim conds As New ConditionCollection()
            Dim CondItem As New ConditionItem()
            '条件可自动追加，此处可删除或增加
            If SDD_COL <> "" Then
                CondItem = New ConditionItem
                CondItem.FldName = "SDD_COL"
                CondItem.FldDataType = DBCommon.FieldDataType.FldString
                CondItem.FldValue = SDD_COL
                CondItem.CompareOp = DBCommon.CompareOp.Equal
                CondItem.LogicOp = DBCommon.LogicOp.And
                conds.Add(CondItem)
            End If
            ' With one condition, this is an Equal match on SDD_COL. With none, the base Search
            ' receives an empty collection.
            Retval = MyBase.Search(sysParams, conds)
        Catch ex As Exception
            Dim exVB As Exception = ex
            Dim strMsg As String = " Public Function Get_SYS_DATA(ByVal sysParams As String(), ByVal SDD_COL As String) As DataSet" '
            MyBase.PreHandleBllException(sysParams, Me, strMsg, exVB)
            ' Rethrows after PreHandleBllException has been given the message and the exception.
            Throw ex
        End Try
        Return Retval
    End Function

End Class
