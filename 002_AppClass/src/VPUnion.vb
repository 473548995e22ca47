' Returns rows of the VWEF_PUNION view whose numeric PROCESS_FLAG equals 0, after Initialize
' prepares the base with the caller's parameters. Any error is logged through
' PreHandleBllException and rethrown.
Imports System.Data
Imports DBCommon


Public Class VPUnion : Inherits DBase

    Public Sub New()
        MyBase.New("VWEF_PUNION") '需在此指定数据表名称
    End Sub

    ''' <summary>
    ''' 获取所有的进程
    ''' </summary>
    ''' <param name="sysParams">参数信息</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Get_PUNION(ByVal sysParams As String()) As DataSet
        Try
            Initialize(sysParams)
            Dim ConditionCollection As New ConditionCollection '查询条件
            Dim temp As New ConditionItem
            temp.FldName = "PROCESS_FLAG" '字段名
            ' The flag is typed as a number, so the value 0 is given as text and marked numeric
            ' rather than as a string.
            temp.FldDataType = FieldDataType.FldNumber '字段类型
            temp.FldValue = "0"
            temp.CompareOp = CompareOp.Equal '比较关系
            temp.LogicOp = LogicOp.And  '与前面的条件关系
            ConditionCollection.Add(temp)
            Get_PUNION = MyBase.Search(sysParams, ConditionCollection)
        Catch ex As Exception
            Dim MethodName As String = "public DataSet Get_PROCESS(string[] sysParams)"
            PreHandleBllException(sysParams, Me, MethodName, ex)
            Throw ex
        End Try
    End Function

End Class
