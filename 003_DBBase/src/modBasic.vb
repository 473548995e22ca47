''' <summary>
''' 公用过程
''' </summary>
Public Module modBasic

    '功能：标准错误处理，把异常写入日志而不抛出
    Public Sub ShowStandardError(ByVal ex As Exception, ByVal methodName As String)
        ' The exception is logged and swallowed, so callers continue after it.
        ApplicationLog.WriteToFile(Nothing, ex, methodName)
    End Sub

End Module
