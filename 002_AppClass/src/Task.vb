' Manages workflow task records in TWFE_TASK through the DBCommon.DBase base class. Most reads
' call Initialize, build a ConditionCollection of ConditionItem filters joined with And, and pass
' it to Search. Two methods instead send hand-built SQL through DBBase.AppDB.getDataSet, with
' single quotes doubled in each value. The lookups treat rows with TASK_FLAG 0 as current.
' Key-based updates load the row with GetItemByKey, edit it and call Update. Every method except
' Add_TASK sends failures through PreHandleBllException and then rethrows them.
Imports System
Imports DBCommon
Public Class Task
    Inherits DBCommon.DBase
    Public Sub New()
        MyBase.New("TWFE_TASK")
    End Sub
    ''' <summary>
    ''' Each argument is copied unchanged into its column (TaskSite into TASK_SITE, TaskHss into
    ''' TASK_HSS). The return value is the TASK_ID read from the DataSet that the base Add returns,
    ''' or an empty string when that DataSet has no rows.
    ''' </summary>
    Public Function Add_TASK(ByVal sysParams As String(), ByVal TASK_PROCESS_ID As String, ByVal TASK_CONDTION_G_ID As String, _
    ByVal TASK_CONDTION_R_ID As String, ByVal TASK_FORM_ID As String, ByVal TASK_TYPE As String, ByVal TASK_KIND As String, ByVal TASK_STATUS As String, _
    ByVal TASK_PRI As String, ByVal TASK_APPOINT As String, ByVal TASK_OPERATER As String, ByVal TASK_USER As String, _
    ByVal TASK_HEADSHIP As String, ByVal TASK_USER_HEADSHIP As String, ByVal TASK_STARTTIME As String, ByVal TASK_USETIME As String, _
    ByVal TASK_ACTION As String, ByVal TASK_PROCESS_TYPE As String, ByVal TASK_REMARK As String, _
    ByVal TaskSite As String, ByVal TaskHss As String, ByVal TASK_SVG As String) As String
        Dim Retval As String = ""
        Dim DS As DataSet
        Dim newRow As DataRow
        DS = MyBase.GetStruct(sysParams)
        ' oRd is declared as Object, so the Next call below is late bound.
        Dim oRd As Object = New Random
        newRow = DS.Tables(0).NewRow()
        ' TASK_CODE is the 14-digit local timestamp followed by Random.Next(100, 999), which
        ' yields 100 through 998. The code is therefore 17 characters: 14 timestamp digits and
        ' then, for example, 457. Two calls in the same second share the first 14 digits.
        newRow("TASK_CODE") = Format(Now(), "yyyyMMddHHmmss") & oRd.next(100, 999).ToString
        newRow("TASK_PROCESS_ID") = TASK_PROCESS_ID
        newRow("TASK_CONDTION_G_ID") = TASK_CONDTION_G_ID
        newRow("TASK_CONDTION_R_ID") = TASK_CONDTION_R_ID
        newRow("TASK_FORM_ID") = TASK_FORM_ID
        newRow("TASK_TYPE") = TASK_TYPE
        newRow("TASK_KIND") = TASK_KIND
        newRow("TASK_STATUS") = TASK_STATUS
        newRow("TASK_PRI") = TASK_PRI
        newRow("TASK_APPOINT") = TASK_APPOINT
        newRow("TASK_OPERATER") = TASK_OPERATER
        newRow("TASK_USER") = TASK_USER
        newRow("TASK_HEADSHIP") = TASK_HEADSHIP
        newRow("TASK_USER_HEADSHIP") = TASK_USER_HEADSHIP
        newRow("TASK_STARTTIME") = TASK_STARTTIME
        newRow("TASK_USETIME") = TASK_USETIME
        newRow("TASK_ACTION") = TASK_ACTION
        newRow("TASK_REMARK") = TASK_REMARK
        newRow("TASK_PROCESS_TYPE") = TASK_PROCESS_TYPE
        newRow("TASK_SITE") = TaskSite
        newRow("TASK_HSS") = TaskHss
        newRow("TASK_SVG") = TASK_SVG

        ' At this point the row exists only in memory. MyBase.Add is the step that stores it.
        DS.Tables(0).Rows.Add(newRow)
        DS = MyBase.Add(sysParams, DS)
        If DS.Tables(0).Rows.Count > 0 Then
            Retval = DS.Tables(0).Rows(0).Item("TASK_ID").ToString
        End If
        Return Retval
    End Function
    ''' <summary>
    ''' Returns every row whose TASK_FLAG is 0, with no other filter.
    ''' </summary>
    Public Function Get_TASK(ByVal sysParams As String()) As DataSet
        Dim Retval As DataSet
        Try
            ' Initialize 
            MyBase.Initialize(sysParams)
            Dim conds As New ConditionCollection()
            Dim CondItem As New ConditionItem()
            '有效	
            CondItem.FldName = "TASK_FLAG"
            ' The flag is compared as a number, so the text "0" is typed as FldNumber.
            CondItem.FldDataType = DBCommon.FieldDataType.FldNumber
            CondItem.FldValue = "0"
            CondItem.CompareOp = DBCommon.CompareOp.Equal
            CondItem.LogicOp = DBCommon.LogicOp.And
            conds.Add(CondItem)
            Retval = MyBase.Search(sysParams, conds)
        Catch ex As Exception
            Dim exVB As Exception = ex
            Dim strMsg As String = "Public Function Get_TASK(ByVal sysParams As String()) As DataSet" '
            MyBase.PreHandleBllException(sysParams, Me, strMsg, exVB)
            Throw ex
        End Try
        Return Retval
    End Function
    ''' <summary>
    ''' Applies the same flag filter as the one-argument overload, plus an exact match on
    ''' TASK_FORM_ID.
    ''' </summary>
    Public Function Get_TASK(ByVal sysParams As String(), ByVal strFormID As String) As DataSet
        Dim Retval As DataSet
        Try
            ' Initialize 
            MyBase.Initialize(sysParams)
            Dim conds As New ConditionCollection()
            Dim CondItem As New ConditionItem()
            '有效	
            CondItem.FldName = "TASK_FLAG"
            CondItem.FldDataType = DBCommon.FieldDataType.FldNumber
            CondItem.FldValue = "0"
            CondItem.CompareOp = DBCommon.CompareOp.Equal
            CondItem.LogicOp = DBCommon.LogicOp.And
            conds.Add(CondItem)
            CondItem = New ConditionItem
            CondItem.FldName = "TASK_FORM_ID"
            CondItem.FldDataType = DBCommon.FieldDataType.FldNumber
            CondItem.FldValue = strFormID
            CondItem.CompareOp = DBCommon.CompareOp.Equal
            CondItem.LogicOp = DBCommon.LogicOp.And
            conds.Add(CondItem)
            Retval = MyBase.Search(sysParams, conds)
        Catch ex As Exception
            Dim exVB As Exception = ex
            Dim strMsg As String = "Public Function Get_TASK(ByVal sysParams As String(), ByVal strFormID As String) As DataSet" '
            MyBase.PreHandleBllException(sysParams, Me, strMsg, exVB)
            Throw ex
        End Try
        Return Retval
    End Function

    ''' <summary>
    ''' Finds tasks for one TASK_CONDTION_R_ID whose TASK_TYPE is empty or S, and walks them in the
    ''' order Search returns. It stops at the first row with status N; otherwise it ends on the last
    ''' row. The return value and the ByRef TaskID both come from that stopping row. Example:
    ''' statuses Y, N, Y return N and the second row's TASK_ID. With no rows it returns an empty
    ''' string and leaves TaskID as the caller passed it.
    ''' </summary>
    Public Function Get_TaskStatus(ByVal sysParams As String(), ByVal TASK_CONDTION_R_ID As String, ByRef TaskID As String) As String
        Dim strTaskStatus As String = ""
        Try
            ' Initialize 
            MyBase.Initialize(sysParams)
            Dim CDs As ConditionCollection = New ConditionCollection
            Dim CD As ConditionItem = New ConditionItem
            Dim DS As DataSet
            CD.FldName = "TASK_CONDTION_R_ID"
            CD.FldDataType = DBCommon.FieldDataType.FldString
            CD.FldValue = TASK_CONDTION_R_ID
            CD.CompareOp = DBCommon.CompareOp.Equal
            CD.LogicOp = DBCommon.LogicOp.And
            CDs.Add(CD)
            CD = New ConditionItem
            CD.FldName = "TASK_TYPE"
            CD.FldDataType = DBCommon.FieldDataType.FldString
            ' The In comparison takes the parenthesised list text as its value, so it matches a
            ' TASK_TYPE of either empty or S.
            CD.FldValue = "('','S')"
            CD.CompareOp = DBCommon.CompareOp.In
            CD.LogicOp = DBCommon.LogicOp.And
            CDs.Add(CD)
            DS = MyBase.Search(sysParams, CDs)
            Dim i As Integer = 0
            If DS.Tables(0).Rows.Count > 0 Then
                Dim oRow As DataRow = DS.Tables(0).Rows(0)
                ' i advances once per pass, so Rows(i) is the row of the current pass.
                For Each oRow In DS.Tables(0).Rows
                    strTaskStatus = DS.Tables(0).Rows(i).Item("TASK_STATUS").ToString
                    TaskID = DS.Tables(0).Rows(i).Item("TASK_ID").ToString
                    i = i + 1
                    ' Leaving here keeps strTaskStatus and TaskID from the matching row; later
                    ' rows are not read.
                    If strTaskStatus = "N" Then
                        Exit For
                    End If

                Next
            End If
        Catch ex As Exception
            Dim exVB As Exception = ex
            Dim strMsg As String = "Public Function Get_TaskStatus"
            MyBase.PreHandleBllException(sysParams, Me, strMsg, exVB)
            Throw ex
        End Try
        Return strTaskStatus
    End Function
    ''' <summary>
    ''' Returns the status of Rows(0) among this form's rows with TASK_FLAG 0. No ordering is
    ''' requested, so when several rows match, the row whose status wins depends on what Search
    ''' returns. The result is an empty string when nothing matches.
    ''' </summary>
    Public Function Get_FormIDTaskStatus(ByVal sysParams As String(), ByVal TASK_FORM_ID As String) As String
        '***
        '*param:sysParams：系统参数
        '*return: 任务状态
        '*remark:根据表单ID获取当前任务状态
        '*date:2016/11/17
        '***
        Dim strTaskStatus As String = ""
        Try
            ' Initialize 
            MyBase.Initialize(sysParams)
            Dim CDs As ConditionCollection = New ConditionCollection
            Dim CD As ConditionItem = New ConditionItem
            Dim DS As DataSet
            CD.FldName = "TASK_FORM_ID"
            CD.FldDataType = DBCommon.FieldDataType.FldString
            CD.FldValue = TASK_FORM_ID
            CD.CompareOp = DBCommon.CompareOp.Equal
            CD.LogicOp = DBCommon.LogicOp.And
            CDs.Add(CD)

            CD = New ConditionItem
            CD.FldName = "TASK_FLAG"
            CD.FldDataType = DBCommon.FieldDataType.FldNumber
            CD.FldValue = "0"
            CD.CompareOp = DBCommon.CompareOp.Equal
            CD.LogicOp = DBCommon.LogicOp.And
            CDs.Add(CD)
            DS = MyBase.Search(sysParams, CDs)
            If DS.Tables(0).Rows.Count > 0 Then
                strTaskStatus = DS.Tables(0).Rows(0).Item("TASK_STATUS").ToString
            End If

        Catch ex As Exception
            Dim exVB As Exception = ex
            Dim strMsg As String = "Public Function Get_TaskStatus"
            MyBase.PreHandleBllException(sysParams, Me, strMsg, exVB)
            Throw ex
        End Try
        Return strTaskStatus
    End Function
    ''' <summary>
    ''' Writes status, result, last user and time straight to TWFE_TASK as SQL text rather than
    ''' through the base Update. A non-empty TASK_REMARK replaces TASK_RESULT, so the remark is what
    ''' ends up stored in TASK_RESULT. sysParams(1) is written as TASK_LAST_USER, so the array needs
    ''' at least two elements.
    ''' </summary>
    Public Function modify_CG_Status(ByVal sysParams As String(), ByVal TASK_ID As String, ByVal TASK_STATUS As String, Optional ByVal TASK_REMARK As String = "", Optional ByVal TASK_RESULT As String = "") As Boolean
        Dim Retval As Boolean = False
        Dim strSql As Object
        Try
            If TASK_REMARK <> "" Then
                TASK_RESULT = TASK_REMARK '2015年12月14日
            End If

            ' Doubling single quotes keeps each value inside its quoted literal.
            ' TASK_LAST_DATETIME takes the database server's getdate() rather than a client clock.
            strSql = "update TWFE_TASK set TASK_STATUS='" & Replace(TASK_STATUS, "'", "''") & "', TASK_RESULT='" & Replace(TASK_RESULT, "'", "''") & "',TASK_LAST_USER='" & Replace(sysParams(1), "'", "''") & "',TASK_LAST_DATETIME=getdate()  where TASK_ID='" & Replace(TASK_ID, "'", "''") & "'"
            DBBase.AppDB.getDataSet(sysParams, CStr(strSql))
            ' True means only that getDataSet returned without throwing. The number of rows
            ' changed is not checked, so a TASK_ID that matches nothing still yields True.
            Retval = True
        Catch ex As Exception
            Dim exVB As Exception = ex
            Dim strMsg As String = "Public Sub modify_CG_Status"
            MyBase.PreHandleBllException(sysParams, Me, strMsg, exVB)
            Throw ex
        End Try
        Return Retval
    End Function
    '根据TASK_FORM_ID 取Task_ID
    Public Function Get_Task_ID(ByVal sysParams As String(), ByVal TASK_FORM_ID As String) As String
        Dim strTaskID As String = ""
        Dim TaskDS As DataSet
        Try
            '2016年8月31日
            MyBase.Initialize(sysParams)
            Dim CDs As ConditionCollection = New ConditionCollection
            Dim CD As ConditionItem = New ConditionItem
            CD = New ConditionItem
            CD.FldName = "TASK_FORM_ID"
            CD.FldDataType = DBCommon.FieldDataType.FldString
            CD.FldValue = TASK_FORM_ID
            CD.CompareOp = DBCommon.CompareOp.Equal
            CD.LogicOp = DBCommon.LogicOp.And
            CDs.Add(CD)
            CD = New ConditionItem
            CD.FldName = "TASK_FLAG"
            CD.FldDataType = DBCommon.FieldDataType.FldNumber
            CD.FldValue = "0"
            CD.CompareOp = DBCommon.CompareOp.Equal
            CD.LogicOp = DBCommon.LogicOp.And
            CDs.Add(CD)
            ' The rows are sorted by TASK_CREATE_DATETIME ascending, so Rows(0) is the
            ' earliest-created current task for the form.
            TaskDS = MyBase.Search(sysParams, CDs, "*", "", " order by TASK_CREATE_DATETIME")
            If TaskDS.Tables(0).Rows.Count > 0 Then
                ' The result is an empty string when no current task exists for the form.
                strTaskID = TaskDS.Tables(0).Rows(0).Item("TASK_ID").ToString
            End If
        Catch ex As Exception
            Dim exVB As Exception = ex
            Dim strMsg As String = "Public Function Get_Task_ID(ByVal sysParams As String()"
            MyBase.PreHandleBllException(sysParams, Me, strMsg, exVB)
            Throw ex
        End Try
        Return strTaskID
    End Function


    ''' <summary>
    ''' This overload returns the whole DataSet rather than an ID. It holds the form's rows with
    ''' TASK_FLAG 0 and the given TASK_STATUS, and it may be empty.
    ''' </summary>
    Public Function Get_Task_ID(ByVal sysParams As String(), ByVal TASK_FORM_ID As String, TASK_STATUS As String) As DataSet
        Dim TaskDS As DataSet
        Try
            '2016年10月26日
            MyBase.Initialize(sysParams)
            Dim CDs As ConditionCollection = New ConditionCollection
            Dim CD As ConditionItem = New ConditionItem
            CD = New ConditionItem
            CD.FldName = "TASK_FORM_ID"
            CD.FldDataType = DBCommon.FieldDataType.FldString
            CD.FldValue = TASK_FORM_ID
            CD.CompareOp = DBCommon.CompareOp.Equal
            CD.LogicOp = DBCommon.LogicOp.And
            CDs.Add(CD)
            CD = New ConditionItem
            CD.FldName = "TASK_FLAG"
            CD.FldDataType = DBCommon.FieldDataType.FldNumber
            CD.FldValue = "0"
            CD.CompareOp = DBCommon.CompareOp.Equal
            CD.LogicOp = DBCommon.LogicOp.And
            CDs.Add(CD)
            CD = New ConditionItem
            CD.FldName = "TASK_STATUS"
            CD.FldDataType = DBCommon.FieldDataType.FldNumber
            CD.FldValue = TASK_STATUS
            CD.CompareOp = DBCommon.CompareOp.Equal
            CD.LogicOp = DBCommon.LogicOp.And
            CDs.Add(CD)
            TaskDS = MyBase.Search(sysParams, CDs)
        Catch ex As Exception
            Dim exVB As Exception = ex
            Dim strMsg As String = "Public Function Get_Task_ID(ByVal sysParams As String()"
            MyBase.PreHandleBllException(sysParams, Me, strMsg, exVB)
            Throw ex
        End Try
        Return TaskDS
    End Function
    Public Function Get_TaskIDTaskStatus(ByVal sysParams As String(), ByVal TASK_ID As String) As String
        Dim strTaskStatus As String = ""
        Dim TaskDS As DataSet
        Try
            '2016年11月26日
            Dim strSql As String = "select TASK_STATUS from TWFE_TASK where TASK_ID='" & Replace(TASK_ID, "'", "''") & "' and TASK_FLAG=0"
            TaskDS = DBBase.AppDB.getDataSet(sysParams, strSql)
            If TaskDS.Tables(0).Rows.Count > 0 Then
                strTaskStatus = TaskDS.Tables(0).Rows(0).Item("TASK_STATUS").ToString
            End If
        Catch ex As Exception
            Dim exVB As Exception = ex
            Dim strMsg As String = "Public Function Get_TaskIDTaskStatus(ByVal sysParams As String()"
            MyBase.PreHandleBllException(sysParams, Me, strMsg, exVB)
            Throw ex
        End Try
        Return strTaskStatus
    End Function

    '20151218 因检修不能作废 故增加标记 用于判断的数据 以下改为flag=2;cancel=1 ;有效是0 出审时的flag便是0
    Public Function modify_CG_Flag(ByVal sysParams As String(), ByVal TASK_ID As String, ByVal TASK_FLAG As String, ByVal TASK_RESULT As String, ByVal TASK_REMARK As String) As Boolean
        Dim Retval As Boolean = False
        Try
            Dim DS As DataSet
            '#Primary Key code here
            Dim fldcol As New FieldCollection()
            Dim FldItem As Field
            FldItem = New Field
            '#Primary Key field adding here
            FldItem.FldName = "TASK_ID"
            FldItem.FldDataType = FieldDataType.FldString
            FldItem.FldValue = TASK_ID
            fldcol.Add(FldItem)
            DS = MyBase.GetItemByKey(sysParams, fldcol)
            '@Only one record must be searched based on primary key.

            If DS.Tables(0).Rows.Count > 0 Then
                ' The values are stored exactly as given, so TASK_FLAG receives the caller's text
                ' without any check of its range.
                DS.Tables(0).Rows(0).BeginEdit()

                '#Field adding for updating here
                DS.Tables(0).Rows(0).Item("TASK_FLAG") = TASK_FLAG
                DS.Tables(0).Rows(0).Item("TASK_RESULT") = TASK_RESULT
                DS.Tables(0).Rows(0).Item("TASK_REMARK") = TASK_REMARK
                DS.Tables(0).Rows(0).EndEdit()
                Retval = MyBase.Update(sysParams, DS)
            Else
                '@Throw error no record was found.
                Throw New DBCommon.ACException(sysParams, "01.002.00003")
            End If
        Catch ex As Exception
            Dim exVB As Exception = ex
            Dim strMsg As String = "Public Function modify_CG_Flag(ByVal sysParams As String()" '
            MyBase.PreHandleBllException(sysParams, Me, strMsg, exVB)
            Throw ex
        End Try
        Return Retval
    End Function

    ''' <summary>
    ''' Follows the same load, edit and write sequence as modify_CG_Flag, but changes only
    ''' TASK_IMAGE. It returns what the base Update returns.
    ''' </summary>
    Public Function modify_TaskIamge(ByVal sysParams As String(), ByVal TASK_ID As String, ByVal TASK_IMAGE As String) As Boolean
        Dim Retval As Boolean = False
        Try
            Dim DS As DataSet
            '#Primary Key code here
            Dim fldcol As New FieldCollection()
            Dim FldItem As Field
            FldItem = New Field
            '#Primary Key field adding here
            FldItem.FldName = "TASK_ID"
            FldItem.FldDataType = FieldDataType.FldString
            FldItem.FldValue = TASK_ID
            fldcol.Add(FldItem)
            DS = MyBase.GetItemByKey(sysParams, fldcol)
            '@Only one record must be searched based on primary key.

            If DS.Tables(0).Rows.Count > 0 Then
                DS.Tables(0).Rows(0).BeginEdit()

                '#Field adding for updating here
                DS.Tables(0).Rows(0).Item("TASK_IMAGE") = TASK_IMAGE
                DS.Tables(0).Rows(0).EndEdit()
                Retval = MyBase.Update(sysParams, DS)
            Else
                '@Throw error no record was found.
                Throw New DBCommon.ACException(sysParams, "01.002.00003")
            End If
        Catch ex As Exception
            Dim exVB As Exception = ex
            Dim strMsg As String = "Public Function modify_TaskIamge(ByVal sysParams As String(), ByVal TASK_ID As String, ByVal TASK_IMAGE As String) As Boolean" '
            MyBase.PreHandleBllException(sysParams, Me, strMsg, exVB)
            Throw ex
        End Try
        Return Retval
    End Function
End Class
