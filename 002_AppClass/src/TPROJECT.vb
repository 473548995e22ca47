' Returns the active projects by searching TPROJECT for PROJECT_ACTIVE equal to "Y" after
' Initialize. Failures are sent to PreHandleBllException and then rethrown.
Option Explicit On 

Imports System.Web

Public Class TPROJECT
    Inherits DBCommon.DBase
    Public Sub New()
        MyBase.New("TPROJECT")
    End Sub
    '获取TPROJECT数据
    Public Function Get_TTHEADSHIP(ByVal sysParams() As String) As DataSet
        Try
            Initialize(sysParams)
            Dim Cons As New DBCommon.ConditionCollection
            Dim Con As New DBCommon.ConditionItem

            Con.FldName = "PROJECT_ACTIVE"
            Con.FldDataType = DBCommon.FieldDataType.FldString
            Con.FldValue = "Y"
            Con.CompareOp = DBCommon.CompareOp.Equal
            Con.LogicOp = DBCommon.LogicOp.And
            Cons.Add(Con)
            Return Me.Search(sysParams, Cons)
        Catch ex As Exception
            PreHandleBllException(sysParams, Me, "Public Function Get_TTHEADSHIP(ByVal sysParams As String()) As DataSet", ex)
            Throw ex
        End Try
    End Function

End Class
