Imports App_AC_TALTANOR
Imports Xunit

' T1-T5: AppACTALTANOR's table classes against the SQL Server stand-in, direct mode. Each test puts
' in its own rows (keys unique to the test) through AppDB.AddNew, as the host's screens do, and
' deletes them afterwards, so that other parts' tests count the tables as their rows left them.
Public Class ActalTests
    Implements IDisposable

    ''' <summary>
    ''' Cleanup keys as {table, field, value}, kept in the order they were recorded.
    ''' </summary>
    Private ReadOnly madeRows As New List(Of String())

    ''' <summary>
    ''' Inserts one row from "NAME〓value" pairs and records the first pair as the cleanup key, so
    ''' that pair must single out this test's rows. For example, "USER_ID〓U1001" later deletes the
    ''' TUSER rows whose USER_ID is U1001.
    ''' </summary>
    Private Sub Put(ByVal table As String, ParamArray ByVal fields() As String)
        DBBase.AppDB.AddNew(Sys.Params(), table, "", fields)
        Made(table, fields(0).Split("〓"c))
    End Sub

    ' Rows to delete after the test: those of table whose field (key(0)) holds key(1).
    Private Sub Made(ByVal table As String, ByVal key() As String)
        ' Tests call this directly, before a class under test inserts rows of its own. That way
        ' the key is on record even if the insert or a later assertion fails.
        madeRows.Add({table, key(0), key(1)})
    End Sub

    ''' <summary>
    ''' xUnit disposes each test's instance after the test, pass or fail. The delete matches on the
    ''' field value alone, so one key can clear several rows: ROLEO_ROLE R3001 clears all three role
    ''' objects of T3.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each m() As String In madeRows
            DBBase.AppDB.DelData(Sys.Params(), m(0), m(1), m(2))
        Next
    End Sub

    Private Shared Function Col(ByVal ds As DataSet, ByVal name As String) As String
        ' Trimmed values of one column of the first table, sorted and joined by commas. Rows U3002
        ' and U3001 give "U3001,U3002", so assertions do not depend on the order the query returns
        ' rows in.
        Return String.Join(",", ds.Tables(0).Rows.Cast(Of DataRow)().Select(Function(r) r(name).ToString().Trim()).OrderBy(Function(s) s))
    End Function

    <Fact>
    Public Sub T1_LoginGivesTheUserForTheRightPasswordOnly()
        ' MD5 of "secret", as FormsAuthentication gives it.
        Put("TUSER", "USER_ID〓U1001", "USER_CODE〓t1user", "USER_PWD〓5EBE2294ECD0E0F08EAB7690D2A6EE69", "USER_SITE〓S0001", "USER_HS_SYSTEM〓HSS01")
        Dim site As String = "", hs As String = ""
        ' The password arrives padded with spaces and is still expected to match; the user's site
        ' and system come back through the ByRef arguments.
        Assert.Equal("U1001", New TUSER().checkPWD_UserCode(Sys.Params(), "t1user", " secret ", site, hs))
        Assert.Equal("S0001|HSS01", site & "|" & hs)
        ' Clearing site lets the next assertion show that a wrong password, differing only in
        ' case, still fills in the user's site while giving no id.
        site = ""
        Assert.Equal("", New TUSER().checkPWD_UserCode(Sys.Params(), "t1user", "Secret", site, hs))
        Assert.Equal("S0001", site)
        ' An unknown user code gives an empty id, here through the overload without the site and
        ' system outputs.
        Assert.Equal("", New TUSER().checkPWD_UserCode(Sys.Params(), "nobody", "secret"))
    End Sub

    <Fact>
    Public Sub T2_ListsAreFilteredBySiteSystemAndActiveFlag()
        Dim p() As String = Sys.Params()
        Put("TSITE", "SITE_ID〓S2001", "SITE_NAME〓二号")
        Put("THS_SYSTEM", "HSS_ID〓H2001", "HSS_SITE〓S2001")
        ' H2002 belongs to site S2002, so the lookup for S2001 is expected to leave it out.
        Put("THS_SYSTEM", "HSS_ID〓H2002", "HSS_SITE〓S2002")
        Put("TAUDIT_TYPE", "AUDIT_TYPE_CODE〓A2001", "AUDIT_TYPE_SITE〓S2001", "AUDIT_TYPE_HS_SYSTEM〓H2001", "AUDIT_TYPE_ACTIVE〓Y")
        ' Of the three audit types only A2001 is both active and under H2001: A2002 is inactive
        ' and A2003 belongs to H2002.
        Put("TAUDIT_TYPE", "AUDIT_TYPE_CODE〓A2002", "AUDIT_TYPE_SITE〓S2001", "AUDIT_TYPE_HS_SYSTEM〓H2001", "AUDIT_TYPE_ACTIVE〓N")
        Put("TAUDIT_TYPE", "AUDIT_TYPE_CODE〓A2003", "AUDIT_TYPE_SITE〓S2001", "AUDIT_TYPE_HS_SYSTEM〓H2002", "AUDIT_TYPE_ACTIVE〓Y")
        Put("TDEPARTMENT", "DEPARTMENT_ID〓D2001", "DEPARTMENT_ACTIVE〓Y")
        Put("TDEPARTMENT", "DEPARTMENT_ID〓D2002", "DEPARTMENT_ACTIVE〓N")
        Put("THEADSHIP", "HEADSHIP_ID〓HS2001", "HEADSHIP_PARENT_HEADSHIP〓HS2000", "HEADSHIP_ACTIVE〓Y")
        Put("THEADSHIP", "HEADSHIP_ID〓HS2002", "HEADSHIP_PARENT_HEADSHIP〓HS2000", "HEADSHIP_ACTIVE〓N")
        ' Of the four entries under M2000, only UI2001 (type M, with a description) is expected
        ' from Get_TUI. The others differ in type or have no description or an empty one.
        Put("TUI", "UI_SID〓UI2001", "UI_SITE〓S0001", "UI_MID〓M2000", "UI_TYPE〓M", "UI_DESCRIPTION〓单据")
        Put("TUI", "UI_SID〓UI2002", "UI_SITE〓S0001", "UI_MID〓M2000", "UI_TYPE〓B", "UI_DESCRIPTION〓按钮")
        Put("TUI", "UI_SID〓UI2003", "UI_SITE〓S0001", "UI_MID〓M2000", "UI_TYPE〓P")
        Put("TUI", "UI_SID〓UI2004", "UI_SITE〓S0001", "UI_MID〓M2000", "UI_TYPE〓I", "UI_DESCRIPTION〓")
        Put("TUI", "UI_SID〓UI2005", "UI_SITE〓S0001", "UI_MID〓M2009", "UI_TYPE〓I", "UI_DESCRIPTION〓其他")
        ' Contains rather than Equal, because this table also holds reference rows and rows of
        ' other tests.
        Assert.Contains("S2001", Col(New TSITE().Get_TSITE(p), "SITE_ID"))
        Assert.Equal("H2001", Col(New THS_SYSTEM().Get_THS_SYSTEM(p, "S2001"), "HSS_ID"))
        Assert.Equal("A2001", Col(New TAUDIT_TYPE().Get_TAUDIT_TYPE(p, "S2001", "H2001"), "AUDIT_TYPE_CODE"))
        Dim depts As String = Col(New TDEPARTMENT().Get_DEPARTMENT(p), "DEPARTMENT_ID")
        Assert.Contains("D2001", depts)
        Assert.DoesNotContain("D2002", depts)
        ' Children of HS2000, without the inactive HS2002.
        Assert.Equal("HS2001", Col(New THEADSHIP().Get_THEADSHIP(p, "HS2000"), "HEADSHIP_ID"))
        Assert.Equal("UI2001", Col(New TUI().Get_TUI(p, "M2000"), "UI_SID"))
        ' An empty module id is expected not to filter on UI_MID, so UI2005 under M2009 appears.
        Assert.Contains("UI2005", Col(New TUI().Get_TUI(p, ""), "UI_SID"))
    End Sub

    <Fact>
    Public Sub T3_RolesAndDataRightsOpenTheUsersProcesses()
        Dim p() As String = Sys.Params()
        Put("TUSER", "USER_ID〓U3001", "USER_CODE〓t3user")
        Put("TUSER_HEADSHIP", "USERH_USER〓U3001", "USERH_HEADSHIP〓HS3001", "USERH_SITE〓S0001")
        Put("TROLE_USER", "ROLEU_ROLE〓R3001", "ROLEU_USER〓U3001", "ROLEU_SITE〓S0001")
        ' The same user's role at site S0002 is expected to stay out of GetRoleByUser's result.
        Put("TROLE_USER", "ROLEU_ROLE〓R3002", "ROLEU_USER〓U3001", "ROLEU_SITE〓S0002")
        ' A second holder of R3001, so GetUserByRole must return two users.
        Put("TROLE_USER", "ROLEU_ROLE〓R3001", "ROLEU_USER〓U3002", "ROLEU_SITE〓S0001")
        Put("TWBS_PROCESS", "BPROCESS_ID〓P3001", "BPROCESS_FLAG〓1")
        Put("TWBS_PROCESS", "BPROCESS_ID〓P3002", "BPROCESS_FLAG〓1")
        Put("TWBS_PROCESS", "BPROCESS_ID〓P3003", "BPROCESS_FLAG〓1")
        ' Add_ROLE_OBJ writes rows the test does not Put, so their key is recorded first; one key
        ' by role covers all three rows.
        Made("TROLE_OBJ", {"ROLEO_ROLE", "R3001"})
        Call New TROLE_OBJ().Add_ROLE_OBJ(p, "R3001", "S0001", "P3001", "PROCESS")
        Call New TROLE_OBJ().Add_ROLE_OBJ(p, "R3001", "S0001", "P3002", "PROCESS")
        Call New TROLE_OBJ().Add_ROLE_OBJ(p, "R3001", "S0001", "D3001", "DEPT")
        Assert.Equal("R3001", Col(New TROLE_USER().GetRoleByUser(p, "U3001"), "ROLEU_ROLE"))
        Assert.Equal("U3001,U3002", Col(New TROLE_USER().GetUserByRole(p, "R3001"), "ROLEU_USER"))
        Assert.Equal("D3001,P3001,P3002", Col(New TROLE_OBJ().GetRoleOBJ(p, "R3001"), "ROLEO_OBJECT"))
        ' Only objects of catalog PROCESS come back, so the DEPT object D3001 drops out.
        Assert.Equal("P3001,P3002", Col(New VUSER_DATAOBJ().Get_UserDataObj(p, "U3001", "PROCESS"), "ROLEO_OBJECT"))
        ' The granted ids are passed to Get_PROCESS as a filter. P3003 exists but is not granted
        ' to R3001, so it is expected to be missing.
        Dim ids As String = New VWEF_U_DATAOBJ().Get_UserProcessID(p, "U3001", "PROCESS")
        Assert.Equal("P3001,P3002", Col(New TWBS_PROCESS().Get_PROCESS(p, "", ids, "", ""), "BPROCESS_ID"))
        ' A headship id padded with spaces is still expected to find U3001.
        Assert.Equal("U3001", Col(New VHEADSHIP_USER().Get_THEADSHIP_USER(p, " HS3001 "), "USER_ID"))
        ' The user list for U3001 is expected to leave out U3001 itself.
        Assert.DoesNotContain("U3001", Col(New VHEADSHIP_USER().Get_USERList(p, "U3001"), "USER_ID"))
    End Sub

    <Fact>
    Public Sub UserProcessIdIsAQuotedListOrEmpty()
        Dim p() As String = Sys.Params()
        Put("TROLE_USER", "ROLEU_ROLE〓R3101", "ROLEU_USER〓U3101", "ROLEU_SITE〓S0001")
        Put("TROLE_OBJ", "ROLEO_ROLE〓R3101", "ROLEO_SITE〓S0001", "ROLEO_OBJECT〓a", "ROLEO_OBJECT_CATALOG〓PROCESS")
        Put("TROLE_OBJ", "ROLEO_ROLE〓R3101", "ROLEO_SITE〓S0001", "ROLEO_OBJECT〓b", "ROLEO_OBJECT_CATALOG〓PROCESS")
        Dim ids As String = New VUSER_DATAOBJ().Get_UserProcessID(p, "U3101", "PROCESS")
        ' Both granted objects, quoted and in parentheses, ready for an SQL IN list; their order
        ' is not fixed, so either order passes.
        Assert.True(ids = "('a','b')" OrElse ids = "('b','a')", ids)
        ' A catalog with no objects gives an empty string, not "()".
        Assert.Equal("", New VUSER_DATAOBJ().Get_UserProcessID(p, "U3101", "DEPT"))
    End Sub

    <Fact>
    Public Sub T4_DesignerAddsRenamesAndHidesAProcessWithItsParts()
        Dim p() As String = Sys.Params()
        Dim proc As New TWBS_PROCESS()
        ' Add_PROCESS generates the process id, so the cleanup keys are the type T4 and the
        ' content id C4001 that the test picks for the parts.
        Made("TWBS_PC_HEADSHIP", {"BPC_HEADSHIP_PC_ID", "C4001"})
        Made("TWBS_ACTION", {"BACTION_PC_ID", "C4001"})
        Made("TWBS_PROCESS", {"BPROCESS_TYPE", "T4"})
        ' Add_PROCESS returns the new row, and the generated BPROCESS_ID is read from it.
        Dim id As String = proc.Add_PROCESS(p, "T4请购流程", "T4", "C", "", "F1", "BILL", "1", "S4001", "H4001", "<svg/>", "").Tables(0).Rows(0)("BPROCESS_ID").ToString()
        Assert.Equal(id, proc.Get_PROCESS_ID(p, "T4请购流程"))
        proc.modify_P_Name(p, id, "T4采购流程", "T4", "BILL", "S4001", "H4001", "R")
        ' After the rename the old name no longer resolves, and an unknown name gives an empty id.
        Assert.Equal("", proc.Get_PROCESS_ID(p, "T4请购流程"))
        ' The content row carries the new name, the relation R passed to modify_P_Name and the SVG
        ' given at creation.
        Assert.Equal("T4采购流程|R|<svg/>", proc.Get_PROCESS_Content(p, id).Tables(0).Rows.Cast(Of DataRow)().Select(Function(r) r("BPROCESS_NAME") & "|" & r("BPROCESS_RELATION") & "|" & r("BPROCESS_CONTENT")).Single())
        Assert.Equal(id, Col(proc.Get_PROCESS(p, "T4", "", "S4001", "H4001"), "BPROCESS_ID"))
        ' With the process's own id in the quoted list of the last argument, the same search is
        ' expected to return nothing.
        Assert.Equal("", Col(proc.Get_PROCESS(p, "T4", "", "S4001", "H4001", "('" & id & "')"), "BPROCESS_ID"))

        ' The part is tied to the new process through BPRECESS_C_PRECESS_ID, which
        ' Get_PRECESS_C_ID reads together with the code N1.
        Put("TWBS_PROCESS_CONTENT", "BPRECESS_C_ID〓C4001", "BPRECESS_C_CODE〓N1", "BPRECESS_C_PRECESS_ID〓" & id)
        Dim pc As New TWBS_PROCESS_CONTENT()
        Assert.Equal("C4001", pc.Get_PRECESS_C_ID(p, "N1", id))
        Assert.Equal("N1", Col(pc.Get_PC_Content(p, "C4001"), "BPRECESS_C_CODE"))

        Dim hs As New TWBS_PC_HEADSHIP()
        hs.Add_PC_HEADSHIP(p, "C4001", "HS4001")
        hs.Add_PC_HEADSHIP(p, "C4001", "HS4002")
        Assert.Equal("HS4001,HS4002", Col(hs.Get_PC_THEADSHIP(p, "C4001"), "BPC_HEADSHIP_HS_ID"))
        ' A third argument narrows the node's headships to the one named.
        Assert.Equal("HS4002", Col(hs.Get_PC_THEADSHIP(p, "C4001", "HS4002"), "BPC_HEADSHIP_HS_ID"))

        Dim act As New TWBS_ACTION()
        act.Add_TWBS_ACTION(p, "A4001", "C4001", "同意", "AGREE", "Y", "N", "请审批", "")
        Assert.Equal("同意", Col(act.Get_BACTION_PC_ID(p, "C4001"), "BACTION_NAME"))
        Assert.Equal("C4001", Col(act.Get_TWBS_ACTION(p, "A4001"), "BACTION_PC_ID"))

        ' Flag "0" hides the process, after which Get_PROCESSValue returns no rows for its id.
        proc.modify_P_Flag(p, id, "0")
        Assert.Equal(0, proc.Get_PROCESSValue(p, id).Tables(0).Rows.Count)
    End Sub

    ' Rows of a condition group as "id:index", in the order Get_CONDITION_LIST gives them.
    Private Shared Function Order(ByVal cg As String) As String
        ' No sorting here, unlike Col, because the order itself is what the reindex test checks.
        Return String.Join(" ", New TWBS_CONDITION_LIST().Get_CONDITION_LIST(Sys.Params(), cg).Tables(0).Rows.Cast(Of DataRow)().Select(Function(r) r("BCONDITION_L_ID") & ":" & r("BCONDITION_L_INDEX")))
    End Function

    <Fact>
    Public Sub ReindexKeepsTheConditionOrder()
        Dim p() As String = Sys.Params()
        ' Start: L4101 and L4103 share index 5, with L4101 having the earlier time; L4102 has 9,
        ' and L4104 carries flag 1.
        Put("TWBS_CONDITION_LIST", "BCONDITION_L_ID〓L4101", "BCONDITION_L_CG_ID〓G4101", "BCONDITION_L_INDEX〓5", "BCONDITION_L_LAST_DATETIME〓2024-01-01 10:00:00", "BCONDITION_L_FLAG〓0")
        Put("TWBS_CONDITION_LIST", "BCONDITION_L_ID〓L4102", "BCONDITION_L_CG_ID〓G4101", "BCONDITION_L_INDEX〓9", "BCONDITION_L_LAST_DATETIME〓2024-01-01 09:00:00", "BCONDITION_L_FLAG〓0")
        Put("TWBS_CONDITION_LIST", "BCONDITION_L_ID〓L4103", "BCONDITION_L_CG_ID〓G4101", "BCONDITION_L_INDEX〓5", "BCONDITION_L_LAST_DATETIME〓2024-01-01 11:00:00", "BCONDITION_L_FLAG〓0")
        Put("TWBS_CONDITION_LIST", "BCONDITION_L_ID〓L4104", "BCONDITION_L_CG_ID〓G4101", "BCONDITION_L_INDEX〓1", "BCONDITION_L_LAST_DATETIME〓2024-01-01 08:00:00", "BCONDITION_L_FLAG〓1")
        Dim cl As New TWBS_CONDITION_LIST()
        ' Renumbering from 1 by index, with ties broken earlier time first, gives L4101:1 L4103:2
        ' L4102:3. L4104, with flag 1, is neither listed nor renumbered.
        cl.modAuto_CL_Index(p, "G4101")
        Assert.Equal("L4101:1 L4103:2 L4102:3", Order("G4101"))
        Assert.Equal(3, cl.Get_CONDITION_L_INDEX(p, "L4102"))
        ' L4103 moved to 1 beside L4101: descending puts the later-dated of the two first.
        cl.modify_CL_FlagAndIndex(p, "L4103", "0", "1")
        cl.modAuto_CL_Index(p, "G4101", True)
        Assert.Equal("L4103:1 L4101:2 L4102:3", Order("G4101"))
        ' Flag 1 takes L4101 out of the list, and the next renumbering closes the gap: L4102 moves
        ' from 3 to 2.
        cl.modify_CL_FlagAndIndex(p, "L4101", "1", "2")
        cl.modAuto_CL_Index(p, "G4101")
        Assert.Equal("L4103:1 L4102:2", Order("G4101"))
        ' L4104 keeps the index 1 it was inserted with through all three renumberings.
        Assert.Equal(1, cl.Get_CONDITION_L_INDEX(p, "L4104"))

        Put("TWBS_CONDITION_RESULT", "BCONDITION_R_ID〓R4101", "BCONDITION_R_CG_ID〓G4101", "BCONDITION_R_FLAG〓0")
        Put("TWBS_CONDITION_RESULT", "BCONDITION_R_ID〓R4102", "BCONDITION_R_CG_ID〓G4101", "BCONDITION_R_FLAG〓1")
        ' The result with flag 1 is left out, in the same way flagged conditions are left out of
        ' the list.
        Assert.Equal("R4101", Col(New TWBS_CONDITION_RESULT().Get_CONDITION_RESULT(p, "G4101"), "BCONDITION_R_ID"))
    End Sub

    <Fact>
    Public Sub T5_KeyDataIsAddedChangedAndRead()
        Dim p() As String = Sys.Params()
        Dim kd As New TWFE_KEYDATA()
        ' One key by type covers both rows that AddKeyData makes.
        Made("TWFE_KEYDATA", {"KEYDATA_TYPE", "T5BILL"})
        Dim id As String = kd.AddKeyData(p, "T5金额", "AMOUNT", "T5BILL", "", "金额", "BILL_AMOUNT", "N", "", "", "", "TBILL", "", "", "").Tables(0).Rows(0)("KEYDATA_ID").ToString()
        kd.AddKeyData(p, "T5部门", "DEPT", "T5BILL", "", "部门", "BILL_DEPT", "S", "", "", "", "TBILL", "", "", "")
        Assert.Equal(id, kd.Get_KEYDATA_ID(p, "T5金额"))
        ' Every field is passed again; only the value, the text and the field differ from the
        ' first call.
        kd.modifyKeyData(p, id, "T5金额", "TOTAL", "T5BILL", "", "总额", "BILL_TOTAL", "N", "", "", "", "TBILL", "", "", "")
        Assert.Equal("TOTAL", kd.Get_KEYDATA_VALUE(p, id))
        Assert.Equal("BILL_TOTAL", Col(kd.Get_KEYDATA(p, id, "T5BILL"), "KEYDATA_F_FIELD"))
        ' Listing by type alone gives both T5BILL rows.
        Assert.Equal("DEPT,TOTAL", Col(kd.Get_KEYDATA(p, "", "T5BILL"), "KEYDATA_VALUE"))
        ' The fourth argument is a LIKE pattern, and only the second row's texts contain its
        ' character.
        Assert.Equal("DEPT", Col(kd.Get_KEYDATA(p, "", "T5BILL", "%部%"), "KEYDATA_VALUE"))
        ' With no id or type, only one row of type T5BILL is expected, although two were added.
        Assert.Equal(1, kd.Get_KEYDATA(p).Tables(0).Select("KEYDATA_TYPE = 'T5BILL'").Length)
        ' An unknown id gives an empty value rather than an exception.
        Assert.Equal("", kd.Get_KEYDATA_VALUE(p, "NOSUCH"))
    End Sub

End Class
