''' <summary>
''' A serializable, insertion-ordered list of ConditionItem objects backed by an ArrayList. Items
''' can be reached either by zero-based position or by passing an item equal to a stored one.
''' </summary>
<Serializable()> _
Public Class ConditionCollection


    Private al As ArrayList

    Public Sub New()
        al = New ArrayList()
    End Sub
    ''' <summary>
    ''' Returns the zero-based position where the item was stored, for example 0 for the first Add
    ''' after construction or after Clear.
    ''' </summary>
    Public Function Add(ByVal conditionItem As ConditionItem) As Integer
        Add = al.Add(conditionItem)
    End Function

    Public Sub Remove(ByVal conditionItem As ConditionItem)
        al.Remove(conditionItem)
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Count = al.Count
        End Get
    End Property

    Default Public Property Item(ByVal index As Integer) As ConditionItem
        Get
            Item = CType(al(index), ConditionItem)
        End Get
        Set(ByVal Value As ConditionItem)
            al.Item(index) = Value
        End Set
    End Property

    ''' <summary>
    ''' Looks up by equality, calling each stored element's Equals as ConditionItem defines it. The
    ''' getter returns the first match and the setter replaces only the first match. Both throw
    ''' IndexOutOfRangeException when nothing matches, including when the list is empty.
    ''' </summary>
    Default Public Property Item(ByVal index As ConditionItem) As ConditionItem
        Get
            For Each z As Object In al
                If z.Equals(index) Then
                    Return CType(z, ConditionItem)
                End If
            Next
            Throw New IndexOutOfRangeException()
        End Get
        Set(ByVal Value As ConditionItem)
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
