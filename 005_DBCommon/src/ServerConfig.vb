Imports System.Xml.XPath
Imports System.IO
Imports System.Xml

'**  消息： 0015200 -- 系统配置文件{1}不存在！
'**  消息： 0015201 -- 系统配置文件{1}没有配置节点段{2}！
Public NotInheritable Class ServerConfig
    Private Sub New()
    End Sub

    ''' <summary>
    ''' product config file name
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared m_fileName As String = "_Cfg\\SysConfig.config"
    ''' <summary>
    ''' product config file name
    ''' </summary>
    ''' <value>The name of the file.</value>
    ''' <remarks></remarks>
    Public Shared Property FileName() As String
        Get
            Return m_fileName
        End Get
        Set(ByVal Value As String)
            m_fileName = Value
        End Set
    End Property

    ''' <summary>
    ''' 从SysConfig.config中得到连接数据库需要的字符串
    ''' </summary>
    ''' <param name="sysParams">系统信息</param>
    ''' <param name="sectionName">配置节点名称</param>
    ''' <returns>配置节点值</returns>
    ''' <remarks></remarks>
    Public Shared Function ReadSysConfig(ByVal sysParams As String(), ByVal sectionName As String) As String
        Dim filePath As String = sysParams(3) & "\" & m_fileName

        '如果默认的系统配置文件不存在
        If Not File.Exists(filePath) Then
            '则抛出异常
            Throw New ACException(sysParams, "01.001.00001", filePath, False) '系统配置文件{1}不存在！
        End If

        '建立一个XML文本读取器
        Using reader As New XmlTextReader(filePath)
            reader.XmlResolver = Nothing
            '到达EOF前反复读取系统配置信息中的数据
            While reader.Read
                '如果系统配置信息节点文本类型为一般元素类型（非注释、处理指令等类型）
                '并且读取出的节点名称等于指定的名称
                If reader.NodeType = XmlNodeType.Element AndAlso reader.Name = sectionName Then
                    '则返回对应配置节点下的配置文本
                    Return reader.ReadString

                End If
            End While
        End Using
        '如果到文档末尾还没有找到相应的配置节点，则抛出异常
        Throw New ACException(sysParams, "01.001.00002", sectionName, False) '系统配置文件{1}没有配置节点段{2}！
    End Function

    ''' <summary>
    ''' 得到数据库联结字符串(如包含密码等信息
    ''' </summary>
    ''' <returns>连接数据库需要的字符串</returns>
    ''' <remarks></remarks>
    Public Shared Function GetBaseDbConStr(ByVal sysParams As String()) As String
        Return ReadSysConfig(sysParams, "BaseDbConnectionString")
    End Function
End Class
