' Keeps application settings as name/value strings in one shared instance, loaded once from
' jmailer.config in the application base directory. The private constructor reads each child of
' the root element into the collection; GetValue and SetValue work only on that in-memory copy, so
' changes are lost unless Save rewrites the file afterwards.
Imports System
Imports System.IO
Imports System.Collections.Specialized
Imports System.Configuration
Imports System.Text
Imports System.Xml
Public Class Config

  Private Sub New()
   If File.Exists(FileName) Then
    Dim doc As XmlDocument = New XmlDocument
    ' With no resolver, the loader does not fetch external DTDs or entities named in the file.
    doc.XmlResolver = Nothing
    doc.Load(FileName)
    Dim node As XmlNode
    For Each node In doc.DocumentElement.ChildNodes
     ' NameValueCollection.Add appends, so a repeated element name gives one key whose value is
     ' the texts joined by commas.
     m_settings.Add(node.Name, node.InnerText)
    Next
   End If
  End Sub

#Region "private members"
  Private m_settings As NameValueCollection = New NameValueCollection
  Public Shared Singleton As Config = New Config

  Public Sub Save()
   Dim sw As StreamWriter = New StreamWriter(FileName, False, Encoding.UTF8)
   Try
    Dim xtw As XmlTextWriter = New XmlTextWriter(sw)
    xtw.WriteStartDocument()
    xtw.WriteStartElement("configuration")

    Dim key As String
    For Each key In m_settings.AllKeys
     xtw.WriteStartElement(key)
     xtw.WriteString(m_settings(key))
     xtw.WriteEndElement()
    Next
    xtw.WriteEndElement()
    xtw.WriteEndDocument()

    xtw.Close()
   Finally
    sw.Close()
   End Try
  End Sub


  Public Function GetValue(ByVal name As String, ByVal defaultValue As String) As String
   Dim re As String = m_settings(name)
   If re Is Nothing Then
    Return defaultValue
   End If
   Return re
  End Function


  Public Sub SetValue(ByVal name As String, ByVal value As String)
   m_settings(name) = value
  End Sub

  Public ReadOnly Property FileName() As String
   Get
    Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "jmailer.config")
   End Get
  End Property
#End Region
End Class
