Imports DBBase
Imports System.Web
Public Class TWBS_PROCESS
    ''' <summary>
    ''' Only the query methods read this field. The updates and the insert name "TWBS_PROCESS"
    ''' literally, so changing this value alone does not move the writes.
    ''' </summary>
    Dim mTable As String = "TWBS_PROCESS"
    ''' <summary>
    ''' 获取流程
    ''' </summary>
    ''' <param name="sysParams">系统参数</param>
    ''' <param name="strType">流程分类</param>
    ''' <param name="BPROCESS_ID">流程ID</param>
    ''' <param name="SITE_ID">现场ID</param>
    ''' <param name="selfBPROCESS_ID">排除自己流程ID</param>
    ''' <returns></returns>
    ''' <remarks>用于流程动态编辑</remarks>
    Public Function Get_PROCESS(ByVal sysParams As String(), ByVal strType As String, ByVal BPROCESS_ID As String, ByVal SITE_ID As String, ByVal HSSYSTEM_ID As String, Optional ByVal selfBPROCESS_ID As String = "") As DataSet
        ' This stays Nothing if anything in the Try throws, so callers must check for Nothing
        ' before they use the result.
        Dim Ds As DataSet = Nothing
        Try
            ' The flag filter is always added first. Every condition is joined with And, so each
            ' filter narrows the result and the process must pass all of them.
            Dim conditions As New DBCommon.ConditionCollection
            Dim condition As New DBCommon.ConditionItem
            condition.FldName = "BPROCESS_FLAG"
            condition.FldDataType = DBCommon.FieldDataType.FldString
            condition.FldValue = "0"
            condition.CompareOp = DBCommon.CompareOp.NotEqual
            condition.LogicOp = DBCommon.LogicOp.And
            conditions.Add(condition)
            ' An empty strType adds no type filter. A Nothing argument also skips it, because VB
            ' string comparison treats Nothing as "".
            If strType <> "" Then
                condition = New DBCommon.ConditionItem
                condition.FldName = "BPROCESS_TYPE"
                condition.FldDataType = DBCommon.FieldDataType.FldString
                condition.FldValue = strType
                condition.CompareOp = DBCommon.CompareOp.Equal
                condition.LogicOp = DBCommon.LogicOp.And
                conditions.Add(condition)
            End If
            If BPROCESS_ID <> "" Then
                condition = New DBCommon.ConditionItem
                condition.FldName = "BPROCESS_ID"
                condition.FldDataType = DBCommon.FieldDataType.FldString
                condition.FldValue = BPROCESS_ID
                ' In_ lets BPROCESS_ID carry more than one ID. How the list is split is up to
                ' DBBase.
                condition.CompareOp = DBCommon.CompareOp.In
                condition.LogicOp = DBCommon.LogicOp.And
                conditions.Add(condition)
            End If
            ' The default "" adds no exclusion. Both BPROCESS_ID conditions must hold, so an ID
            ' given in both BPROCESS_ID and selfBPROCESS_ID is dropped. If they are A,B and A,
            ' only B can come back.
            If selfBPROCESS_ID <> "" Then
                condition = New DBCommon.ConditionItem
                condition.FldName = "BPROCESS_ID"
                condition.FldDataType = DBCommon.FieldDataType.FldString
                condition.FldValue = selfBPROCESS_ID
                ' NotIn removes the given process or processes from the result, which lets the
                ' caller leave out the process being edited.
                condition.CompareOp = DBCommon.CompareOp.NotIn
                condition.LogicOp = DBCommon.LogicOp.And
                conditions.Add(condition)
            End If
            ' The site and system filters use Equal, so each takes a single ID, unlike the In
            ' filter above.
            If SITE_ID <> "" Then
                condition = New DBCommon.ConditionItem
                condition.FldName = "BPROCESS_SITE_ID"
                condition.FldDataType = DBCommon.FieldDataType.FldString
                condition.FldValue = SITE_ID
                condition.CompareOp = DBCommon.CompareOp.Equal
                condition.LogicOp = DBCommon.LogicOp.And
                conditions.Add(condition)
            End If
            If HSSYSTEM_ID <> "" Then
                condition = New DBCommon.ConditionItem
                condition.FldName = "BPROCESS_HSSYSTEM_ID"
                condition.FldDataType = DBCommon.FieldDataType.FldString
                condition.FldValue = HSSYSTEM_ID
                condition.CompareOp = DBCommon.CompareOp.Equal
                condition.LogicOp = DBCommon.LogicOp.And
                conditions.Add(condition)
            End If
            ' The query reads all columns of mTable, filtered by whatever conditions were added
            ' above.
            Ds = AppDB.QueryData(sysParams, conditions, mTable, "*", "", "")
        Catch ex As Exception
            ' The text is only a label for the log entry that names where the error came from.
            Dim action As String = "public DataSet Get_PROCESS(string[] sysParams)"
            ApplicationLog.WriteToFile(sysParams, ex, action, Nothing)
        End Try
        Return Ds
    End Function

    ''' <summary>
    ''' Setting the flag to "0" hides the process from every reader in this class. Errors are logged
    ''' and swallowed, so the caller cannot tell whether the update happened.
    ''' </summary>
    Public Sub modify_P_Flag(ByVal sysParams As String(), ByVal PROCESS_ID As String, ByVal BPROCESS_FLAG As String)
        Try
            ' Each entry in Parms is a field name and its new value, joined by the 〓 character.
            ' This is the same form that Add_PROCESS and modify_P_Name pass to DBBase.
            Dim Parms(0) As String
            Parms(0) = "BPROCESS_FLAG" & "〓" & BPROCESS_FLAG
            ' The update targets the row or rows whose BPROCESS_ID equals PROCESS_ID. Any flag
            ' value is written as given, and only "0" is treated specially by the readers here.
            AppDB.UpdateData(sysParams, "TWBS_PROCESS", "BPROCESS_ID", PROCESS_ID, False, Parms, Nothing)
        Catch ex As Exception
            Dim action As String = "Public Sub modify_P_Flag(ByVal sysParams As String(), ByVal PROCESS_ID As String, ByVal BPROCESS_FLAG As String)"
            ApplicationLog.WriteToFile(sysParams, ex, action, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the process row by ID only if its flag is not "0". Errors are logged and Nothing is
    ''' returned.
    ''' </summary>
    Public Function Get_PROCESS_Content(ByVal sysParams As String(), ByVal BPROCESS_ID As String) As DataSet
        Dim Ds As DataSet = Nothing
        Dim Result As String = ""
        Try
            Dim conditions As New DBCommon.ConditionCollection
            Dim condition As New DBCommon.ConditionItem
            condition = New DBCommon.ConditionItem
            ' Unlike Get_PROCESSValue, an empty ID is not skipped here. It is compared with Equal
            ' as it stands, so the result is limited to rows whose ID is "".
            condition.FldName = "BPROCESS_ID"
            condition.FldDataType = DBCommon.FieldDataType.FldString
            condition.FldValue = BPROCESS_ID
            condition.CompareOp = DBCommon.CompareOp.Equal
            condition.LogicOp = DBCommon.LogicOp.And
            conditions.Add(condition)
            condition = New DBCommon.ConditionItem
            condition.FldName = "BPROCESS_FLAG"
            condition.FldDataType = DBCommon.FieldDataType.FldString
            condition.FldValue = "0"
            condition.CompareOp = DBCommon.CompareOp.NotEqual
            condition.LogicOp = DBCommon.LogicOp.And
            conditions.Add(condition)
            Ds = AppDB.QueryData(sysParams, conditions, mTable, "*", "", "")


        Catch ex As Exception
            ' The log label names a different method, so a log search for Get_PROCESS_Content will
            ' not find this entry.
            Dim action As String = "Public Function Get_PROCESS_Relation"
            ApplicationLog.WriteToFile(sysParams, ex, action, Nothing)
        End Try
        Return Ds
    End Function
    ''' <summary>
    ''' Returns "" when no match is found or on error. If several active processes share a name, the
    ''' first row returned wins, and no order is set.
    ''' </summary>
    Public Function Get_PROCESS_ID(ByVal sysParams As String(), ByVal PROCESS_NAME As String) As String
        Dim Ds As DataSet
        Dim Result As String = ""
        Try
            Dim conditions As New DBCommon.ConditionCollection
            Dim condition As New DBCommon.ConditionItem
            condition = New DBCommon.ConditionItem
            condition.FldName = "BPROCESS_NAME"
            condition.FldDataType = DBCommon.FieldDataType.FldString
            condition.FldValue = PROCESS_NAME
            condition.CompareOp = DBCommon.CompareOp.Equal
            condition.LogicOp = DBCommon.LogicOp.And
            conditions.Add(condition)
            condition = New DBCommon.ConditionItem
            condition.FldName = "BPROCESS_FLAG"
            condition.FldDataType = DBCommon.FieldDataType.FldString
            condition.FldValue = "0"
            condition.CompareOp = DBCommon.CompareOp.NotEqual
            condition.LogicOp = DBCommon.LogicOp.And
            conditions.Add(condition)
            ' If QueryData returns Nothing or no table, the Tables(0) access below throws. The
            ' Catch then logs the error and Result stays "".
            Ds = AppDB.QueryData(sysParams, conditions, mTable, "*", "", "")
            If Ds.Tables(0).Rows.Count > 0 Then
                ' The ID comes from the first row only. A DBNull value converts to "" through
                ' ToString, so it looks the same as "not found".
                Result = Ds.Tables(0).Rows(0).Item("BPROCESS_ID").ToString
            End If
        Catch ex As Exception
            Dim action As String = "Public Function Get_PROCESS_ID"
            ApplicationLog.WriteToFile(sysParams, ex, action, Nothing)
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Writes all twelve fields in one insert. Parms(11) gives twelve slots, and every one must be
    ''' filled. There is no Try, so AddNew errors reach the caller.
    ''' </summary>
    Public Function Add_PROCESS(ByVal sysParams As String(), ByVal BPROCESS_NAME As String, ByVal BPROCESS_TYPE As String, ByVal BPROCESS_CLASS As String, ByVal BPROCESS_RELATION As String, ByVal BPROCESS_FORM_ID As String, ByVal BPROCESS_FORM_TYPE As String, ByVal BPROCESS_STATUS As String, ByVal BPROCESS_SITE_ID As String, ByVal BPROCESS_HSSYSTEM_ID As String, ByVal BPROCESS_CONTENT As String, ByVal BPROCESS_REMARK As String) As DataSet
        ' ObjR is declared without a type, so the call to next below is late bound and resolved at
        ' run time; VB matches the name without regard to case and calls Random.Next.
        Dim ObjR
        ObjR = New System.Random
        Dim Parms(11) As String
        ' The code uses a timestamp plus three random digits, like BPC_HEADSHIP_CODE.
        Parms(0) = "BPROCESS_CODE" & "〓" & Format(Now, "yyyyMMddHHmmss") & ObjR.next(100, 999).ToString
        ' Each field in this list appears once, in the name〓value form that DBBase reads.
        Parms(1) = "BPROCESS_NAME" & "〓" & BPROCESS_NAME
        Parms(2) = "BPROCESS_TYPE" & "〓" & BPROCESS_TYPE
        Parms(3) = "BPROCESS_CLASS" & "〓" & BPROCESS_CLASS
        Parms(4) = "BPROCESS_RELATION" & "〓" & BPROCESS_RELATION
        Parms(5) = "BPROCESS_FORM_TYPE" & "〓" & BPROCESS_FORM_TYPE
        Parms(6) = "BPROCESS_FORM_ID" & "〓" & BPROCESS_FORM_ID
        Parms(7) = "BPROCESS_STATUS" & "〓" & BPROCESS_STATUS
        Parms(8) = "BPROCESS_SITE_ID" & "〓" & BPROCESS_SITE_ID
        Parms(9) = "BPROCESS_HSSYSTEM_ID" & "〓" & BPROCESS_HSSYSTEM_ID
        Parms(10) = "BPROCESS_CONTENT" & "〓" & BPROCESS_CONTENT
        Parms(11) = "BPROCESS_REMARK" & "〓" & BPROCESS_REMARK
        ' Assigning to the function name sets the return value, so the caller gets whatever
        ' DataSet AddNew returns. "BPROCESS_ID" is named as the key field and is not among the
        ' values written.
        Add_PROCESS = AppDB.AddNew(sysParams, "TWBS_PROCESS", "BPROCESS_ID", Parms, True, Nothing)
    End Function

    ''' <summary>
    ''' 修改流程名称
    ''' </summary>
    ''' <param name="sysParams"></param>
    ''' <param name="PROCESS_ID"></param>
    ''' <param name="BPROCESS_NAME"></param>
    ''' <param name="BPROCESS_TYPE"></param>
    ''' <param name="BPROCESS_FORM_TYPE"></param>
    ''' <param name="BPROCESS_SITE_ID"></param>
    ''' <param name="BPROCESS_HSSYSTEM_ID"></param>
    ''' <remarks></remarks>
    Public Sub modify_P_Name(ByVal sysParams As String(), ByVal PROCESS_ID As String, ByVal BPROCESS_NAME As String, ByVal BPROCESS_TYPE As String, ByVal BPROCESS_FORM_TYPE As String, ByVal BPROCESS_SITE_ID As String, ByVal BPROCESS_HSSYSTEM_ID As String, ByVal BPROCESS_RELATION As String)
        Try
            ' Despite the method name, six fields are overwritten: relation, name, type, site,
            ' system and form type. CODE, CLASS, FORM_ID, STATUS, CONTENT, REMARK and FLAG are
            ' left as they are.
            Dim Parms(5) As String
            Parms(0) = "BPROCESS_RELATION" & "〓" & BPROCESS_RELATION
            Parms(1) = "BPROCESS_NAME" & "〓" & BPROCESS_NAME
            Parms(2) = "BPROCESS_TYPE" & "〓" & BPROCESS_TYPE
            Parms(3) = "BPROCESS_SITE_ID" & "〓" & BPROCESS_SITE_ID
            Parms(4) = "BPROCESS_HSSYSTEM_ID" & "〓" & BPROCESS_HSSYSTEM_ID
            Parms(5) = "BPROCESS_FORM_TYPE" & "〓" & BPROCESS_FORM_TYPE
            ' Every one of the six values is written, including empty ones. A caller that changes
            ' only the name must pass the current values of the other five fields or they are
            ' replaced.
            AppDB.UpdateData(sysParams, "TWBS_PROCESS", "BPROCESS_ID", PROCESS_ID, False, Parms, Nothing)
        Catch ex As Exception
            ' The text is only a label for the log entry.
            Dim action As String = " Public Sub modify_P_Name(ByVal sysParams As String()"
            ApplicationLog.WriteToFile(sysParams, ex, action, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' With an empty ID this returns every process whose flag is not "0". Otherwise it returns only
    ''' the matching one. Errors are logged and Nothing is returned.
    ''' </summary>
    Public Function Get_PROCESSValue(ByVal sysParams As String(), ByVal BPROCESS_ID As String) As DataSet
        ' This stays Nothing if the query throws, so callers must test for Nothing as well as for
        ' an empty table.
        Dim ds As DataSet = Nothing
        Try
            Dim conditions As New DBCommon.ConditionCollection
            Dim condition As New DBCommon.ConditionItem
            condition.FldName = "BPROCESS_FLAG"
            condition.FldDataType = DBCommon.FieldDataType.FldString
            condition.FldValue = "0"
            condition.CompareOp = DBCommon.CompareOp.NotEqual
            condition.LogicOp = DBCommon.LogicOp.And
            conditions.Add(condition)
            ' An empty or Nothing ID skips this filter, which is what makes the method return
            ' every active process.
            If BPROCESS_ID <> "" Then
                condition = New DBCommon.ConditionItem
                condition.FldName = "BPROCESS_ID"
                condition.FldDataType = DBCommon.FieldDataType.FldString
                condition.FldValue = BPROCESS_ID
                ' The ID is compared with Equal, so unlike the In filter in Get_PROCESS, it is
                ' matched as one whole value.
                condition.CompareOp = DBCommon.CompareOp.Equal
                condition.LogicOp = DBCommon.LogicOp.And
                conditions.Add(condition)
            End If
            ds = AppDB.QueryData(sysParams, conditions, mTable, "*", "", "")
        Catch ex As Exception
            Dim action As String = "Public Function Get_PROCESSValue(ByVal sysParams As String(), ByVal BPROCESS_ID As String) As DataSet"
            ApplicationLog.WriteToFile(sysParams, ex, action, Nothing)
        End Try
        Return ds
    End Function


End Class
