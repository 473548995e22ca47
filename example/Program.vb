' The example host: plays the part of the program that loads the libraries.
' Usage: Example <job> [input...]; the jobs are those of shared/PLAN.md (X1, X2, ...).
Module Program

    Function Main(ByVal args() As String) As Integer
        If args.Length = 0 Then
            Console.WriteLine("usage: Example <job> [input...]")
            Return 2
        End If
        Dim job As String = args(0).ToUpper()
        Dim rest() As String = args.Skip(1).ToArray()
        Try
            If ExApply.Run(job, rest) Then Return 0
            If Actal.Run(job, rest) Then Return 0
        Catch ex As Exception
            Console.WriteLine("error: " & ex.ToString())
            Return 1
        End Try
        Console.WriteLine("unknown job: " & job)
        Return 2
    End Function

    ''' <summary>Reads a tab-separated file (first line: column names) into a DataTable.</summary>
    Function ReadTable(ByVal path As String) As DataTable
        Dim dt As New DataTable()
        Dim lines() As String = IO.File.ReadAllLines(path)
        For Each name As String In lines(0).Split(ControlChars.Tab)
            dt.Columns.Add(name)
        Next
        For Each line As String In lines.Skip(1)
            If line.Trim() <> "" Then dt.Rows.Add(line.Split(ControlChars.Tab))
        Next
        Return dt
    End Function

End Module
