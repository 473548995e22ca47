' The sysParams the host passes: site, user, the SQL Server stand-in, root folder (the program's
' folder, holding _Rem and _Cfg), language, HS system, mode, web service URL, all on this machine.
Module Sys
    Public Const Db As String = "Data Source=127.0.0.1,1433;Initial Catalog=ERP;User ID=sa;Password=sa;Enlist=false"

    Function Params(Optional ByVal mode As String = "0") As String()
        Return New String() {"S0001", "U0001", Db, AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c, "\"c), "GB", "HSS01", mode, "http://127.0.0.1:8080/WebService.asmx"}
    End Function
End Module
