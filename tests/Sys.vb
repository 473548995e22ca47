' The sysParams the host passes: site, user, the SQL Server stand-in, root folder (the program's
' folder, holding _Rem and _Cfg), language, HS system, mode, web service URL, all on this machine.
Module Sys
    ' Mono's web requests leave a timer of the service point's idle time (100 s) behind on each pass of
    ' its scheduler; at the end of a run the test domain's timer thread, still sorting hundreds of them,
    ' can be aborted in the middle and hang the domain's unload. A short idle time lets them run out.
    Sub New()
        Net.ServicePointManager.MaxServicePointIdleTime = 1000
    End Sub

    Public Const Db As String = "Data Source=127.0.0.1,1433;Initial Catalog=ERP;User ID=sa;Password=sa;Enlist=false"

    Function Params(Optional ByVal mode As String = "0") As String()
        Return New String() {"S0001", "U0001", Db, AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c, "\"c), "GB", "HSS01", mode, "http://127.0.0.1:8080/WebService.asmx"}
    End Function
End Module
