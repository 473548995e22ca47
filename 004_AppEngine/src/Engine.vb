Imports System.Xml
Imports DBBase

''' <summary>
''' Batch workflow engine over the TBILL and TWFE_TASK tables. getFormTask starts processes for new
''' bills, getTaskImage releases tasks that were waiting for a scanned image, and getTaskList moves
''' open tasks forward through dowithTask, getNextTask and nextTaskContent. Column writes go to
''' AppDB as string arrays, where each entry is a column name and its value joined by 〓. Member
''' lists are ids wrapped in ▓ marks, such as "▓H1▓▓H2▓".
''' </summary>
Public Class Engine

    Private mBooTaskImage As Boolean = False

    ''' <summary>
    ''' Picks up to 100 bills flagged NEW that have an audit type other than '0000' and no TWFE_TASK
    ''' row yet, in random order through NEWID(), and passes each one to getBillProcess to create
    ''' its first tasks. Returns True when the batch finishes. A failure in the query is logged and
    ''' returns False; the bills still have no task, so a later call selects them again.
    ''' </summary>
    Public Function getFormTask(ByVal sysParams() As String) As Boolean
        Dim boo As Boolean = False
        Try
            Dim sql As String = _
            "SELECT top 100 BILL_ID,BILL_BARCODE,BILL_AUDIT_TYPE,BILL_SITE,BILL_HS_SYSTEM,BILL_SIGN_TYPE " & _
            "FROM TBILL " & _
           "WHERE BILL_AUDIT_TYPE<>'0000' and (BILL_FLAG = 'NEW') AND " & _
            "(BILL_ID NOT IN (SELECT TASK_FORM_ID  FROM TWFE_TASK)) order by NEWID() "

            Dim A_DS As DataSet = AppDB.getDataSet(sysParams, sql)

            If A_DS.Tables(0).Rows.Count > 0 Then
                Dim A_DR As DataRow = A_DS.Tables(0).Rows(0)
                ' Bills are handled one at a time. getBillProcess logs and swallows its own
                ' errors, so one failing bill does not stop the rest of the batch.
                For Each A_DR In A_DS.Tables(0).Rows
                    getBillProcess(sysParams, A_DR("BILL_ID").ToString(), _
                       A_DR("BILL_AUDIT_TYPE").ToString(), _
                       A_DR("BILL_SITE").ToString(), _
                       A_DR("BILL_HS_SYSTEM").ToString(), _
                       A_DR("BILL_BARCODE").ToString(), _
                       A_DR("BILL_SIGN_TYPE").ToString)
                    System.Threading.Thread.Sleep(10)
                Next
            End If
            System.Threading.Thread.Sleep(100)
            boo = True
        Catch ex As Exception
            ApplicationLog.WriteToFile(sysParams, ex, "getFormTask")
        End Try
        Return boo
    End Function


    ''' <summary>
    ''' Looks up active process definitions (BPROCESS_FLAG 1) whose BPROCESS_FORM_TYPE contains the
    ''' bill's audit type between ▓ marks, so audit type X matches a list such as "▓Y▓▓X▓". A
    ''' matched definition becomes a TWFE_TASK row in SP_PCMIAN, seven column〓value strings per row,
    ''' and the whole array is inserted with a single AppDB.AddNew call. When nothing matches,
    ''' nothing is inserted, so the bill stays eligible for getFormTask.
    ''' </summary>
    Private Sub getBillProcess(ByVal sysParams() As String, ByVal BILL_ID As String, ByVal BILL_AUDIT_TYPE As String, ByVal Site As String, ByVal HSS As String, ByVal BILL_BARCODE As String, ByVal BILL_SIGN_TYPE As String)
        Try
            Dim sql As String = _
                "SELECT BPROCESS_ID,BPROCESS_TYPE,BPROCESS_CONTENT,BPROCESS_SITE_ID,BPROCESS_HSSYSTEM_ID " & _
                        "FROM TWBS_PROCESS WHERE (BPROCESS_FORM_TYPE LIKE '%▓" & BILL_AUDIT_TYPE & "▓%') " & _
                        "AND (BPROCESS_FLAG = 1) "
            Dim A_DS As DataSet = AppDB.getDataSet(sysParams, sql)
            If A_DS.Tables(0).Rows.Count > 0 Then
                Dim A_DR As DataRow = A_DS.Tables(0).Rows(0)
                ' The array has one row per matched definition and seven columns. iptc counts the
                ' rows actually filled, and it can end below the row count when the P branch
                ' reuses an existing task instead of adding one.
                Dim SP_PCMIAN(A_DS.Tables(0).Rows.Count - 1, 6) As String

                Dim iptc As Integer = 0
                For Each A_DR In A_DS.Tables(0).Rows
                    ' For a type P process, the code checks whether another bill with the same
                    ' barcode already owns a task. If so, that bill's P tasks are moved to this
                    ' bill by rewriting TASK_FORM_ID instead of starting a new task. Only the
                    ' first matching row's BILL_ID is used for the rewrite.
                    If A_DR("BPROCESS_TYPE").ToString = "P" Then
                        Dim sqlP As String = "SELECT TASK_ID, BILL_ID, BILL_BARCODE FROM TWFE_TASK LEFT OUTER JOIN " & _
                                                        "TBILL ON TWFE_TASK.TASK_FORM_ID = TBILL.BILL_ID WHERE (TBILL.BILL_ID <> '" & _
                                                        SqlLiteral(BILL_ID) & "') AND (TBILL.BILL_BARCODE = '" & SqlLiteral(BILL_BARCODE) & "')"
                        Dim ds_one_yy_return As DataSet = AppDB.getDataSet(sysParams, sqlP)
                        If ds_one_yy_return.Tables(0).Rows.Count > 0 Then
                            Dim sql_yy_update As String = "UPDATE TWFE_TASK SET TASK_FORM_ID = '" & BILL_ID & "' " & _
                            " WHERE (TASK_FORM_ID = '" & ds_one_yy_return.Tables(0).Rows(0)("BILL_ID").ToString & "') AND (TASK_PROCESS_TYPE = 'P')"
                            DbUtil.ExecuteSql(sysParams, sql_yy_update)
                        Else
                            ' No earlier bill with this barcode has a task, so a fresh P task row
                            ' is filled, carrying the process SVG as its starting diagram together
                            ' with the bill's site and HSS.
                            SP_PCMIAN(iptc, 0) = "TASK_PROCESS_ID〓" & A_DR("BPROCESS_ID").ToString
                            SP_PCMIAN(iptc, 1) = "TASK_FORM_ID〓" & BILL_ID
                            SP_PCMIAN(iptc, 2) = "TASK_STARTTIME〓" & Now.ToString
                            SP_PCMIAN(iptc, 3) = "TASK_PROCESS_TYPE〓" & A_DR("BPROCESS_TYPE").ToString
                            SP_PCMIAN(iptc, 4) = "TASK_SVG〓" & A_DR("BPROCESS_CONTENT").ToString
                            SP_PCMIAN(iptc, 5) = "TASK_SITE〓" & Site
                            SP_PCMIAN(iptc, 6) = "TASK_HSS〓" & HSS
                            iptc += 1
                        End If
                    Else
                        Select Case BILL_SIGN_TYPE
                            ' An AUTO-signed bill gets a task row with TASK_FLAG 1 in place of the
                            ' SVG column, and the bill is set to CLOSE at once. getTaskList only
                            ' selects flag-1 tasks whose image flag is 2, so this row is not
                            ' driven through approval.
                            Case "AUTO"
                                SP_PCMIAN(iptc, 0) = "TASK_PROCESS_ID〓" & A_DR("BPROCESS_ID").ToString
                                SP_PCMIAN(iptc, 1) = "TASK_FORM_ID〓" & BILL_ID
                                SP_PCMIAN(iptc, 2) = "TASK_STARTTIME〓" & Now.ToString
                                SP_PCMIAN(iptc, 3) = "TASK_PROCESS_TYPE〓" & A_DR("BPROCESS_TYPE").ToString
                                SP_PCMIAN(iptc, 4) = "TASK_FLAG〓1"
                                SP_PCMIAN(iptc, 5) = "TASK_SITE〓" & Site
                                SP_PCMIAN(iptc, 6) = "TASK_HSS〓" & HSS
                                iptc += 1

                                Dim sql_sign As String = "update tbill set BILL_FLAG ='CLOSE' where bill_id='" & BILL_ID & "'"
                                AppDB.getDataSet(sysParams, sql_sign)
                            ' Other sign types start with the process SVG and set no TASK_FLAG
                            ' column in the row.
                            Case Else
                                SP_PCMIAN(iptc, 0) = "TASK_PROCESS_ID〓" & A_DR("BPROCESS_ID").ToString
                                SP_PCMIAN(iptc, 1) = "TASK_FORM_ID〓" & BILL_ID
                                SP_PCMIAN(iptc, 2) = "TASK_STARTTIME〓" & Now.ToString
                                SP_PCMIAN(iptc, 3) = "TASK_PROCESS_TYPE〓" & A_DR("BPROCESS_TYPE").ToString
                                SP_PCMIAN(iptc, 4) = "TASK_SVG〓" & A_DR("BPROCESS_CONTENT").ToString
                                SP_PCMIAN(iptc, 5) = "TASK_SITE〓" & Site
                                SP_PCMIAN(iptc, 6) = "TASK_HSS〓" & HSS
                                iptc += 1
                        End Select

                    End If
                Next

                ' The insert runs after the loop. If building the rows fails, nothing is inserted
                ' for this bill, but a P reassignment UPDATE already run above stays in effect.
                AppDB.AddNew(sysParams, "TWFE_TASK", "TASK_ID", SP_PCMIAN, True)
                System.Threading.Thread.Sleep(10)

            End If

        Catch ex As Exception
            ApplicationLog.WriteToFile(sysParams, ex, "getBillProcess")
        End Try
    End Sub

    ''' <summary>
    ''' Finds tasks parked for an image (TASK_IMAGE_FLAG 1, set by getNextTask when the bill had no
    ''' TBILL_IMAGE row) whose status is not N and whose bill now has an image row for its barcode,
    ''' and sets their flag to 2. Returns True even when an error was logged.
    ''' </summary>
    Public Function getTaskImage(ByVal sysParams() As String) As Boolean
        Try

            Dim sql As String = _
             "SELECT BI_BILL_BARCODE,TASK_FORM_ID,TASK_ID FROM TWFE_TASK LEFT OUTER JOIN TBILL ON TWFE_TASK.TASK_FORM_ID = TBILL.BILL_ID " & _
             "LEFT OUTER JOIN TBILL_IMAGE ON TBILL.BILL_BARCODE = TBILL_IMAGE.BI_BILL_BARCODE WHERE " & _
             "(TWFE_TASK.TASK_IMAGE_FLAG = 1 AND TWFE_TASK.TASK_STATUS <> 'N') AND (TBILL_IMAGE.BI_BILL_BARCODE IS NOT NULL)"

            Dim A_DS As DataSet = AppDB.getDataSet(sysParams, sql)
            If A_DS.Tables(0).Rows.Count > 0 Then
                Dim A_DR As DataRow = A_DS.Tables(0).Rows(0)

                For Each A_DR In A_DS.Tables(0).Rows
                    ' Only the image flag changes. TASK_FLAG is left as it is, so getTaskList's
                    ' (TASK_IMAGE_FLAG=2 and TASK_FLAG<>1) branch selects the task again.
                    Dim SF_ID() As String = New String() {"TASK_IMAGE_FLAG〓2"}
                    AppDB.UpdateData(sysParams, "TWFE_TASK", "TASK_ID", A_DR("TASK_ID").ToString, False, SF_ID)
                    System.Threading.Thread.Sleep(5)
                Next
            End If
        Catch ex As Exception
            ApplicationLog.WriteToFile(sysParams, ex, "getTaskImage")
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Takes up to 100 open tasks in random order: those with TASK_FLAG 0 that are not waiting for
    ''' an image, and those released from the image wait (flag 2) that are not finished. Free tasks
    ''' (process id "0000", as created by makeFreeTask) of kind CASH or JZ are settled through
    ''' makeFreeTask. Other tasks with an empty status start their flow through getNextTask, and any
    ''' set status goes to dowithTask. The single catch sits outside the loop, so an exception
    ''' raised here on one row ends the batch, and the remaining rows wait for the next call.
    ''' </summary>
    Public Function getTaskList(ByVal sysParams() As String, ByVal G_WS As localhost.WebService) As Boolean
        Try

            Dim sql As String = _
            "SELECT top 100 TASK_HEADSHIP,TASK_IMAGE_FLAG,TASK_DOWITH,TASK_STATUS,TASK_ID,TASK_PROCESS_ID,TASK_FORM_ID,TASK_PROCESS_TYPE," & _
            "TASK_CONDTION_G_ID,TASK_STARTTIME,TASK_LAST_DATETIME,TASK_SITE,TASK_HSS,TASK_KIND FROM TWFE_TASK WHERE ((TASK_FLAG=0 and TASK_IMAGE_FLAG<>1) or (TASK_IMAGE_FLAG=2 and TASK_FLAG<>1)) order by NEWID() "

            Dim A_DS As DataSet = AppDB.getDataSet(sysParams, sql)

            If A_DS.Tables(0).Rows.Count > 0 Then
                Dim A_DR As DataRow = A_DS.Tables(0).Rows(0)
                For Each A_DR In A_DS.Tables(0).Rows
                    ' "0000" marks a free task. Free tasks of other kinds, and CASH or JZ tasks
                    ' with a status other than A or NA, are left untouched. The status is
                    ' upper-cased only on this path.
                    If A_DR("TASK_PROCESS_ID").ToString = "0000" Then
                        If A_DR("TASK_KIND").ToString = "CASH" Or A_DR("TASK_KIND").ToString = "JZ" Then
                            Select Case A_DR("TASK_STATUS").ToString.ToUpper
                                Case "A" '驳回之后提交
                                    ' Status A: the bill data XML from the first row by
                                    ' BILLD_ORDER goes to makeFreeTask with iType 1 and the
                                    ' comment "完成". That call closes the running step and opens
                                    ' the next one.
                                    Dim sql_cash As String = "select BILLD_XML from TBILL_DATA where BILLD_BILL_ID='" & A_DR("TASK_FORM_ID").ToString & "' order by  BILLD_ORDER"
                                    Dim ds_cash As DataSet = AppDB.getDataSet(sysParams, sql_cash, G_WS)
                                    If ds_cash.Tables(0).Rows.Count > 0 Then
                                        Dim user_name As String = ""
                                        ' TASK_HEADSHIP holds one id between ▓ marks. For example,
                                        ' "▓H1▓" splits into "", "H1", "", and index 1 gives "H1".
                                        ' A value without ▓ throws here and ends this batch. The
                                        ' user name found for that headship is recorded as the
                                        ' auditor; if none is found, it stays empty.
                                        Dim sql_user As String = "select USER_NAME from VHEADSHIP_USERNAME where HEADSHIP_ID='" & SqlLiteral(A_DR("TASK_HEADSHIP").ToString.Split("▓"c)(1)) & "'"
                                        Dim ds_cash_user As DataSet = AppDB.getDataSet(sysParams, sql_user)
                                        If ds_cash_user.Tables(0).Rows.Count > 0 Then
                                            user_name = ds_cash_user.Tables(0).Rows(0)(0).ToString
                                        End If

                                        Dim dr_cash As DataRow = ds_cash.Tables(0).Rows(0)
                                        makeFreeTask(sysParams, dr_cash("BILLD_XML").ToString, A_DR("TASK_FORM_ID").ToString, A_DR("TASK_ID").ToString, 1, "完成", user_name)
                                    End If
                                ' Status NA repeats the same lookup but calls makeFreeTask with
                                ' iType 0 and "驳回". That marks the running step as rejected and
                                ' turns later empty steps into "中止".
                                Case "NA" '驳回
                                    Dim sql_cash_NA As String = "select BILLD_XML from TBILL_DATA where BILLD_BILL_ID='" & A_DR("TASK_FORM_ID").ToString & "' order by  BILLD_ORDER"
                                    Dim ds_cash_NA As DataSet = AppDB.getDataSet(sysParams, sql_cash_NA, G_WS)
                                    If ds_cash_NA.Tables(0).Rows.Count > 0 Then
                                        Dim user_name As String = ""
                                        Dim sql_user As String = "select USER_NAME from VHEADSHIP_USERNAME where HEADSHIP_ID='" & SqlLiteral(A_DR("TASK_HEADSHIP").ToString.Split("▓"c)(1)) & "'"
                                        Dim ds_cash_user As DataSet = AppDB.getDataSet(sysParams, sql_user)
                                        If ds_cash_user.Tables(0).Rows.Count > 0 Then
                                            user_name = ds_cash_user.Tables(0).Rows(0)(0).ToString
                                        End If

                                        Dim dr_cash As DataRow = ds_cash_NA.Tables(0).Rows(0)
                                        makeFreeTask(sysParams, dr_cash("BILLD_XML").ToString, A_DR("TASK_FORM_ID").ToString, A_DR("TASK_ID").ToString, 0, "驳回", user_name)
                                    End If
                            End Select
                        End If

                    Else
                        Select Case A_DR("TASK_STATUS").ToString
                            ' An empty status means no decision has been recorded on this task
                            ' yet.
                            Case ""
                                ' A type B task enters its process at the ADT node ("adt") when
                                ' both of these hold: the task's HSS system has the same headship
                                ' as the bill, and the process defines an ADT node. Exit Select
                                ' then skips the normal start.
                                If A_DR("TASK_PROCESS_TYPE").ToString = "B" Then
                                    Dim sqlHss As String = "select hss_id from THS_SYSTEM where hss_id='" & A_DR("TASK_HSS").ToString & "' and HSS_HEADSHIP=(SELECT BILL_HEADSHIP FROM TBILL WHERE (BILL_ID = '" & A_DR("TASK_FORM_ID").ToString & "'))"
                                    Dim dsHSs As DataSet = AppDB.getDataSet(sysParams, sqlHss)
                                    If dsHSs.Tables(0).Rows.Count > 0 Then
                                        Dim sqlB As String = "SELECT BPRECESS_C_PRECESS_ID FROM TWBS_PROCESS_CONTENT WHERE (BPRECESS_C_PRECESS_ID = '" & A_DR("TASK_PROCESS_ID").ToString & "') and  (BPROCESS_C_KIND='ADT')"
                                        Dim dsADB As DataSet = AppDB.getDataSet(sysParams, sqlB)
                                        If dsADB.Tables(0).Rows.Count > 0 Then

                                            getNextTask(sysParams, A_DR("TASK_ID").ToString, _
                                                A_DR("TASK_PROCESS_ID").ToString, A_DR("TASK_FORM_ID").ToString, _
                                            A_DR("TASK_PROCESS_TYPE").ToString, "adt", "", A_DR("TASK_LAST_DATETIME").ToString, A_DR("TASK_SITE").ToString, A_DR("TASK_HSS").ToString)
                                            Exit Select
                                        End If

                                    End If

                                End If
                                ' If any of the ADT checks fails, control reaches this call, which
                                ' starts the flow from the nodes following "begin".
                                getNextTask(sysParams, A_DR("TASK_ID").ToString, A_DR("TASK_PROCESS_ID").ToString, A_DR("TASK_FORM_ID").ToString, A_DR("TASK_PROCESS_TYPE").ToString, "new", "", A_DR("TASK_LAST_DATETIME").ToString, A_DR("TASK_SITE").ToString, A_DR("TASK_HSS").ToString)
                            ' Any non-empty status (A, NA, I, N and others) is handled by
                            ' dowithTask.
                            Case Else
                                dowithTask(sysParams, A_DR("TASK_ID").ToString, A_DR("TASK_DOWITH").ToString, A_DR("TASK_STATUS").ToString, A_DR("TASK_PROCESS_ID").ToString, A_DR("TASK_FORM_ID").ToString, _
                                            A_DR("TASK_PROCESS_TYPE").ToString, A_DR("TASK_CONDTION_G_ID").ToString, A_DR("TASK_LAST_DATETIME").ToString, A_DR("TASK_SITE").ToString, A_DR("TASK_HSS").ToString, A_DR("TASK_KIND").ToString, G_WS)
                        End Select

                    End If
                    System.Threading.Thread.Sleep(5)
                Next
            End If
        Catch ex As Exception
            ApplicationLog.WriteToFile(sysParams, ex, "getTaskList")
        End Try
        Return True
    End Function

    '驳回或者完成一张单据
    Public Function makeFreeTask(ByVal sysParams() As String, ByVal sXml As String, _
                ByVal sBill_ID As String, ByVal sTaskID As String, ByVal iType As Integer, ByVal sCOMMENTS As String, ByVal sUSER_NAME As String) As String
        ' Walks the TFREE_TASK steps under //XmlData/SaveTable in document order. The step marked
        ' "进行中..." is closed as "已处理" (iType 1) or "已驳回" (iType 0), with flag 1, comment, time and
        ' user. When approving, the next step with an empty status becomes "进行中...", gets a new
        ' "0000" task for its headship, and the bill moves to it. When no step is opened, the bill
        ' is closed (iType 1) or set to NO. The edited XML is saved back. The result is "" in
        ' every case, since the catch is empty.
        Dim rtstr As String = ""
        Try
            Dim xmlDoc As XmlDocument = New System.Xml.XmlDocument
            xmlDoc.LoadXml(sXml)
            Dim bcom As Boolean = False
            ' When the path is missing, SelectSingleNode yields Nothing and the loop throws. The
            ' empty catch then returns before any table is changed.
            Dim XNO_NODE As XmlNode = xmlDoc.SelectSingleNode("//XmlData/SaveTable")
            For Each XChildNode As XmlNode In XNO_NODE.ChildNodes
                Select Case XChildNode.LocalName.ToUpper
                    Case "TFREE_TASK"
                        Dim sFREET_STATUS As String = ""
                        For Each XLeaveNode As XmlNode In XChildNode.ChildNodes
                            Select Case XLeaveNode.LocalName.ToUpper
                                Case "FREET_STATUS"
                                    sFREET_STATUS = XLeaveNode.InnerText
                                    ' An empty status marks a step not reached yet. It becomes
                                    ' "中止" when rejecting and "进行中..." when approving, while
                                    ' sFREET_STATUS keeps the empty value so the check after the
                                    ' loop opens this step.
                                    If sFREET_STATUS.Trim = "" Then
                                        If iType = "0" Then
                                            XLeaveNode.InnerText = "中止"
                                        Else
                                            XLeaveNode.InnerText = "进行中..."
                                        End If
                                    ElseIf sFREET_STATUS.Trim = "进行中..." Then
                                        ' This is the running step. It is closed as rejected or
                                        ' handled, and the loop below fills its flag, comment, a
                                        ' yyyy-MM-dd HH:mm:ss timestamp and the auditor name.
                                        If iType = "0" Then
                                            XLeaveNode.InnerText = "已驳回"
                                        Else
                                            XLeaveNode.InnerText = "已处理"
                                        End If
                                        For Each XFreet_Finish As XmlNode In XChildNode.ChildNodes
                                            Select Case XFreet_Finish.LocalName.ToUpper
                                                Case "FREET_FLAG"
                                                    XFreet_Finish.InnerText = "1"
                                                Case "FREET_COMMENTS"
                                                    XFreet_Finish.InnerText = sCOMMENTS
                                                Case "FREET_AUDIT_DATE"
                                                    XFreet_Finish.InnerText = Format(Now(), "yyyy-MM-dd HH:mm:ss")
                                                Case "FREET_AUDIT_USER"
                                                    XFreet_Finish.InnerText = sUSER_NAME
                                            End Select
                                        Next

                                    ElseIf sFREET_STATUS.Trim = "已驳回" Then
                                        ' A step already rejected ends the scan of its own leaves.
                                        ' sFREET_STATUS then keeps "已驳回", which stops the step
                                        ' from being opened.
                                        Exit For
                                    Else
                                        ' Any other status text is treated as finished by setting
                                        ' sFREET_STATUS to "已完成", which keeps the step from being
                                        ' opened.
                                        sFREET_STATUS = "已完成"
                                    End If
                                    ' The leaf loop stops as soon as FREET_STATUS has been
                                    ' handled, so leaves after it are not read in this pass.
                                    Exit For
                            End Select
                        Next

                        ' When approving, the first step left with an empty sFREET_STATUS is
                        ' opened. The Exit For at the end of this block stops the outer loop, so
                        ' later empty steps stay as they are for the next round.
                        If sFREET_STATUS = "" And iType = 1 Then
                            Dim sFREET_HEADSHIP As String = ""
                            Dim sFREET_TYPE As String = ""
                            Dim sPROCESS_TYPE As String = ""

                            For Each XLeaveNodeSend As XmlNode In XChildNode.ChildNodes
                                Select Case XLeaveNodeSend.LocalName.ToUpper
                                    Case "FREET_HEADSHIP"
                                        sFREET_HEADSHIP = XLeaveNodeSend.InnerText
                                    Case "FREET_STATUS"
                                        Exit Select '只存储待处理单据
                                    Case "FREET_TYPE"
                                        sFREET_TYPE = XLeaveNodeSend.InnerText
                                    Case "FREET_TASK_TYPE"
                                        ' The FREET_TASK_TYPE text maps to a kind code: "业务审批" to
                                        ' APP, "出纳付款" to CASH, "财务审核" to ADT, "会计记账" to JZ.
                                        ' Anything else gives the quoted text 'NULL'. The code is
                                        ' passed to Add_TASK and becomes the bill's BILL_FLAG.
                                        Select Case XLeaveNodeSend.InnerText
                                            Case "业务审批"
                                                sPROCESS_TYPE = "APP"
                                            Case "出纳付款"
                                                sPROCESS_TYPE = "CASH"
                                            Case "财务审核"
                                                sPROCESS_TYPE = "ADT"
                                            Case "会计记账"
                                                sPROCESS_TYPE = "JZ"
                                            Case Else
                                                sPROCESS_TYPE = "'NULL'"
                                        End Select
                                    Case "FREET_CONDITION", "FREET_FLAG", "FREET_COMMENTS", "FREET_AUDIT_DATE", "FREET_AUDIT_USER"
                                        Exit Select '一律不存储
                                End Select
                            Next
                            Dim A_TASK As New TWFE_TASK
                            ' The new task uses process id "0000" and type "B", the marker
                            ' getTaskList checks to route a task back here. It also gets the
                            ' step's headship and "▓A▓▓NA▓", the same default nextTaskContent
                            ' uses. sysParams(0) and sysParams(5) are passed through, so sysParams
                            ' needs at least six entries.
                            A_TASK.Add_TASK(sysParams, "0000", "B", "", "", sBill_ID, "", sPROCESS_TYPE, "N", "0", "", "", "", sFREET_HEADSHIP, "", Now.ToString, "0", "▓A▓▓NA▓", "", sysParams(0), sysParams(5), sFREET_TYPE, "0")
                            ' The bill now points at the opened step's headship and carries its
                            ' kind as flag. The task that triggered this call is set to TASK_FLAG
                            ' 1 so getTaskList does not select it again.
                            Dim sql_B_update_bill As String = "update TBILL set BILL_CURRENT_HEADSHIP='" & SqlLiteral(sFREET_HEADSHIP) & "',BILL_FLAG='" & sPROCESS_TYPE & "' where BILL_ID='" & SqlLiteral(sBill_ID) & "'"
                            AppDB.getDataSet(sysParams, sql_B_update_bill)

                            Dim sql_B_udate_Task As String = "update TWFE_TASK set TASK_FLAG=1 where TASK_ID='" & sTaskID & "'"
                            AppDB.getDataSet(sysParams, sql_B_udate_Task)

                            Dim sql_Update_Bill_DATA As String = "select BILLD_ID from TBILL_DATA where BILLD_BILL_ID='" & sBill_ID & "' order by  BILLD_ORDER"
                            Dim ds_update As DataSet = AppDB.getDataSet(sysParams, sql_Update_Bill_DATA)

                            If ds_update.Tables(0).Rows.Count > 0 Then
                                Dim SF_ID() As String = New String() {"BILLD_XML〓" & xmlDoc.InnerXml}
                                AppDB.UpdateData(sysParams, "TBILL_DATA", "BILLD_ID", ds_update.Tables(0).Rows(0)("BILLD_ID").ToString, False, SF_ID)
                            End If
                            bcom = True
                            Exit For
                        End If
                End Select
            Next
            ' No step was opened. Approval clears the current headship and closes the bill;
            ' rejection clears it and sets BILL_FLAG to NO.
            If bcom = False Then
                If iType = 1 Then
                    Dim sql_B_update_bill As String = "update TBILL set BILL_CURRENT_HEADSHIP='',BILL_FLAG='CLOSE' where BILL_ID='" & sBill_ID & "'"
                    AppDB.getDataSet(sysParams, sql_B_update_bill)
                Else
                    Dim sql_B_update_bill As String = "update TBILL set BILL_CURRENT_HEADSHIP='',BILL_FLAG='NO' where BILL_ID='" & sBill_ID & "'"
                    AppDB.getDataSet(sysParams, sql_B_update_bill)

                End If
            End If

            ' The modified XML, including closed and "中止" steps, is written to the bill's first
            ' TBILL_DATA row by BILLD_ORDER. This happens whether or not a step was opened; when
            ' one was opened, the same write already ran inside the loop.
            Dim sql As String = "select BILLD_ID from TBILL_DATA where BILLD_BILL_ID='" & sBill_ID & "' order by  BILLD_ORDER"
            Dim ds As DataSet = AppDB.getDataSet(sysParams, sql)
            If ds.Tables(0).Rows.Count > 0 Then

                Dim SF_ID() As String = New String() {"BILLD_XML〓" & xmlDoc.InnerXml}
                AppDB.UpdateData(sysParams, "TBILL_DATA", "BILLD_ID", ds.Tables(0).Rows(0)("BILLD_ID").ToString, False, SF_ID)
            End If
            rtstr = ""
        Catch ex As Exception

        End Try
        Return rtstr
    End Function


    ''' <summary>
    ''' Returns True when the bill exists with BILL_BUDGET_POINT at least the given value. The value
    ''' goes into the SQL unquoted, so it has to be numeric text. An error yields False.
    ''' </summary>
    Private Function booBillPoint(ByVal sysParams() As String, ByVal BillID As String, ByVal BILL_BUDGET_POINT As String) As Boolean
        Dim boo As Boolean = False
        Try
            Dim sql As String = _
                "SELECT BILL_ID FROM TBILL WHERE (BILL_ID = '" & BillID & "') AND (BILL_BUDGET_POINT >=" & BILL_BUDGET_POINT & ")"
            Dim A_DS As DataSet = AppDB.getDataSet(sysParams, sql)
            If A_DS.Tables(0).Rows.Count > 0 Then
                boo = True
            End If
        Catch ex As Exception
        End Try
        Return boo
    End Function

    Private Sub dowithTask(ByVal sysParams() As String, ByVal TaskID As String, ByVal TASK_DOWITH As String, ByVal TaskStatus As String, ByVal PROCESS_ID As String, ByVal Form_ID As String, ByVal ProcessType As String, ByVal Process_C_ID As String, ByVal StartTime As String, ByVal Site As String, ByVal HSS As String, ByVal TaskKind As String, ByVal G_WS As localhost.WebService)
        Try

            Dim SF_ID(0) As String


            Dim sql As String
            sql = "SELECT TASK_ID FROM TWFE_TASK WHERE (TASK_PROCESS_ID = '" & _
            PROCESS_ID & "') AND (TASK_FORM_ID = '" & Form_ID & "') AND (TASK_STATUS = 'N') AND (TASK_TYPE IN ('S', ''))"

            Dim A_DS As DataSet = AppDB.getDataSet(sysParams, sql)
            Dim sql_One_Task_Count As String
            Select Case TaskStatus
                Case "A" '任务同意
                    ' TASK_DOWITH 2 is a one-shot rollback. The bill is closed when at most one
                    ' row with TASK_FLAG 0 remains for it (which includes this task), and the task
                    ' is finished. Exit Sub skips the mail release and the final flag update.
                    If TASK_DOWITH = 2 Then
                        '一次性回退
                        sql_One_Task_Count = "select TASK_ID from TWFE_TASK where task_form_id='" & Form_ID & "' and TASK_FLAG=0"
                        Dim one_task_count As DataSet = AppDB.getDataSet(sysParams, sql_One_Task_Count)
                        Dim sql_one_update As String = ""
                        If one_task_count.Tables(0).Rows.Count <= 1 Then
                            sql_one_update = "update TBILL set BILL_CURRENT_HEADSHIP='',BILL_FLAG='CLOSE' where BILL_ID='" & Form_ID & "'"
                            AppDB.getDataSet(sysParams, sql_one_update)
                        End If
                        sql_one_update = "update TWFE_TASK set TASK_FLAG=1 where TASK_ID='" & TaskID & "'"
                        AppDB.getDataSet(sysParams, sql_one_update)
                        Exit Sub
                    End If

                    ' Tasks at the same node are still pending, so the flow waits and only the
                    ' line colour changes. The marker is "A" when TASK_DOWITH is 0 and "AN"
                    ' otherwise.
                    If A_DS.Tables(0).Rows.Count > 0 Then
                        Select Case TASK_DOWITH
                            '1.根据任务状态获取相应流程线状态 0驳回 1同意
                            Case "0"
                                SVG.modifySvgAtt(sysParams, PROCESS_ID, Process_C_ID, "fill", "Lime", TaskID, Form_ID, ProcessType, "A", Site, HSS)
                            Case Else
                                SVG.modifySvgAtt(sysParams, PROCESS_ID, Process_C_ID, "fill", "Lime", TaskID, Form_ID, ProcessType, "AN", Site, HSS)
                        End Select
                    Else

                        '2.创建下一个节点的TASK，改变上一个节点的线状态
                        If ProcessType = "B" Then
                            Try
                                ' A type B REAUDIT task closes the bill when it is the bill's last
                                ' open task and finishes itself, then still advances below like
                                ' any other approval. Errors here are swallowed, so the advance
                                ' runs anyway.
                                Select Case TaskKind
                                    Case "REAUDIT" '重新审批，一次性回退中 才做
                                        '重新获取单据的当前审批岗位，关闭单据。
                                        Dim sql_reaudit_count As String = "select TASK_ID from TWFE_TASK where task_form_id='" & Form_ID & "' and TASK_FLAG=0"
                                        Dim ds_reaudit_count As DataSet = AppDB.getDataSet(sysParams, sql_reaudit_count)
                                        Dim sql_reaudit_update As String = ""
                                        If ds_reaudit_count.Tables(0).Rows.Count <= 1 Then
                                            sql_reaudit_update = "update TBILL set BILL_CURRENT_HEADSHIP='',BILL_FLAG='CLOSE' where BILL_ID='" & Form_ID & "'"
                                            AppDB.getDataSet(sysParams, sql_reaudit_update)
                                        End If
                                        sql_reaudit_update = "update TWFE_TASK set TASK_FLAG=1 where TASK_ID='" & TaskID & "'"
                                        AppDB.getDataSet(sysParams, sql_reaudit_update)
                                End Select
                            Catch ex As Exception

                            End Try

                        End If

                        ' The line turns Lime, and getNextTask runs with an empty mode, which
                        ' follows the edges leaving Process_C_ID, the task's TASK_CONDTION_G_ID.
                        SVG.modifySvgAtt(sysParams, PROCESS_ID, Process_C_ID, "fill", "Lime", TaskID, Form_ID, ProcessType, "A", Site, HSS)
                        getNextTask(sysParams, TaskID, PROCESS_ID, Form_ID, ProcessType, "", Process_C_ID, StartTime, Site, HSS)
                    End If
                Case "NA" '驳回
                    ' Rejection gives each pending task TASK_FLAG 2, which takes it out of
                    ' getTaskList's TASK_FLAG=0 selection. The line is painted OrangeRed once per
                    ' pending task and once more below.
                    If A_DS.Tables(0).Rows.Count > 0 Then
                        Dim A_DR As DataRow = A_DS.Tables(0).Rows(0)
                        For Each A_DR In A_DS.Tables(0).Rows
                            SF_ID(0) = "TASK_FLAG〓2"
                            AppDB.UpdateData(sysParams, "TWFE_TASK", "TASK_ID", A_DR("TASK_ID").ToString, False, SF_ID)
                            SVG.modifySvgAtt(sysParams, PROCESS_ID, Process_C_ID, "fill", "OrangeRed", TaskID, Form_ID, ProcessType, "NA", Site, HSS)
                        Next
                    End If

                    SVG.modifySvgAtt(sysParams, PROCESS_ID, Process_C_ID, "fill", "OrangeRed", TaskID, Form_ID, ProcessType, "NA", Site, HSS)
                    Dim SF_ID1() As String = New String() {"TASK_FLAG〓1"}
                    AppDB.UpdateData(sysParams, "TWFE_TASK", "TASK_ID", TaskID, False, SF_ID1)

                    ' The bill is set to NO and changeTaskData adjusts the budget points. Exit Sub
                    ' skips the mail release and the final flag update; the UpdateData above
                    ' already finished this task.
                    Dim A_BILL As New TBILL
                    A_BILL.modify_Bill_Status(sysParams, Form_ID, "NO", "", "", ProcessType, "")
                    changeTaskData(sysParams, PROCESS_ID, Form_ID, True)
                    Exit Sub
                Case "I" '不需要审批
                    If A_DS.Tables(0).Rows.Count > 0 Then
                    Else

                        SVG.modifySvgAtt(sysParams, PROCESS_ID, Process_C_ID, "fill", "LightGray", "", Form_ID, ProcessType, "I", Site, HSS)
                        getNextTask(sysParams, TaskID, PROCESS_ID, Form_ID, ProcessType, "", Process_C_ID, StartTime, Site, HSS)

                    End If

            End Select
            ' Mail rows parked with MS_FLAG 2 for this task (the "_wait" notices queued by
            ' nextTaskContent) switch to flag 0, with the status as subject. Errors are ignored.
            Try
                Dim sql_MailUpdate As String = "update TWFE_MAIL_SEND set MS_FLAG = 0,MS_SUBJECT='" & TaskStatus & "' " & _
                    " WHERE     (MS_TASK_ID = '" & TaskID & "') AND (MS_FLAG = 2) AND (MS_STATUS = '')"
                AppDB.getDataSet(sysParams, sql_MailUpdate)
            Catch ex As Exception
            End Try
            ' Status N matches no case above, so the task stays open and may instead trigger an
            ' automatic handler below.
            If TaskStatus <> "N" Then
                SF_ID(0) = "TASK_FLAG〓1"
                AppDB.UpdateData(sysParams, "TWFE_TASK", "TASK_ID", TaskID, False, SF_ID)
            Else

                'type=BUDGET 执行预算扣款，执行完直接add "A"
                Try
                    Select Case TaskKind.ToUpper
                        ' BUDGET: the newest TBILL_DATA XML by BILLDL_LAST_DATETIME is posted as
                        ' budget data, then WFEApi marks the task Agree with the note "系统自动完成".
                        Case "BUDGET"

                            Dim sql_point As String = _
                            "SELECT top 1 BILLD_XML FROM  TBILL_DATA WHERE     (BILLD_BILL_ID = '" & Form_ID & "') ORDER BY BILLDL_LAST_DATETIME DESC"
                            Dim dsval As DataSet = AppDB.getDataSet(sysParams, sql_point)

                            If dsval.Tables(0).Rows.Count > 0 Then
                                Dim dowith_budget As New BILL_DOWITH.Budget()
                                dowith_budget.insert_Budget_Data(sysParams, dsval.Tables(0).Rows(0)("BILLD_XML").ToString, Form_ID)
                            End If

                            Dim DT_task As New WFEApi.Application
                            '修改单据状态
                            DT_task.TaskModStatus(sysParams, WFEApi.Application.EnumTaskStatus.Agree, TaskID, "系统自动完成")

                        ' AutoBill: the bill's pending AutoBill tasks are set to A before the
                        ' handler runs. Because errors in this block are swallowed, the next
                        ' getTaskList pass sees status A even if the handler fails.
                        Case "AutoBill".ToUpper
                            Dim sqlp As String = "update TWFE_TASK set TASK_STATUS='A',TASK_RESULT='自动分发单据处理' where  (TASK_KIND = 'AutoBill') AND (TASK_STATUS = 'N') and TASK_FORM_ID ='" & Form_ID & "'"
                            AppDB.getDataSet(sysParams, sqlp)

                            Dim sqlBillData As String = _
                            "SELECT top 1 * FROM  VBILL_DATA WHERE  (BILLD_BILL_ID = '" & Form_ID & "') ORDER BY BILLDL_LAST_DATETIME DESC"
                            Dim dsval As DataSet = AppDB.getDataSet(sysParams, sqlBillData)

                            If dsval.Tables(0).Rows.Count > 0 Then
                                Dim fdr As DataRow = dsval.Tables(0).Rows(0)
                                Dim dowith_AutoBill As New BILL_DOWITH.AutoBill
                                dowith_AutoBill.dowith_AutoBill(sysParams, fdr("BILLD_XML").ToString, Form_ID, fdr("BILLD_FORMV_ID").ToString, fdr("FORM_TYPE").ToString, G_WS)
                            End If

                    End Select
                Catch ex As Exception

                End Try
            End If

            System.Threading.Thread.Sleep(10)

        Catch ex As Exception
            ApplicationLog.WriteToFile(sysParams, ex, "dowithTask")
        End Try
    End Sub

    ''' <summary>
    ''' For a bill with a non-empty BILL_APPLY and union type "一次关联", the bill numbered BILL_APPLY
    ''' gets BILL_BUDGET_POINT 1 and this bill gets 2. Both statements run in one getMulDataSet
    ''' call, joined by "|" with the matching list "1|2". When no link is found, or an error occurs,
    ''' nothing changes. PROCESS_ID and booImage do not affect the result.
    ''' </summary>
    Private Sub changeTaskData(ByVal sysParams() As String, ByVal PROCESS_ID As String, ByVal Form_ID As String, Optional ByVal booImage As Boolean = False)
        Try
            Dim sql As String = _
            "SELECT  BILL_APPLY FROM   VBILL_UNION  WHERE  (BILL_ID = '" & Form_ID & "') " & _
            "AND (BILL_APPLY <> '') AND (FORM_UNION_TYPE = '一次关联')"
            Dim ds As DataSet = AppDB.getDataSet(sysParams, sql)
            If ds.Tables(0).Rows.Count > 0 Then
                Dim dr As DataRow = ds.Tables(0).Rows(0)
                Dim sqlbillapply As String = "update tbill set BILL_BUDGET_POINT=1 where BILL_NO='" & dr("BILL_APPLY").ToString & "'"
                Dim sqlbill As String = "update tbill set BILL_BUDGET_POINT=2 where BILL_ID='" & Form_ID & "'"

                AppDB.getMulDataSet(sysParams, sqlbillapply & "|" & sqlbill, "1|2")
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Chooses the next process nodes for a task. It then either finishes the bill, parks the task
    ''' for a missing image, or passes each node to nextTaskContent. Mode "new" takes nodes reached
    ''' from an edge whose up end contains "begin"; "adt" takes the first ADT node; any other mode
    ''' follows edges leaving PROCESS_C_ID. iMulTask persists across the loop and counts tasks
    ''' created for sibling nodes.
    ''' </summary>
    Private Sub getNextTask(ByVal sysParams() As String, ByVal TaskID As String, ByVal PROCESS_ID As String, ByVal Form_ID As String, ByVal ProcessType As String, ByVal booNewType As String, ByVal PROCESS_C_ID As String, ByVal StartTime As String, ByVal Site As String, ByVal HSS As String)
        Try
            Dim sql As String = "" '任务同意的时候，找到下个节点c_id
            Select Case booNewType
                Case "new"
                    sql = "SELECT BPROCESS_C_TASK,BPROCESS_C_FLAG,BPROCESS_C_MAIL_USER,BPRECESS_C_ID,BPROCESS_C_KIND,BPROCESS_C_TYPE,BPROCESS_C_E_TYPE," & _
                            "BPROCESS_C_MAIL,BPROCESS_MODIDFY" & _
                            " FROM TWBS_PROCESS_CONTENT where BPRECESS_C_PRECESS_ID='" & PROCESS_ID & "' and bprecess_c_code in" & _
                            "(SELECT bprocess_c_e_down FROM TWBS_PROCESS_CONTENT WHERE(BPROCESS_C_E_UP like ('%begin%')))" & _
                            " and Bprecess_c_precess_id='" & PROCESS_ID & "'"
                    ' A task without a process id is deleted. The query above still runs with the
                    ' empty id.
                    If PROCESS_ID.Trim = "" Then
                        Dim sqlB_Task As String = "DELETE TWFE_TASK where TASK_ID='" & TaskID & "'"
                        DbUtil.ExecuteSql(sysParams, sqlB_Task)
                    End If

                Case "adt"
                    sql = "SELECT top 1 BPROCESS_C_TASK,BPROCESS_C_FLAG,BPROCESS_C_MAIL_USER,BPRECESS_C_ID,BPROCESS_C_KIND,BPROCESS_C_TYPE,BPROCESS_C_E_TYPE," & _
                            "BPROCESS_C_MAIL,BPROCESS_MODIDFY" & _
                            "  FROM TWBS_PROCESS_CONTENT WHERE (BPROCESS_C_KIND = 'adt') AND (BPRECESS_C_PRECESS_ID = '" & PROCESS_ID & "')"

                Case Else

                    sql = "SELECT BPROCESS_C_TASK,BPROCESS_C_FLAG,BPROCESS_C_MAIL_USER,BPRECESS_C_ID,BPROCESS_C_KIND,BPROCESS_C_TYPE,BPROCESS_C_E_TYPE," & _
                            "BPROCESS_C_MAIL,BPROCESS_MODIDFY" & _
                            " FROM TWBS_PROCESS_CONTENT WHERE BPRECESS_C_PRECESS_ID='" & PROCESS_ID & "' and " & _
                            " BPRECESS_C_CODE in (SELECT BPROCESS_C_E_DOWN FROM TWBS_PROCESS_CONTENT" & _
                            " where BPROCESS_C_E_UP=(SELECT BPRECESS_C_CODE FROM TWBS_PROCESS_CONTENT" & _
                            " WHERE (BPRECESS_C_ID = '" & PROCESS_C_ID & "'))) and BPRECESS_C_PRECESS_ID='" & PROCESS_ID & "'"
            End Select

            Dim ds As DataSet = AppDB.getDataSet(sysParams, sql)
            Dim Mail As String = ""
            If ds.Tables(0).Rows.Count > 0 Then
                Dim dr As DataRow = ds.Tables(0).Rows(0)
                Dim iMulTask As Integer = 0
                Dim iMulTaskCount As Integer = 0
                For Each dr In ds.Tables(0).Rows
                    iMulTaskCount += 1
                    ' An end node finishes the task, closes the bill, paints the node with marker
                    ' "F" and updates budget points through changeTaskData.
                    If dr("BPROCESS_C_E_TYPE").ToString = "end" Then
                        Dim SF_ID() As String = New String() {"TASK_FLAG〓1"}
                        AppDB.UpdateData(sysParams, "TWFE_TASK", "TASK_ID", TaskID, False, SF_ID)

                        Dim A_BILL As New TBILL
                        A_BILL.modify_Bill_Status(sysParams, Form_ID, "CLOSE", "", "", ProcessType, "")
                        SVG.modifySvgAtt(sysParams, PROCESS_ID, dr("BPRECESS_C_ID").ToString, "fill", "OrangeRed", "", Form_ID, ProcessType, "F", Site, HSS)
                        changeTaskData(sysParams, PROCESS_ID, Form_ID, True)
                    Else
                        Dim booImage As Boolean = False
                        ' A node with BPROCESS_C_FLAG 1 needs a scanned image. If the bill's
                        ' barcode has no TBILL_IMAGE row, the task is parked with TASK_IMAGE_FLAG
                        ' 1 and the bill is flagged IMAGE. getTaskImage later sets the flag to 2,
                        ' so getTaskList picks the task up again.
                        If dr("BPROCESS_C_FLAG").ToString = "1" Then
                            Dim sqlImg As String = "SELECT TBILL.BILL_ID, TBILL_IMAGE.BI_ID, TBILL_IMAGE.BI_BILL_BARCODE, TBILL.BILL_NO" & _
                                    " FROM TBILL_IMAGE LEFT OUTER JOIN " & _
                                    " TBILL ON TBILL_IMAGE.BI_BILL_BARCODE = TBILL.BILL_BARCODE where BILL_ID='" & Form_ID & "'"
                            Dim dsImage As DataSet = AppDB.getDataSet(sysParams, sqlImg)
                            If dsImage.Tables(0).Rows.Count < 1 Then
                                booImage = True
                                Dim SF_ID1() As String = New String() {"TASK_IMAGE_FLAG〓1"}
                                AppDB.UpdateData(sysParams, "TWFE_TASK", "TASK_ID", TaskID, False, SF_ID1)
                                Dim SF_ID() As String = New String() {"BILL_FLAG〓IMAGE"}
                                AppDB.UpdateData(sysParams, "TBILL", "BILL_ID", Form_ID, False, SF_ID)
                                SVG.modifySvgAtt(sysParams, PROCESS_ID, dr("BPRECESS_C_ID").ToString, "fill", "OrangeRed", "", Form_ID, ProcessType, "W", Site, HSS)
                            End If
                        End If
                        If booImage = False Then

                            ' get_HeadShipUser returns the first headship above the bill's
                            ' headship that this node lists, or "No*" when the node lists none.
                            Mail = get_HeadShipUser(sysParams, Form_ID, dr("BPRECESS_C_ID").ToString, ProcessType)

                            ' The total row count and the 1-based position land in
                            ' nextTaskContent's iMulTaskCount and iMulTaskNow. For example, three
                            ' sibling nodes produce the calls (3,1), (3,2) and (3,3), while
                            ' iMulTask carries the number of tasks created so far.
                            Dim iMulTaskNow As Integer = ds.Tables(0).Rows.Count
                            If iMulTaskNow > 1 Then
                                nextTaskContent(sysParams, TaskID, PROCESS_ID, dr("BPRECESS_C_ID").ToString, Form_ID, dr("BPROCESS_C_KIND").ToString, _
                                                Mail, dr("BPROCESS_C_TYPE").ToString, ProcessType, StartTime, Site, HSS, dr("BPROCESS_C_MAIL").ToString, dr("BPROCESS_C_MAIL_USER").ToString, dr("BPROCESS_C_TASK").ToString, dr("BPROCESS_MODIDFY").ToString, iMulTask, iMulTaskNow, iMulTaskCount)
                            Else
                                nextTaskContent(sysParams, TaskID, PROCESS_ID, dr("BPRECESS_C_ID").ToString, Form_ID, dr("BPROCESS_C_KIND").ToString, _
                                                Mail, dr("BPROCESS_C_TYPE").ToString, ProcessType, StartTime, Site, HSS, dr("BPROCESS_C_MAIL").ToString, dr("BPROCESS_C_MAIL_USER").ToString, dr("BPROCESS_C_TASK").ToString, dr("BPROCESS_MODIDFY").ToString, iMulTask, iMulTaskNow, iMulTaskCount)
                            End If

                        End If
                    End If
                    System.Threading.Thread.Sleep(10)
                Next
            End If
        Catch ex As Exception
            ApplicationLog.WriteToFile(sysParams, ex, "getNextTask")
        End Try
    End Sub

    Private Sub nextTaskContent(ByVal sysParams() As String, ByVal TaskID As String, ByVal PROCESS_ID As String, ByVal PROCESS_C_ID As String, ByVal Form_ID As String, ByVal PROCESS_C_KIND As String, ByVal strDowith As String, ByVal PROCESS_C_TYPE As String, ByVal ProcessType As String, ByVal StartTime As String, ByVal Site As String, ByVal HSS As String, ByVal booMail As String, ByVal booMailUser As String, ByVal TaskType As String, ByVal sBPROCESS_MODIDFY As String, Optional ByRef iMulTask As Integer = 0, Optional ByVal iMulTaskCount As Integer = 0, Optional ByVal iMulTaskNow As Integer = 0)
        Try
            Dim sql As String = "SELECT BCONDITION_R_ID,BCONDITION_R_M_ROLE,BCONDITION_R_M_USER,BCONDITION_R_M_SQL,BCONDITION_R_M_OTHER" & _
                        " FROM TWBS_CONDITION_RESULT where BCONDITION_R_CG_ID='" & PROCESS_C_ID & "'"
            Dim ds As DataSet = AppDB.getDataSet(sysParams, sql)
            Dim FT_ID As String = ""
            Dim HSS_ID As String = ""
            Dim TotalMinutes As String = "0"

            If ds.Tables(0).Rows.Count > 0 Then
                Dim dr As DataRow = ds.Tables(0).Rows(0)

                For Each dr In ds.Tables(0).Rows
                    Try

                        '统计任务的持续时间（分钟）
                        Dim ts As TimeSpan = Now - CDate(StartTime)
                        Dim A_Int64 As Int64 = ts.TotalMinutes
                        TotalMinutes = A_Int64.ToString
                        If TotalMinutes = "0" Then
                            TotalMinutes = "1"
                        End If
                    Catch ex As Exception

                    End Try
                    Dim taskHS As New TWBS_PROCESS_CONTENT
                    Dim sT_UPID As String = taskHS.Get_PC_UPID(sysParams, PROCESS_C_ID, PROCESS_ID)

                    Dim boo_CL As Boolean = boo_CONDITION_LIST(sysParams, PROCESS_C_ID, PROCESS_ID, Form_ID)
                    Dim sBoo_CL As String = boo_CL.ToString

                    Dim Boo_CL_UPID As String = sBoo_CL
                    Dim bhs_UPID As String = ""

                    ' With an upstream node id, TWBS_ACTION compares against the condition result
                    ' string, and a mismatch blanks Boo_CL_UPID to send this node to the skip
                    ' branch. Without an upstream id, Boo_CL_UPID is "True" or "False", so the
                    ' node goes on to member lookup whatever the condition list returned.
                    If sT_UPID <> "" Then
                        Dim A_TWFE_ACTION As New TWBS_ACTION
                        Dim booHS As Boolean = A_TWFE_ACTION.Get_TWFE_ACTIONValue(sysParams, sT_UPID, Boo_CL_UPID, bhs_UPID, HSS_ID)
                        If booHS.ToString <> Boo_CL_UPID Then
                            Boo_CL_UPID = ""
                        End If
                    End If

                    ' An empty action string gets the default "▓A▓▓NA▓", the same value
                    ' makeFreeTask passes.
                    If Boo_CL_UPID <> "" Then
                        If bhs_UPID = "" Then
                            bhs_UPID = "▓A▓▓NA▓"
                        End If
                        Dim strMember As String = ""
                        Dim strMemberHS As String = ""

                        ' getMemberUser returns "headships◆users", so index 0 is the ▓-wrapped
                        ' headship list and index 1 the user list. If that call failed and
                        ' returned "", index 1 throws, and the outer catch logs the error and ends
                        ' this node.
                        Dim strM_ID As String() = getMemberUser(sysParams, dr("BCONDITION_R_M_ROLE").ToString, dr("BCONDITION_R_M_USER").ToString, dr("BCONDITION_R_M_SQL").ToString, dr("BCONDITION_R_M_OTHER").ToString, Form_ID).Split("◆"c)
                        strMemberHS = strM_ID(0)
                        strMember = strM_ID(1)
                        ' A headship found by get_HeadShipUser replaces the condition's headships.
                        ' "No*" or an empty value keeps them.
                        If strDowith <> "" And strDowith <> "No*" Then
                            strMemberHS = "▓" & strDowith & "▓"
                        End If

                        ' getClearHS drops headships that already held a task of this type on the
                        ' bill. For example, "▓H1▓▓H2▓" with an earlier "▓H1▓" task becomes
                        ' "▓H2▓".
                        If strMemberHS <> "" Then
                            strMemberHS = getClearHS(sysParams, Form_ID, strMemberHS, ProcessType)
                        End If

                        If (strMember <> "") Or (strMemberHS <> "") Then

                            Dim strSvg As String = ""
                            ' The new task copies the most recently updated SVG of this process
                            ' and bill, so earlier node colours carry over.
                            Dim sql_svg As String = "SELECT TASK_SVG FROM TWFE_TASK WHERE (TASK_PROCESS_ID = '" & PROCESS_ID & "') AND " & _
                                         "(TASK_FORM_ID = '" & Form_ID & "') ORDER BY TASK_UPDATE DESC"
                            Dim ds_svg As DataSet = AppDB.getDataSet(sysParams, sql_svg)
                            If ds_svg.Tables(0).Rows.Count > 0 Then
                                strSvg = ds_svg.Tables(0).Rows(0)("TASK_SVG").ToString
                            End If
                            ' TaskType "0": a single task carries both member lists, the bill's
                            ' current headship becomes strMemberHS, and the node turns yellow with
                            ' marker "D".
                            If TaskType = "0" Then
                                Dim A_TASK As New TWFE_TASK
                                FT_ID = A_TASK.Add_TASK(sysParams, PROCESS_ID, ProcessType, PROCESS_C_ID, dr("BCONDITION_R_ID").ToString, Form_ID, "", PROCESS_C_KIND, "N", "0", "", "", strMember, strMemberHS, "", Now.ToString, TotalMinutes, bhs_UPID, strSvg, Site, HSS, sBPROCESS_MODIDFY, TaskType)
                                Dim sNEXT_TASK As String = ""
                                ' When there are sibling nodes, iMulTask is raised so the skip
                                ' branch of later siblings knows a task already exists.
                                If iMulTaskCount > 1 Then
                                    Dim sChangeBill As String = "SELECT BILL_CURRENT_HEADSHIP FROM TBILL WHERE (BILL_ID = '" & Form_ID & "')"
                                    Dim ds_change1 As DataSet = AppDB.getDataSet(sysParams, sChangeBill)
                                    If ds_change1.Tables(0).Rows.Count > 0 Then sNEXT_TASK = ds_change1.Tables(0).Rows(0)("BILL_CURRENT_HEADSHIP").ToString

                                    iMulTask += 1
                                End If
                                Dim A_BILL As New TBILL
                                A_BILL.modify_Bill_Status(sysParams, Form_ID, PROCESS_C_KIND, PROCESS_C_TYPE, strMemberHS, ProcessType, "")

                                Dim SF_ID() As String = New String() {"TASK_FLAG〓1"}
                                AppDB.UpdateData(sysParams, "TWFE_TASK", "TASK_ID", TaskID, False, SF_ID)
                                System.Threading.Thread.Sleep(10)

                                SVG.modifySvgAtt(sysParams, PROCESS_ID, PROCESS_C_ID, "fill", "yellow", FT_ID, Form_ID, ProcessType, "D", Site, HSS)
                                Try
                                    ' booMail is a "|" list of flags. Position 1 mails the
                                    ' assignees ("toaudit"), 4 parks an assignee notice with
                                    ' MS_FLAG 2, 2 mails the submitter, and 5 parks a submitter
                                    ' notice. With fewer than six parts, indexing throws after the
                                    ' earlier mails and is logged under "发送邮件".
                                    If booMail.IndexOf("|") > -1 Then
                                        Dim sp_mail() As String = booMail.Split("|"c)
                                        If sp_mail(1) = "1" Then
                                            sendMail(sysParams, strMemberHS, Site, strMember, Form_ID, FT_ID, "toaudit", Form_ID, FT_ID, "0")
                                        End If
                                        If sp_mail(4) = "1" Then
                                            sendMail(sysParams, strMemberHS, Site, strMember, Form_ID, FT_ID, "toaudit_wait", Form_ID, FT_ID, "2")
                                        End If
                                        If sp_mail(2) = "1" Then
                                            Dim Submit_user As String = "SELECT BILL_SUBMIT_USER FROM TBILL WHERE (BILL_ID = '" & Form_ID & "')"
                                            Dim ds_submit_user As DataSet = AppDB.getDataSet(sysParams, Submit_user)
                                            If ds_submit_user.Tables(0).Rows.Count > 0 Then
                                                Dim strUser As String = "▓" & ds_submit_user.Tables(0).Rows(0)("BILL_SUBMIT_USER").ToString & "▓"
                                                sendMail(sysParams, "", Site, strUser, Form_ID, FT_ID, "tosubmit", Form_ID, FT_ID, "0")
                                            End If
                                        End If
                                        If sp_mail(5) = "1" Then
                                            Dim Submit_user_wait As String = "SELECT BILL_SUBMIT_USER FROM TBILL WHERE (BILL_ID = '" & Form_ID & "')"
                                            Dim ds_submit_user_wait As DataSet = AppDB.getDataSet(sysParams, Submit_user_wait)
                                            If ds_submit_user_wait.Tables(0).Rows.Count > 0 Then
                                                Dim strUser As String = "▓" & ds_submit_user_wait.Tables(0).Rows(0)("BILL_SUBMIT_USER").ToString & "▓"
                                                sendMail(sysParams, "", Site, strUser, Form_ID, FT_ID, "tosubmit_wait", Form_ID, FT_ID, "2")
                                            End If
                                        End If
                                    End If

                                Catch ex As Exception
                                    ApplicationLog.WriteToFile(sysParams, ex, "发送邮件")
                                End Try

                            Else
                                dwoWithBLTask(sysParams, PROCESS_ID, ProcessType, PROCESS_C_ID, dr("BCONDITION_R_ID").ToString, Form_ID, _
                                                    PROCESS_C_KIND, strMember, strMemberHS, TotalMinutes, bhs_UPID, strSvg, Site, HSS, iMulTaskCount, _
                                                    iMulTask, PROCESS_C_TYPE, booMail, booMailUser, TaskID, TaskType, sBPROCESS_MODIDFY)
                            End If
                        Else
                            ' No member was resolved, so the task is reused as a skip marker
                            ' (status I, flag 0, this node as condition id), drawn LightGray, and
                            ' the flow advances at once. With sibling nodes, it advances only from
                            ' the last sibling and only when none created a task. For example,
                            ' with three siblings and no tasks, it advances on the third call.
                            Dim SF_ID() As String = New String() {"TASK_STATUS〓I", "TASK_FLAG〓0", "TASK_CONDTION_G_ID〓" & _
                                           PROCESS_C_ID}
                            AppDB.UpdateData(sysParams, "TWFE_TASK", "TASK_ID", TaskID, False, SF_ID)

                            SVG.modifySvgAtt(sysParams, PROCESS_ID, PROCESS_C_ID, "fill", "LightGray", TaskID, Form_ID, ProcessType, "I", Site, HSS)
                            If iMulTaskCount > 1 Then
                                If iMulTask = 0 And iMulTaskNow = iMulTaskCount Then
                                    getNextTask(sysParams, TaskID, PROCESS_ID, Form_ID, ProcessType, "", PROCESS_C_ID, StartTime, Site, HSS)
                                End If
                            Else
                                getNextTask(sysParams, TaskID, PROCESS_ID, Form_ID, ProcessType, "", PROCESS_C_ID, StartTime, Site, HSS)
                            End If

                        End If

                    Else
                        ' Same skip handling, for the case where the upstream action check blanked
                        ' Boo_CL_UPID.
                        Dim SF_ID() As String = New String() {"TASK_STATUS〓I", "TASK_FLAG〓0", "TASK_CONDTION_G_ID〓" & PROCESS_C_ID}
                        AppDB.UpdateData(sysParams, "TWFE_TASK", "TASK_ID", TaskID, False, SF_ID)
                        SVG.modifySvgAtt(sysParams, PROCESS_ID, PROCESS_C_ID, "fill", "LightGray", TaskID, Form_ID, ProcessType, "I", Site, HSS)
                        If iMulTaskCount > 1 Then
                            If iMulTask = 0 And iMulTaskNow = iMulTaskCount Then
                                getNextTask(sysParams, TaskID, PROCESS_ID, Form_ID, ProcessType, "", PROCESS_C_ID, StartTime, Site, HSS)
                            End If
                        Else
                            getNextTask(sysParams, TaskID, PROCESS_ID, Form_ID, ProcessType, "", PROCESS_C_ID, StartTime, Site, HSS)
                        End If

                    End If
                    System.Threading.Thread.Sleep(10)
                Next
            End If

        Catch ex As Exception
            ApplicationLog.WriteToFile(sysParams, ex, "nextTaskContent")
        End Try
    End Sub

    ''' <summary>
    ''' Removes from HS, by plain substring replacement, each TASK_HEADSHIP already recorded on
    ''' non-rollback tasks of this bill and process type. Returns the reduced string, or "" if the
    ''' query fails.
    ''' </summary>
    Private Function getClearHS(ByVal sysParams() As String, ByVal BillID As String, ByVal HS As String, ByVal PT As String) As String
        Dim rt As String = ""
        Try

            Dim sql As String = _
            "SELECT TASK_HEADSHIP FROM TWFE_TASK WHERE (TASK_FORM_ID = '" & BillID & "' and TASK_KIND<>'ROLLBACK') AND " & _
            "(TASK_PROCESS_TYPE = '" & PT & "')"
            Dim A_DS As DataSet = AppDB.getDataSet(sysParams, sql)
            If A_DS.Tables(0).Rows.Count > 0 Then
                For Each A_DR As DataRow In A_DS.Tables(0).Rows
                    If A_DR("TASK_HEADSHIP").ToString <> "" Then
                        If HS.IndexOf(A_DR("TASK_HEADSHIP").ToString) > -1 Then
                            HS = HS.Replace(A_DR("TASK_HEADSHIP").ToString, "")
                        End If
                    End If
                Next
            End If
            rt = HS
        Catch ex As Exception

        End Try
        Return rt
    End Function

    ''' <summary>
    ''' Creates one task per user, then one per headship. The ▓-wrapped lists are split by turning
    ''' "▓▓" into "▓|▓", so "▓U1▓▓U2▓" yields "▓U1▓" and "▓U2▓". Each task is painted yellow, and
    ''' when booMail is "True" its member is mailed. Finally the bill's headship is updated, the
    ''' current task is finished and, when booMailUser is "1", the submitter is notified with the
    ''' last created task id.
    ''' </summary>
    Private Sub dwoWithBLTask(ByVal sysParams() As String, ByVal PROCESS_ID As String, ByVal ProcessType As String, ByVal PROCESS_C_ID As String, ByVal BCONDITION_R_ID As String, ByVal Form_ID As String, _
            ByVal PROCESS_C_KIND As String, ByVal strMember As String, ByVal strMemberHS As String, ByVal TotalMinutes As String, _
            ByVal booStrAction As String, ByVal strSvg As String, ByVal Site As String, ByVal HSS As String, _
            ByVal iMulTaskCount As Integer, ByRef iMulTask As Integer, ByVal PROCESS_C_TYPE As String, ByVal booMail As String, ByVal booMailUser As String, ByVal TaskID As String, ByVal TaskType As String, ByVal sBPROCESS_MODIDFY As String)
        Dim FT_ID As String = ""
        Dim CHMEMBER As String = ""
        Try

            If strMember.Trim <> "" Then
                strMember = strMember.Replace("▓▓", "▓|▓")
                Dim sp_mem() As String = strMember.Split("|"c)
                For Each all_member As String In sp_mem
                    If all_member.Trim <> "" Then
                        Dim A_TASK As New TWFE_TASK
                        FT_ID = A_TASK.Add_TASK(sysParams, PROCESS_ID, ProcessType, PROCESS_C_ID, BCONDITION_R_ID, Form_ID, "", PROCESS_C_KIND, "N", "0", "", "", all_member.Trim, "", "", Now.ToString, TotalMinutes, booStrAction, strSvg, Site, HSS, sBPROCESS_MODIDFY, TaskType)
                        If iMulTaskCount > 1 Then
                            ' When there are sibling nodes, CHMEMBER takes the user's headship,
                            ' later the bill's current headship, for the bill update below.
                            ' iMulTask is raised for getNextTask's skip rule.
                            Dim sChangeUser As String = "SELECT USERH_HEADSHIP FROM TUSER_HEADSHIP WHERE (USERH_USER = '" & SqlLiteral(all_member.Replace("▓", "")) & "')"
                            Dim ds_change As DataSet = AppDB.getDataSet(sysParams, sChangeUser)
                            If ds_change.Tables(0).Rows.Count > 0 Then CHMEMBER = ds_change.Tables(0).Rows(0)("USERH_HEADSHIP").ToString
                            iMulTask += 1
                        End If
                        System.Threading.Thread.Sleep(10)
                        SVG.modifySvgAtt(sysParams, PROCESS_ID, PROCESS_C_ID, "fill", "yellow", FT_ID, Form_ID, ProcessType, "D", Site, HSS)
                        Try
                            If booMail = "True" Then sendMail(sysParams, "", Site, all_member.Trim(), Form_ID, FT_ID, "toaudit", Form_ID, FT_ID, "0")
                        Catch ex As Exception
                            ApplicationLog.WriteToFile(sysParams, ex, "发送邮件")
                        End Try
                    End If
                Next
            End If

            If strMemberHS.Trim <> "" Then

                strMemberHS = strMemberHS.Replace("▓▓", "▓|▓")
                Dim sp_mem() As String = strMemberHS.Split("|"c)
                For Each all_member As String In sp_mem
                    If all_member.Trim <> "" Then
                        Dim A_TASK As New TWFE_TASK
                        FT_ID = A_TASK.Add_TASK(sysParams, PROCESS_ID, ProcessType, PROCESS_C_ID, BCONDITION_R_ID, Form_ID, "", PROCESS_C_KIND, "N", "0", "", "", "", all_member, "", Now.ToString, TotalMinutes, booStrAction, strSvg, Site, HSS, sBPROCESS_MODIDFY, TaskType)
                        If iMulTaskCount > 1 Then
                            Dim sChangeBill As String = "SELECT BILL_CURRENT_HEADSHIP FROM TBILL WHERE (BILL_ID = '" & Form_ID & "')"
                            Dim ds_change1 As DataSet = AppDB.getDataSet(sysParams, sChangeBill)
                            If ds_change1.Tables(0).Rows.Count > 0 Then CHMEMBER = ds_change1.Tables(0).Rows(0)("BILL_CURRENT_HEADSHIP").ToString
                            iMulTask += 1
                        End If
                        System.Threading.Thread.Sleep(10)
                        SVG.modifySvgAtt(sysParams, PROCESS_ID, PROCESS_C_ID, "fill", "yellow", FT_ID, Form_ID, ProcessType, "D", Site, HSS)
                        Try
                            If booMail = "True" Then sendMail(sysParams, all_member.Trim(), Site, "", Form_ID, FT_ID, "toaudit", Form_ID, FT_ID, "0")
                        Catch ex As Exception
                            ApplicationLog.WriteToFile(sysParams, ex, "发送邮件")
                        End Try
                    End If
                Next
            End If
            Dim A_BILL As New TBILL
            ' At this point strMemberHS still carries the "|" separators inserted above, followed
            ' by CHMEMBER, when it is passed as the bill's headship.
            A_BILL.modify_Bill_Status(sysParams, Form_ID, PROCESS_C_KIND, PROCESS_C_TYPE, strMemberHS & CHMEMBER, ProcessType, "")

            Dim SF_ID() As String = New String() {"TASK_FLAG〓1"}
            AppDB.UpdateData(sysParams, "TWFE_TASK", "TASK_ID", TaskID, False, SF_ID)
            Try
                If booMailUser = "1" Then
                    Dim Submit_user_wait As String = "SELECT BILL_SUBMIT_USER FROM TBILL WHERE (BILL_ID = '" & Form_ID & "')"
                    Dim ds_submit_user_wait As DataSet = AppDB.getDataSet(sysParams, Submit_user_wait)
                    If ds_submit_user_wait.Tables(0).Rows.Count > 0 Then
                        Dim strUser As String = "▓" & ds_submit_user_wait.Tables(0).Rows(0)("BILL_SUBMIT_USER").ToString & "▓"
                        sendMail(sysParams, "", Site, strUser, Form_ID, FT_ID, "tosubmit", Form_ID, FT_ID, "0")
                    End If
                End If
            Catch ex As Exception
                ApplicationLog.WriteToFile(sysParams, ex, "发送邮件")
            End Try
        Catch ex As Exception
            ApplicationLog.WriteToFile(sysParams, ex, "dwoWithBLTask")
        End Try
    End Sub

    ''' <summary>
    ''' Inserts one TEMAIL_AUDIT row linking a hash to user, task, bill and mail ids, with no key
    ''' column named for AddNew.
    ''' </summary>
    Private Sub write2EmailHash(ByVal sysParams() As String, ByVal EMA_HASH As String, ByVal EMA_USER_ID As String, ByVal EMA_TASK_ID As String, ByVal EMA_BILL_ID As String, ByVal EMA_MAIL_ID As String)
        Dim spval(4) As String
        spval(0) = "EMA_HASH〓" & EMA_HASH
        spval(1) = "EMA_USER_ID〓" & EMA_USER_ID
        spval(2) = "EMA_TASK_ID〓" & EMA_TASK_ID
        spval(3) = "EMA_BILL_ID〓" & EMA_BILL_ID
        spval(4) = "EMA_MAIL_ID〓" & EMA_MAIL_ID
        AppDB.AddNew(sysParams, "TEMAIL_AUDIT", "", spval, True)
    End Sub

    ''' <summary>
    ''' Resolves headships and users to email addresses through getMemberUserMail, which also fills
    ''' Mailto_User with user ids. It then inserts one TWFE_MAIL_SEND row per distinct user id, with
    ''' empty content. Rows with MS_FLAG 2 wait until dowithTask resets them to 0. A failure on one
    ''' row is swallowed; other errors are logged.
    ''' </summary>
    Private Sub sendMail(ByVal sysParams() As String, ByVal strMemberHS As String, ByVal Site As String, ByVal strMember As String, ByVal BillID As String, ByVal TaskID As String, ByVal strType As String, ByVal MS_FORM_ID As String, ByVal MS_TASK_ID As String, ByVal MS_FLAG As String)
        Try
            Dim Mailto_User As String = ""
            Dim intStart As Integer = 0

            Dim strToUser() As String = getMemberUserMail(sysParams, strMemberHS, Site, strMember, Mailto_User).Split(";"c)
            If Mailto_User.Trim <> "" Then
                Dim MailHas As String = ""
                ' The address list is indexed by position in the user id list, and intStart also
                ' advances for duplicate ids. The trailing ";" gives an empty last entry, which
                ' the Trim check skips. An index past the end is caught by the inner Try.
                For Each strMI As String In Mailto_User.Split(";"c)
                    If MailHas.IndexOf(strMI & "|") = -1 Then
                        MailHas += strMI & "|"


                        '先插入
                        Try
                            If strToUser(intStart).Trim <> "" Then

                                Dim MailD As String = ""
                                Dim Mail_ID As String = AppDB.AddNew(sysParams, "TWFE_MAIL_SEND", "MS_ID", New String() {"MS_TO_EMAIL〓" & strToUser(intStart), "MS_TYPE〓" & strType, "MS_CONTENT〓" & MailD, "MS_SEND_NAME〓" & BillID, "MS_FORM_ID〓" & MS_FORM_ID, "MS_TASK_ID〓" & MS_TASK_ID, "MS_FLAG〓" & MS_FLAG}, True).Tables(0).Rows(0)("MS_ID").ToString

                            End If
                        Catch ex As Exception
                        End Try
                    End If

                    intStart += 1

                Next
            End If
        Catch ex As Exception
            ApplicationLog.WriteToFile(sysParams, ex, "sendMail")
        End Try

    End Sub

    ''' <summary>
    ''' Turns ▓-wrapped headships into a quoted IN list, so "▓H1▓▓H2▓" becomes ('H1','H2'). It
    ''' collects emails of users holding those headships at the site, plus users delegated those
    ''' headships today, and looks up explicit users through TUSER.Get_USER. Returns the emails
    ''' joined with ";" and appends user ids to RTUser. Emails are de-duplicated; user ids are too,
    ''' except those from the explicit user list.
    ''' </summary>
    Public Function getMemberUserMail(ByVal sysParams() As String, ByVal strHS As String, ByVal Site As String, ByVal strUser As String, ByRef RTUser As String) As String
        Dim strMember As String = ""
        Dim emailString As String() = Nothing
        Try
            If strHS <> "" Then
                strHS = Replace(strHS, "▓▓", "▓")
                emailString = strHS.Split("▓"c)
                strHS = ""
                For Each hstr As String In emailString
                    If hstr.Trim <> "" Then strHS += "'" & SqlLiteral(hstr) & "',"
                Next
                If strHS <> "" Then
                    strHS = Left(strHS, strHS.Length - 1)
                    strHS = "(" & strHS & ")"
                End If
                If strHS.Trim <> "" Then

                    Dim sql_disable As String = " select USERH_USER,USER_EMAIL from VHS_USER_MAIL where USERH_HEADSHIP in " & strHS & " and USERH_SITE='" & SqlLiteral(Site) & "'"

                    Dim ds As DataSet = AppDB.getDataSet(sysParams, sql_disable)
                    If ds.Tables(0).Rows.Count > 0 Then
                        For Each dr As DataRow In ds.Tables(0).Rows

                            If Array.IndexOf(strMember.Split(";"c), dr("USER_EMAIL").ToString) = -1 Then strMember += dr("USER_EMAIL").ToString & ";"
                            If Array.IndexOf(RTUser.Split(";"c), dr("USERH_USER").ToString) = -1 Then RTUser += dr("USERH_USER").ToString & ";"
                        Next

                    End If
                    Dim sql As String = " select USERA_ID,USER_EMAIL from VUSER_AUTH where USERA_AUTH_HEADSHIP in " & strHS & " and USER_SITE='" & SqlLiteral(Site) & "' "
                    ' A delegation counts when today's date, formatted yyyy-MM-dd, lies between
                    ' USERA_AUTH_TIME and USERA_UNAUTH_TIME inclusive, compared in SQL.
                    sql = sql & " and (('" & Format(Now(), "yyyy-MM-dd") & "' >= USERA_AUTH_TIME) AND ('" & Format(Now(), "yyyy-MM-dd") & "' <= USERA_UNAUTH_TIME))"
                    Dim ds1 As DataSet = AppDB.getDataSet(sysParams, sql)
                    If ds1.Tables(0).Rows.Count > 0 Then
                        For Each dr As DataRow In ds1.Tables(0).Rows

                            If Array.IndexOf(strMember.Split(";"c), dr("USER_EMAIL").ToString) = -1 Then strMember += dr("USER_EMAIL").ToString & ";"
                            If Array.IndexOf(RTUser.Split(";"c), dr("USERA_ID").ToString) = -1 Then RTUser += dr("USERA_ID").ToString & ";"
                        Next
                    End If
                End If
            End If
            If strUser <> "" Then
                strUser = Replace(strUser, "▓▓", "▓")
                emailString = strUser.Split("▓"c)
                strUser = ""
                For Each ustr As String In emailString
                    If ustr.Trim <> "" Then strUser += "'" & SqlLiteral(ustr) & "',"
                Next
                If strUser <> "" Then
                    strUser = Left(strUser, strUser.Length - 1)
                    strUser = "(" & strUser & ")"
                End If
                If strUser.Trim <> "" Then
                    Dim THEADSHIP As New TUSER
                    Dim dt As DataSet = THEADSHIP.Get_USER(sysParams, strUser, "")
                    If dt.Tables(0).Rows.Count > 0 Then
                        Dim dr As DataRow = dt.Tables(0).Rows(0)
                        For Each dr In dt.Tables(0).Rows
                            If Array.IndexOf(strMember.Split(";"c), dr("USER_EMAIL").ToString) = -1 Then strMember += dr("USER_EMAIL").ToString & ";"
                            RTUser += dr("USER_ID").ToString & ";"
                        Next
                    End If
                End If
            End If
        Catch ex As Exception
            ApplicationLog.WriteToFile(sysParams, ex, "getMemberUserMail")
        End Try
        Return strMember
    End Function

    ''' <summary>
    ''' Returns the node reached by the edge leaving PROCESS_C_ID within the process. With several
    ''' rows, the last one read wins; it returns "" when there are none or on error.
    ''' </summary>
    Private Function getNextPCID(ByVal sysParams() As String, ByVal PROCESS_C_ID As String, ByVal PROCESS_ID As String) As String
        Dim rt As String = ""
        Try

            Dim sql As String = "SELECT BPRECESS_C_ID FROM TWBS_PROCESS_CONTENT WHERE BPRECESS_C_PRECESS_ID='" & PROCESS_ID & "'" & _
                        " and BPRECESS_C_CODE = (SELECT BPROCESS_C_E_DOWN FROM TWBS_PROCESS_CONTENT" & _
                        " where BPROCESS_C_E_UP=(SELECT BPRECESS_C_CODE FROM TWBS_PROCESS_CONTENT" & _
                        " WHERE (BPRECESS_C_ID = '" & PROCESS_C_ID & "')))"
            Dim ds As DataSet = AppDB.getDataSet(sysParams, sql)
            If ds.Tables(0).Rows.Count > 0 Then
                Dim dr As DataRow = ds.Tables(0).Rows(0)
                For Each dr In ds.Tables(0).Rows
                    rt = dr("BPRECESS_C_ID").ToString
                    System.Threading.Thread.Sleep(10)

                Next
            End If
        Catch ex As Exception
            ApplicationLog.WriteToFile(sysParams, ex, "getNextPCID")
        End Try
        Return rt
    End Function

    ''' <summary>
    ''' Runs the optional SQL templates after replacing G_FORM_ID with the form id, and appends each
    ''' non-empty first-column value, wrapped in ▓, to the given headship or user list. The result
    ''' is "headships◆users"; on error it is "".
    ''' </summary>
    Private Function getMemberUser(ByVal sysParams() As String, ByVal strHeadship As String, ByVal strUser As String, ByVal strSQLHS As String, _
                    ByVal strSQLUser As String, ByVal FormID As String) As String
        Dim rtstr As String = ""
        Dim strMember As String = ""
        Try

            If strSQLHS <> "" Then
                strSQLHS = Replace(strSQLHS, "G_FORM_ID", FormID)
                Dim ds As DataSet = AppDB.getDataSet(sysParams, strSQLHS)
                If ds.Tables(0).Rows.Count > 0 Then
                    Dim dr As DataRow = ds.Tables(0).Rows(0)
                    For Each dr In ds.Tables(0).Rows
                        If dr(0).ToString.Trim <> "" Then
                            strHeadship += "▓" & dr(0).ToString & "▓"
                        End If
                    Next
                End If

            End If
            If strSQLUser <> "" Then
                strSQLUser = Replace(strSQLUser, "G_FORM_ID", FormID)
                Dim ds As DataSet = AppDB.getDataSet(sysParams, strSQLUser)
                If ds.Tables(0).Rows.Count > 0 Then
                    Dim dr As DataRow = ds.Tables(0).Rows(0)
                    For Each dr In ds.Tables(0).Rows
                        If dr(0).ToString.Trim <> "" Then
                            strUser += "▓" & dr(0).ToString & "▓"
                        End If
                    Next
                End If
            End If
            strMember = strHeadship & "◆" & strUser
        Catch ex As Exception
            ApplicationLog.WriteToFile(sysParams, ex, "getMemberUser")
        End Try
        Return strMember
    End Function


    ''' <summary>
    ''' Returns True when there are no conditions. A condition is true when its SQL (with G_FORM_ID
    ''' replaced) returns rows and BCONDITION_L_RETURN is "Boolean" or "True", or when it returns no
    ''' rows and BCONDITION_L_RETURN is anything else. Results fold left to right: "and" joins with
    ''' And, any other relation with Or, and the first row's relation is ignored. For example, True,
    ''' then and False, then or True gives (True And False) Or True = True. On error, the value
    ''' folded so far is returned.
    ''' </summary>
    Private Function boo_CONDITION_LIST(ByVal sysParams() As String, ByVal PROCESS_C_ID As String, ByVal PROCESS_ID As String, ByVal Form_ID As String) As Boolean
        Dim boolist As Boolean = False
        Try
            Dim bool_int_list As Boolean = False

            Dim A_TWBS_CONDITION_LIST As New TWBS_CONDITION_LIST
            Dim DS_CL As DataSet = A_TWBS_CONDITION_LIST.Get_CONDITION_LIST(sysParams, PROCESS_C_ID, "")
            Dim intor As Integer = 0
            If DS_CL.Tables(0).Rows.Count > 0 Then
                Dim DR_CL As DataRow = DS_CL.Tables(0).Rows(0)
                For Each DR_CL In DS_CL.Tables(0).Rows
                    Dim sql As String = Replace(DR_CL("BCONDITION_L_VALUE").ToString, "G_FORM_ID", Form_ID)
                    Dim AA_DS As DataSet = AppDB.getDataSet(sysParams, sql)
                    If AA_DS.Tables(0).Rows.Count > 0 Then
                        bool_int_list = True
                    Else
                        bool_int_list = False
                    End If
                    Dim strReturn As String = "False"
                    If DR_CL("BCONDITION_L_RETURN").ToString = "Boolean" Or DR_CL("BCONDITION_L_RETURN").ToString = "True" Then strReturn = "True"
                    If bool_int_list = CBool(strReturn) Then
                        bool_int_list = True
                    Else
                        bool_int_list = False
                    End If

                    If intor = 0 Then
                        boolist = bool_int_list
                    Else
                        If DR_CL("BCONDITION_L_RELATION").ToString = "and" Then
                            If bool_int_list And boolist Then
                                boolist = True
                            Else
                                boolist = False
                            End If
                        Else
                            If bool_int_list Or boolist Then
                                boolist = True
                            Else
                                boolist = False
                            End If
                        End If
                    End If

                    intor += 1
                Next
            Else
                boolist = True
            End If



        Catch ex As Exception
            ApplicationLog.WriteToFile(sysParams, ex, "Private Function boo_CONDITION_LIST(ByVal sysParams As String(), ByVal PROCESS_C_ID As String, ByVal PROCESS_ID As String, ByVal Form_ID As String) As Boolean")
        End Try
        Return boolist
    End Function


    ''' <summary>
    ''' Reads the bill's headship (kind "IVC" for type P, "HS" otherwise) and the node's ▓ list of
    ''' headships, returning "No*" when the list is empty. It then climbs from the bill's headship
    ''' through Get_UpHEADSHIP, starting with the parent, until it reaches a listed headship. For
    ''' example, headship H1 with parents H2 then H3 and the list "▓H3▓" returns H3. The climb stops
    ''' on an empty parent or after 101 steps and returns the last value reached.
    ''' </summary>
    Private Function get_HeadShipUser(ByVal sysParams() As String, ByVal FormID As String, ByVal PCID As String, ByVal ProcessType As String) As String
        Dim rt As String = ""
        Dim rt_user As String = ""
        Try
            'IVC、TQP产品审批-主管
            Dim A_TBILL As New TBILL
            If ProcessType = "P" Then
                rt = A_TBILL.Get_FormHeadShip(sysParams, FormID, "IVC")
            Else
                rt = A_TBILL.Get_FormHeadShip(sysParams, FormID, "HS")
            End If

            Dim A_TWBS_PC_HEADSHIP As New TWBS_PC_HEADSHIP
            Dim JD_HS As String = A_TWBS_PC_HEADSHIP.Get_PC_THEADSHIP_LIST(sysParams, PCID).Trim
            If JD_HS = "" Then Return "No*"

            ' Splitting on ▓ also produces empty entries, so an empty parent headship counts as
            ' found in the list.
            Dim List_JDHS() As String = A_TWBS_PC_HEADSHIP.Get_PC_THEADSHIP_LIST(sysParams, PCID).Split("▓"c)
            Dim strUpHS_ID As String = ""

            Dim A_THEADSHIP As New THEADSHIP

            strUpHS_ID = A_THEADSHIP.Get_UpHEADSHIP(sysParams, rt)
            Dim iOK As Integer = 0
            While Array.IndexOf(List_JDHS, strUpHS_ID) = -1
                strUpHS_ID = A_THEADSHIP.Get_UpHEADSHIP(sysParams, strUpHS_ID)
                If strUpHS_ID = "" Then Exit While
                iOK += 1
                If iOK > 100 Then Exit While
            End While
            rt_user = strUpHS_ID
        Catch ex As Exception
            ApplicationLog.WriteToFile(sysParams, ex, "get_HeadShipUser")
        End Try
        Return rt_user
    End Function

    ''' <summary>
    ''' Doubles single quotes so a value can sit inside a '...' SQL literal, for example a'b becomes
    ''' a''b. Nothing becomes "".
    ''' </summary>
    Private Shared Function SqlLiteral(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("'", "''")
    End Function


End Class
