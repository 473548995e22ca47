''' <summary>
''' Pairs a table name with the FieldCollection of that table's fields. Both start as Nothing, so
''' callers must assign Fields before reading or iterating it.
''' </summary>
<Serializable()> _
Public Class CheckedField
    Private m_tableName As String
    Private m_fc As FieldCollection

    Public Property TableName() As String
        Get
            Return m_tableName
        End Get
        Set(ByVal Value As String)
            m_tableName = Value
        End Set
    End Property

    Public Property Fields() As FieldCollection
        Get
            Return m_fc
        End Get
        Set(ByVal Value As FieldCollection)
            m_fc = Value
        End Set
    End Property
End Class
