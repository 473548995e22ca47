' AppACTALTANOR's jobs, direct mode against the SQL Server stand-in: T1 login, T2 master-data lists,
' T3 roles and data rights, T4 workflow designer tables, T5 key data. Each job first puts in the rows
' of data/actal.tsv and prints what the classes return.
Imports App_AC_TALTANOR

Module Actal

    ''' <summary>
    ''' Read once, on the module's first use, and handed unchanged to every class call below; T3
    ''' also uses its first element as the site when it adds a role object and in its titles.
    ''' </summary>
    Private ReadOnly P() As String = Program.SysParams()

    Function Run(ByVal job As String, ByVal args() As String) As Boolean
        ' Any job other than T1 to T5 returns False before the data file is read, so the rows are
        ' loaded only for this module's own jobs.
        If Not {"T1", "T2", "T3", "T4", "T5"}.Contains(job) Then Return False
        PutRows(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data/actal.tsv"))
        ' Gives argument i, or the default d when fewer arguments were given; for T1 with the
        ' single argument li, code is li and the passwords stay secret and wrong.
        Dim a = Function(i As Integer, d As String) If(args.Length > i, args(i), d)
        Select Case job
            Case "T1" : T1(a(0, "zhang"), a(1, "secret"), a(2, "wrong"))
            Case "T2" : T2(a(0, "S0091"), a(1, "HSA1"))
            Case "T3" : T3(a(0, "UA101"), a(1, "PROCESS"))
            Case "T4" : T4(a(0, "演示采购流程"))
            Case "T5" : T5(a(0, "DEMO"))
        End Select
        Return True
    End Function

    ' Deletes the rows with each line's key, then adds every line through AppDB.AddNew.
    Private Sub PutRows(ByVal file As String)
        ' Blank lines and lines starting with # are skipped; each kept line splits on tabs into
        ' the table name, the key field and the column values.
        Dim lines = IO.File.ReadAllLines(file).Where(Function(l) l.Trim() <> "" AndAlso Not l.StartsWith("#")).Select(Function(l) l.Split(ControlChars.Tab)).ToList()
        For Each f In lines
            ' The key field must hold a column and a value joined by 〓, otherwise key(1) raises
            ' IndexOutOfRangeException on that line.
            Dim key() As String = f(1).Split("〓"c)
            ' Every line's delete runs before any add, so one line's key can't remove a row
            ' another line has just put in, and a rerun replaces the rows rather than doubling
            ' them.
            DBBase.AppDB.DelData(P, f(0), key(0), key(1))
        Next
        For Each f In lines
            ' Passes every field after the table name, the key field included, as the values of
            ' the new row.
            DBBase.AppDB.AddNew(P, f(0), "", f.Skip(1).ToArray())
        Next
    End Sub

    Private Sub Show(ByVal title As String, ByVal ds As DataSet, ParamArray ByVal cols() As String)
        Console.WriteLine(title & ":")
        ' T3 passes Nothing when the user has no process ids, which prints a marker instead of
        ' failing on ds.Tables.
        If ds Is Nothing Then Console.WriteLine("  (Nothing)") : Return
        ' Only the first table is read, and each named column must exist in it or the row lookup
        ' throws.
        For Each r As DataRow In ds.Tables(0).Rows
            Console.WriteLine("  " & String.Join(" | ", cols.Select(Function(c) r(c).ToString().Trim())))
        Next
        If ds.Tables(0).Rows.Count = 0 Then Console.WriteLine("  (no rows)")
    End Sub

    Private Sub T1(ByVal code As String, ByVal right As String, ByVal wrong As String)
        ' Tries the right password and then the wrong one; site and hs are declared inside the
        ' loop, so each attempt starts from empty strings.
        For Each pwd As String In {right, wrong}
            Dim site As String = "", hs As String = ""
            Dim id As String = New TUSER().checkPWD_UserCode(P, code, pwd, site, hs)
            Console.WriteLine("checkPWD_UserCode({0}, {1}) = ""{2}"" site={3} hs={4}", code, pwd, id, site, hs)
        Next
    End Sub

    Private Sub T2(ByVal site As String, ByVal hs As String)
        Show("TSITE", New TSITE().Get_TSITE(P), "SITE_ID", "SITE_NAME")
        Show("THS_SYSTEM of " & site, New THS_SYSTEM().Get_THS_SYSTEM(P, site), "HSS_ID", "HSS_NAME")
        Show("TAUDIT_TYPE active, " & site & "/" & hs, New TAUDIT_TYPE().Get_TAUDIT_TYPE(P, site, hs), "AUDIT_TYPE_CODE", "AUDIT_TYPE_NAME")
        Show("TDEPARTMENT active", New TDEPARTMENT().Get_DEPARTMENT(P), "DEPARTMENT_ID", "DEPARTMENT_NAME")
        Show("THEADSHIP active under HA0", New THEADSHIP().Get_THEADSHIP(P, "HA0"), "HEADSHIP_ID", "HEADSHIP_NAME")
        Show("TUI menu under UA0", New TUI().Get_TUI(P, "UA0"), "UI_SID", "UI_TYPE", "UI_DESCRIPTION")
    End Sub

    Private Sub T3(ByVal user As String, ByVal catalog As String)
        Show("roles of " & user & " at " & P(0), New TROLE_USER().GetRoleByUser(P, user), "ROLEU_ROLE")
        Show("users of RA1 at " & P(0), New TROLE_USER().GetUserByRole(P, "RA1"), "ROLEU_USER")
        ' Deleting DA1 first keeps a rerun from leaving two object rows for it.
        DBBase.AppDB.DelData(P, "TROLE_OBJ", "ROLEO_OBJECT", "DA1")
        Call New TROLE_OBJ().Add_ROLE_OBJ(P, "RA1", P(0), "DA1", "DEPT")
        Show("objects of RA1 (DA1 added)", New TROLE_OBJ().GetRoleOBJ(P, "RA1"), "ROLEO_OBJECT", "ROLEO_OBJECT_CATALOG")
        Show("VUSER_DATAOBJ " & user & "/" & catalog, New VUSER_DATAOBJ().Get_UserDataObj(P, user, catalog), "ROLEO_ROLE", "ROLEO_OBJECT")
        Dim ids As String = New VWEF_U_DATAOBJ().Get_UserProcessID(P, user, catalog)
        Console.WriteLine("Get_UserProcessID = " & ids)
        ' An empty id list skips Get_PROCESS and shows the Nothing marker.
        Show("processes these rights open", If(ids = "", Nothing, New TWBS_PROCESS().Get_PROCESS(P, "", ids, "", "")), "BPROCESS_ID", "BPROCESS_NAME")
        Show("VHEADSHIP_USER with headship HA1", New VHEADSHIP_USER().Get_THEADSHIP_USER(P, "HA1"), "USER_ID", "USER_NAME", "HEADSHIP_NAME")
        Show("users other than " & user, New VHEADSHIP_USER().Get_USERList(P, user), "USER_ID", "USER_NAME")
    End Sub

    Private Sub T4(ByVal name As String)
        Dim proc As New TWBS_PROCESS()
        ' Both names are cleared first so the add and the rename below never meet a row left by an
        ' earlier run.
        DBBase.AppDB.DelData(P, "TWBS_PROCESS", "BPROCESS_NAME", "演示请购流程")
        DBBase.AppDB.DelData(P, "TWBS_PROCESS", "BPROCESS_NAME", name)
        ' The new process's id is read from the first row of the DataSet that Add_PROCESS returns.
        Dim id As String = proc.Add_PROCESS(P, "演示请购流程", "FEE", "A", "", "F01", "BILL", "1", "S0091", "HSA1", "<svg/>", "").Tables(0).Rows(0)("BPROCESS_ID").ToString()
        Console.WriteLine("Add_PROCESS -> " & id & ", Get_PROCESS_ID(演示请购流程) = " & proc.Get_PROCESS_ID(P, "演示请购流程"))
        proc.modify_P_Name(P, id, name, "FEE", "BILL", "S0091", "HSA1", "PA01")
        Show("FEE processes of S0091/HSA1 after renaming " & id, proc.Get_PROCESS(P, "FEE", "", "S0091", "HSA1"), "BPROCESS_ID", "BPROCESS_NAME", "BPROCESS_RELATION")
        Dim pc As New TWBS_PROCESS_CONTENT()
        ' The content looked up is node N2 of process PA01 from the data file, not the process
        ' added above.
        Dim cid As String = pc.Get_PRECESS_C_ID(P, "N2", "PA01")
        Show("content N2 of PA01 = " & cid, pc.Get_PC_Content(P, cid), "BPRECESS_C_CODE", "BPROCESS_C_NAME")
        ' Clearing the node's headships and actions first leaves exactly the two of each that are
        ' added below.
        DBBase.AppDB.DelData(P, "TWBS_PC_HEADSHIP", "BPC_HEADSHIP_PC_ID", cid)
        DBBase.AppDB.DelData(P, "TWBS_ACTION", "BACTION_PC_ID", cid)
        Dim hs As New TWBS_PC_HEADSHIP()
        hs.Add_PC_HEADSHIP(P, cid, "HA1")
        hs.Add_PC_HEADSHIP(P, cid, "HA0")
        Show("headships of " & cid, hs.Get_PC_THEADSHIP(P, cid), "BPC_HEADSHIP_ID", "BPC_HEADSHIP_HS_ID")
        Dim act As New TWBS_ACTION()
        act.Add_TWBS_ACTION(P, "AGREE01", cid, "同意", "AGREE", "Y", "N", "请审批", "")
        act.Add_TWBS_ACTION(P, "BACK01", cid, "退回", "BACK", "Y", "Y", "已退回", "")
        Show("actions of " & cid, act.Get_BACTION_PC_ID(P, cid), "BACTION_ID", "BACTION_CODE", "BACTION_NAME")
        Dim cl As New TWBS_CONDITION_LIST()
        Show("conditions of GA01", cl.Get_CONDITION_LIST(P, "GA01"), "BCONDITION_L_ID", "BCONDITION_L_INDEX", "BCONDITION_L_NAME")
        ' The conditions are listed before and after each re-index, so the printed
        ' BCONDITION_L_INDEX values show what modAuto_CL_Index and the LA02 move change.
        cl.modAuto_CL_Index(P, "GA01")
        Show("re-indexed", cl.Get_CONDITION_LIST(P, "GA01"), "BCONDITION_L_ID", "BCONDITION_L_INDEX", "BCONDITION_L_NAME")
        cl.modify_CL_FlagAndIndex(P, "LA02", "0", "1")
        cl.modAuto_CL_Index(P, "GA01", True)
        Show("LA02 moved to 1, re-indexed", cl.Get_CONDITION_LIST(P, "GA01"), "BCONDITION_L_ID", "BCONDITION_L_INDEX", "BCONDITION_L_NAME")
        Show("results of GA01", New TWBS_CONDITION_RESULT().Get_CONDITION_RESULT(P, "GA01"), "BCONDITION_R_ID", "BCONDITION_R_VALUE")
        proc.modify_P_Flag(P, id, "0")
        Show("FEE processes after hiding " & id, proc.Get_PROCESS(P, "FEE", "", "S0091", "HSA1"), "BPROCESS_ID", "BPROCESS_NAME")
    End Sub

    Private Sub T5(ByVal type As String)
        Dim kd As New TWFE_KEYDATA()
        ' Removing every key-data row of this type first makes the lists below show only this
        ' run's two rows.
        DBBase.AppDB.DelData(P, "TWFE_KEYDATA", "KEYDATA_TYPE", type)
        Dim id As String = kd.AddKeyData(P, "金额", "AMOUNT", type, "", "金额", "BILL_AMOUNT", "N", "", "", "", "TBILL", "", "", "").Tables(0).Rows(0)("KEYDATA_ID").ToString()
        kd.AddKeyData(P, "部门", "DEPT", type, "", "部门", "BILL_DEPT", "S", "", "", "TABLE", "TDEPARTMENT", "DEPARTMENT_NAME", "DEPARTMENT_ID", "")
        Console.WriteLine("AddKeyData -> " & id & ", Get_KEYDATA_ID(金额) = " & kd.Get_KEYDATA_ID(P, "金额"))
        ' Keeps the same id but changes the value from AMOUNT to TOTAL and the field from
        ' BILL_AMOUNT to BILL_TOTAL, which Get_KEYDATA_VALUE then prints.
        kd.modifyKeyData(P, id, "金额", "TOTAL", type, "", "总额", "BILL_TOTAL", "N", "", "", "", "TBILL", "", "", "")
        Console.WriteLine("after modifyKeyData, Get_KEYDATA_VALUE(" & id & ") = " & kd.Get_KEYDATA_VALUE(P, id))
        Show("key data of type " & type, kd.Get_KEYDATA(P, "", type), "KEYDATA_ID", "KEYDATA_NAME", "KEYDATA_VALUE", "KEYDATA_F_FIELD", "KEYDATA_D_TABLE")
        ' The fourth argument is a pattern with % wildcards, so only names containing 部 are
        ' listed.
        Show("names like %部%", kd.Get_KEYDATA(P, "", type, "%部%"), "KEYDATA_ID", "KEYDATA_NAME")
        Show("types", kd.Get_KEYDATA(P), "KEYDATA_TYPE")
    End Sub

End Module
