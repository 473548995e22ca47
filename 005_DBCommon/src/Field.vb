''' <summary>
''' A serializable field description holding a name, a value that is always kept as a String, and a
''' FieldDataType tag. FieldCollection finds fields by exact name, or in ContainsField by
''' case-insensitive name plus this tag.
''' </summary>
<Serializable()> _
Public Class Field
    Private m_fldName As String
    Private m_fldValue As String
    Private m_fldDataType As FieldDataType

    Public Sub New()

    End Sub

    Public Property FldName() As String
        Get
            Return m_fldName
        End Get
        Set(ByVal Value As String)
            m_fldName = Value
        End Set
    End Property

    Public Property FldValue() As String
        Get
            Return m_fldValue
        End Get
        Set(ByVal Value As String)
            m_fldValue = Value
        End Set
    End Property

    Public Property FldDataType() As FieldDataType
        Get
            Return m_fldDataType
        End Get
        Set(ByVal Value As FieldDataType)
            m_fldDataType = Value
        End Set
    End Property
End Class
