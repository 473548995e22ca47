' Reads the TWBS_PUNION table through the DBase base class. One method fetches it with an empty
' condition collection, and the other looks up one PUNION_PROCESS_ID by site, system and type.
' Both call Initialize with the caller's parameter array before searching. Both log failures
' through PreHandleBllException and then rethrow them, so callers still see the exception.
Imports System.Data
Imports DBCommon

Public Class TWBS_PUNION : Inherits DBase

	Public Sub New()
		MyBase.New("TWBS_PUNION") '需在此指定数据表名称
	End Sub
	''' <summary>
	''' 取得用户信息
	''' </summary>
	''' <param name="sysParams"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function Get_TWBS_PUNION(ByVal sysParams As String()) As DataSet
		Try
			Initialize(sysParams)
			Dim CondiColle As New ConditionCollection '查询条件
			Dim CondiItem As New ConditionItem '查询条件
			' No condition is added, so the search gets an empty collection, and the DataSet
			' returned is whatever Search yields for that.
			Get_TWBS_PUNION = MyBase.Search(sysParams, CondiColle)
		Catch ex As Exception
			Dim MethodName As String = "Public Function Get_TWBS_PUNION(ByVal sysParams As String()) As DataSet"
			PreHandleBllException(sysParams, Me, MethodName, ex)
			Throw ex
		End Try
	End Function
	''' <summary>
	''' 取得用户信息
	''' </summary>
	''' <param name="sysParams"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function Get_PROCESS_ID(ByVal sysParams As String(), ByVal PUNION_TYPE As String) As String
		Dim ReturnID As String = ""
		Try
			Initialize(sysParams)
			Dim CondiColle As New ConditionCollection '查询条件
			Dim CondiItem As New ConditionItem '查询条件
			CondiItem = New ConditionItem
			CondiItem.FldName = "PUNION_SITE_ID" '字段名   
			CondiItem.FldDataType = FieldDataType.FldString '字段类型   
			' The site comes from the first element and the system from the sixth, so sysParams
			' needs at least six elements; a shorter array throws, and the Catch logs and rethrows
			' that.
			CondiItem.FldValue = sysParams(0) '用户名  
			CondiItem.CompareOp = CompareOp.Equal '比较关系   
			CondiItem.LogicOp = LogicOp.And '与前面的条件关系  
			CondiColle.Add(CondiItem)
			CondiItem = New ConditionItem
			CondiItem.FldName = "PUNION_SYSTEM_ID" '字段名   
			CondiItem.FldDataType = FieldDataType.FldString '字段类型   
			CondiItem.FldValue = sysParams(5) '用户名  
			CondiItem.CompareOp = CompareOp.Equal '比较关系   
			CondiItem.LogicOp = LogicOp.And '与前面的条件关系  
			CondiColle.Add(CondiItem)
			CondiItem = New ConditionItem
			CondiItem.FldName = "PUNION_TYPE" '字段名   
			CondiItem.FldDataType = FieldDataType.FldString '字段类型   
			CondiItem.FldValue = PUNION_TYPE '用户名  
			CondiItem.CompareOp = CompareOp.Equal '比较关系   
			CondiItem.LogicOp = LogicOp.And '与前面的条件关系  
			CondiColle.Add(CondiItem)
			Dim datatb As DataSet = MyBase.Search(sysParams, CondiColle)
			' Only the first matching row is used, and with no match the method returns an empty
			' string. Example: a process id P01 comes back as 'P01', with quotes and a trailing
			' comma.
			If datatb.Tables(0).Rows.Count > 0 Then
				ReturnID = "'" & datatb.Tables(0).Rows(0).Item("PUNION_PROCESS_ID").ToString & "',"
			End If
		Catch ex As Exception
			Dim MethodName As String = "Public Function Get_PROCESS_ID"
			PreHandleBllException(sysParams, Me, MethodName, ex)
			Throw ex
		End Try
		Return ReturnID
	End Function
End Class
