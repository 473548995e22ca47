' Returns the active departments: Get_DEPARTMENT initialises the base with sysParams and searches
' TDEPARTMENT for DEPARTMENT_ACTIVE equal to "Y". Failures are passed to PreHandleBllException and
' then rethrown.
Option Explicit On 

Imports System.Web

Public Class Department
    Inherits DBCommon.DBase
    Public Sub New()
        MyBase.New("TDEPARTMENT")
    End Sub

    '获取TDEPARTMENT数据
    Public Function Get_DEPARTMENT(ByVal sysParams() As String) As DataSet
        Try
            Initialize(sysParams)
            Dim Cons As New DBCommon.ConditionCollection
            Dim Con As New DBCommon.ConditionItem

            ' The single ConditionItem created above is filled in directly, and no caller input
            ' affects the filter.
            Con.FldName = "DEPARTMENT_ACTIVE"
            Con.FldDataType = DBCommon.FieldDataType.FldString
            Con.FldValue = "Y"
            Con.CompareOp = DBCommon.CompareOp.Equal
            Con.LogicOp = DBCommon.LogicOp.And
            Cons.Add(Con)
            Return Me.Search(sysParams, Cons)

        Catch ex As Exception
            PreHandleBllException(sysParams, Me, "Public Function Get_DEPARTMENT(ByVal sysParams As String()) As DataSet", ex)
            Throw ex
        End Try
    End Function


End Class
