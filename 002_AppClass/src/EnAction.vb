' Moves a workflow process forward over its graph of nodes. It starts from the nodes reached by an
' edge whose up end contains begin, and it either creates approval tasks for a node, marks the
' node skipped or finished, or closes the whole process. Engine_P_CONTENTNew picks the current
' nodes, resolves a supervising headship through get_HeadShipUser and hands each node with no
' status to Engine_CONDITION_RESULT. That method combines boo_CONDITION_LIST with an action lookup
' to decide the outcome, and it updates node status, SVG fill colours and the bill status.
' getMemberUser and getMemberUserMail build the ▓-delimited recipient lists and their mail
' addresses.
Imports DBCommon
Public Class EnAction
    Inherits DBase
    Public Sub New()
        ' The base gets an empty table name; every query in this class goes through
        ' Common.GetDataSet or other helper classes instead.
        MyBase.New("")
    End Sub
    ''' <summary>
    ''' Works in passes over a set of nodes. Nodes with an empty status are executed, and all others
    ''' are collected in Refuse. If any node ran during a pass, the method returns after that pass.
    ''' If none ran, it moves to the nodes downstream of every refused node and tries again, so
    ''' nodes already handled are stepped over until a pending one is found.
    ''' </summary>
    Public Sub Engine_P_CONTENTNew(ByVal sysParams As String(), ByVal PROCESS_ID As String, ByVal Form_ID As String, ByVal strDowithRe As String, ByVal ProcessType As String)
        Dim dstPC As DataSet = Nothing
        ' The outer query is limited to this process ID, with quotes in the ID doubled; the inner
        ' edge lookup is not limited to it.
        dstPC = Common.GetDataSet(sysParams, "SELECT * FROM TWFE_PROCESS_CONTENT where precess_c_code in(SELECT process_c_e_down FROM TWFE_PROCESS_CONTENT WHERE(PROCESS_C_E_UP like ('%begin%'))) and precess_c_precess_id='" & Replace(PROCESS_ID, "'", "''") & "'", "", "", "", "")
        Dim rwPC As DataRow
        Dim Refuse As String = ""
        Dim strDowith As String = ""
        Dim strExcuted As Boolean = False
        ' An empty node set ends the walk without doing anything.
        While dstPC.Tables(0).Rows.Count > 0
            rwPC = dstPC.Tables(0).Rows(0)
            For Each rwPC In dstPC.Tables(0).Rows
                ' Any non-empty status counts as already processed, and the node is only recorded
                ' for the downstream search.
                If rwPC.Item("process_c_status").ToString = "" Then
                    strDowith = ""
                    '转向处理
                    If rwPC.Item("PROCESS_C_KIND").ToString <> "" And rwPC.Item("PROCESS_C_KIND").ToString <> "NULL" Then
                        ' Returns "No*" when the node has no headship list, an empty string when
                        ' the climb up the headship chain finds no match, and otherwise the
                        ' matched headship ID, which later replaces the task's headship
                        ' recipients.
                        strDowith = get_HeadShipUser(sysParams, Form_ID, rwPC.Item("PRECESS_C_ID").ToString, ProcessType)
                        Select Case strDowith
                            Case "No*"
                                '没有分管领导
                            Case ""
                            Case Else
                                Dim procHead As New Process
                                ' The ▓-wrapped node kind is written to the process only when
                                ' Get_PROCESS_DoWith returns False.
                                If Not procHead.Get_PROCESS_DoWith(sysParams, "▓" & rwPC.Item("PROCESS_C_KIND").ToString & "▓", PROCESS_ID) Then
                                    procHead.modify_P_Dowith(sysParams, PROCESS_ID, "▓" & rwPC.Item("PROCESS_C_KIND").ToString & "▓")
                                End If
                        End Select
                    End If
                    ' IndexOf > 0 needs "end" to appear after the first character, so a code that
                    ' starts with "end" does not close the process.
                    If rwPC.Item("PRECESS_C_CODE").ToString.IndexOf("end") > 0 Then
                        '关闭流程
                        Dim PRC As New Process
                        ' Closing sets the process to F, paints the node OrangeRed and sets the
                        ' bill to CLOSE; any exception from the bill update is caught and ignored,
                        ' so the close still completes.
                        PRC.modify_P_Status(sysParams, PROCESS_ID, "F")
                        Dim Svc As New SVG
                        Svc.modifySvgAtt(sysParams, PROCESS_ID, rwPC.Item("PRECESS_C_ID").ToString, "fill", "OrangeRed", "", Form_ID, ProcessType, "F")
                        Try
                            Dim bil As New TBILL
                            bil.modify_Bill_Status(sysParams, Form_ID, "CLOSE", "", "", ProcessType, "")
                        Catch ex As Exception

                        End Try
                        ' Leaves both loops at once, so later nodes in the same pass are not
                        ' processed.
                        Exit While
                    End If

                    ' The node's own ID is passed as both the condition group ID and the node ID,
                    ' so conditions and results are looked up by node ID.
                    Engine_CONDITION_RESULT(sysParams, rwPC.Item("PRECESS_C_ID").ToString, rwPC.Item("PRECESS_C_ID").ToString, PROCESS_ID, Form_ID, rwPC.Item("PROCESS_C_KIND").ToString, strDowith, rwPC.Item("PROCESS_C_TYPE").ToString, ProcessType)
                    ' One executed node is enough for the method to return once this pass ends.
                    strExcuted = True
                Else
                    '记录不执行的结点
                    Refuse &= "'" & Replace(rwPC.Item("PRECESS_C_CODE").ToString, "'", "''") & "',"
                End If
            Next

            ' Example: if the begin successors A and B both already have a status, Refuse becomes
            ' ('A','B') and the next query fetches the nodes whose up edge is A or B.
            If Not strExcuted Then
                '未找到执行路径,说明转向结束
                If Refuse <> "" Then
                    ' Drops the trailing comma before wrapping the list in parentheses for the IN
                    ' clause.
                    Refuse = Left(Refuse, Refuse.Length - 1)
                    Refuse = "(" & Refuse & ")"
                    dstPC = Common.GetDataSet(sysParams, "SELECT * FROM TWFE_PROCESS_CONTENT where precess_c_code in(SELECT process_c_e_down FROM TWFE_PROCESS_CONTENT WHERE(PROCESS_C_E_UP in" & Refuse & ")) and precess_c_precess_id='" & Replace(PROCESS_ID, "'", "''") & "'", "", "", "", "")
                Else
                    Return
                End If
            Else
                Return
            End If
            ' Cleared so that each pass collects only its own refused nodes.
            Refuse = ""
        End While
    End Sub
    ''' <summary>
    ''' Returns "OK" when the node has headships configured and one of them is the parent of the
    ''' bill's headship, "NO" when headships are configured but none matches, and an empty string
    ''' when the node has none.
    ''' </summary>
    Private Function get_HeadShipCheck(ByVal sysParams As String(), ByVal PCID As String, ByVal FormID As String) As String
        Dim dstHS As DataSet
        Dim tmpHS As TWFE_PC_HEADSHIP
        Dim strSqlGroup As String = "SELECT PC_HEADSHIP_HS_ID FROM TWFE_PC_HEADSHIP WHERE (PC_HEADSHIP_PC_ID = '" & Replace(PCID, "'", "''") & "' and PC_HEADSHIP_HS_ID in(SELECT HEADSHIP_PARENT_HEADSHIP FROM THEADSHIP WHERE (HEADSHIP_ID IN (SELECT BILL_HEADSHIP FROM TBILL where BILL_ID='" & Replace(FormID, "'", "''") & "'))))"
        get_HeadShipCheck = ""
        tmpHS = New TWFE_PC_HEADSHIP
        dstHS = tmpHS.Get_PC_THEADSHIP(sysParams, PCID)
        If dstHS.Tables(0).Rows.Count > 0 Then
            Dim dstTemp As DataSet = Common.GetDataSet(sysParams, strSqlGroup, "", "", "", "")
            If dstTemp.Tables(0).Rows.Count > 0 Then
                get_HeadShipCheck = "OK"
                Return get_HeadShipCheck
            Else
                get_HeadShipCheck = "NO"
                Return get_HeadShipCheck
            End If
        Else
            get_HeadShipCheck = ""
            Return get_HeadShipCheck
        End If
    End Function
    ''' <summary>
    ''' Folds the group's condition rows left to right into BOO, which starts as True. Each row's
    ''' SQL counts as true when it returns at least one row. A relation of "and" ANDs that result
    ''' in, and anything else ORs it. Example: rows (true, and) then (false, or) give True And True
    ''' = True, then False Or True = True. An empty group is True.
    ''' </summary>
    Public Function boo_CONDITION_LIST(ByVal sysParams As String(), ByVal CG_ID As String, ByVal PROCESS_C_ID As String, ByVal PROCESS_ID As String, ByVal Form_ID As String) As Boolean
        Dim dstCon As DataSet
        Dim BOO As Boolean = True
        Dim BOOValue As Boolean = False
        Dim ConLi As New ConditionList
        dstCon = ConLi.Get_CONDITION_LIST(sysParams, CG_ID, "")
        If dstCon.Tables(0).Rows.Count > 0 Then
            Dim rwPC As DataRow = dstCon.Tables(0).Rows(0)
            For Each rwPC In dstCon.Tables(0).Rows
                Dim AComm As New Common
                ' G_FORM_ID in the stored SQL is replaced textually by the form ID, with quotes
                ' doubled.
                Dim strSQL As String = Replace(rwPC.Item("CONDITION_L_VALUE").ToString, "G_FORM_ID", Replace(Form_ID, "'", "''"))
                Dim dstTemp As DataSet = Common.GetDataSet(sysParams, strSQL, "", "", "", "")
                If dstTemp.Tables(0).Rows.Count > 0 Then
                    BOOValue = True
                Else
                    BOOValue = False
                End If
                ' The comparison is exact and case-sensitive, so "AND" is treated as OR; because
                ' BOO starts True, a first row that ORs always gives True.
                If rwPC.Item("CONDITION_L_RELATION").ToString = "and" Then
                    If BOOValue And BOO Then
                        BOO = True
                    Else
                        BOO = False
                    End If
                Else
                    If BOOValue Or BOO Then
                        BOO = True
                    Else
                        BOO = False
                    End If
                End If
            Next
        Else
            BOO = True
        End If

        Return BOO
    End Function
    ''' <summary>
    ''' 条件结果,添加任务或修改状态
    ''' </summary>
    ''' <param name="sysParams"></param>
    ''' <param name="CG_ID"></param>
    ''' <param name="PROCESS_C_ID"></param>
    ''' <param name="PROCESS_ID"></param>
    ''' <param name="Form_ID"></param>
    ''' <param name="PROCESS_C_KIND"></param>
    ''' <param name="PROCESS_C_TYPE"></param>
    ''' <remarks></remarks>
    Public Sub Engine_CONDITION_RESULT(ByVal sysParams As String(), ByVal CG_ID As String, ByVal PROCESS_C_ID As String, ByVal PROCESS_ID As String, ByVal Form_ID As String, ByVal PROCESS_C_KIND As String, ByVal strDowith As String, ByVal PROCESS_C_TYPE As String, ByVal ProcessType As String)
        ' Handles each result row of the group by its status. An empty status may create a task
        ' and sets the row to D. D checks the task outcome. F marks the node finished.
        Dim candata As New ConditionResult
        Dim dst As DataSet = candata.Get_CONDITION_RESULT(sysParams, CG_ID)
        Dim Str As String = ""
        Dim StrMail As String = ""
        Dim Users As String() = Nothing
        Dim StrUsers As String = ""
        Dim StrDowiths As String = ""
        Dim sv As New SVG
        If dst.Tables(0).Rows.Count > 0 Then
            Dim rwCR As DataRow = dst.Tables(0).Rows(0)
            For Each rwCR In dst.Tables(0).Rows
                Debug.Print(rwCR.Item("CONDITION_R_STATUS").ToString)
                Select Case rwCR.Item("CONDITION_R_STATUS").ToString
                    Case ""
                        Dim procont As New Process_Content
                        ' Param is the upstream node ID; when it is set, the action lookup's
                        ' Boolean must match strBOORESet as text, otherwise strBOORESet is cleared
                        ' and the node is treated as not taken.
                        Dim Param As String = procont.Get_PC_UPID(sysParams, PROCESS_C_ID)
                        Dim BOORE As Boolean = boo_CONDITION_LIST(sysParams, CG_ID, PROCESS_C_ID, PROCESS_ID, Form_ID)
                        Dim strBOORE As String = BOORE.ToString
                        Dim strBOORESet As String = strBOORE
                        Dim strBOORECond As String = ""
                        If Param <> "" Then
                            Dim title As New TWFE_ACTION
                            Dim RESULT As Boolean = title.Get_TWFE_ACTIONValue(sysParams, Param, strBOORESet, strBOORECond, StrMail)
                            If RESULT.ToString <> strBOORESet Then
                                strBOORESet = ""
                            End If
                        End If
                        ' With no upstream ID, strBOORESet stays "True" or "False", and both are
                        ' non-empty, so a false condition list alone does not skip the node.
                        If strBOORESet <> "" Then
                            If strBOORECond = "" Then
                                ' The default action list holds the codes A and NA, the same codes
                                ' Get_TaskStatus is checked against in the D branch.
                                strBOORECond = "▓A▓▓NA▓"
                            End If
                            Dim TSK As New Task
                            StrUsers = ""
                            StrDowiths = ""
                            ' getMemberUser always returns "headships◆users", so the split always
                            ' yields index 1, and an empty side is an empty string.
                            Users = getMemberUser(sysParams, rwCR.Item("CONDITION_R_M_ROLE").ToString, rwCR.Item("CONDITION_R_M_USER").ToString, rwCR.Item("CONDITION_R_M_SQL").ToString, rwCR.Item("CONDITION_R_M_OTHER").ToString, Form_ID).Split("◆")
                            StrDowiths = Users(0)
                            StrUsers = Users(1)
                            Debug.Print(StrUsers)
                            ' A headship resolved by the caller replaces the configured headship
                            ' recipients entirely.
                            If strDowith <> "" And strDowith <> "No*" Then
                                StrDowiths = "▓" & strDowith & "▓"
                            End If
                            ' With no recipients at all, the node is marked I, painted LightGray,
                            ' and the method exits, leaving the remaining result rows untouched.
                            If StrUsers <> "" Or StrDowiths <> "" Then
                                ' Str holds the value returned for the new task and is reused in
                                ' the mail subject and SVG text; sysParams needs at least six
                                ' elements because index 5 is read.
                                Str = TSK.Add_TASK(sysParams, PROCESS_ID, CG_ID, rwCR.Item("CONDITION_R_ID").ToString, Form_ID, "", PROCESS_C_KIND, "N", "0", "", "", StrUsers, StrDowiths, "", Now.ToString, "0", strBOORECond, "", "", sysParams(0), sysParams(5), "")
                                '审批转向物料单,使物料单指向下个用户
                                Try
                                    Dim bil As New TBILL
                                    bil.modify_Bill_Status(sysParams, Form_ID, PROCESS_C_KIND, PROCESS_C_TYPE, StrDowiths, ProcessType, "")
                                Catch ex As Exception

                                End Try
                            Else
                                Dim prcCon As New Process_Content
                                prcCon.modify_PC_Status(sysParams, CG_ID, "I")
                                sv.modifySvgAtt(sysParams, PROCESS_ID, PROCESS_C_ID, "fill", "LightGray", Str, Form_ID, ProcessType, "I")
                                Exit Sub
                            End If
                            ' StrMail is passed to the action lookup and compared after it; when
                            ' non-empty it becomes the mail body, sent from the smtp.email setting
                            ' to every recipient's address.
                            If StrMail <> "" Then
                                '发送邮件通知任务
                                Dim SendMail As New Mail_Sendlist
                                SendMail.Add_MAIL_SENDLIST(sysParams, Config.Singleton.GetValue("smtp.email", ""), getMemberUserMail(sysParams, StrDowiths, StrUsers), "", "", "", 0, "N", "新审批任务 [" & Str & "]", 0, "gb2312", "", StrMail, "", "", "", "")
                            End If
                            ' A second mail, built from the row's template by get_MailContent, is
                            ' sent when the flag is Y, so both mails can go out for one task.
                            If rwCR.Item("CONDITION_R_MAIL_AUDIT").ToString = "Y" Then
                                '发送邮件通知任务
                                Dim SendMail As New Mail_Sendlist
                                SendMail.Add_MAIL_SENDLIST(sysParams, Config.Singleton.GetValue("smtp.email", ""), getMemberUserMail(sysParams, StrDowiths, StrUsers), "", "", "", 0, "N", "新审批任务 [" & Str & "]", 0, "gb2312", "", get_MailContent(sysParams, rwCR.Item("CONDITION_R_MAIL_ACONTENT").ToString, Form_ID, Str, rwCR.Item("CONDITION_R_FORMID_FIELD").ToString, rwCR.Item("CONDITION_R_FORM_FIELD").ToString, rwCR.Item("CONDITION_R_FORM_TABLE").ToString), "", "", "", "")
                            End If
                            ' Setting D makes the next pass check the task outcome instead of
                            ' creating another task.
                            candata.modify_CR_STATUS(sysParams, rwCR.Item("CONDITION_R_ID").ToString, "D")
                            sv.modifySvgAtt(sysParams, PROCESS_ID, PROCESS_C_ID, "fill", "yellow", Str, Form_ID, ProcessType, "D")
                        Else
                            Dim prcCon As New Process_Content
                            prcCon.modify_PC_Status(sysParams, CG_ID, "I")
                            sv.modifySvgAtt(sysParams, PROCESS_ID, PROCESS_C_ID, "fill", "LightGray", "", Form_ID, ProcessType, "I")
                        End If

                        '添加任务
                    Case "D"

                        Dim TSK As New Task
                        Dim strTaskInfo As String = ""
                        ' A moves the node to F and paints it Lime. NA finishes the whole process,
                        ' paints it OrangeRed and sets the bill to NO with -1. Any other status
                        ' leaves everything as it is, so a later pass checks again.
                        Dim sta As String = TSK.Get_TaskStatus(sysParams, rwCR.Item("CONDITION_R_ID").ToString, strTaskInfo)
                        If sta = "A" Then
                            Dim prcCon As New Process_Content
                            prcCon.modify_PC_Status(sysParams, CG_ID, "F")
                            sv.modifySvgAtt(sysParams, PROCESS_ID, PROCESS_C_ID, "fill", "Lime", strTaskInfo, Form_ID, ProcessType, "A")
                        ElseIf sta = "NA" Then
                            Dim prcc As New Process
                            prcc.modify_P_Status(sysParams, PROCESS_ID, "F")
                            sv.modifySvgAtt(sysParams, PROCESS_ID, PROCESS_C_ID, "fill", "OrangeRed", strTaskInfo, Form_ID, ProcessType, "NA")
                            Try
                                Dim bil As New TBILL
                                bil.modify_Bill_Status(sysParams, Form_ID, "NO", "-1", "", ProcessType, "")
                            Catch ex As Exception

                            End Try
                        End If
                    Case "F"
                        Dim prcCon As New Process_Content
                        ' Only the node status is updated; no diagram or bill change happens here.
                        prcCon.modify_PC_Status(sysParams, CG_ID, "F")
                        '任务已完成,即审批完成
                    Case Else

                End Select
            Next
        End If
    End Sub
    ''' <summary>
    ''' Fills four fixed placeholders in the mail template: the task ID, empty opinion and result
    ''' slots, and the form content from Common.getFormContent. A template without a placeholder
    ''' keeps that part unchanged.
    ''' </summary>
    Private Function get_MailContent(ByVal sysParams As String(), ByVal strMail As String, ByVal strFormID As String, ByVal strTaskID As String, ByVal strFormFiled As String, ByVal strFiled As String, ByVal strTable As String) As String
        Dim strMKContent As String = ""
        strMKContent = Replace(strMail, "[任务编号][/任务编号]", "<任务编号>[TaskID]" & strTaskID & "[/TaskID]</任务编号>")
        strMKContent = Replace(strMKContent, "[审批意见][/审批意见]", "<审批意见>[审批意见] [/审批意见]</审批意见>")
        strMKContent = Replace(strMKContent, "[审批结果][/审批结果]", "<审批结果>[审批结果] [/审批结果]</审批结果>")
        strMKContent = Replace(strMKContent, "[表单内容][/表单内容]", "<表单内容>[表单内容]<br>" & Common.getFormContent(sysParams, strFormID, strFormFiled, strFiled, strTable) & "[/表单内容]</表单内容>")

        Return strMKContent
    End Function
    ''' <summary>
    ''' Builds "headships◆users". Each non-empty SQL has G_FORM_ID replaced, and the first column of
    ''' each returned row is appended wrapped in ▓. Example: headship "▓H1▓" plus a query returning
    ''' H2 gives "▓H1▓▓H2▓◆" when the user part is empty.
    ''' </summary>
    Public Function getMemberUser(ByVal sysParams As String(), ByVal strHeadship As String, ByVal strUser As String, ByVal strSQLHS As String, ByVal strSQLUser As String, ByVal FormID As String) As String
        Dim strWhere As String = ""
        Dim sqlWhere As String = ""
        Dim strReturn As String = ""
        If strSQLHS <> "" Then
            strSQLHS = Replace(strSQLHS, "G_FORM_ID", Replace(FormID, "'", "''"))
            Dim dstUser As DataSet = Common.GetDataSet(sysParams, strSQLHS, "", "", "", "")
            If dstUser.Tables(0).Rows.Count > 0 Then
                Dim rwUser As DataRow = dstUser.Tables(0).Rows(0)
                For Each rwUser In dstUser.Tables(0).Rows
                    strHeadship = strHeadship & "▓" & rwUser(0).ToString & "▓"
                Next
            End If
        End If

        If strSQLUser <> "" Then
            strSQLUser = Replace(strSQLUser, "G_FORM_ID", Replace(FormID, "'", "''"))
            Dim dstUser As DataSet = Common.GetDataSet(sysParams, strSQLUser, "", "", "", "")
            If dstUser.Tables(0).Rows.Count > 0 Then
                Dim rwUser As DataRow = dstUser.Tables(0).Rows(0)
                For Each rwUser In dstUser.Tables(0).Rows
                    strUser = strUser & "▓" & rwUser(0).ToString & "▓"
                Next
            End If
        End If

        strReturn = strHeadship & "◆" & strUser
        Return strReturn
    End Function
    ''' <summary>
    ''' Turns the ▓-delimited headship and user lists into quoted IN lists and joins the USER_EMAIL
    ''' values, each followed by ";". Example: "▓H1▓▓H2▓" collapses to "▓H1▓H2▓", splits to H1 and
    ''' H2, and becomes ('H1','H2').
    ''' </summary>
    Public Function getMemberUserMail(ByVal sysParams As String(), ByVal strHS As String, ByVal strUser As String) As String
        Dim Str As String = ""
        Dim strWhere As String = ""
        Dim strReturn As String = ""
        Dim strCon As String() = Nothing

        If Not strHS = "" Then
            strHS = Replace(strHS, "▓▓", "▓")
            strCon = strHS.Split(New Char() {"▓"c}, StringSplitOptions.RemoveEmptyEntries)
            strHS = ""
            For Each s As String In strCon
                strHS = strHS & "'" & Replace(s, "'", "''") & "',"
            Next
            If strHS <> "" Then
                strHS = Left(strHS, strHS.Length - 1)
                strHS = "(" & strHS & ")"
            End If
            ' A list made only of delimiters leaves the string empty, and the user lookup is
            ' skipped.
            If strHS.Trim <> "" Then
                Dim usr As New User
                ' The headship list goes as the second argument of Get_USER, while the user list
                ' below goes as the first.
                Dim dst As DataSet = usr.Get_USER(sysParams, "", strHS)
                If dst.Tables(0).Rows.Count > 0 Then
                    Dim rw As DataRow = dst.Tables(0).Rows(0)
                    For Each rw In dst.Tables(0).Rows
                        Str &= rw("USER_EMAIL").ToString & ";"
                    Next
                End If
            End If
        End If
        If Not strUser = "" Then
            strUser = Replace(strUser, "▓▓", "▓")
            strCon = strUser.Split(New Char() {"▓"c}, StringSplitOptions.RemoveEmptyEntries)
            strUser = ""
            For Each s As String In strCon
                strUser = strUser & "'" & Replace(s, "'", "''") & "',"
            Next
            If strUser <> "" Then
                strUser = Left(strUser, strUser.Length - 1)
                strUser = "(" & strUser & ")"
            End If
            If strUser.Trim <> "" Then
                Dim usr As New User
                Dim dst As DataSet = usr.Get_USER(sysParams, strUser, "")
                If dst.Tables(0).Rows.Count > 0 Then
                    Dim rw As DataRow = dst.Tables(0).Rows(0)
                    For Each rw In dst.Tables(0).Rows
                        Str &= rw("USER_EMAIL").ToString & ";"
                    Next
                End If
            End If
        End If
        Return Str
    End Function
    ''' <summary>
    ''' Process type P reads the form's headship under the key IVC, and every other type uses HS.
    ''' The climb starts at that headship's parent and keeps going up until the value appears in the
    ''' node's ▓-split list or becomes empty. Example: form headship X, parent Y, grandparent Z, and
    ''' list "▓Z▓": Y is not found, so Z is returned.
    ''' </summary>
    Private Function get_HeadShipUser(ByVal sysParams As String(), ByVal FormID As String, ByVal PCID As String, ByVal ProcessType As String) As String
        Dim dstHS As THEADSHIP
        Dim strHS As String
        Dim tmpHS As TWFE_PC_HEADSHIP
        Dim Str As String = ""
        Dim strCon As String() = Nothing
        Dim strTemp As String = ""
        Dim strHSRe As String = ""
        Dim bill As New TBILL
        Select Case ProcessType
            Case "P"
                Str = bill.Get_FormHeadShip(sysParams, FormID, "IVC")
            Case Else
                Str = bill.Get_FormHeadShip(sysParams, FormID, "HS")
        End Select
        tmpHS = New TWFE_PC_HEADSHIP
        strHS = tmpHS.Get_PC_THEADSHIP_LIST(sysParams, PCID)
        ' A node without a headship list returns "No*", which the caller treats as no supervising
        ' headship.
        If strHS.Trim = "" Then
            get_HeadShipUser = "No*"
            Return get_HeadShipUser
        Else
            strCon = tmpHS.Get_PC_THEADSHIP_LIST(sysParams, PCID).Split("▓")
            strHSRe = ""
            dstHS = New THEADSHIP
            strHSRe = dstHS.Get_UpHEADSHIP(sysParams, Str)
            Do While Array.IndexOf(Of String)(strCon, strHSRe) = -1
                strHSRe = dstHS.Get_UpHEADSHIP(sysParams, strHSRe)
                ' Reaching the top of the chain ends the climb, and the empty string is returned.
                If strHSRe = "" Then
                    Exit Do
                End If
            Loop
            strTemp = strHSRe

            get_HeadShipUser = strTemp
            Return get_HeadShipUser
        End If
    End Function

End Class
