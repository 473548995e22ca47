' Reads and writes TWFE_ACTION rows through DBase. One lookup returns rows by ACTION_CODE. Another
' fills caller variables by reference from the first row matching an ACTION_PC_ID pattern and an
' action name. The add method builds a row on the table's own structure and hands it to the base
' Add. The two lookups call Initialize before Search and log then rethrow failures; the add method
' has no Try block, so its errors reach the caller without going through PreHandleBllException.
Imports System.Data
Imports DBCommon


Public Class TWFE_ACTION : Inherits DBase
	Public Sub New()
		MyBase.New("TWFE_ACTION") '需在此指定数据表名称
	End Sub
	''' <summary>
	''' 取得检核例外信息List资料
	''' </summary>
	''' <param name="sysParams"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function Get_TWFE_ACTION(ByVal sysParams As String(), ByVal BACTION_CODE As String) As DataSet
           Try
               Initialize(sysParams)
               Dim CondiColle As New ConditionCollection '查询条件
               Dim CondiItem As New ConditionItem '查询条件
               CondiItem.FldName = "ACTION_CODE" '字段名   
               CondiItem.FldDataType = FieldDataType.FldString '字段类型   
               CondiItem.FldValue = BACTION_CODE '用户名  
               CondiItem.CompareOp = CompareOp.Equal '比较关系   
               CondiItem.LogicOp = LogicOp.And '与前面的条件关系  
               CondiColle.Add(CondiItem)
               Get_TWFE_ACTION = MyBase.Search(sysParams, CondiColle)
           Catch ex As Exception
               Dim MethodName As String = "Public Function Get_TWBS_ACTION(ByVal sysParams As String(), ByVal BACTION_CODE As String) As DataSet"
               PreHandleBllException(sysParams, Me, MethodName, ex)
               Throw ex
           End Try
       End Function

       Public Sub Add_TWFE_ACTION( _
                    ByVal sysParams As String(), _
                    ByVal BACTION_CODE As String, _
                    ByVal BACTION_PC_ID As String, _
                    ByVal BACTION_NAME As String, _
                    ByVal BACTION_ACTION As String, _
                    ByVal BACTION_MAIL_TRUE As String, _
                    ByVal BACTION_MAIL_AUDIT As String, _
                    ByVal BACTION_MAIL_CONTENT As String, _
                    ByVal BACTION_REMARK As String)
           ' The empty DataSet from GetStruct supplies the column layout, so each column name
           ' assigned below must exist in it or the Item assignment throws. This method calls
           ' GetStruct without calling Initialize first.
           Dim tmpStruct As DataSet = MyBase.GetStruct(sysParams) '取得表结构   
           Dim rdm As Object = New System.Random '动态检核编号  

           Dim tmpRow As DataRow
           tmpRow = tmpStruct.Tables(0).NewRow()
           tmpRow.Item("ACTION_CODE") = BACTION_CODE  '检核条件编号 
           tmpRow.Item("ACTION_PC_ID") = BACTION_PC_ID  '检核例外编号 
           tmpRow.Item("ACTION_NAME") = BACTION_NAME  '检核例外 
           tmpRow.Item("ACTION_ACTION") = BACTION_ACTION  '是否检核      
           tmpRow.Item("ACTION_MAIL_TRUE") = BACTION_MAIL_TRUE  '异常时是否自动送信      
           tmpRow.Item("ACTION_MAIL_AUDIT") = BACTION_MAIL_AUDIT  '档案加入待发送Mail范畴  
           tmpRow.Item("ACTION_MAIL_CONTENT") = BACTION_MAIL_CONTENT
           tmpRow.Item("ACTION_REMARK") = BACTION_REMARK
           ' The row has to be added to the table before the DataSet goes to the base Add, because
           ' a row from NewRow belongs to no rows collection until then.
           tmpStruct.Tables(0).Rows.Add(tmpRow)
           MyBase.Add(sysParams, tmpStruct)

       End Sub
#Region "取得检核动态编号值"
       ''' <summary>
       ''' Returns True whenever no exception is thrown, and the outcome is carried by the ByRef
       ''' arguments. booResult is both an input filter and an output.
       ''' </summary>
       Public Function Get_TWFE_ACTIONValue(ByVal sysParams As String(), ByVal ACTION_PC_ID As String, ByRef booResult As String, ByRef booAction As String, ByRef MailContent As String) As Boolean
           Dim a As Boolean = True
           Try
               Initialize(sysParams)
               Dim CondiColle As New ConditionCollection  '查询条件  
               Dim CondiItem As New ConditionItem  '查询条件   
               CondiItem.FldName = "ACTION_PC_ID"  '字段名  
               CondiItem.FldDataType = FieldDataType.FldString '字段类型  
               CondiItem.FldValue = ACTION_PC_ID  '例外编号   
               ' ACTION_PC_ID is matched with Like, while the action name below must be equal.
               CondiItem.CompareOp = CompareOp.Like  '比较关系      
               CondiItem.LogicOp = LogicOp.And '与前面的条件关系  
               CondiColle.Add(CondiItem)
               CondiItem = New ConditionItem
               CondiItem.FldName = "ACTION_NAME" '字段名   
               CondiItem.FldDataType = FieldDataType.FldString '字段类型   
               CondiItem.FldValue = booResult
               CondiItem.CompareOp = CompareOp.Equal '比较关系   
               CondiItem.LogicOp = LogicOp.And '与前面的条件关系  
               CondiColle.Add(CondiItem)
               Dim dt As DataSet = MyBase.Search(sysParams, CondiColle)
               ' With no match, booResult, booAction and MailContent keep the values the caller
               ' passed in.
               If dt.Tables(0).Rows.Count > 0 Then
                   booResult = dt.Tables(0).Rows(0).Item("ACTION_NAME").ToString
                   booAction = dt.Tables(0).Rows(0).Item("ACTION_ACTION").ToString
                   ' MailContent is set only when the flag's text is exactly True, as a Boolean
                   ' column renders it. Any other text, such as 1, leaves the caller's value
                   ' unchanged.
                   If dt.Tables(0).Rows(0).Item("ACTION_MAIL_TRUE").ToString = "True" Then
                       MailContent = dt.Tables(0).Rows(0).Item("ACTION_MAIL_CONTENT").ToString
                   End If
               End If
           Catch ex As Exception
               Dim MethodName As String = "Public Function Get_TWBS_ACTION(ByVal sysParams As String(), ByVal BACTION_CODE As String) As DataSet"
               Me.PreHandleBllException(sysParams, Me, MethodName, ex)
               Throw ex
           End Try
           Return a
       End Function
#End Region
End Class
