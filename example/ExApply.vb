' EXAPPLY's jobs: X1 fixed-layout delivery note, X2 the note from ChaoSu\Model.html.
' Input: a tab-separated file of grid rows (default data/chaosu.tsv) and the current row's index.
Imports System.Windows.Forms

Module ExApply

    Function Run(ByVal job As String, ByVal args() As String) As Boolean
        If job <> "X1" AndAlso job <> "X2" Then Return False
        Dim file As String = If(args.Length > 0, args(0), IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data/chaosu.tsv"))
        Dim row As Integer = If(args.Length > 1, CInt(args(1)), 0)
        Dim form As New Form()
        Dim grid As New DataGridView() With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False}
        form.Controls.Add(grid)
        form.Show()
        grid.DataSource = Program.ReadTable(file)
        grid.CurrentCell = grid.Rows(row).Cells(0)
        Dim note As New EX_APPLY.ChaoSu()
        Console.WriteLine(If(job = "X1", note.getBillWebContent("S0001", grid), note.getBillContent("S0001", grid)))
        form.Close()
        Return True
    End Function

End Module
