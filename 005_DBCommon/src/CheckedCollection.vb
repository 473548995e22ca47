''' <summary>
''' A serializable, ordered list of CheckedField entries backed by an ArrayList. Items are reached
''' by zero-based index. Remove drops only the first entry equal to the argument, and because
''' CheckedField does not override Equals, that means the same instance.
''' </summary>
<Serializable()> _
Public Class CheckedCollection

    Private al As ArrayList

    Public Sub New()
        al = New ArrayList()
    End Sub
    Public Sub Add(ByVal cf As CheckedField)
        al.Add(cf)
    End Sub

    Public Sub Remove(ByVal cf As CheckedField)
        al.Remove(cf)
    End Sub

    ''' <summary>
    ''' Count is a method here, not a property as in the other collections, so callers must write
    ''' Count() rather than Count.
    ''' </summary>
    Public Function Count() As Integer
        Count = al.Count
    End Function

    Default Public Property Item(ByVal index As Integer) As CheckedField
        Get
            Item = CType(al(index), CheckedField)
        End Get
        Set(ByVal Value As CheckedField)
            al.Item(index) = Value
        End Set
    End Property

    Public Sub Clear()
        al.Clear()
    End Sub
    Public Function GetEnumerator() As IEnumerator
        Return al.GetEnumerator
    End Function
End Class
