' Returns the active roles by searching TROLE for ROLE_ACTIVE equal to "Y" after Initialize. Any
' failure is passed to PreHandleBllException and then rethrown.
Option Explicit On 

Imports System.Web

Public Class Role
    Inherits DBCommon.DBase
    Public Sub New()
        MyBase.New("TROLE")
    End Sub

    '获取TROLE数据
    Public Function Get_ROLE(ByVal sysParams() As String) As DataSet
        Try
            Initialize(sysParams)
            Dim Cons As New DBCommon.ConditionCollection
            Dim Con As New DBCommon.ConditionItem
            ' Only the fixed value "Y" is used as the active flag, so rows with any other
            ' ROLE_ACTIVE value are not asked for.
            Con.FldName = "ROLE_ACTIVE"
            Con.FldDataType = DBCommon.FieldDataType.FldString
            Con.FldValue = "Y"
            Con.CompareOp = DBCommon.CompareOp.Equal
            Con.LogicOp = DBCommon.LogicOp.And
            Cons.Add(Con)
            Return Me.Search(sysParams, Cons)

        Catch ex As Exception
            PreHandleBllException(sysParams, Me, "Public Function Get_ROLE(ByVal sysParams As String()) As DataSet", ex)
            Throw ex
        End Try
    End Function


End Class
