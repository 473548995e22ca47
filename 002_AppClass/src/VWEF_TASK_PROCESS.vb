' Searches the VWEF_TASK_PROCESS view with up to four optional filters, joined with And: task id,
' status, form id and process id. A filter is added only when its argument is not empty, so
' callers can narrow by any combination. Initialize runs first, and failures are logged through
' PreHandleBllException and rethrown.
Imports System.Data
Imports DBCommon


Public Class VWEF_TASK_PROCESS : Inherits DBase

    Public Sub New()
        MyBase.New("VWEF_TASK_PROCESS") '需在此指定数据表名称
    End Sub
#Region "取得进程条件的GroupIDIndex"
    ''' <summary>
    ''' 功能：取得进程与档案关连关系条件的GroupIDIndex
    ''' </summary>
    ''' <param name="sysParams"></param>
    ''' <param name="TASK_ID"></param>
    ''' <param name="TASK_STATUS"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Get_TaskList(ByVal sysParams As String(), ByVal TASK_ID As String, ByVal TASK_STATUS As String, ByVal TASK_FORM_ID As String, ByVal PROCESS_ID As String) As DataSet
        Try
            Initialize(sysParams)
            Dim CondiColle As New ConditionCollection '查询条件
            ' The item made here is replaced inside each If before use, so a skipped filter leaves
            ' no stray item in the collection.
            Dim CondiItem As New ConditionItem '查询条件
            ' In VB, Nothing compares equal to an empty string, so both Nothing and an empty
            ' string skip this filter. TASK_ID is marked numeric here.
            If TASK_ID <> "" Then
                CondiItem = New ConditionItem
                CondiItem.FldName = "TASK_ID" '字段名   
                CondiItem.FldDataType = FieldDataType.FldNumber '字段类型   
                CondiItem.FldValue = TASK_ID '用户名  
                CondiItem.CompareOp = CompareOp.Equal '比较关系   
                CondiItem.LogicOp = LogicOp.And '与前面的条件关系  
                CondiColle.Add(CondiItem)
            End If
            ' Example: with TASK_ID empty, TASK_STATUS set to A and the others empty, the search
            ' gets one condition, TASK_STATUS equal to A.
            If TASK_STATUS <> "" Then
                CondiItem = New ConditionItem
                CondiItem.FldName = "TASK_STATUS" '字段名   
                CondiItem.FldDataType = FieldDataType.FldString '字段类型   
                CondiItem.FldValue = TASK_STATUS '用户名  
                CondiItem.CompareOp = CompareOp.Equal '比较关系   
                CondiItem.LogicOp = LogicOp.And '与前面的条件关系  
                CondiColle.Add(CondiItem)
            End If
            If TASK_FORM_ID <> "" Then
                CondiItem = New ConditionItem
                CondiItem.FldName = "TASK_FORM_ID" '字段名   
                CondiItem.FldDataType = FieldDataType.FldString '字段类型   
                CondiItem.FldValue = TASK_FORM_ID '用户名  
                CondiItem.CompareOp = CompareOp.Equal '比较关系   
                CondiItem.LogicOp = LogicOp.And '与前面的条件关系  
                CondiColle.Add(CondiItem)
            End If
            If PROCESS_ID <> "" Then
                CondiItem = New ConditionItem
                CondiItem.FldName = "PROCESS_ID" '字段名   
                CondiItem.FldDataType = FieldDataType.FldString '字段类型   
                CondiItem.FldValue = PROCESS_ID '用户名  
                CondiItem.CompareOp = CompareOp.Equal '比较关系   
                CondiItem.LogicOp = LogicOp.And '与前面的条件关系  
                CondiColle.Add(CondiItem)
            End If
            ' With every argument empty, the collection stays empty and Search receives no
            ' condition at all.
            Get_TaskList = MyBase.Search(sysParams, CondiColle)
        Catch ex As Exception
            Dim MethodName As String = " Public Function Get_TaskList(ByVal sysParams As String(), ByVal TASK_ID As String, ByVal TASK_STATUS As String, ByVal TASK_FORM_ID As String, ByVal PROCESS_ID As String) As DataSet"
            PreHandleBllException(sysParams, Me, MethodName, ex)
            Throw ex
        End Try
    End Function

#End Region
End Class
