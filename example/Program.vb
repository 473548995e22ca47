' The example host: plays the part of the program that loads the libraries.
' Usage: Example <job> [input...]; the jobs (X1, X2, ...) are listed in the README.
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
            If Vallevan.Run(job, rest) Then Return 0
            If Data.Run(job, rest) Then Return 0
            If AppClassJobs.Run(job, rest) Then Return 0
            If WFEApiJobs.Run(job, rest) Then Return 0
            If Actal.Run(job, rest) Then Return 0
            If BillJobs.Run(job, rest) Then Return 0
            If EngineJobs.Run(job, rest) Then Return 0
        Catch ex As Exception
            Console.WriteLine("error: " & ex.ToString())
            Return 1
        End Try
        Console.WriteLine("unknown job: " & job)
        Return 2
    End Function

    ''' <summary>The sysParams a host passes: everything on this machine; the root folder is the program's.</summary>
    Function SysParams() As String()
        Return New String() {"S0001", "U0001", "Data Source=127.0.0.1,1433;Initial Catalog=ERP;User ID=sa;Password=sa;Enlist=false", AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c, "\"c), "GB", "HSS01", "0", "http://127.0.0.1:8080/WebService.asmx"}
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
