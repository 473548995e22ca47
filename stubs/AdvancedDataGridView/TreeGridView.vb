' Stand-in for the tree grid control VALLEVAN draws its reports on: a WinForms DataGridView whose
' rows are the visible nodes of a tree, depth first. A node is a DataGridViewRow; its children show
' as rows under it while it is expanded, also when they are added later.

''' <summary>The grid: Nodes holds the top-level nodes; Rows(i) is the i-th visible node.</summary>
Public Class TreeGridView
    Inherits DataGridView

    Private root As TreeGridNode

    Public Sub New()
        AllowUserToAddRows = False
        AllowUserToDeleteRows = False
        root = New TreeGridNode(Me)
    End Sub

    Public ReadOnly Property Nodes() As TreeGridNodeCollection
        Get
            Return root.Nodes
        End Get
    End Property

    ' Rows.Clear() empties the tree as well.
    Protected Overrides Sub OnRowsRemoved(ByVal e As DataGridViewRowsRemovedEventArgs)
        MyBase.OnRowsRemoved(e)
        If Rows.Count = 0 Then root = New TreeGridNode(Me)
    End Sub
End Class

''' <summary>The tree column: its cells are drawn indented by the node's level, with a +/- box.</summary>
Public Class TreeGridColumn
    Inherits DataGridViewTextBoxColumn

    Public Sub New()
        CellTemplate = New TreeGridCell()
    End Sub
End Class

Public Class TreeGridCell
    Inherits DataGridViewTextBoxCell

    Private Const Indent As Integer = 16

    Protected Overrides Sub Paint(ByVal g As Graphics, ByVal clipBounds As Rectangle, ByVal cellBounds As Rectangle, ByVal rowIndex As Integer, ByVal cellState As DataGridViewElementStates, ByVal value As Object, ByVal formattedValue As Object, ByVal errorText As String, ByVal cellStyle As DataGridViewCellStyle, ByVal advancedBorderStyle As DataGridViewAdvancedBorderStyle, ByVal paintParts As DataGridViewPaintParts)
        Dim node As TreeGridNode = TryCast(OwningRow, TreeGridNode)
        Dim level As Integer = If(node Is Nothing, 1, node.Level)
        Dim pad As Padding = cellStyle.Padding
        cellStyle.Padding = New Padding(pad.Left + level * Indent, pad.Top, pad.Right, pad.Bottom)
        MyBase.Paint(g, clipBounds, cellBounds, rowIndex, cellState, value, formattedValue, errorText, cellStyle, advancedBorderStyle, paintParts)
        cellStyle.Padding = pad
        If node IsNot Nothing AndAlso node.Nodes.Count > 0 Then
            Dim box As New Rectangle(cellBounds.Left + (level - 1) * Indent + 4, cellBounds.Top + (cellBounds.Height - 9) \ 2, 8, 8)
            g.DrawRectangle(Pens.Gray, box)
            g.DrawLine(Pens.Black, box.Left + 2, box.Top + 4, box.Right - 2, box.Top + 4)
            If Not node.IsExpanded Then g.DrawLine(Pens.Black, box.Left + 4, box.Top + 2, box.Left + 4, box.Bottom - 2)
        End If
    End Sub
End Class
