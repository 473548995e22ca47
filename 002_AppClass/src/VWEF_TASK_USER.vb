' Returns the rows of the VWEF_TASK_USER view whose TASK_ID equals the given id, compared as a
' string, after Initialize prepares the base with the caller's parameters.
Imports System.Data
Imports DBCommon


Public Class VWEF_TASK_USER : Inherits DBase
    Public Sub New()
        MyBase.New("VWEF_TASK_USER") '需在此指定数据表名称
    End Sub
#Region "获得所有用户"
    ''' <summary>
    ''' 功能：获得所有用户
    ''' </summary>
    ''' <param name="sysParams"></param>
    ''' <param name="TASK_ID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Get_TaskUser(ByVal sysParams As String(), ByVal TASK_ID As String) As DataSet
        Try
            Initialize(sysParams)
            Dim CondiColle As New ConditionCollection '查询条件
            Dim CondiItem As New ConditionItem '查询条件
            CondiItem.FldName = "TASK_ID" '字段名   
            CondiItem.FldDataType = FieldDataType.FldString '字段类型   
            CondiItem.FldValue = TASK_ID '用户名  
            CondiItem.CompareOp = CompareOp.Equal '比较关系   
            CondiItem.LogicOp = LogicOp.And '与前面的条件关系  
            CondiColle.Add(CondiItem)
            ' No row count is checked, so an unknown id gives whatever Search returns for no
            ' match. Errors are logged through PreHandleBllException and then rethrown.
            Get_TaskUser = MyBase.Search(sysParams, CondiColle)
        Catch ex As Exception
            Dim MethodName As String = " Public Function Get_TaskUser(ByVal sysParams As String(), ByVal TASK_ID As String) As DataSet"
            PreHandleBllException(sysParams, Me, MethodName, ex)
            Throw ex
        End Try

    End Function
#End Region
End Class
