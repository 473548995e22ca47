' WFEApi's jobs W1-W4: the calls a front end makes on one task, run on bills whose
' tasks AppClass's engine made (AppClassJobs.MakeTemplate, MakeBill, MakeFormProcess, then
' Common.getFormTask): the first task waits on the department step for lisi (U0002, H2); wangwu
' (U0003, H1) has the next step; zhangsan (U0001, H3) filled in the bill.
Imports AC = AppClass
Imports WF = WFEApi

Module WFEApiJobs

    Function Run(ByVal job As String, ByVal args() As String) As Boolean
        Select Case job
            Case "W1" : JobW1(AppClassJobs.Params())
            Case "W2" : JobW2(AppClassJobs.Params())
            Case "W3" : JobW3(AppClassJobs.Params())
            Case "W4" : JobW4(AppClassJobs.Params())
            Case Else : Return False
        End Select
        Return True
    End Function

    ''' <summary>A bill of 800 of an audit type of its own (each run's template is the only one for
    ''' it) with its form process, run once by AppClass's engine.</summary>
    Function Started(ByVal p() As String) As String
        Dim formType As String = "W" & DateTime.Now.ToString("HHmmssfff")
        AppClassJobs.MakeTemplate(p, formType)
        Dim bill As String = AppClassJobs.MakeBill(p, 800, formType)
        AppClassJobs.MakeFormProcess(p, bill)
        AC.Common.getFormTask(p)
        Return bill
    End Function

    Sub ShowBill(ByVal p() As String, ByVal bill As String)
        Dim tasks As DataSet = AppClassJobs.Rows(p, "TWFE_TASK", "TASK_FORM_ID", bill)
        tasks.Tables(0).DefaultView.Sort = "TASK_ID"
        Dim sorted As New DataSet()
        sorted.Tables.Add(tasks.Tables(0).DefaultView.ToTable())
        AppClassJobs.Show("  tasks of " & bill, sorted, "TASK_ID", "TASK_TYPE", "TASK_KIND", "TASK_HEADSHIP", "TASK_USER", "TASK_STATUS", "TASK_FLAG", "TASK_USER_HEADSHIP", "TASK_LAST_USER", "TASK_RESULT")
        AppClassJobs.Show("  bill", New AC.TBILL().Get_TBILL(p, bill), "BILL_ID", "BILL_FLAG", "BILL_CURRENT_HEADSHIP")
    End Sub

    Sub JobW1(ByVal p() As String)
        Dim bill As String = Started(p)
        Dim task As String = AppClassJobs.OpenTask(p, bill)
        Dim api As New WF.Application()
        Console.WriteLine("TaskDoAction(AddSign, " & task & ", headships ▓H1▓) = " & api.TaskDoAction(p, WF.Application.EnumTaskAction.AddSign, task, "", "▓H1▓"))
        Console.WriteLine("TaskDoAction(AddSend, " & task & ", users ▓U0001▓, headships ▓H3▓, kind DEPT) = " & api.TaskDoAction(p, WF.Application.EnumTaskAction.AddSend, task, "▓U0001▓", "▓H3▓", "DEPT"))
        Console.WriteLine("TaskDoAction(AddSign, NO-SUCH-TASK) = '" & api.TaskDoAction(p, WF.Application.EnumTaskAction.AddSign, "NO-SUCH-TASK", "", "▓H1▓") & "'")
        ShowBill(p, bill)
    End Sub

    Sub JobW2(ByVal p() As String)
        Dim bill As String = Started(p)
        Dim task As String = AppClassJobs.OpenTask(p, bill)
        Dim api As New WF.Application()
        Dim lisi() As String = AppClassJobs.Params("U0002")
        Dim steps As New List(Of KeyValuePair(Of WF.Application.EnumTaskStatus, String)) From {
            New KeyValuePair(Of WF.Application.EnumTaskStatus, String)(WF.Application.EnumTaskStatus.NewTask, ""),
            New KeyValuePair(Of WF.Application.EnumTaskStatus, String)(WF.Application.EnumTaskStatus.Agree, "同意"),
            New KeyValuePair(Of WF.Application.EnumTaskStatus, String)(WF.Application.EnumTaskStatus.NotAgree, "不同意"),
            New KeyValuePair(Of WF.Application.EnumTaskStatus, String)(WF.Application.EnumTaskStatus.NewTask, "重新审批"),
            New KeyValuePair(Of WF.Application.EnumTaskStatus, String)(WF.Application.EnumTaskStatus.NotAgree, "不同意")}
        For Each s In steps
            Dim before As String = New AC.Task().Get_TaskIDTaskStatus(p, task)
            Dim ok As Boolean = api.TaskModStatus(lisi, s.Key, task, s.Value)
            Console.WriteLine("lisi: TaskModStatus(" & s.Key.ToString() & ", " & task & ", '" & s.Value & "') from '" & before & "' = " & ok & ", now '" & New AC.Task().Get_TaskIDTaskStatus(p, task) & "'")
        Next
        ShowBill(p, bill)
    End Sub

    Sub JobW3(ByVal p() As String)
        ' TaskCancel: the bill's only open task is withdrawn.
        Dim bill As String = Started(p)
        Dim task As String = AppClassJobs.OpenTask(p, bill)
        Dim api As New WF.Application()
        Console.WriteLine("TaskCancel(" & task & ") = " & api.TaskCancel(p, task))
        ShowBill(p, bill)
        ' BillCancel: nothing handled yet, so the bill is cancelled.
        Dim other As String = Started(p)
        Console.WriteLine("BillCancel(" & other & ") = " & api.BillCancel(p, other))
        ShowBill(p, other)
    End Sub

    Sub JobW4(ByVal p() As String)
        ' lisi agrees; the engine moves the bill on to wangwu's step; wangwu adds zhangsan to his task
        ' (AddSign) and then rolls his task back.
        Dim bill As String = Started(p)
        Dim api As New WF.Application()
        Dim first As String = AppClassJobs.OpenTask(p, bill)
        Console.WriteLine("lisi agrees to " & first & ": " & api.TaskModStatus(AppClassJobs.Params("U0002"), WF.Application.EnumTaskStatus.Agree, first, "同意"))
        AC.Common.getFormTask(p)
        AC.Common.getFormTask(p)
        Dim second As String = AppClassJobs.OpenTask(p, bill)
        Dim wangwu() As String = AppClassJobs.Params("U0003")
        Console.WriteLine("wangwu: TaskDoAction(AddSign, " & second & ", users ▓U0001▓) = " & api.TaskDoAction(wangwu, WF.Application.EnumTaskAction.AddSign, second, "▓U0001▓", ""))
        Console.WriteLine("before the rollback:")
        ShowBill(p, bill)
        Console.WriteLine("TaskRollBack(" & second & ", '金额有误，退回') = " & api.TaskRollBack(wangwu, second, "金额有误，退回"))
        ShowBill(p, bill)
    End Sub

End Module
