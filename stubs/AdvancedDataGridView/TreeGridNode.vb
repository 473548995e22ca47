' Stand-in for the tree grid's node and node list (see TreeGridView.vb): a node is the grid row
' that shows it; it is in the grid while all its ancestors are expanded.

''' <summary>One node of the tree, shown as a grid row.</summary>
Public Class TreeGridNode
    Inherits DataGridViewRow

    Private ReadOnly grid As TreeGridView
    Private ReadOnly parentNode As TreeGridNode
    Private ReadOnly childNodes As TreeGridNodeCollection
    Private expanded As Boolean
    Public Property ImageIndex() As Integer = -1

    ' The hidden root of a grid's tree: always expanded, never a row.
    Friend Sub New(ByVal owner As TreeGridView)
        Me.New(owner, Nothing)
        expanded = True
    End Sub

    Friend Sub New(ByVal owner As TreeGridView, ByVal parent As TreeGridNode)
        grid = owner
        parentNode = parent
        childNodes = New TreeGridNodeCollection(Me)
    End Sub

    Public ReadOnly Property Nodes() As TreeGridNodeCollection
        Get
            Return childNodes
        End Get
    End Property

    ''' <summary>1 for a top-level node, 2 for its children, and so on.</summary>
    Public ReadOnly Property Level() As Integer
        Get
            Return If(parentNode Is Nothing, 0, parentNode.Level + 1)
        End Get
    End Property

    Public ReadOnly Property IsExpanded() As Boolean
        Get
            Return expanded
        End Get
    End Property

    Friend ReadOnly Property TreeGrid() As TreeGridView
        Get
            Return grid
        End Get
    End Property

    ' Shown: the root, or a row of the grid.
    Friend ReadOnly Property Shown() As Boolean
        Get
            Return parentNode Is Nothing OrElse DataGridView IsNot Nothing
        End Get
    End Property

    ' The grid index just after this node's last visible descendant (0 for an empty root).
    Friend Function NextRowIndex() As Integer
        If expanded AndAlso childNodes.Count > 0 Then Return childNodes(childNodes.Count - 1).NextRowIndex()
        Return If(parentNode Is Nothing, 0, Index + 1)
    End Function

    ''' <summary>Shows the children as rows under this node; True once it is expanded.</summary>
    Public Function Expand() As Boolean
        If Not expanded Then
            expanded = True
            If Shown Then
                Dim at As Integer = Index + 1
                For Each child As TreeGridNode In childNodes
                    at = child.ShowAt(at)
                Next
            End If
        End If
        Return True
    End Function

    ' Puts this node (and its expanded descendants) into the grid at row index at; gives the index after them.
    Friend Function ShowAt(ByVal at As Integer) As Integer
        grid.Rows.Insert(at, Me)
        at += 1
        If expanded Then
            For Each child As TreeGridNode In childNodes
                at = child.ShowAt(at)
            Next
        End If
        Return at
    End Function
End Class

''' <summary>The children of a node.</summary>
Public Class TreeGridNodeCollection
    Implements IEnumerable(Of TreeGridNode)

    Private ReadOnly owner As TreeGridNode
    Private ReadOnly list As New List(Of TreeGridNode)

    Friend Sub New(ByVal owner As TreeGridNode)
        Me.owner = owner
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return list.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal index As Integer) As TreeGridNode
        Get
            Return list(index)
        End Get
    End Property

    ''' <summary>Adds a node whose cells take the values in column order; shown at once when this node is.</summary>
    Public Function Add(ByVal ParamArray values() As Object) As TreeGridNode
        Dim grid As TreeGridView = owner.TreeGrid
        Dim node As New TreeGridNode(grid, owner)
        node.CreateCells(grid, values)
        Dim at As Integer = owner.NextRowIndex()
        list.Add(node)
        If owner.IsExpanded AndAlso owner.Shown Then node.ShowAt(at)
        Return node
    End Function

    Public Function GetEnumerator() As IEnumerator(Of TreeGridNode) Implements IEnumerable(Of TreeGridNode).GetEnumerator
        Return list.GetEnumerator()
    End Function

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return list.GetEnumerator()
    End Function
End Class
