''' <summary>
''' Holds one type and value pair as two public strings, both starting empty.
''' </summary>
Public Class UserModel
    Public m_Type As String = ""
    Public m_Value As String = ""
End Class
