''' <summary>
''' A serializable, ordered list of Field objects backed by an ArrayList. Fields can be reached by
''' zero-based position, by exact field name or by the same Field instance. ContainsField is a
''' looser test that ignores the case of names, so a field can be reported present even when the
''' case-sensitive name indexer would throw.
''' </summary>
<Serializable()> _
Public Class FieldCollection
    Private al As ArrayList

    Public Sub New()
        al = New ArrayList()
    End Sub
    Public Function Add(ByVal field As Field) As Integer
        Add = al.Add(field)
    End Function

    Public Sub Remove(ByVal field As Field)
        al.Remove(field)
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Count = al.Count
        End Get
    End Property

    Default Public Property Item(ByVal index As Integer) As Field
        Get
            Item = CType(al(index), Field)
        End Get
        Set(ByVal Value As Field)
            al.Item(index) = Value
        End Set
    End Property

    ''' <summary>
    ''' Name lookup is case-sensitive and returns or replaces only the first field whose FldName
    ''' equals index. For example, with fields "ID" and "Name", the index "id" finds nothing and
    ''' throws IndexOutOfRangeException.
    ''' </summary>
    Default Public Property Item(ByVal index As String) As Field
        Get
            For Each realIndex As Object In al
                If CType(realIndex, Field).FldName = index Then
                    Return CType(realIndex, Field)
                End If
            Next
            Throw New IndexOutOfRangeException()
        End Get
        Set(ByVal Value As Field)
            For i As Integer = 0 To al.Count - 1
                If CType(al(i), Field).FldName = index Then
                    al.Item(i) = Value
                    Return
                End If
            Next
            Throw New IndexOutOfRangeException()
        End Set
    End Property

    ''' <summary>
    ''' Matches with Equals, which Field does not override, so only the same instance matches, not
    ''' another Field with the same name.
    ''' </summary>
    Default Public Property Item(ByVal index As Field) As Field
        Get
            For Each realIndex As Object In al
                If realIndex.Equals(index) Then
                    Return CType(realIndex, Field)
                End If
            Next
            Throw New IndexOutOfRangeException()
        End Get
        Set(ByVal Value As Field)
            For i As Integer = 0 To al.Count - 1
                If al(i).Equals(index) Then
                    al.Item(i) = Value
                    Return
                End If
            Next
            Throw New IndexOutOfRangeException()
        End Set
    End Property

    Public Sub Clear()
        al.Clear()
    End Sub

    ''' <summary>
    ''' Nothing returns False straight away. Otherwise a stored field counts as present when its
    ''' name matches the argument's name ignoring case and its FldDataType is the same. For example,
    ''' "Id" matches a stored "ID" of the same type but not one of another type.
    ''' </summary>
    Public Function ContainsField(ByVal field As Field) As Boolean
        If field Is Nothing Then
            Return False
        End If
        ' For Each over Me relies on the public GetEnumerator below.
        For Each fieldObj As Field In Me
            ' Both fields need a FldName that is not Nothing, since ToUpper is called on each.
            If fieldObj.FldName.ToUpper() = field.FldName.ToUpper() AndAlso _
                    fieldObj.FldDataType = field.FldDataType Then
                Return True
            End If
        Next
        Return False
    End Function
    Public Function GetEnumerator() As IEnumerator
        Return al.GetEnumerator()
    End Function
End Class
