''' <summary>
''' A serializable, insertion-ordered list of ControlConditionItem objects backed by an ArrayList.
''' Items can be reached by zero-based position or by passing the stored item itself.
''' </summary>
<Serializable()> _
Public Class ControlCollection


    Private al As ArrayList

    Public Sub New()
        al = New ArrayList()
    End Sub
    ''' <summary>
    ''' Returns the zero-based slot the item landed in. Duplicates are accepted, so the same
    ''' instance can appear more than once.
    ''' </summary>
    Public Function Add(ByVal conditionItem As ControlConditionItem) As Integer
        Add = al.Add(conditionItem)
    End Function

    Public Sub Remove(ByVal conditionItem As ControlConditionItem)
        al.Remove(conditionItem)
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Count = al.Count
        End Get
    End Property

    Default Public Property Item(ByVal index As Integer) As ControlConditionItem
        Get
            Item = CType(al(index), ControlConditionItem)
        End Get
        Set(ByVal Value As ControlConditionItem)
            al.Item(index) = Value
        End Set
    End Property


    ''' <summary>
    ''' ControlConditionItem does not override Equals, so this matches only the very same instance,
    ''' never a different object with equal property values. The getter returns the first match and
    ''' the setter replaces only the first match; both throw IndexOutOfRangeException otherwise.
    ''' </summary>
    Default Public Property Item(ByVal index As ControlConditionItem) As ControlConditionItem
        Get
            For Each z As Object In al
                If z.Equals(index) Then
                    Return CType(z, ControlConditionItem)
                End If
            Next
            Throw New IndexOutOfRangeException()
        End Get
        Set(ByVal Value As ControlConditionItem)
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
    Public Function GetEnumerator() As IEnumerator
        Return al.GetEnumerator
    End Function
End Class
