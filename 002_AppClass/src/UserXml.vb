Imports System.IO
Imports System.Xml
Imports AppClass.UserModel

''' <summary>
''' Keeps one XmlDocument in memory and writes it back to XmlFile after changes. Save and Read treat
''' it as nested section elements under the root. The xml_ methods instead expect a document element
''' named User whose children carry a Type attribute.
''' </summary>
Public Class UserXml
    ''' <summary>
    ''' Attribute that picks out a child of User. GetAttribute returns an empty string when the
    ''' attribute is absent, so an empty strType matches elements that lack it.
    ''' </summary>
    Protected Const TypeField As String = "Type"
    ''' <summary>
    ''' Name of the child element holding an entry's value: xml_addNode writes it and xml_ModNode
    ''' updates it.
    ''' </summary>
    Protected Const ValueField As String = "Value"
    Public Enum emnXml
        File = 1
        Content = 2
    End Enum
    Private XmlDoc As XmlDocument
    ''' <summary>
    ''' Path the document is saved to; in Content mode it holds the XML text itself.
    ''' </summary>
    Private XmlFile As String
    Public ReadOnly Property XmlFileName() As String
        Get
            Return XmlFile
        End Get
    End Property
    ''' <summary>
    ''' Serialises the whole in-memory document, so the constructor must have loaded one first.
    ''' </summary>
    Public ReadOnly Property XmlText() As String
        Get
            Return XmlDoc.InnerXml
        End Get
    End Property
    Public Sub New(ByVal FileName As String, ByVal emnX As emnXml, _
        Optional ByVal CreateNew As Boolean = True, Optional ByVal Root As String = "XML", _
        Optional ByRef IsOK As Boolean = False)
        ' In File mode the file is first opened and its first node read; any failure there,
        ' including a missing or malformed file, causes a new file with just the root element to
        ' be written in its place. If writing fails, IsOK stays False and no document is loaded.
        If emnX = emnXml.File Then
            IsOK = False
            XmlFile = ""
            Dim aReader As XmlReader = Nothing
            Try
                ' Opening the file and reading its first node only checks that it exists and
                ' begins as parseable XML; XmlDoc.Load reads the full document afterwards.
                aReader = New XmlTextReader(FileName)
                aReader.Read()
            Catch ex As Exception
                If aReader IsNot Nothing Then aReader.Close()
                Debug.Print("New - " & ex.Message)
                If Create(FileName, Root) = False Then
                    Exit Sub
                End If
            Finally
                If aReader IsNot Nothing Then
                    aReader.Close()
                End If
            End Try
            ' IsOK is assigned only in File mode; in Content mode the caller's variable keeps the
            ' value it already had.
            IsOK = True
        End If
        XmlFile = FileName
        XmlDoc = New XmlDocument
        ' Turning off the resolver stops loading from resolving external DTDs or entities the XML
        ' refers to.
        XmlDoc.XmlResolver = Nothing
        Select Case emnX
            Case emnXml.File
                XmlDoc.Load(XmlFile)
            ' In Content mode FileName holds the XML text itself, so XmlFileName then returns that
            ' text.
            Case emnXml.Content
                XmlDoc.LoadXml(XmlFile)
        End Select
    End Sub
    ''' <summary>
    ''' Overwrites FileName with a fresh indented document: a declaration, a comment naming the
    ''' running assembly, and an empty Root element with a Powered attribute. Returns False only
    ''' when creating or writing throws.
    ''' </summary>
    Public Function Create(ByVal FileName As String, Optional ByVal Root As String = "XML") As Boolean
        Dim aWriter As XmlTextWriter = Nothing
        Try
            aWriter = New XmlTextWriter(FileName, Nothing)
            aWriter.Formatting = Formatting.Indented
            aWriter.WriteStartDocument()
            aWriter.WriteComment(My.Application.Info.AssemblyName & " Settings")
            aWriter.WriteStartElement(Root)
            aWriter.WriteAttributeString("Powered", "Null")
            aWriter.WriteEndElement()
            aWriter.WriteEndDocument()
            aWriter.Flush()
            ' Close here flushes and releases the file on success; the Finally block also closes a
            ' writer that was opened before a failure.
            aWriter.Close()
        Catch ex As Exception
            Debug.Print("Create - " & ex.Message)
            Return False
        Finally
            If aWriter IsNot Nothing Then
                aWriter.Close()
                aWriter = Nothing
            End If
        End Try
        Return True
    End Function
    Public Function Save(ByVal aSection As String, ByVal aKey As String, ByVal aValue As String) As Boolean
        ' Leading slashes are stripped, so "/App/Window" and "App/Window" name the same section.
        Do Until Left(aSection, 1) <> "/"
            aSection = Mid(aSection, 2)
        Loop
        ' An empty section clears every child and attribute of the root element, then saves.
        If aSection = "" Then
            XmlDoc.DocumentElement.RemoveAll()
        Else
            ' Each path part is created when missing and used as an XPath step, so parts must be
            ' plain element names. Empty parts, as from "App//Window/", are skipped. Example:
            ' Save("App/Window", "Width", "800") gives
            ' <App><Window><Width>800</Width></Window></App> under the root.
            Dim aSubs() As String = Split(aSection, "/")
            Dim aNode, bNode As XmlNode
            Dim aElement As XmlElement
            Try
                ' Only the first matching child is followed at each level, so any duplicate
                ' section elements after it are never reached.
                aNode = XmlDoc.DocumentElement.SelectSingleNode(aSubs(0))
                If aNode Is Nothing Then
                    aElement = XmlDoc.CreateElement(aSubs(0))
                    aNode = XmlDoc.DocumentElement.AppendChild(aElement)
                End If
                For i As Integer = 1 To aSubs.Length - 1
                    If aSubs(i) = "" Then
                        Continue For
                    Else
                        bNode = aNode.SelectSingleNode(aSubs(i))
                        If bNode Is Nothing Then
                            aElement = XmlDoc.CreateElement(aSubs(i))
                            bNode = aNode.AppendChild(aElement)
                        End If
                        aNode = bNode
                    End If
                Next
                ' An empty key clears the whole section node.
                If aKey = "" Then
                    aNode.RemoveAll()
                Else
                    ' Item returns the first direct child element named aKey, so an existing key
                    ' is updated in place rather than duplicated.
                    aElement = aNode.Item(aKey)
                    If aElement Is Nothing Then
                        aElement = XmlDoc.CreateElement(aKey)
                        aNode.AppendChild(aElement)
                    End If
                    ' An empty value deletes the key element, even one just created above.
                    If aValue = "" Then
                        aNode.RemoveChild(aElement)
                    Else
                        aElement.InnerText = aValue
                    End If
                End If
            Catch ex As Exception
                Debug.Print(ex.Message)
                Return False
            End Try
        End If
        ' The whole document is rewritten on every successful call, including calls that only
        ' removed nodes.
        XmlDoc.Save(XmlFile)
        Return True
    End Function
    Public Function Read(ByVal aSection As String, ByVal aKey As String, Optional ByVal aDefaultValue As String = "") As String
        ' Unlike Save, leading slashes are not stripped; a section starting with "/" makes the
        ' path absolute from the document, not relative to the root element.
        Dim aNode As XmlNode = XmlDoc.DocumentElement.SelectSingleNode(aSection & "/" & aKey)
        If aNode Is Nothing Then
            Return aDefaultValue
        End If
        ' InnerText joins all text below the node, so a key that holds nested elements returns
        ' their text run together.
        Return aNode.InnerText
    End Function

    '节点操作(修、增、删、查、显示-全体/单个)
    ''xml设置用户节点-增
    Public Sub xml_addNode(ByRef dm As UserModel)
        Dim root As XmlNode
        Dim element As XmlElement
        root = XmlDoc.SelectSingleNode("User") ''选择节点
        '' 创建新节点
        element = XmlDoc.CreateElement("UserType")
        element.SetAttribute(TypeField, dm.m_Type)   ''设置属性
        '' 创建子节点
        Dim elementsub As XmlElement
        elementsub = XmlDoc.CreateElement(ValueField)
        elementsub.InnerText = dm.m_Value
        element.AppendChild(elementsub)
        root.AppendChild(element)
        XmlDoc.Save(XmlFileName)
    End Sub

    ''xml修改用户节点-默
    Public Sub xml_ModNode(ByRef dm As UserModel, ByVal strType As String)
        Dim sel As XmlNodeList
        Dim root As XmlNodeList
        root = XmlDoc.SelectSingleNode("User").ChildNodes '' 搜索子节点
        For Each xn As XmlNode In root    ''遍历节点
            ' The cast throws when a child of User is not an element, such as a comment, so every
            ' method here needs User to hold only elements.
            Dim xe As XmlElement = CType(xn, XmlElement)
            If xe.GetAttribute(TypeField) = strType Then
                xe.SetAttribute(TypeField, dm.m_Type)   ''设置属性
                sel = xe.ChildNodes  ''选择下层子节点
                For Each xnn As XmlNode In sel
                    Dim xle As XmlElement = CType(xnn, XmlElement)
                    Select Case xle.Name
                        Case ValueField
                            xle.InnerText = dm.m_Value
                    End Select
                Next
                Exit For
            End If
        Next
        XmlDoc.Save(XmlFileName)
    End Sub

    ''xml修改用户节点-单个-------------------------------
    Public Sub xml_ModSingleNode(ByVal strName As String, ByVal strValue As String, ByVal strType As String)
        Dim sel As XmlNodeList
        Dim root As XmlNodeList
        root = XmlDoc.SelectSingleNode("User").ChildNodes '' 搜索子节点
        For Each xn As XmlNode In root    ''遍历节点
            Dim xe As XmlElement = CType(xn, XmlElement)
            If xe.GetAttribute(TypeField) = strType Then
                sel = xe.ChildNodes  ''选择下层子节点
                For Each xnn As XmlNode In sel
                    Dim xle As XmlElement = CType(xnn, XmlElement)
                    If xle.Name = strName Then
                        xle.InnerText = strValue
                        Exit For
                    End If
                Next
                Exit For
            End If
        Next
        XmlDoc.Save(XmlFileName)
    End Sub
    ''xml删除用户节点
    Public Sub xml_DelNode(ByVal strType As String)
        Dim root As XmlNodeList
        root = XmlDoc.SelectSingleNode("User").ChildNodes '' 搜索子节点
        ' ToList copies the child list first, because ChildNodes is live and removing nodes while
        ' enumerating it would skip entries or break the loop. Every child of User whose Type
        ' matches is removed, not only the first.
        For Each xn As XmlNode In root.Cast(Of XmlNode)().ToList()    ''遍历节点
            Dim xe As XmlElement = CType(xn, XmlElement)
            If xe.GetAttribute(TypeField) = strType Then
                xe.ParentNode.RemoveChild(xe)
            Else
                If xe.GetAttribute(TypeField) = strType Then
                    xe.RemoveAttribute(TypeField)   ''设置属性
                End If
            End If
        Next
        XmlDoc.Save(XmlFileName)
    End Sub
    ''xml检查单节点是否存在
    Public Function xml_QueryNode(ByVal strType As String) As Boolean
        Dim IsHave As Boolean = False
        Dim root As XmlNodeList
        root = XmlDoc.SelectSingleNode("User").ChildNodes
        For Each xn As XmlNode In root
            Dim xe As XmlElement = CType(xn, XmlElement)
            If xe.GetAttribute(TypeField) = strType Then  ''获取属性
                IsHave = True
                Exit For
            End If
        Next
        Return IsHave
    End Function
    ''xml显示单个用户节点值(内容表示:<...>..</...>)
    Public Function xml_ShowNode(ByVal strType As String) As String
        Dim s As String = ""
        Dim root As XmlNode
        Dim sel As XmlNodeList
        root = XmlDoc.SelectSingleNode("User")
        Dim rootn As XmlNodeList = root.ChildNodes
        For Each xn As XmlNode In rootn
            Dim xe As XmlElement = CType(xn, XmlElement)
            If xe.GetAttribute(TypeField).ToString = strType Then
                sel = xe.ChildNodes
                s = "<?xml version=""1.0"" encoding=""GB2312"" ?>" & vbCrLf
                s = s & "<User>" & vbCrLf
                s = s & "<UserType Type=""" & Security.SecurityElement.Escape(strType) & """>" & vbCrLf
                For Each xnn As XmlNode In sel
                    s = s & "<" & xnn.Name & ">" & Security.SecurityElement.Escape(xnn.InnerText) & "</" & xnn.Name & ">" & vbCrLf
                Next
                s = s & "</UserType>" & vbCrLf
                s = s & "</User>"
            End If
        Next
        Return s
    End Function
    ''xml显示单个用户节点值(内容表示:<...>..</...>)
    Public Function xml_ShowSingleNode(ByVal strType As String, ByVal strName As String) As String
        Dim s As String = ""
        Try       ''如果要选择的项不存在，则有可能返回异常
            Dim root As XmlNode
            Dim sel As XmlNodeList
            root = XmlDoc.SelectSingleNode("User")
            Dim rootn As XmlNodeList = root.ChildNodes
            For Each xn As XmlNode In rootn
                Dim xe As XmlElement = CType(xn, XmlElement)
                If xe.GetAttribute(TypeField).ToString = strType _
                    Or xe.GetAttribute(TypeField).ToString = "" Then  ''属性
                    sel = xe.ChildNodes
                    For Each xnn As XmlNode In sel
                        If strName = xnn.Name Then
                            s = xnn.InnerText
                            Return s
                        End If
                    Next
                End If
            Next
        Catch ex As Exception
        End Try
        Return s
    End Function
    ''xml显示所有用户节点
    Public Sub xml_ShowAll()
        Dim rootNode As XmlNode = XmlDoc.SelectSingleNode("User")
        Dim childnode As XmlNodeList = rootNode.ChildNodes
        For Each xn As XmlNode In childnode  ''遍历子节点
            Dim xe As XmlElement = CType(xn, XmlElement)
            Console.WriteLine(xe.GetAttribute(TypeField))
            Dim sel As XmlNodeList = xe.ChildNodes
            For Each xn1 As XmlNode In sel
                Console.WriteLine(xn1.InnerText)
            Next
        Next
    End Sub
    ''xml检索单个用户节点的子节点是否存在-ValueField
    Public Function xml_getSingleValue(ByVal strType As String) As String
        Dim s As String = ""
        Dim root As XmlNodeList
        root = XmlDoc.SelectSingleNode("User").ChildNodes
        For Each xn As XmlNode In root
            Dim xe As XmlElement = CType(xn, XmlElement)
            If xe.Name = "UserType" Then
                Dim childnode As XmlNodeList = xe.ChildNodes
                For Each xn1 As XmlNode In childnode
                    Dim xe1 As XmlElement = CType(xn1, XmlElement)
                    If xe1.Name = strType Then
                        s = xe1.InnerText
                        Exit For
                    End If
                Next
                Exit For
            End If
        Next
        Return s
    End Function
    ''xml修改单节点的子节点的值
    Public Sub xml_modSingleValue(ByVal strType As String, ByVal strValue As String)
        Dim root As XmlNodeList
        root = XmlDoc.SelectSingleNode("User").ChildNodes
        For Each xn As XmlNode In root
            Dim xe As XmlElement = CType(xn, XmlElement)
            If xe.Name = "UserType" Then
                Dim childnode As XmlNodeList = xe.ChildNodes
                For Each xn1 As XmlNode In childnode
                    Dim xe1 As XmlElement = CType(xn1, XmlElement)
                    If xe1.Name = strType Then
                        xe1.InnerText = strValue
                        Exit For
                    End If
                Next
                Exit For
            End If
        Next
        XmlDoc.Save(XmlFileName)
    End Sub
End Class
