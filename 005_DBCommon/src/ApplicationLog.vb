Imports System.IO
Imports System.Diagnostics
Imports System.Collections
Imports System.Text

'**  消息： 0017200 -- 写文件记录操作发生异常！
'**  消息： 0017201 -- 写日志操作发生异常！

''' <summary>
''' This class will log any application level event
''' </summary>
''' <remarks></remarks>
Public NotInheritable Class ApplicationLog
    'The eventlog name for application which is viewable in server explorer
    Private Const LOG_NAME As String = "CalvaTia"

    Private mylog As New EventLog("Calvatia_WFE_log", Environment.MachineName, "Calvatia_WFE_log")

    Private Sub New()
    End Sub

    Private Shared m_logFileName As String = "_Log\\ErrorLog.txt"
    ''' <summary>
    ''' Gets or sets the log file path.
    ''' </summary>
    ''' <value>The log file path.</value>
    ''' <remarks></remarks>
    Public Shared Property LogFileName() As String
        Get
            Return m_logFileName
        End Get
        Set(ByVal Value As String)
            m_logFileName = Value
        End Set
    End Property

    ''' <summary>
    ''' 写文件记录操作
    ''' </summary>
    ''' <param name="sysParams">系统信息</param>
    ''' <param name="ex">异常</param>
    ''' <param name="methodDesc">操作描述</param>
    ''' <param name="additionalInformation">附加信息</param>
    ''' <remarks></remarks>
    Public Shared Sub WriteToFile(ByVal sysParams As String(), ByVal ex As Exception, ByVal methodDesc As String, Optional ByVal additionalInformation As Specialized.NameValueCollection = Nothing)
        Try
            Dim msg As String = BuildErrorMessage(ex, methodDesc, additionalInformation)

            If Not EventLog.SourceExists("Calvatia_WFE_log") Then
                EventLog.CreateEventSource("Calvatia_WFE_log", "Calvatia_WFE_log")
            End If

            Using mylog1 As New EventLog("Calvatia_WFE_log", Environment.MachineName, "Calvatia_WFE_log")
                mylog1.WriteEntry(msg, EventLogEntryType.Error)
            End Using
        Catch
            'Dont throw an error because if the log fail then the application can not be informed
            'and it should not break the application.
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' 写日志
    ''' </summary>
    ''' <param name="ex">异常</param>
    ''' <param name="methodDesc">方法简短描述</param>
    ''' <param name="additionalInformation">附加信息</param>
    ''' <remarks>
    ''' 写日志时只记下异常类型、机器信息、异常发生时间、详细异常信息和方法调用堆栈内容
    ''' </remarks>
    Public Shared Sub WriteToLog(ByVal ex As Exception, ByVal methodDesc As String, ByVal additionalInformation As Collections.Specialized.NameValueCollection)
        If Not EventLog.SourceExists(LOG_NAME) Then
            EventLog.CreateEventSource(LOG_NAME, LOG_NAME)
        End If
        Dim errMessage As String = BuildErrorMessage(ex, methodDesc, additionalInformation)
        'Set the source for log as the application name
        EventLog.WriteEntry(LOG_NAME, errMessage)
    End Sub

    ''' <summary>
    ''' 编制记录内容
    ''' </summary>
    ''' <param name="ex">异常</param>
    ''' <param name="methodDesc">方法简短描述</param>
    ''' <param name="additionalInformation">附加信息</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function BuildErrorMessage(ByVal ex As Exception, ByVal methodDesc As String, ByVal additionalInformation As Collections.Specialized.NameValueCollection) As String
        Dim sMessage As New StringBuilder
        Dim MachineName As String = Environment.MachineName
        Dim CreatedDateTime As DateTime = DateTime.Now
        If TypeOf ex Is ACException Then
            MachineName = DirectCast(ex, ACException).MachineName
            CreatedDateTime = DirectCast(ex, ACException).CreatedDateTime
        End If

        sMessage.AppendFormat("{0}{1}{2}在机器{3}上调用{4}方法时发生错误：{1}{6}{5}{1}", "------------------------------------------------------", vbCrLf _
          , CreatedDateTime, MachineName, methodDesc, ex.Message, vbTab)

        If Not additionalInformation Is Nothing Then
            sMessage.AppendFormat("附加信息：{0}", vbCrLf)
            For x As Integer = 0 To additionalInformation.Count - 1
                sMessage.AppendFormat("{3}{0}={1}{2}", additionalInformation.Keys(x), additionalInformation(x), vbCrLf, vbTab)
            Next
        End If
        sMessage.AppendFormat("调用堆栈：{0}{1}{0}", vbCrLf, ex.StackTrace)
        Return sMessage.ToString
    End Function
End Class
