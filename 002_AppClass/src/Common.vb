Imports System.Data
Imports System.Web
Imports DBCommon
Imports System.Transactions

''' <summary>
''' Reads process definitions and writes copies of them under new IDs, and builds the data and
''' screen layouts for basic-data maintenance. GetBaseProcessData and GetFormProcessData clone one
''' process's contents and their condition, headship and action rows, re-parenting each copy on the
''' ID returned when its new parent was added. getFormData calls GetFormProcessData once for each
''' base process that matches each row of a caller's query, inside nested TransactionScopes, so an
''' exception in any copy keeps the outermost scope from completing. getChsField, the two mail-list
''' readers and getFormContent are thin single-table reads built from ConditionItem filters.
''' get_BaseData hard-codes column lists and control grids for each function code, while
''' get_BaseDataNew reads the same kind of layout from TFORM_CONFIG rows; both return the rows and
''' pass the layout back through ByRef parameters.
''' </summary>
Public Class Common
    Inherits DBCommon.DBase

    ''' <summary>
    ''' Selects the layout branch inside get_BaseData. Query and Add each have their own column list
    ''' and control grid there. Modify matches no Case in the 1.1.1.x branches, so for those codes
    ''' it yields an empty DataSet with only strColSize cleared. The 1.2.1.x codes ignore this value
    ''' entirely.
    ''' </summary>
    <Serializable()> Public Enum DoType As Integer
        Query = 1
        Add = 2
        Modify = 3
    End Enum
    Public Sub New()
        MyBase.New("")
    End Sub
    ''' <summary>
    ''' Assembles a SELECT from its pieces and runs it through DbUtil. A non-empty sql is used as
    ''' given, and only an empty one is replaced by "select * from tTable". strQuery is appended
    ''' after " where ", and strFieldName and strFieldValue are joined with a comma and put in place
    ''' of the asterisk. Example: sql "", tTable "TUSER", strQuery "USER_ACTIVE='1'", strFieldName
    ''' "USER_ID" and strFieldValue "USER_NAME" give "select USER_ID,USER_NAME from TUSER where
    ''' USER_ACTIVE='1'".
    ''' </summary>
    Public Shared Function GetDataSet(ByVal sysParams() As String, ByVal sql As String, Optional ByVal tTable As String = "", Optional ByVal strQuery As String = "", Optional ByVal strFieldName As String = "", Optional ByVal strFieldValue As String = "") As DataSet
        Dim ds As New DataSet
        Dim strFields As String = ""
        ' Either field argument may be empty. The comma is added only when both are set, so
        ' "USER_ID" alone or "USER_NAME" alone yields a single-column list, and neither leaves
        ' strFields empty.
        If strFieldName <> "" Then
            strFields = strFieldName
        End If
        If strFieldValue <> "" Then
            If strFields <> "" Then
                strFields = strFields & "," & strFieldValue
            Else
                strFields = strFieldValue
            End If
        End If
        ' When the caller supplies its own sql, tTable plays no part in the FROM clause. It then
        ' only decides which DbUtil overload runs at the end.
        If sql = "" Then
            sql = "select * from " & tTable
        End If
        ' The condition text is appended as it stands, so a caller-supplied sql must not already
        ' end in its own WHERE clause.
        If strQuery <> "" Then
            sql = sql & " where " & strQuery
        End If
        If strFields <> "" Then
            ' Replace swaps every asterisk in the whole statement, not only the one after SELECT,
            ' so an asterisk inside strQuery or inside a passed-in sql receives the field list
            ' too. With both field arguments empty the statement is left untouched.
            sql = Replace(sql, "*", strFields)
        End If
        ' DbUtil receives tTable as a third argument only when it is non-empty. Otherwise the
        ' two-argument overload runs the statement.
        If tTable <> "" Then
            ds = DbUtil.GetDataSet(sysParams, sql, tTable)
        Else
            ds = DbUtil.GetDataSet(sysParams, sql)
        End If
        Return ds
    End Function
    ''' <summary>
    ''' Clones every content row of process strProcessID into strPIDNew. For each content it then
    ''' copies the condition groups, and for each group the condition-list and condition-result
    ''' rows. A parent is always inserted before its children because the children are attached to
    ''' the ID its Add call returns. The source content and group IDs are not read from the rows.
    ''' They are looked up by name with Get_P_ContentID and Get_CR_GroupID, scoped to the old
    ''' process or content, so the copy relies on each name picking out a single row.
    ''' </summary>
    Public Shared Sub GetBaseProcessData(ByVal sysParams() As String, ByVal strProcessID As String, ByVal strPIDNew As String)
        '获取原基本流程信息
        Dim objProcess_Content As BProcess_Content
        Dim ds As DataSet
        Dim dr As DataRow
        ' Every insert below runs inside this scope, which joins any ambient transaction already
        ' open. Complete is reached only after all copies succeed. A failure part way leaves the
        ' scope uncompleted, and work enlisted in the transaction is rolled back when the scope is
        ' disposed.
        Using scope As New TransactionScope
            Try
                ' One BProcess_Content instance serves both the read of the source contents and
                ' every Add_PROCESS_CONTENT and Get_P_ContentID call in the loop.
                objProcess_Content = New BProcess_Content
                ds = objProcess_Content.Get_PROCESS_CONTENT(sysParams, strProcessID)
                If ds.Tables(0).Rows.Count > 0 Then
                    dr = ds.Tables(0).Rows(0)
                    '流程内容信息
                    For Each dr In ds.Tables(0).Rows
                        '增加新流程内容信息
                        Dim strNew As String = objProcess_Content.Add_PROCESS_CONTENT(sysParams, strPIDNew, dr("BPRECESS_C_CODE").ToString(), dr("BPROCESS_C_NAME").ToString(), dr("BPROCESS_C_TYPE").ToString(), dr("BPROCESS_C_KIND").ToString(), dr("BPROCESS_C_STATUS").ToString(), dr("BPROCESS_C_E_TYPE").ToString(), dr("BPROCESS_C_E_UP").ToString(), dr("BPROCESS_C_E_DOWN").ToString(), dr("BPROCESS_C_REMARK").ToString())
                        '正向条件组信息
                        Dim strPCID As String
                        ' strNew, the new content's ID, is already known here. The source
                        ' content's ID is still needed to read its condition groups, so it is
                        ' resolved from the content name within the original process strProcessID.
                        strPCID = objProcess_Content.Get_P_ContentID(sysParams, dr("BPROCESS_C_NAME").ToString(), strProcessID)
                        Dim objConditionGroup As New BConditionGroup
                        Dim dsConditionGroup As DataSet
                        ' Groups are read by the old content ID, and each copy is attached to
                        ' strNew, the content just inserted.
                        dsConditionGroup = objConditionGroup.Get_CONDITION_GROUP(sysParams, strPCID)
                        If dsConditionGroup.Tables(0).Rows.Count > 0 Then
                            Dim drConditionGroup As DataRow
                            drConditionGroup = ds.Tables(0).Rows(0)
                            For Each drConditionGroup In dsConditionGroup.Tables(0).Rows
                                Dim strCRGroupIDNew As String
                                ' strCRGroupIDNew is the new group's ID, and every list and result
                                ' row copied below is attached to it. strCRGID is resolved next by
                                ' group name within the old content and is used only for reading.
                                strCRGroupIDNew = objConditionGroup.Add_CONDITION_GROUP(sysParams, strNew, drConditionGroup("BTCONDITION_G_NAME").ToString(), drConditionGroup("BTCONDITION_G_STATUS").ToString(), drConditionGroup("BTCONDITION_G_TYPE").ToString(), drConditionGroup("BTCONDITION_G_REMARK").ToString())
                                '条件列表
                                Dim strCRGID As String
                                strCRGID = objConditionGroup.Get_CR_GroupID(sysParams, drConditionGroup("BTCONDITION_G_NAME").ToString(), strPCID)
                                Dim objConditionList As New BConditionList
                                Dim dsConditionList As DataSet
                                ' Condition lists hang off the group in this copy, so they are
                                ' read by the old group ID.
                                dsConditionList = objConditionList.Get_CONDITION_LIST(sysParams, strCRGID)
                                If dsConditionList.Tables(0).Rows.Count > 0 Then
                                    Dim drConditionList As DataRow
                                    drConditionList = dsConditionList.Tables(0).Rows(0)
                                    For Each drConditionList In dsConditionList.Tables(0).Rows
                                        ' Thirteen list columns are passed positionally after the
                                        ' new group ID. BCONDITION_L_INDEX is not among them,
                                        ' unlike the form copy in GetFormProcessData.
                                        objConditionList.Add_CONDITION_LIST(sysParams, strCRGroupIDNew, drConditionList("BCONDITION_L_NAME").ToString(), drConditionList("BCONDITION_L_VALUE").ToString(), drConditionList("BCONDITION_L_VALUE_TYPE").ToString(), drConditionList("BCONDITION_L_RETURN").ToString(), drConditionList("BCONDITION_L_VALUE1").ToString(), drConditionList("BCONDITION_L_VALUE1_TYPE").ToString(), drConditionList("BCONDITION_L_COMPARE").ToString(), drConditionList("BCONDITION_L_VALUE2").ToString(), drConditionList("BCONDITION_L_VALUE2_TYPE").ToString(), drConditionList("BCONDITION_L_RELATION").ToString(), drConditionList("BCONDITION_L_STATUS").ToString(), drConditionList("BCONDITION_L_REMARK").ToString())
                                    Next
                                End If
                                Dim objConditionResult As New BConditionResult
                                Dim dsConditionResult As DataSet
                                ' Condition results also hang off the group. They are read by
                                ' strCRGID and written under strCRGroupIDNew, with the same column
                                ' order GetFormProcessData uses for its result copy.
                                dsConditionResult = objConditionResult.Get_CONDITION_RESULT(sysParams, strCRGID)
                                If dsConditionResult.Tables(0).Rows.Count > 0 Then
                                    Dim drConditionResult As DataRow
                                    drConditionResult = dsConditionResult.Tables(0).Rows(0)
                                    For Each drConditionResult In dsConditionResult.Tables(0).Rows
                                        objConditionResult.Add_CONDITION_RESULT(sysParams, strCRGroupIDNew, drConditionResult("BCONDITION_R_VALUE").ToString(), drConditionResult("BCONDITION_R_MEMBEI").ToString(), drConditionResult("BCONDITION_R_M_ROLE").ToString(), drConditionResult("BCONDITION_R_M_PART").ToString(), drConditionResult("BCONDITION_R_M_USER").ToString(), drConditionResult("BCONDITION_R_M_SQL").ToString(), drConditionResult("BCONDITION_R_M_OTHER").ToString(), drConditionResult("BCONDITION_R_M_TYPE").ToString(), drConditionResult("BCONDITION_R_ACTION").ToString(), drConditionResult("BCONDITION_R_ACTION_SHOW").ToString(), drConditionResult("BCONDITION_R_ACTION_DO").ToString(), drConditionResult("BCONDITION_R_MAIL_SEND").ToString(), drConditionResult("BCONDITION_R_MAIL_SCONTENT").ToString(), drConditionResult("BCONDITION_R_MAIL_AUDIT").ToString(), drConditionResult("BCONDITION_R_MAIL_ACONTENT").ToString(), drConditionResult("BCONDITION_R_SMS_SEND").ToString(), drConditionResult("BCONDITION_R_SMS_SCONTENT").ToString(), drConditionResult("BCONDITION_R_SMS_AUDIT").ToString(), drConditionResult("BCONDITION_R_SMS_ACONTENT").ToString(), drConditionResult("BCONDITION_R_FORMID_FIELD").ToString(), drConditionResult("BCONDITION_R_FORM_FIELD").ToString(), drConditionResult("BCONDITION_R_FORM_TABLE").ToString(), drConditionResult("BCONDITION_R_ADD_PROCESS").ToString(), drConditionResult("BCONDITION_R_STATUS").ToString(), drConditionResult("BCONDITION_R_REMARK").ToString())
                                    Next
                                End If
                            Next
                        End If
                    Next
                End If
                ' Complete only marks this scope as ready. When it is nested in another scope, the
                ' outermost scope still decides whether anything commits.
                scope.Complete()
            Catch ex As Exception
                ' Only the message text is carried into the ACException, so the original
                ' exception's type and stack trace do not reach the caller. Because the throw
                ' happens before Complete, the scope is never completed.
                Throw New ACException(ex.Message)
            Finally
                scope.Dispose()
            End Try
        End Using
    End Sub
    ''' <summary>
    ''' Copies each content of the base process strProcessID into strPIDNew through Process_Content.
    ''' It then copies that content's headship rows, condition lists, condition results and actions,
    ''' attaching every copy to the new content ID strCNew. Unlike GetBaseProcessData, lists and
    ''' results hang directly off the content rather than off condition groups. The old content ID
    ''' is also read straight from BPRECESS_C_ID instead of being looked up by name. Reads go
    ''' through BProcess_Content, BPC_HEADSHIP, BConditionList, BConditionResult and TWBS_ACTION.
    ''' Writes go through Process_Content, TWFE_PC_HEADSHIP, ConditionList, ConditionResult and
    ''' TWFE_ACTION.
    ''' </summary>
    Public Shared Sub GetFormProcessData(ByVal sysParams() As String, ByVal strProcessID As String, ByVal strPIDNew As String)
        '获取原表单流程信息
        Dim objProcess_Content As BProcess_Content
        Dim objProcess_Content1 As Process_Content
        Dim objPC_Headship As BPC_HEADSHIP
        Dim objTWFE_PCH As TWFE_PC_HEADSHIP
        Dim ds As DataSet
        Dim dr, ph As DataRow
        ' Opened with the default option, so when getFormData calls in, this scope joins
        ' getFormData's transaction. Its Complete then only votes, and the outer scope must also
        ' complete for anything to commit.
        Using scope As New TransactionScope
            Try
                objProcess_Content = New BProcess_Content
                ' objProcess_Content reads the source contents, while objProcess_Content1, a
                ' different class, performs the inserts. The column names read from dr must
                ' therefore match what BProcess_Content returns, not what Process_Content stores.
                objProcess_Content1 = New Process_Content
                ds = objProcess_Content.Get_PROCESS_CONTENT(sysParams, strProcessID)
                If ds.Tables(0).Rows.Count > 0 Then
                    dr = ds.Tables(0).Rows(0)
                    '流程内容信息
                    For Each dr In ds.Tables(0).Rows
                        '增加流程内容信息
                        Dim strCNew As String = objProcess_Content1.Add_PROCESS_CONTENT(sysParams, strPIDNew, dr("BPRECESS_C_CODE").ToString(), dr("BPROCESS_C_NAME").ToString(), dr("BPROCESS_C_TYPE").ToString(), dr("BPROCESS_C_KIND").ToString(), dr("BPROCESS_C_STATUS").ToString(), dr("BPROCESS_C_E_TYPE").ToString(), dr("BPROCESS_C_E_UP").ToString(), dr("BPROCESS_C_E_DOWN").ToString(), dr("BPROCESS_C_REMARK").ToString())
                        '增加环节负责人信息
                        objPC_Headship = New BPC_HEADSHIP
                        Dim dsPH As DataSet
                        ' Headships are read by the source content's own ID column. Each one is
                        ' re-added under strCNew with only BPC_HEADSHIP_HS_ID carried over.
                        dsPH = objPC_Headship.Get_PC_THEADSHIP(sysParams, dr("BPRECESS_C_ID").ToString())
                        objTWFE_PCH = New TWFE_PC_HEADSHIP
                        If dsPH.Tables(0).Rows.Count > 0 Then
                            ph = dsPH.Tables(0).Rows(0)
                            ' A content with no headship rows simply gets none in the copy, and
                            ' the copy carries on with its conditions.
                            For Each ph In dsPH.Tables(0).Rows
                                '新任务环节负责人
                                objTWFE_PCH.Add_PC_HEADSHIP(sysParams, strCNew, ph("BPC_HEADSHIP_HS_ID").ToString())
                            Next
                        End If
                        '条件设置-start
                        Dim strPCID As String = dr("BPRECESS_C_ID").ToString
                        ' strPCID, the source content ID from the row above, keys every remaining
                        ' read for this content: condition lists, condition results and actions.
                        Dim objConditionList As New BConditionList
                        Dim objTWFE_CList As New ConditionList
                        Dim dsConditionList As DataSet
                        '条件设置
                        dsConditionList = objConditionList.Get_CONDITION_LIST(sysParams, strPCID)
                        If dsConditionList.Tables(0).Rows.Count > 0 Then
                            Dim drConditionList As DataRow
                            drConditionList = dsConditionList.Tables(0).Rows(0)
                            ' Each list row is written under strCNew. This call passes
                            ' BCONDITION_L_INDEX between STATUS and REMARK, so
                            ' ConditionList.Add_CONDITION_LIST takes one more column than the
                            ' BConditionList call in GetBaseProcessData.
                            For Each drConditionList In dsConditionList.Tables(0).Rows
                                '任务条件列表
                                objTWFE_CList.Add_CONDITION_LIST(sysParams, strCNew, drConditionList("BCONDITION_L_NAME").ToString(), drConditionList("BCONDITION_L_VALUE").ToString(), drConditionList("BCONDITION_L_VALUE_TYPE").ToString(), drConditionList("BCONDITION_L_RETURN").ToString(), drConditionList("BCONDITION_L_VALUE1").ToString(), drConditionList("BCONDITION_L_VALUE1_TYPE").ToString(), drConditionList("BCONDITION_L_COMPARE").ToString(), drConditionList("BCONDITION_L_VALUE2").ToString(), drConditionList("BCONDITION_L_VALUE2_TYPE").ToString(), drConditionList("BCONDITION_L_RELATION").ToString(), drConditionList("BCONDITION_L_STATUS").ToString(), drConditionList("BCONDITION_L_INDEX").ToString(), drConditionList("BCONDITION_L_REMARK").ToString())
                            Next
                        End If
                        Dim objConditionResult As New BConditionResult
                        Dim objTWFE_CResult As New ConditionResult
                        Dim dsConditionResult As DataSet
                        '条件结果
                        dsConditionResult = objConditionResult.Get_CONDITION_RESULT(sysParams, strPCID)
                        ' Result rows are read by the same source content ID and written under
                        ' strCNew. They use the same positional column order as the group-based
                        ' copy, so a change to one copy usually needs the same change in the
                        ' other.
                        If dsConditionResult.Tables(0).Rows.Count > 0 Then
                            Dim drConditionResult As DataRow
                            drConditionResult = dsConditionResult.Tables(0).Rows(0)
                            For Each drConditionResult In dsConditionResult.Tables(0).Rows
                                objTWFE_CResult.Add_CONDITION_RESULT(sysParams, strCNew, drConditionResult("BCONDITION_R_VALUE").ToString(), drConditionResult("BCONDITION_R_MEMBEI").ToString(), drConditionResult("BCONDITION_R_M_ROLE").ToString(), drConditionResult("BCONDITION_R_M_PART").ToString(), drConditionResult("BCONDITION_R_M_USER").ToString(), drConditionResult("BCONDITION_R_M_SQL").ToString(), drConditionResult("BCONDITION_R_M_OTHER").ToString(), drConditionResult("BCONDITION_R_M_TYPE").ToString(), drConditionResult("BCONDITION_R_ACTION").ToString(), drConditionResult("BCONDITION_R_ACTION_SHOW").ToString(), drConditionResult("BCONDITION_R_ACTION_DO").ToString(), drConditionResult("BCONDITION_R_MAIL_SEND").ToString(), drConditionResult("BCONDITION_R_MAIL_SCONTENT").ToString(), drConditionResult("BCONDITION_R_MAIL_AUDIT").ToString(), drConditionResult("BCONDITION_R_MAIL_ACONTENT").ToString(), drConditionResult("BCONDITION_R_SMS_SEND").ToString(), drConditionResult("BCONDITION_R_SMS_SCONTENT").ToString(), drConditionResult("BCONDITION_R_SMS_AUDIT").ToString(), drConditionResult("BCONDITION_R_SMS_ACONTENT").ToString(), drConditionResult("BCONDITION_R_FORMID_FIELD").ToString(), drConditionResult("BCONDITION_R_FORM_FIELD").ToString(), drConditionResult("BCONDITION_R_FORM_TABLE").ToString(), drConditionResult("BCONDITION_R_ADD_PROCESS").ToString(), drConditionResult("BCONDITION_R_STATUS").ToString(), drConditionResult("BCONDITION_R_REMARK").ToString())
                            Next
                        End If
                        '条件设置-end
                        '动作信息-start
                        Dim objBAction As New TWBS_ACTION
                        Dim objBFAaction As New TWFE_ACTION
                        Dim dsBA As DataSet
                        ' Actions are read from TWBS_ACTION by the source content ID and written
                        ' through TWFE_ACTION.
                        dsBA = objBAction.Get_BACTION_PC_ID(sysParams, strPCID)
                        If dsBA.Tables(0).Rows.Count > 0 Then
                            Dim drBA As DataRow
                            drBA = dsBA.Tables(0).Rows(0)
                            For Each drBA In dsBA.Tables(0).Rows
                                ' Add_TWFE_ACTION takes BACTION_CODE before the new content ID.
                                ' The other Add calls in this class put the parent ID first, so
                                ' this argument order is easy to get wrong when editing.
                                objBFAaction.Add_TWFE_ACTION(sysParams, drBA("BACTION_CODE").ToString(), strCNew, drBA("BACTION_NAME").ToString(), drBA("BACTION_ACTION").ToString(), drBA("BACTION_MAIL_TRUE").ToString(), drBA("BACTION_MAIL_AUDIT").ToString(), drBA("BACTION_MAIL_CONTENT").ToString(), drBA("BACTION_REMARK").ToString())
                            Next
                        End If
                        '动作信息-end
                    Next
                End If
                ' Reached only after every content, with all of its headships, conditions and
                ' actions, has been copied.
                scope.Complete()
            Catch ex As Exception
                ' As in GetBaseProcessData, only the message is rethrown. When getFormData is the
                ' caller, this exception goes through its catch as well and is wrapped again with
                ' the same message.
                Throw New ACException(ex.Message)
            Finally
                scope.Dispose()
            End Try
        End Using
    End Sub
    ''' <summary>
    ''' Runs strSQL. For each returned row for which Get_FORMPROCESS_ID returns an empty string, it
    ''' creates one new process per matching base process and copies that base process into it with
    ''' GetFormProcessData. Columns are read by position: 0 is checked with Get_FORMPROCESS_ID and
    ''' stored on the new process, 2 selects base processes and is stored too, and 3 and 4 are
    ''' passed through. The query must therefore return at least five columns in that order. The
    ''' function either returns True or throws.
    ''' </summary>
    Public Shared Shadows Function getFormData(ByVal sysParams() As String, ByVal strSQL As String) As Boolean
        getFormData = False
        ' This is the outermost scope. The scopes inside GetFormProcessData join it, so work for
        ' all rows that is enlisted in the transaction commits together only when this scope
        ' completes. A single failing row therefore undoes the rows before it as well.
        Using scope As New TransactionScope
            Try
                Dim strAuditTypes() As String = Nothing
                ' GetDataSet is given no table name, so strSQL runs as written. Its columns are
                ' read only by index below.
                Dim dsFormType As DataSet = GetDataSet(sysParams, strSQL)
                If dsFormType.Tables(0).Rows.Count > 0 Then
                    Dim drFormType As DataRow
                    drFormType = dsFormType.Tables(0).Rows(0)
                    For Each drFormType In dsFormType.Tables(0).Rows
                        Dim pro As New Process
                        ' Any non-empty return from Get_FORMPROCESS_ID skips the whole row,
                        ' including the base-process lookup.
                        If pro.Get_FORMPROCESS_ID(sysParams, drFormType(0).ToString()) = "" Then
                            ' Debug.Print is conditional on the DEBUG constant, so this trace of
                            ' column 0 appears only in debug builds.
                            Debug.Print(drFormType(0).ToString())
                            Dim bProcess As New BProcess
                            ' The column-2 value is passed to Get_PROCESS as "%▓value▓%". Every
                            ' base process returned produces its own new process below, so one
                            ' form row can create several processes.
                            Dim ds As DataSet = bProcess.Get_PROCESS(sysParams, "%▓" & drFormType(2).ToString() & "▓%")
                            If ds.Tables(0).Rows.Count > 0 Then
                                Dim dr As DataRow
                                dr = ds.Tables(0).Rows(0)
                                For Each dr In ds.Tables(0).Rows
                                    ' Add_PROCESS returns a DataSet, and the PROCESS_ID of its
                                    ' first row is taken as the new process ID. The arguments mix
                                    ' base-process columns (BPROCESS_NAME, BPROCESS_TYPE,
                                    ' BPROCESS_CONTENT), row columns 2, 0, 3 and 4, and literal
                                    ' values, so reordering needs Add_PROCESS's parameter order at
                                    ' hand.
                                    Dim strPid As String = pro.Add_PROCESS(sysParams, dr("BPROCESS_NAME").ToString, dr("BPROCESS_TYPE").ToString, "0", "", drFormType(2).ToString, drFormType(0).ToString, "", drFormType(3).ToString, drFormType(4).ToString, dr("BPROCESS_CONTENT").ToString, "").Tables(0).Rows(0)("PROCESS_ID").ToString
                                    ' The new process must exist before the copy runs, because
                                    ' GetFormProcessData attaches every content to strPid. The
                                    ' source of the copy is the matched base process's
                                    ' BPROCESS_ID.
                                    GetFormProcessData(sysParams, dr("BPROCESS_ID").ToString, strPid)
                                Next
                            End If
                        End If
                    Next
                End If
                ' Set just before Complete, so True is returned only on the path where no
                ' exception was raised. The catch never returns a value.
                getFormData = True
                scope.Complete()
            Catch ex As Exception
                Throw New ACException(ex.Message)
            Finally
                scope.Dispose()
            End Try
        End Using
    End Function
    Private Sub getFormProcessContent(ByVal sysParams() As String, ByVal strAuditType As String)
        Dim pNew As New BProcess
        ' Builds the same "%▓value▓%" pattern that getFormData builds from its row's column 2, and
        ' passes it to BProcess.Get_PROCESS.
        Dim ds2 As DataSet = pNew.Get_PROCESS(sysParams, "%▓" & strAuditType & "▓%")
        Dim dr2 As DataRow
        If ds2.Tables(0).Rows.Count > 0 Then
            dr2 = ds2.Tables(0).Rows(0)
            For Each dr2 In ds2.Tables(0).Rows


            Next
        End If
    End Sub
    ''' <summary>
    ''' Takes the processes that Query_PROCESS returns for the argument "F". It passes each one's
    ''' PROCESS_ID, PROCESS_FORM_ID, PROCESS_DOWITH_RE and PROCESS_TYPE to Engine_P_CONTENTNew on a
    ''' single shared EnAction. No TransactionScope is opened here, so nothing in this method rolls
    ''' back earlier rows when a later one throws. The exception propagates as raised, not wrapped
    ''' in ACException. Otherwise the result is True.
    ''' </summary>
    Public Shared Shadows Function getFormTask(ByVal sysParams() As String) As Boolean
        getFormTask = False
        Dim pNew As New Process

        Dim ds As DataSet = pNew.Query_PROCESS(sysParams, "F")
        Dim dr As DataRow
        ' One EnAction is reused for every row, so any state it keeps carries over from one call
        ' to the next.
        Dim aNew As New EnAction
        If ds.Tables(0).Rows.Count > 0 Then
            dr = ds.Tables(0).Rows(0)
            For Each dr In ds.Tables(0).Rows
                aNew.Engine_P_CONTENTNew(sysParams, dr("PROCESS_ID").ToString, dr("PROCESS_FORM_ID").ToString, dr("PROCESS_DOWITH_RE").ToString, dr("PROCESS_TYPE").ToString)
            Next
        End If

        getFormTask = True


    End Function
    ''' <summary>
    ''' Reads TWFE_TASK rows filtered on TASK_FORM_ID with the given value and returns the columns
    ''' named in strField. An empty strField becomes "*", so every column comes back. The single
    ''' ConditionItem uses FldDataType 1, CompareOp 1 and LogicOp 1, the same settings as the fixed
    ''' filters in the mail readers and getFormContent.
    ''' </summary>
    Public Shared Function getChsField(ByVal sysParams() As String, ByVal TASK_FORM_ID As String, ByVal strField As String) As DataSet
        '获取表单单位字段信息
        Dim dsFA As New DataSet
        Dim dbFA As New DBase("TWFE_TASK")
        Dim cc As ConditionCollection
        If strField = "" Then
            strField = "*"
        End If
        cc = New ConditionCollection
        Dim c1 As New ConditionItem
        c1.FldName = "TASK_FORM_ID"
        c1.FldDataType = 1
        c1.FldValue = TASK_FORM_ID
        c1.CompareOp = 1
        c1.LogicOp = 1
        cc.Add(c1)
        ' getChsFieldTable on a DBase built for TWFE_TASK does the query. This method adds only
        ' the field list and the one-item condition collection.
        dsFA = dbFA.getChsFieldTable(sysParams, strField, cc)
        Return dsFA
    End Function
    ''' <summary>
    ''' Reads TWFE_MAIL_SENDLIST through getChsFieldTable. A MAIL_SL_FLAG condition on the value "0"
    ''' is always added. A MAIL_SL_STATUS condition is added before it only when a status is given.
    ''' With MAIL_SL_STATUS "" the collection holds just the flag item; with "1" it holds the status
    ''' item and then the flag item. The status item uses CompareOp 8, while the receive-list reader
    ''' uses 1 for its status.
    ''' </summary>
    Public Shared Function getMailSendChsField(ByVal sysParams() As String, ByVal MAIL_SL_STATUS As String, ByVal strField As String) As DataSet
        '获取表单单位字段信息
        Dim dsFA As New DataSet
        Dim dbFA As New DBase("TWFE_MAIL_SENDLIST")
        Dim cc As ConditionCollection
        If strField = "" Then
            strField = "*"
        End If
        cc = New ConditionCollection
        Dim c1 As New ConditionItem
        If MAIL_SL_STATUS <> "" Then
            c1 = New ConditionItem
            c1.FldName = "MAIL_SL_STATUS"
            c1.FldDataType = 1
            c1.FldValue = MAIL_SL_STATUS
            c1.CompareOp = 8
            c1.LogicOp = 1
            cc.Add(c1)
        End If

        c1 = New ConditionItem
        c1.FldName = "MAIL_SL_FLAG"
        c1.FldDataType = 1
        c1.FldValue = "0"
        c1.CompareOp = 1
        c1.LogicOp = 1
        cc.Add(c1)

        ' Both conditions carry LogicOp 1, and the flag item is always last in the collection
        ' whatever the status argument was.
        dsFA = dbFA.getChsFieldTable(sysParams, strField, cc)
        Return dsFA
    End Function
    ''' <summary>
    ''' Mirrors getMailSendChsField for TWFE_MAIL_RESEIVE_LIST. An optional MAIL_RL_STATUS item is
    ''' skipped when the argument is empty, and a MAIL_RL_FLAG item on "0" is always present. The
    ''' two readers differ only in table, column names and the status item's CompareOp (1 here, 8
    ''' there), so keep that difference in mind before merging them.
    ''' </summary>
    Public Shared Function getMailReceiveChsField(ByVal sysParams() As String, ByVal MAIL_RL_STATUS As String, ByVal strField As String) As DataSet
        '获取表单单位字段信息
        Dim dsFA As New DataSet
        Dim dbFA As New DBase("TWFE_MAIL_RESEIVE_LIST")
        Dim cc As ConditionCollection
        If strField = "" Then
            strField = "*"
        End If
        cc = New ConditionCollection
        Dim c1 As New ConditionItem
        If MAIL_RL_STATUS <> "" Then
            c1 = New ConditionItem
            c1.FldName = "MAIL_RL_STATUS"
            c1.FldDataType = 1
            c1.FldValue = MAIL_RL_STATUS
            c1.CompareOp = 1
            c1.LogicOp = 1
            cc.Add(c1)
        End If

        c1 = New ConditionItem
        c1.FldName = "MAIL_RL_FLAG"
        c1.FldDataType = 1
        c1.FldValue = "0"
        c1.CompareOp = 1
        c1.LogicOp = 1
        cc.Add(c1)

        ' An empty strField has become "*" by now, so the full row set of the table under the flag
        ' filter comes back.
        dsFA = dbFA.getChsFieldTable(sysParams, strField, cc)
        Return dsFA
    End Function
    ''' <summary>
    ''' Turns the first row of strTable whose strFormField column matches FORM_ID into an HTML
    ''' fragment of "ColumnName：value&lt;br&gt;" pairs, one pair per selected column. Only cell
    ''' values go through HttpUtility.HtmlEncode; column names are emitted unchanged. Example:
    ''' columns NAME and QTY with values "A&amp;B" and 3 give
    ''' "NAME：A&amp;amp;B&lt;br&gt;QTY：3&lt;br&gt;". Further matching rows are ignored. No match, or
    ''' an empty strTable, gives an empty string.
    ''' </summary>
    Public Shared Function getFormContent(ByVal sysParams() As String, ByVal FORM_ID As String, ByVal strFormField As String, ByVal strField As String, ByVal strTable As String) As String
        '获取表单单位字段信息
        If strTable = "" Then
            Return ""
        End If
        Dim strFormContent As String = ""
        Dim dsFA As New DataSet
        ' The table and the filter column both come from the caller's arguments, so this reads
        ' whichever table strTable names.
        Dim dbFA As New DBase(strTable)
        Dim cc As ConditionCollection
        If strField = "" Then
            strField = "*"
        End If
        cc = New ConditionCollection
        Dim c1 As New ConditionItem
        c1 = New ConditionItem
        c1.FldName = strFormField
        c1.FldDataType = 1
        c1.FldValue = FORM_ID
        c1.CompareOp = 1
        c1.LogicOp = 1
        cc.Add(c1)
        ' The empty-field default to "*" means every column of the table becomes a label/value
        ' pair in the output.
        dsFA = dbFA.getChsFieldTable(sysParams, strField, cc)
        Dim i As Integer = 0
        If dsFA.Tables(0).Rows.Count > 0 Then
            For i = 0 To dsFA.Tables(0).Columns.Count - 1
                ' The separator is a full-width colon, and every pair, including the last, ends
                ' with "<br>".
                strFormContent = strFormContent & dsFA.Tables(0).Columns(i).ColumnName & "：" & HttpUtility.HtmlEncode(dsFA.Tables(0).Rows(0)(i).ToString) & "<br>"
            Next
        End If
        Return strFormContent
    End Function
    ''' <summary>
    ''' Returns the rows for one hard-coded basic-data screen. Through the ByRef parameters it also
    ''' returns the matching table name, column sizes, key column, control list and grid size. Type
    ''' picks the screen, and myDoType picks between the Query and Add layouts. An unknown Type, or
    ''' Modify on a 1.1.1.x screen, returns an empty DataSet and leaves every ByRef output except
    ''' strColSize as it was. booUI True skips building controls, so ctlCol, intCol and intRow keep
    ''' their incoming values.
    ''' </summary>
    Public Shared Function get_BaseData(ByVal sysParams() As String, ByVal myDoType As DoType, ByVal Type As String, ByVal Query() As String _
                    , ByRef strColSize As String, ByRef intCol As Integer, ByRef intRow As Integer, ByRef ctlCol As ControlCollection _
                    , ByVal cc As ConditionCollection, Optional ByVal booUI As Boolean = False, Optional ByRef strRowFilter As String = "" _
                    , Optional ByRef strTable As String = "") As DataSet
        get_BaseData = New DataSet
        ' Cleared up front, so every path that assigns no sizes (the 1.2.1.x screens, unknown
        ' codes, Modify) hands back an empty string.
        strColSize = ""
        Dim b As String = ""
        Dim b1 As String = ""

        Select Case Type
            Case "1.1.1.1"
                Select Case myDoType
                    Case DoType.Query
                        '基本数据查询
                        Dim dbSite As New DBase("TSITE")
                        ' strTable is set even though this Query branch sets no strRowFilter, so
                        ' the caller's strRowFilter keeps whatever it held.
                        strTable = "TSITE"
                        '可查询的字段，ID,编号,名称,地址,电话,备注
                        b = "SITE_ID as ID,SITE_CODE,SITE_NAME,SITE_ADDRESS,SITE_TEL,SITE_REMARK"
                        b1 = b
                        strColSize = "0,5,5,5,5,5"
                        ' cc is the caller's condition collection and is passed through unchanged.
                        ' The controls built below do not alter it.
                        get_BaseData = dbSite.getChsFieldTable(sysParams, b1, cc)
                        If Not booUI Then
                            Dim fields() As String = b1.Split(",")
                            Dim myControl As New ControlCollection
                            Dim newctlConditionItem As New ControlConditionItem
                            '基本数据维护-应用场所
                            '1.场所编号
                            newctlConditionItem = New ControlConditionItem
                            newctlConditionItem.CtlType = 1
                            newctlConditionItem.CtlName = "SITE_CODE"
                            ' CtlLabel receives the raw text from b, here "SITE_CODE", rather than
                            ' a separate caption.
                            newctlConditionItem.CtlLabel = fields(1)
                            newctlConditionItem.FldDataType = 1
                            ' The code field gets CompareOp 1, while the name, address, phone and
                            ' remark fields below get 6. The same split recurs on the other
                            ' screens.
                            newctlConditionItem.CompareOp = 1
                            newctlConditionItem.CtlCol = 1
                            newctlConditionItem.CtlRow = 0
                            myControl.Add(newctlConditionItem)
                            '2.名称
                            newctlConditionItem = New ControlConditionItem
                            newctlConditionItem.CtlType = 1
                            newctlConditionItem.CtlName = "SITE_NAME"
                            newctlConditionItem.CtlLabel = fields(2)
                            newctlConditionItem.FldDataType = 1
                            newctlConditionItem.CompareOp = 6
                            newctlConditionItem.CtlCol = 3
                            newctlConditionItem.CtlRow = 0
                            myControl.Add(newctlConditionItem)
                            '3.地址
                            newctlConditionItem = New ControlConditionItem
                            newctlConditionItem.CtlType = 1
                            newctlConditionItem.CtlName = "SITE_ADDRESS"
                            newctlConditionItem.CtlLabel = fields(3)
                            newctlConditionItem.FldDataType = 1
                            newctlConditionItem.CompareOp = 6
                            newctlConditionItem.CtlCol = 5
                            newctlConditionItem.CtlRow = 0
                            myControl.Add(newctlConditionItem)
                            '4.电话
                            newctlConditionItem = New ControlConditionItem
                            newctlConditionItem.CtlType = 1
                            newctlConditionItem.CtlName = "SITE_TEL"
                            newctlConditionItem.CtlLabel = fields(4)
                            newctlConditionItem.FldDataType = 1
                            newctlConditionItem.CompareOp = 6
                            newctlConditionItem.CtlCol = 1
                            newctlConditionItem.CtlRow = 1
                            myControl.Add(newctlConditionItem)
                            '5.备注
                            newctlConditionItem = New ControlConditionItem
                            newctlConditionItem.CtlType = 1
                            newctlConditionItem.CtlName = "SITE_REMARK"
                            newctlConditionItem.CtlLabel = fields(5)
                            newctlConditionItem.FldDataType = 1
                            newctlConditionItem.CompareOp = 6
                            newctlConditionItem.CtlCol = 3
                            newctlConditionItem.CtlRow = 1
                            myControl.Add(newctlConditionItem)
                            ctlCol = myControl
                            ' The Query grids place controls at columns 1, 3 and 5 with intCol 7.
                            ' intRow counts the rows used, here rows 0 and 1, so 2.
                            intCol = 7
                            intRow = 2
                        End If
                    Case DoType.Add
                        Dim dbSite As New DBase("TSITE")
                        strTable = "TSITE"
                        '可查询的字段，ID,编号,名称,地址,电话,备注
                        b = "SITE_ID as ID,SITE_CODE,SITE_NAME,SITE_ADDRESS,SITE_TEL,SITE_REMARK,TSITE.*"
                        b1 = b
                        strColSize = "0,5,5,5,5,5"
                        '增加，修改查询的唯一主键字段 只会出现一条VIEW
                        strRowFilter = "SITE_ID"

                        get_BaseData = dbSite.getChsFieldTable(sysParams, b1, cc)
                        If Not booUI Then
                            Dim fields() As String = b1.Split(",")
                            Dim myControl As New ControlCollection
                            Dim newctlConditionItem As New ControlConditionItem
                            '基本数据维护-应用场所
                            '1.场所编号
                            newctlConditionItem = New ControlConditionItem
                            newctlConditionItem.CtlType = 1
                            newctlConditionItem.CtlName = "SITE_CODE"
                            newctlConditionItem.CtlLabel = fields(1)
                            newctlConditionItem.FldDataType = 1
                            newctlConditionItem.CompareOp = 1
                            ' Every control on the site Add screen sets EmptyCheck to False, while
                            ' the Query controls leave it at its default.
                            newctlConditionItem.EmptyCheck = False
                            newctlConditionItem.CtlCol = 1
                            newctlConditionItem.CtlRow = 0
                            myControl.Add(newctlConditionItem)
                            '2.名称
                            newctlConditionItem = New ControlConditionItem
                            newctlConditionItem.CtlType = 1
                            newctlConditionItem.CtlName = "SITE_NAME"
                            newctlConditionItem.CtlLabel = fields(2)
                            newctlConditionItem.FldDataType = 1
                            newctlConditionItem.CompareOp = 6
                            newctlConditionItem.EmptyCheck = False
                            newctlConditionItem.CtlCol = 3
                            newctlConditionItem.CtlRow = 0
                            myControl.Add(newctlConditionItem)
                            '3.地址
                            newctlConditionItem = New ControlConditionItem
                            newctlConditionItem.CtlType = 1
                            newctlConditionItem.CtlName = "SITE_ADDRESS"
                            newctlConditionItem.CtlLabel = fields(3)
                            newctlConditionItem.FldDataType = 1
                            newctlConditionItem.CompareOp = 6
                            newctlConditionItem.CtlCol = 1
                            newctlConditionItem.CtlRow = 1
                            myControl.Add(newctlConditionItem)
                            '4.电话
                            newctlConditionItem = New ControlConditionItem
                            newctlConditionItem.CtlType = 1
                            newctlConditionItem.CtlName = "SITE_TEL"
                            newctlConditionItem.CtlLabel = fields(4)
                            newctlConditionItem.FldDataType = 1
                            newctlConditionItem.CompareOp = 6
                            newctlConditionItem.CtlCol = 3
                            newctlConditionItem.CtlRow = 1
                            myControl.Add(newctlConditionItem)
                            '5.备注
                            newctlConditionItem = New ControlConditionItem
                            newctlConditionItem.CtlType = 1
                            newctlConditionItem.CtlName = "SITE_REMARK"
                            newctlConditionItem.CtlLabel = fields(5)
                            newctlConditionItem.FldDataType = 1
                            newctlConditionItem.CompareOp = 6
                            newctlConditionItem.CtlCol = 1
                            newctlConditionItem.CtlRow = 2
                            myControl.Add(newctlConditionItem)
                            ctlCol = myControl
                            ' The Add grids place two controls per row at columns 1 and 3, hence
                            ' intCol 5. The five controls fill rows 0 to 2, giving intRow 3.
                            intCol = 5
                            intRow = 3
                        End If
                End Select
            Case "1.1.1.2"
                '体系维护
                Select Case myDoType
                    Case DoType.Query
                        '基本数据查询
                        Dim db As New DBase("VHS_SYSTEM")
                        ' The rows come from VHS_SYSTEM while strTable reports THS_SYSTEM, so the
                        ' caller receives a different name from the one queried.
                        strTable = "THS_SYSTEM"
                        '可查询的字段，ID,编号,名称,认证责任人名称,凭单,备注
                        b = "HSS_ID as ID,HSS_CODE,HSS_NAME,HSS_HEADSHIP_NAME,HSS_VOUCHER_NAME,HSS_REMARK,VHS_SYSTEM.*"
                        b1 = b
                        get_BaseData = db.getChsFieldTable(sysParams, b1, cc)
                        strColSize = "0,5,5,5,5,5"
                        '增加，修改查询的唯一主键字段 只会出现一条VIEW
                        strRowFilter = "HSS_ID"
                        If Not booUI Then
                            Dim fields() As String = b1.Split(",")
                            Dim myControl As New ControlCollection
                            Dim newctlConditionItem As New ControlConditionItem
                            '基本数据维护-体系维护
                            '1.体系编号
                            newctlConditionItem = New ControlConditionItem
                            newctlConditionItem.CtlType = 1
                            newctlConditionItem.CtlName = "HSS_CODE"
                            newctlConditionItem.CtlLabel = fields(1)
                            newctlConditionItem.FldDataType = 1
                            newctlConditionItem.CompareOp = 1
                            newctlConditionItem.CtlCol = 1
                            newctlConditionItem.CtlRow = 0
                            myControl.Add(newctlConditionItem)
                            '2.名称
                            newctlConditionItem = New ControlConditionItem
                            newctlConditionItem.CtlType = 1
                            newctlConditionItem.CtlName = "HSS_NAME"
                            newctlConditionItem.CtlLabel = fields(2)
                            newctlConditionItem.FldDataType = 1
                            newctlConditionItem.CompareOp = 6
                            newctlConditionItem.CtlCol = 3
                            newctlConditionItem.CtlRow = 0
                            myControl.Add(newctlConditionItem)
                            '3.认证责任人
                            newctlConditionItem = New ControlConditionItem
                            ' This CtlType 4 item carries DataType 2 and names HSS_HEADSHIP_NAME
                            ' and HSS_HEADSHIP as its value columns, leaving CtlValuetable empty.
                            newctlConditionItem.CtlType = 4
                            newctlConditionItem.CtlName = "HSS_HEADSHIP"
                            newctlConditionItem.CtlLabel = fields(3)
                            newctlConditionItem.DataType = 2
                            '单位字段类型
                            newctlConditionItem.FldDataType = 1
                            newctlConditionItem.CompareOp = 1
                            newctlConditionItem.CtlValueValue = "HSS_HEADSHIP_NAME"
                            newctlConditionItem.CtlValueID = "HSS_HEADSHIP"
                            newctlConditionItem.CtlValuetable = ""
                            newctlConditionItem.CtlCol = 5
                            newctlConditionItem.CtlRow = 0
                            myControl.Add(newctlConditionItem)
                            '4.凭单
                            newctlConditionItem = New ControlConditionItem
                            ' CtlType 2 items are the ones given a code table. Here it is
                            ' TSYS_DATA_DEFINITION with SDD_NAME and SDD_VALUE, while
                            ' CtlValueValue and CtlValueID name the view columns HSS_VOUCHER_NAME
                            ' and HSS_VOUCHER.
                            newctlConditionItem.CtlType = 2
                            newctlConditionItem.CtlName = "HSS_VOUCHER"
                            newctlConditionItem.CtlLabel = fields(4)
                            newctlConditionItem.FldDataType = 1
                            newctlConditionItem.CompareOp = 1
                            newctlConditionItem.CtlCodetable = "TSYS_DATA_DEFINITION"
                            newctlConditionItem.CtlCodeValue = "SDD_NAME"
                            newctlConditionItem.CtlCodeID = "SDD_VALUE"
                            newctlConditionItem.CtlValueValue = "HSS_VOUCHER_NAME"
                            newctlConditionItem.CtlValueID = "HSS_VOUCHER"
                            newctlConditionItem.CtlValuetable = ""
                            ' CtlQuery is a filter on the code table written as SQL text with its
                            ' own quotes, so edits must keep that quoting intact.
                            newctlConditionItem.CtlQuery = "SDD_COL='VOUCHER_TYPE'"
                            newctlConditionItem.CtlCol = 1
                            newctlConditionItem.CtlRow = 1
                            myControl.Add(newctlConditionItem)
                            '5.备注
                            newctlConditionItem = New ControlConditionItem
                            newctlConditionItem.CtlType = 1
                            newctlConditionItem.CtlName = "HSS_REMARK"
                            newctlConditionItem.CtlLabel = fields(5)
                            newctlConditionItem.FldDataType = 1
                            newctlConditionItem.CompareOp = 6
                            newctlConditionItem.CtlCol = 3
                            newctlConditionItem.CtlRow = 1
                            myControl.Add(newctlConditionItem)
                            ctlCol = myControl
                            intCol = 7
                            intRow = 2
                        End If
                    ' Same columns and controls as Query; only the grid positions change to the
                    ' two-column Add layout. The headship control moves to column 1, row 1, which
                    ' gives intCol 5 and intRow 3.
                    Case DoType.Add
                        Dim db As New DBase("VHS_SYSTEM")
                        strTable = "THS_SYSTEM"
                        '可查询的字段，ID,编号,名称,认证责任人名称,凭单,备注
                        b = "HSS_ID as ID,HSS_CODE,HSS_NAME,HSS_HEADSHIP_NAME,HSS_VOUCHER_NAME,HSS_REMARK,VHS_SYSTEM.*"
                        b1 = b
                        get_BaseData = db.getChsFieldTable(sysParams, b1, cc)
                        strColSize = "0,5,5,5,5,5"
                        '增加，修改查询的唯一主键字段 只会出现一条VIEW
                        strRowFilter = "HSS_ID"
                        If Not booUI Then
                            Dim fields() As String = b1.Split(",")
                            Dim myControl As New ControlCollection
                            Dim newctlConditionItem As New ControlConditionItem
                            '基本数据维护-体系维护
                            '1.体系编号
                            newctlConditionItem = New ControlConditionItem
                            newctlConditionItem.CtlType = 1
                            newctlConditionItem.CtlName = "HSS_CODE"
                            newctlConditionItem.CtlLabel = fields(1)
                            newctlConditionItem.FldDataType = 1
                            newctlConditionItem.CompareOp = 1
                            newctlConditionItem.CtlCol = 1
                            newctlConditionItem.CtlRow = 0
                            myControl.Add(newctlConditionItem)
                            '2.名称
                            newctlConditionItem = New ControlConditionItem
                            newctlConditionItem.CtlType = 1
                            newctlConditionItem.CtlName = "HSS_NAME"
                            newctlConditionItem.CtlLabel = fields(2)
                            newctlConditionItem.FldDataType = 1
                            newctlConditionItem.CompareOp = 6
                            newctlConditionItem.CtlCol = 3
                            newctlConditionItem.CtlRow = 0
                            myControl.Add(newctlConditionItem)
                            '3.认证责任人
                            newctlConditionItem = New ControlConditionItem
                            newctlConditionItem.CtlType = 4
                            newctlConditionItem.CtlName = "HSS_HEADSHIP"
                            newctlConditionItem.CtlLabel = fields(3)
                            newctlConditionItem.DataType = 2
                            '单位字段类型
                            newctlConditionItem.FldDataType = 1
                            newctlConditionItem.CompareOp = 1
                            newctlConditionItem.CtlValueValue = "HSS_HEADSHIP_NAME"
                            newctlConditionItem.CtlValueID = "HSS_HEADSHIP"
                            newctlConditionItem.CtlValuetable = ""
                            newctlConditionItem.CtlCol = 1
                            newctlConditionItem.CtlRow = 1
                            myControl.Add(newctlConditionItem)
                            '4.凭单
                            newctlConditionItem = New ControlConditionItem
                            newctlConditionItem.CtlType = 2
                            newctlConditionItem.CtlName = "HSS_VOUCHER"
                            newctlConditionItem.CtlLabel = fields(4)
                            newctlConditionItem.FldDataType = 1
                            newctlConditionItem.CompareOp = 1
                            newctlConditionItem.CtlCodetable = "TSYS_DATA_DEFINITION"
                            newctlConditionItem.CtlCodeValue = "SDD_NAME"
                            newctlConditionItem.CtlCodeID = "SDD_VALUE"
                            newctlConditionItem.CtlValueValue = "HSS_VOUCHER_NAME"
                            newctlConditionItem.CtlValueID = "HSS_VOUCHER"
                            newctlConditionItem.CtlValuetable = ""
                            newctlConditionItem.CtlQuery = "SDD_COL='VOUCHER_TYPE'"
                            newctlConditionItem.CtlCol = 3
                            newctlConditionItem.CtlRow = 1
                            myControl.Add(newctlConditionItem)
                            '5.备注
                            newctlConditionItem = New ControlConditionItem
                            newctlConditionItem.CtlType = 1
                            newctlConditionItem.CtlName = "HSS_REMARK"
                            newctlConditionItem.CtlLabel = fields(5)
                            newctlConditionItem.FldDataType = 1
                            newctlConditionItem.CompareOp = 6
                            newctlConditionItem.CtlCol = 1
                            newctlConditionItem.CtlRow = 2
                            myControl.Add(newctlConditionItem)
                            ctlCol = myControl
                            intCol = 5
                            intRow = 3
                        End If
                End Select
            Case "1.1.1.3"
                '角色定义
                Select Case myDoType
                    Case DoType.Query
                        '基本数据查询
                        Dim db As New DBase("TROLE")
                        '可查询的字段，ID,编号,名称,描述,是否激活
                        b = "ROLE_ID as ID,ROLE_CODE,ROLE_NAME,ROLE_DESC,ROLE_ACTIVE,TROLE.*"
                        strTable = "TROLE"
                        b1 = b
                        get_BaseData = db.getChsFieldTable(sysParams, b1, cc)
                        strColSize = "0,4,4,4,4"
                        '增加，修改查询的唯一主键字段 只会出现一条VIEW
                        strRowFilter = "ROLE_ID"
                        If Not booUI Then
                            '基本数据维护-角色定义
                            Dim fields() As String = b1.Split(",")
                            Dim myControl As New ControlCollection
                            Dim newctlConditionItem As New ControlConditionItem
                            '1.角色编号
                            newctlConditionItem = New ControlConditionItem
                            newctlConditionItem.CtlType = 1
                            newctlConditionItem.CtlName = "ROLE_CODE"
                            newctlConditionItem.CtlLabel = fields(1)
                            newctlConditionItem.FldDataType = 1
                            newctlConditionItem.CompareOp = 1
                            newctlConditionItem.CtlCol = 1
                            newctlConditionItem.CtlRow = 0
                            myControl.Add(newctlConditionItem)
                            '2.名称
                            newctlConditionItem = New ControlConditionItem
                            newctlConditionItem.CtlType = 1
                            newctlConditionItem.CtlName = "ROLE_NAME"
                            newctlConditionItem.CtlLabel = fields(2)
                            newctlConditionItem.FldDataType = 1
                            newctlConditionItem.CompareOp = 6
                            newctlConditionItem.CtlCol = 3
                            newctlConditionItem.CtlRow = 0
                            myControl.Add(newctlConditionItem)
                            '3.描述
                            newctlConditionItem = New ControlConditionItem
                            newctlConditionItem.CtlType = 1
                            newctlConditionItem.CtlName = "ROLE_DESC"
                            newctlConditionItem.CtlLabel = fields(3)
                            newctlConditionItem.FldDataType = 1
                            newctlConditionItem.CompareOp = 6
                            newctlConditionItem.CtlCol = 5
                            newctlConditionItem.CtlRow = 0
                            myControl.Add(newctlConditionItem)
                            '4.是否激活
                            newctlConditionItem = New ControlConditionItem
                            ' ROLE_ACTIVE uses CtlType 5, the same type given below to
                            ' USER_ACTIVE, USER_CA_USER and USER_SEND_EMAIL.
                            newctlConditionItem.CtlType = 5
                            newctlConditionItem.CtlName = "ROLE_ACTIVE"
                            newctlConditionItem.CtlLabel = fields(4)
                            newctlConditionItem.FldDataType = 1
                            newctlConditionItem.CompareOp = 1
                            newctlConditionItem.CtlCol = 1
                            newctlConditionItem.CtlRow = 1
                            myControl.Add(newctlConditionItem)
                            ctlCol = myControl
                            ' Four controls fit in rows 0 and 1 of the three-column Query grid, so
                            ' intRow is 2.
                            intCol = 7
                            intRow = 2
                        End If
                    Case DoType.Add
                        Dim db As New DBase("TROLE")
                        '可查询的字段，ID,编号,名称,描述,是否激活
                        b = "ROLE_ID as ID,ROLE_CODE,ROLE_NAME,ROLE_DESC,ROLE_ACTIVE,TROLE.*"
                        strTable = "TROLE"
                        b1 = b
                        get_BaseData = db.getChsFieldTable(sysParams, b1, cc)
                        strColSize = "0,4,4,4,4"
                        '增加，修改查询的唯一主键字段 只会出现一条VIEW
                        strRowFilter = "ROLE_ID"
                        If Not booUI Then
                            '基本数据维护-角色定义
                            Dim fields() As String = b1.Split(",")
                            Dim myControl As New ControlCollection
                            Dim newctlConditionItem As New ControlConditionItem
                            '1.角色编号
                            newctlConditionItem = New ControlConditionItem
                            newctlConditionItem.CtlType = 1
                            newctlConditionItem.CtlName = "ROLE_CODE"
                            newctlConditionItem.CtlLabel = fields(1)
                            newctlConditionItem.FldDataType = 1
                            newctlConditionItem.CompareOp = 1
                            newctlConditionItem.CtlCol = 1
                            newctlConditionItem.CtlRow = 0
                            myControl.Add(newctlConditionItem)
                            '2.名称
                            newctlConditionItem = New ControlConditionItem
                            newctlConditionItem.CtlType = 1
                            newctlConditionItem.CtlName = "ROLE_NAME"
                            newctlConditionItem.CtlLabel = fields(2)
                            newctlConditionItem.FldDataType = 1
                            newctlConditionItem.CompareOp = 6
                            newctlConditionItem.CtlCol = 3
                            newctlConditionItem.CtlRow = 0
                            myControl.Add(newctlConditionItem)
                            '3.描述
                            newctlConditionItem = New ControlConditionItem
                            newctlConditionItem.CtlType = 1
                            newctlConditionItem.CtlName = "ROLE_DESC"
                            newctlConditionItem.CtlLabel = fields(3)
                            newctlConditionItem.FldDataType = 1
                            newctlConditionItem.CompareOp = 6
                            newctlConditionItem.CtlCol = 1
                            newctlConditionItem.CtlRow = 1
                            myControl.Add(newctlConditionItem)
                            '4.是否激活
                            newctlConditionItem = New ControlConditionItem
                            newctlConditionItem.CtlType = 5
                            newctlConditionItem.CtlName = "ROLE_ACTIVE"
                            newctlConditionItem.CtlLabel = fields(4)
                            newctlConditionItem.FldDataType = 1
                            newctlConditionItem.CompareOp = 1
                            newctlConditionItem.CtlCol = 3
                            newctlConditionItem.CtlRow = 1
                            myControl.Add(newctlConditionItem)
                            ctlCol = myControl
                            intCol = 5
                            ' The four Add controls fill rows 0 and 1 at columns 1 and 3, so
                            ' intRow stays 2 here rather than 3.
                            intRow = 2
                        End If
                End Select
            Case "1.1.1.4"
                Select Case myDoType
                    '角色授权
                    Case DoType.Query
                        ' The rows come from VUSER while strTable reports TUSER, the same
                        ' view/table split as on the system screen.
                        Dim db As New DBase("VUSER")
                        strTable = "TUSER"
                        '可查询的字段，ID,编号,名称,描述,是否激活
                        b = "USER_ID as ID,USER_CODE,USER_NAME,DEPARTMENT_NAME,PROJECT_NAME,USER_ROLES,HEADSHIP_NAME,USER_ACTIVE,VUSER.*"
                        b1 = b
                        get_BaseData = db.getChsFieldTable(sysParams, b1, cc)
                        strColSize = "0,7,7,7,7,7,7,7"
                        '增加，修改查询的唯一主键字段 只会出现一条VIEW
                        strRowFilter = "USER_ID"

                        If Not booUI Then
                            '基本数据维护-角色授权
                            Dim fields() As String = b1.Split(",")
                            Dim myControl As New ControlCollection
                            Dim newctlConditionItem As New ControlConditionItem
                            '1.用户编号
                            newctlConditionItem = New ControlConditionItem
                            newctlConditionItem.CtlType = 1
                            newctlConditionItem.CtlName = "USER_CODE"
                            newctlConditionItem.CtlLabel = fields(1)
                            newctlConditionItem.FldDataType = 1
                            newctlConditionItem.CompareOp = 1
                            newctlConditionItem.CtlCol = 1
                            newctlConditionItem.CtlRow = 0
                            myControl.Add(newctlConditionItem)
                            '2.姓名
                            newctlConditionItem = New ControlConditionItem
                            newctlConditionItem.CtlType = 1
                            newctlConditionItem.CtlName = "USER_NAME"
                            newctlConditionItem.CtlLabel = fields(2)
                            newctlConditionItem.FldDataType = 1
                            newctlConditionItem.CompareOp = 6
                            newctlConditionItem.CtlCol = 3
                            newctlConditionItem.CtlRow = 0
                            myControl.Add(newctlConditionItem)
                            '3.所属部门
                            newctlConditionItem = New ControlConditionItem
                            ' The CtlType 4 items on this screen differ only by DataType: 1 for
                            ' the department, 3 for the project and 2 for the headship. DataType 2
                            ' is also used for HSS_HEADSHIP on the system screen.
                            newctlConditionItem.CtlType = 4
                            newctlConditionItem.CtlName = "USER_DEPARTMENT"
                            newctlConditionItem.CtlLabel = fields(3)
                            newctlConditionItem.DataType = 1
                            '单位字段类型
                            newctlConditionItem.FldDataType = 1
                            newctlConditionItem.CompareOp = 1
                            newctlConditionItem.CtlCol = 5
                            newctlConditionItem.CtlRow = 0
                            myControl.Add(newctlConditionItem)
                            '4.所在项目
                            newctlConditionItem = New ControlConditionItem
                            newctlConditionItem.CtlType = 4
                            newctlConditionItem.CtlName = "PROJECT_NAME"
                            newctlConditionItem.CtlLabel = fields(4)
                            newctlConditionItem.DataType = 3
                            '单位字段类型
                            newctlConditionItem.FldDataType = 1
                            newctlConditionItem.CompareOp = 1
                            newctlConditionItem.CtlCol = 1
                            newctlConditionItem.CtlRow = 1
                            myControl.Add(newctlConditionItem)
                            '5.角色
                            newctlConditionItem = New ControlConditionItem
                            newctlConditionItem.CtlType = 1
                            newctlConditionItem.CtlName = "USER_ROLES"
                            newctlConditionItem.CtlLabel = fields(5)
                            newctlConditionItem.FldDataType = 1
                            newctlConditionItem.CompareOp = 6
                            newctlConditionItem.CtlCol = 3
                            newctlConditionItem.CtlRow = 1
                            myControl.Add(newctlConditionItem)
                            '6.岗位
                            newctlConditionItem = New ControlConditionItem
                            newctlConditionItem.CtlType = 4
                            newctlConditionItem.CtlName = "HEADSHIP_NAME"
                            newctlConditionItem.CtlLabel = fields(6)
                            newctlConditionItem.DataType = 2
                            '单位字段类型
                            newctlConditionItem.FldDataType = 1
                            newctlConditionItem.CompareOp = 1
                            newctlConditionItem.CtlCol = 5
                            newctlConditionItem.CtlRow = 1
                            myControl.Add(newctlConditionItem)
                            '7.是否激活
                            newctlConditionItem = New ControlConditionItem
                            newctlConditionItem.CtlType = 5
                            newctlConditionItem.CtlName = "USER_ACTIVE"
                            newctlConditionItem.CtlLabel = fields(7)
                            newctlConditionItem.FldDataType = 1
                            newctlConditionItem.CompareOp = 1
                            newctlConditionItem.CtlCol = 1
                            newctlConditionItem.CtlRow = 2
                            myControl.Add(newctlConditionItem)
                            ctlCol = myControl
                            intCol = 7
                            intRow = 3
                        End If
                    Case DoType.Add
                        Dim db As New DBase("VUSER")
                        strTable = "TUSER"
                        '可查询的字段，ID,编号,名称,描述,是否激活
                        b = "USER_ID as ID,USER_CODE,USER_NAME,DEPARTMENT_NAME,PROJECT_NAME,HEADSHIP_NAME,USER_HS_SYSTEM,USER_TEL_NO,USER_MOBIL,USER_EMAIL,USER_SIGN_HEADSHIP,USER_CA_USER,USER_SEND_EMAIL,USER_ACTIVE,VUSER.*"
                        b1 = b
                        get_BaseData = db.getChsFieldTable(sysParams, b1, cc)
                        ' Fourteen entries, one per named column from USER_ID to USER_ACTIVE, with
                        ' 0 for the ID alias and 8 for the rest.
                        strColSize = "0,8,8,8,8,8,8,8,8,8,8,8,8,8"
                        '增加，修改查询的唯一主键字段 只会出现一条VIEW
                        strRowFilter = "USER_ID"

                        If Not booUI Then
                            '基本数据维护-角色授权
                            Dim fields() As String = b1.Split(",")
                            Dim myControl As New ControlCollection
                            Dim newctlConditionItem As New ControlConditionItem
                            '1.用户编号
                            newctlConditionItem = New ControlConditionItem
                            newctlConditionItem.CtlType = 1
                            newctlConditionItem.CtlName = "USER_CODE"
                            newctlConditionItem.CtlLabel = fields(1)
                            newctlConditionItem.FldDataType = 1
                            newctlConditionItem.CompareOp = 1
                            newctlConditionItem.CtlCol = 1
                            newctlConditionItem.CtlRow = 0
                            myControl.Add(newctlConditionItem)
                            '2.姓名
                            newctlConditionItem = New ControlConditionItem
                            newctlConditionItem.CtlType = 1
                            newctlConditionItem.CtlName = "USER_NAME"
                            newctlConditionItem.CtlLabel = fields(2)
                            newctlConditionItem.FldDataType = 1
                            newctlConditionItem.CompareOp = 6
                            newctlConditionItem.CtlCol = 3
                            newctlConditionItem.CtlRow = 0
                            myControl.Add(newctlConditionItem)
                            '3.所属部门
                            newctlConditionItem = New ControlConditionItem
                            newctlConditionItem.CtlType = 4
                            newctlConditionItem.CtlName = "USER_DEPARTMENT"
                            newctlConditionItem.CtlLabel = fields(3)
                            newctlConditionItem.DataType = 1
                            '单位字段类型
                            newctlConditionItem.FldDataType = 1
                            newctlConditionItem.CompareOp = 1
                            ' On Add, the department, project and headship controls also name the
                            ' view columns holding their current values, which the Query versions
                            ' leave unset.
                            newctlConditionItem.CtlValueValue = "USER_DEPARTMENT"
                            newctlConditionItem.CtlValueID = "USER_DEPARTMENT"
                            newctlConditionItem.CtlValuetable = ""

                            newctlConditionItem.CtlCol = 1
                            newctlConditionItem.CtlRow = 1
                            myControl.Add(newctlConditionItem)
                            '4.所在项目
                            newctlConditionItem = New ControlConditionItem
                            newctlConditionItem.CtlType = 4
                            newctlConditionItem.CtlName = "PROJECT_NAME"
                            newctlConditionItem.CtlLabel = fields(4)
                            newctlConditionItem.DataType = 3
                            '单位字段类型
                            newctlConditionItem.FldDataType = 1
                            newctlConditionItem.CompareOp = 1
                            newctlConditionItem.CtlValueValue = "PROJECT_NAME"
                            newctlConditionItem.CtlValueID = "USER_PROJECT"
                            newctlConditionItem.CtlValuetable = ""
                            newctlConditionItem.CtlCol = 3
                            newctlConditionItem.CtlRow = 1
                            myControl.Add(newctlConditionItem)
                            '5.岗位
                            newctlConditionItem = New ControlConditionItem
                            newctlConditionItem.CtlType = 4
                            newctlConditionItem.CtlName = "HEADSHIP_NAME"
                            newctlConditionItem.CtlLabel = fields(5)
                            newctlConditionItem.DataType = 2
                            '单位字段类型
                            newctlConditionItem.FldDataType = 1
                            newctlConditionItem.CompareOp = 1
                            newctlConditionItem.CtlValueValue = "HEADSHIP_NAME"
                            newctlConditionItem.CtlValueID = "USER_HEADSHIP"
                            newctlConditionItem.CtlValuetable = ""

                            newctlConditionItem.CtlCol = 1
                            newctlConditionItem.CtlRow = 2
                            myControl.Add(newctlConditionItem)
                            '6.用户体系
                            newctlConditionItem = New ControlConditionItem
                            newctlConditionItem.CtlType = 2
                            newctlConditionItem.CtlName = "USER_HS_SYSTEM"
                            newctlConditionItem.CtlLabel = fields(6)
                            newctlConditionItem.FldDataType = 1
                            newctlConditionItem.CompareOp = 1
                            ' USER_HS_SYSTEM takes its choices from THS_SYSTEM with HSS_NAME and
                            ' HSS_ID and an empty CtlQuery. This is the same code table the
                            ' 1.2.1.x screens use for their system fields.
                            newctlConditionItem.CtlCodetable = "THS_SYSTEM"
                            newctlConditionItem.CtlCodeValue = "HSS_NAME"
                            newctlConditionItem.CtlCodeID = "HSS_ID"
                            newctlConditionItem.CtlValueValue = "USER_HS_SYSTEM"
                            newctlConditionItem.CtlValueID = "USER_HS_SYSTEM"
                            newctlConditionItem.CtlValuetable = ""
                            newctlConditionItem.CtlQuery = ""
                            newctlConditionItem.CtlCol = 3
                            newctlConditionItem.CtlRow = 2
                            myControl.Add(newctlConditionItem)
                            '7.固定电话
                            newctlConditionItem = New ControlConditionItem
                            newctlConditionItem.CtlType = 1
                            newctlConditionItem.CtlName = "USER_TEL_NO"
                            newctlConditionItem.CtlLabel = fields(7)
                            newctlConditionItem.FldDataType = 1
                            newctlConditionItem.CompareOp = 6
                            newctlConditionItem.CtlCol = 1
                            newctlConditionItem.CtlRow = 3
                            myControl.Add(newctlConditionItem)
                            '8.手机
                            newctlConditionItem = New ControlConditionItem
                            newctlConditionItem.CtlType = 1
                            newctlConditionItem.CtlName = "USER_MOBIL"
                            newctlConditionItem.CtlLabel = fields(8)
                            newctlConditionItem.FldDataType = 1
                            newctlConditionItem.CompareOp = 6
                            newctlConditionItem.CtlCol = 3
                            newctlConditionItem.CtlRow = 3
                            myControl.Add(newctlConditionItem)
                            '9.电子邮箱
                            newctlConditionItem = New ControlConditionItem
                            newctlConditionItem.CtlType = 1
                            newctlConditionItem.CtlName = "USER_EMAIL"
                            newctlConditionItem.CtlLabel = fields(9)
                            newctlConditionItem.FldDataType = 1
                            newctlConditionItem.CompareOp = 6
                            newctlConditionItem.CtlCol = 1
                            newctlConditionItem.CtlRow = 4
                            myControl.Add(newctlConditionItem)
                            '10.签字责任人
                            newctlConditionItem = New ControlConditionItem
                            ' USER_SIGN_HEADSHIP reuses DataType 2 like HEADSHIP_NAME but sets no
                            ' CtlValueValue or CtlValueID.
                            newctlConditionItem.CtlType = 4
                            newctlConditionItem.CtlName = "USER_SIGN_HEADSHIP"
                            newctlConditionItem.CtlLabel = fields(10)
                            newctlConditionItem.DataType = 2
                            '单位字段类型
                            newctlConditionItem.FldDataType = 1
                            newctlConditionItem.CompareOp = 1

                            newctlConditionItem.CtlCol = 3
                            newctlConditionItem.CtlRow = 4
                            myControl.Add(newctlConditionItem)
                            '11.CA数字签名用户
                            newctlConditionItem = New ControlConditionItem
                            newctlConditionItem.CtlType = 5
                            newctlConditionItem.CtlName = "USER_CA_USER"
                            newctlConditionItem.CtlLabel = fields(11)
                            newctlConditionItem.FldDataType = 1
                            newctlConditionItem.CompareOp = 1
                            newctlConditionItem.CtlCol = 1
                            newctlConditionItem.CtlRow = 5
                            myControl.Add(newctlConditionItem)
                            '12.邮件提醒
                            newctlConditionItem = New ControlConditionItem
                            newctlConditionItem.CtlType = 5
                            newctlConditionItem.CtlName = "USER_SEND_EMAIL"
                            newctlConditionItem.CtlLabel = fields(12)
                            newctlConditionItem.FldDataType = 1
                            newctlConditionItem.CompareOp = 1
                            newctlConditionItem.CtlCol = 3
                            newctlConditionItem.CtlRow = 5
                            myControl.Add(newctlConditionItem)
                            '13.是否激活
                            newctlConditionItem = New ControlConditionItem
                            newctlConditionItem.CtlType = 5
                            newctlConditionItem.CtlName = "USER_ACTIVE"
                            newctlConditionItem.CtlLabel = fields(13)
                            newctlConditionItem.FldDataType = 1
                            newctlConditionItem.CompareOp = 1
                            newctlConditionItem.CtlCol = 1
                            newctlConditionItem.CtlRow = 6
                            myControl.Add(newctlConditionItem)
                            ctlCol = myControl
                            ' Thirteen controls at columns 1 and 3 use rows 0 through 6, so intRow
                            ' is 7. intCol is 7 here although only columns 1 and 3 are occupied.
                            intCol = 7
                            intRow = 7
                        End If
                End Select
            ' The 1.2.1.x screens run for any DoType and set neither strTable nor strRowFilter,
            ' and strColSize stays empty. Their b has no ID alias, so labels start at fields(0)
            ' instead of fields(1).
            Case "1.2.1.2"
                '基本数据查询
                Dim dbSite As New DBase("VDEPARTMENT_TYPE")
                '可查询的字段小部门名称，小部门编号，体系，是否激活
                b = "DEPARTMENTT_NAME,DEPARTMENTT_CODE,DEPARTMENTT_HS_SYSTEM_NAME,DEPARTMENTT_ACTIVE"
                b1 = b
                get_BaseData = dbSite.getChsFieldTable(sysParams, b1, cc)
                If Not booUI Then
                    Dim fields() As String = b1.Split(",")
                    Dim myControl As New ControlCollection
                    Dim newctlConditionItem As New ControlConditionItem
                    '组织机构维护-部门类型
                    '1.小部门名称
                    newctlConditionItem = New ControlConditionItem
                    newctlConditionItem.CtlType = 4
                    ' The control is named USER_DEPARTMENT while its label is fields(0),
                    ' "DEPARTMENTT_NAME". The control name and the queried column therefore differ
                    ' on this screen.
                    newctlConditionItem.CtlName = "USER_DEPARTMENT"
                    newctlConditionItem.CtlLabel = fields(0)
                    newctlConditionItem.DataType = 1
                    '单位字段类型
                    newctlConditionItem.FldDataType = 1
                    newctlConditionItem.CompareOp = 1
                    newctlConditionItem.CtlCol = 1
                    newctlConditionItem.CtlRow = 0
                    myControl.Add(newctlConditionItem)
                    '2.小部门编号
                    newctlConditionItem = New ControlConditionItem
                    newctlConditionItem.CtlType = 1
                    newctlConditionItem.CtlName = "DEPARTMENTT_CODE"
                    newctlConditionItem.CtlLabel = fields(1)
                    newctlConditionItem.FldDataType = 1
                    newctlConditionItem.CompareOp = 6
                    newctlConditionItem.CtlCol = 3
                    newctlConditionItem.CtlRow = 0
                    myControl.Add(newctlConditionItem)
                    '3.体系
                    newctlConditionItem = New ControlConditionItem
                    newctlConditionItem.CtlType = 2
                    newctlConditionItem.CtlName = "DEPARTMENTT_HS_SYSTEM"
                    newctlConditionItem.CtlLabel = fields(2)
                    '代码类型
                    newctlConditionItem.FldDataType = 1
                    newctlConditionItem.CompareOp = 1
                    newctlConditionItem.CtlCodetable = "THS_SYSTEM"
                    newctlConditionItem.CtlCodeValue = "HSS_NAME"
                    newctlConditionItem.CtlCodeID = "HSS_ID"
                    newctlConditionItem.CtlCol = 5
                    newctlConditionItem.CtlRow = 0
                    myControl.Add(newctlConditionItem)
                    ctlCol = myControl
                    ' Three controls on row 0 at columns 1, 3 and 5. DEPARTMENTT_ACTIVE,
                    ' fields(3), is returned but gets no control, yet intRow is still 2.
                    intCol = 7
                    intRow = 2
                End If
            Case "1.2.1.4"
                '基本数据查询
                Dim dbSite As New DBase("VAUDIT_TYPE")
                '可查询的字段 认证项目名称，认证项目编号，体系，是否激活
                b = "AUDIT_TYPE_NAME,AUDIT_TYPE_CODE,AUDIT_TYPE_HS_SYSTEM_NAME,AUDIT_TYPE_ACTIVE"
                b1 = b
                get_BaseData = dbSite.getChsFieldTable(sysParams, b1, cc)
                If Not booUI Then
                    Dim fields() As String = b1.Split(",")
                    Dim myControl As New ControlCollection
                    Dim newctlConditionItem As New ControlConditionItem
                    '组织机构维护-审核类型
                    '1.认证项目名称
                    newctlConditionItem = New ControlConditionItem
                    newctlConditionItem.CtlType = 1
                    newctlConditionItem.CtlName = "AUDIT_TYPE_NAME"
                    newctlConditionItem.CtlLabel = fields(0)
                    newctlConditionItem.FldDataType = 1
                    newctlConditionItem.CompareOp = 6
                    newctlConditionItem.CtlCol = 1
                    newctlConditionItem.CtlRow = 0
                    myControl.Add(newctlConditionItem)
                    '2.认证项目编号
                    newctlConditionItem = New ControlConditionItem
                    newctlConditionItem.CtlType = 1
                    newctlConditionItem.CtlName = "AUDIT_TYPE_CODE"
                    newctlConditionItem.CtlLabel = fields(1)
                    newctlConditionItem.FldDataType = 1
                    newctlConditionItem.CompareOp = 6
                    newctlConditionItem.CtlCol = 3
                    newctlConditionItem.CtlRow = 0
                    myControl.Add(newctlConditionItem)
                    '3.体系
                    newctlConditionItem = New ControlConditionItem
                    newctlConditionItem.CtlType = 2
                    newctlConditionItem.CtlName = "AUDIT_TYPE_HS_SYSTEM"
                    newctlConditionItem.CtlLabel = fields(2)
                    newctlConditionItem.FldDataType = 1
                    newctlConditionItem.CompareOp = 1
                    newctlConditionItem.CtlCodetable = "THS_SYSTEM"
                    newctlConditionItem.CtlCodeValue = "HSS_NAME"
                    newctlConditionItem.CtlCodeID = "HSS_ID"
                    newctlConditionItem.CtlCol = 5
                    newctlConditionItem.CtlRow = 0
                    myControl.Add(newctlConditionItem)
                    ctlCol = myControl
                    intCol = 7
                    intRow = 2
                End If

        End Select
    End Function
    ''' <summary>
    ''' Config-driven counterpart of get_BaseData. The TFORM_CONFIG rows for FC_CODE and FC_Type
    ''' supply the tables, column list, sizes and key column, and each config row becomes one
    ''' control. Screen-wide values (FC_TABLE, FC_DATA_TABLE, FC_FIELD_UI, FC_FIELD_SIZE,
    ''' FC_TABLE_KEY) are read from the first row only. FC_TOTAL_COL and FC_TOTAL_ROW come from the
    ''' last row. With no config rows it returns an empty DataSet and only strColSize changes, to
    ''' empty. myDoType and Query play no part in the result.
    ''' </summary>
    Public Shared Function get_BaseDataNew(ByVal sysParams() As String, ByVal FC_Type As String, ByVal myDoType As DoType, ByVal FC_CODE As String, ByVal Query() As String _
                    , ByRef strColSize As String, ByRef intCol As Integer, ByRef intRow As Integer, ByRef ctlCol As ControlCollection _
                    , ByVal cc As ConditionCollection, Optional ByVal booUI As Boolean = False, Optional ByRef strRowFilter As String = "" _
                    , Optional ByRef FormType As String = "", Optional ByRef strTable As String = "") As DataSet
        '基本资料维护新版本
        Dim ds As New DataSet
        strColSize = ""
        Dim dr As DataRow
        Dim strMasterFields As String = ""
        Dim strData_Fields As String = ""
        Dim strMainTable As String = ""
        Dim t_config As New TFORM_CONFIG
        Dim dsConfig As DataSet
        ' One call fetches all config rows for this screen. Both the query setup and the control
        ' list below are driven by this single DataSet.
        dsConfig = t_config.Get_TFORM_CONFIG(sysParams, FC_CODE, FC_Type)
        If dsConfig.Tables(0).Rows.Count > 0 Then
            dr = dsConfig.Tables(0).Rows(0)
            ' The data is read from FC_TABLE, but strTable hands the caller FC_DATA_TABLE, so the
            ' two can name different objects, as with the view/table pairs in get_BaseData.
            strMainTable = dr("FC_TABLE").ToString()
            strTable = dr("FC_DATA_TABLE").ToString()
            strMasterFields = dr("FC_FIELD_UI").ToString()
            ' strData_Fields and strMasterFields hold the same text, so fields and fds below are
            ' equal arrays. Each control's CtlLabel and CtlName therefore get the same string.
            strData_Fields = strMasterFields
            strColSize = dr("FC_FIELD_SIZE").ToString()
            strRowFilter = dr("FC_TABLE_KEY").ToString()
            Dim dbSite As New DBase(strMainTable)
            ' cc is a reference type, so the FORM_TYPE item added here lands in the caller's
            ' collection and stays after the call. Calling twice with the same cc adds the item
            ' twice. FormType is ByRef but only read.
            If FormType <> "" Then
                Dim ci As New ConditionItem
                ci = New ConditionItem
                ci.FldName = "FORM_TYPE"
                ci.FldDataType = 1
                ci.FldValue = FormType
                ci.CompareOp = 1
                ci.LogicOp = 1
                cc.Add(ci)
            End If
            ds = dbSite.getChsFieldTable(sysParams, strData_Fields, cc)
            ' With booUI True only the data is returned, and ctlCol, intCol and intRow keep the
            ' caller's values.
            If Not booUI Then
                Dim fields() As String = strData_Fields.Split(",")
                Dim fds() As String = strMasterFields.Split(",")
                Dim myControl As New ControlCollection
                Dim newctlConditionItem As New ControlConditionItem
                ' i starts at 1 because position 0 of the field list gets no control, so config
                ' row k gets field k+1. Example: FC_FIELD_UI "X_ID as ID,X_CODE,X_NAME" with two
                ' config rows gives controls X_CODE and X_NAME. A config with as many rows as
                ' fields would index past the end of the array.
                Dim i As Integer = 1
                ' Config rows map to controls in the order Get_TFORM_CONFIG returns them, so that
                ' order decides which field each row is paired with.
                For Each dr In dsConfig.Tables(0).Rows
                    newctlConditionItem = New ControlConditionItem
                    ' Config values are assigned as text, so each column must hold text that
                    ' converts to the receiving property's type. A blank or malformed entry in a
                    ' numeric or Boolean column raises a conversion error at this point.
                    newctlConditionItem.CompareOp = dr("FC_COMPAREOP").ToString()
                    newctlConditionItem.CtlApplyName = dr("FC_APPLY_NAME").ToString()
                    newctlConditionItem.CtlCode = dr("FC_CTL_CODE").ToString()
                    newctlConditionItem.CtlCodeID = dr("FC_CODE_ID").ToString()
                    newctlConditionItem.CtlCodetable = dr("FC_CODE_NAME").ToString()
                    newctlConditionItem.CtlCodeValue = dr("FC_CODE_VALUE").ToString()
                    newctlConditionItem.CtlCol = dr("FC_COL").ToString()
                    newctlConditionItem.CtlLabel = fields(i)
                    newctlConditionItem.CtlName = fds(i)
                    newctlConditionItem.CtlQuery = dr("FC_QUERY").ToString()
                    newctlConditionItem.CtlRow = dr("FC_ROW").ToString()
                    newctlConditionItem.CtlType = dr("FC_CTL_TYPE").ToString()
                    newctlConditionItem.CtlValue = dr("FC_CTL_VALUE").ToString()
                    newctlConditionItem.CtlValueValue = dr("FC_VALUE_VALUE").ToString()
                    newctlConditionItem.CtlValueID = dr("FC_VALUE_ID").ToString()
                    newctlConditionItem.CtlValuetable = dr("FC_VALUE_TABLE").ToString()
                    newctlConditionItem.DataType = dr("FC_DATA_TYPE").ToString()
                    newctlConditionItem.EmptyCheck = dr("FC_EMPTY_CHECK").ToString()
                    newctlConditionItem.FldDataType = dr("FC_FIELD_TYPE").ToString()
                    i = i + 1
                    myControl.Add(newctlConditionItem)
                Next
                ctlCol = myControl
                ' dr is the loop variable, so after the loop it holds the last config row. The
                ' grid size is therefore taken from that row's FC_TOTAL_COL and FC_TOTAL_ROW, not
                ' from the first row used above.
                intCol = dr("FC_TOTAL_COL").ToString
                intRow = dr("FC_TOTAL_ROW").ToString()

            End If
        End If
        ' ds is still the empty DataSet created at the start when no config rows were found.
        Return ds
    End Function

End Class
