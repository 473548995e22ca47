' Creates and reads TWFE_TASK rows. Add_TASK builds 23 "column〓value" strings, one of them a
' generated TASK_CODE, and passes them to AppDB.AddNew. It returns the new TASK_ID from the first
' row of the DataSet that AddNew returns. Get_SvgContent reads the TASK_SVG text of one task by
' TASK_ID. Both methods log exceptions through ApplicationLog and return an empty string instead
' of throwing, so an empty result is the caller's only failure signal.
Imports DBBase

Public Class TWFE_TASK

    Dim mTable As String = "TWFE_TASK"

    ''' <summary>
    ''' 新增工作
    ''' </summary>
    ''' <param name="TASK_PROCESS_ID">流程主鍵</param>
    ''' <param name="TASK_PROCESS_TYPE">流程型態</param>
    ''' <param name="TASK_CONDTION_G_ID">條件群別編號</param>
    ''' <param name="TASK_CONDTION_R_ID">條件結果編號</param>
    ''' <param name="TASK_FORM_ID">表單編號</param>
    ''' <param name="TASK_TYPE">工作型態</param>
    ''' <param name="TASK_KIND">工作類別</param>
    ''' <param name="TASK_STATUS">狀態</param>
    ''' <param name="TASK_PRI">設定優先權</param>
    ''' <param name="TASK_APPOINT">要求完成時間尾數</param>
    ''' <param name="TASK_OPERATER">經辦</param>
    ''' <param name="TASK_USER">承辦人主鍵使用者編號</param>
    ''' <param name="TASK_HEADSHIP">承辦人主鍵主管編號</param>
    ''' <param name="TASK_USER_HEADSHIP">承辦人主鍵使用者+主管編號</param>
    ''' <param name="TASK_STARTTIME">開始時間</param>
    ''' <param name="TASK_USETIME">指定完成時間</param>
    ''' <param name="TASK_ACTION">結果動作</param>
    ''' <param name="TASK_SVG">工作單上圖示狀態</param>
    ''' <param name="TASK_SITE">流程位置</param>
    ''' <param name="TASK_HSS">相關主管</param>
    ''' <param name="TASK_REMARK">備註</param>
    ''' <param name="TASK_DOWITH">使用者完成不動作</param>
    Public Function Add_TASK(ByVal sysParams() As String, ByVal TASK_PROCESS_ID As String, _
                            ByVal TASK_PROCESS_TYPE As String, ByVal TASK_CONDTION_G_ID As String, _
                            ByVal TASK_CONDTION_R_ID As String, ByVal TASK_FORM_ID As String, _
                            ByVal TASK_TYPE As String, ByVal TASK_KIND As String, ByVal TASK_STATUS As String, _
                            ByVal TASK_PRI As String, ByVal TASK_APPOINT As String, _
                            ByVal TASK_OPERATER As String, ByVal TASK_USER As String, ByVal TASK_HEADSHIP As String, _
                            ByVal TASK_USER_HEADSHIP As String, ByVal TASK_STARTTIME As String, ByVal TASK_USETIME As String, _
                            ByVal TASK_ACTION As String, ByVal TASK_SVG As String, ByVal TASK_SITE As String, _
                            ByVal TASK_HSS As String, ByVal TASK_REMARK As String, ByVal TASK_DOWITH As String) As String
        ' Remains empty unless AddNew returns at least one row, which makes "" the failure value.
        Dim strTASK_ID As String = ""
        Try

            Dim dtA As DataSet
            ' Declared as Object, so the call to next below is bound at run time rather than
            ' checked when compiling.
            Dim rdm As Object = New Random()
            ' Upper bound 22 gives 23 slots, indices 0 through 22, one per assignment below.
            ' Adding a column means raising the bound; otherwise the new index throws
            ' IndexOutOfRangeException and the task is not created.
            Dim strFlds() As String = New String(22) {}
            ' The code is 14 time digits plus a 3-digit random suffix, 17 characters in all.
            ' "HH" is the 24-hour clock, so 14:05:09 gives 140509 and 02:05:09 gives 020509.
            ' Random.Next excludes its upper bound, so the suffix runs from 100 to 998. Codes
            ' are not unique by construction: two tasks created in the same second can share
            ' one.
            strFlds(0) = "TASK_CODE〓" & Format(Now, "yyyyMMddHHmmss") & rdm.next(100, 999).ToString
            ' Each entry is the column name, the 〓 separator, then the caller's value exactly as
            ' passed.
            strFlds(1) = "TASK_PROCESS_ID〓" & TASK_PROCESS_ID
            strFlds(2) = "TASK_CONDTION_G_ID〓" & TASK_CONDTION_G_ID
            strFlds(3) = "TASK_CONDTION_R_ID〓" & TASK_CONDTION_R_ID
            strFlds(4) = "TASK_FORM_ID〓" & TASK_FORM_ID
            strFlds(5) = "TASK_TYPE〓" & TASK_TYPE
            strFlds(6) = "TASK_KIND〓" & TASK_KIND
            strFlds(7) = "TASK_STATUS〓" & TASK_STATUS
            strFlds(8) = "TASK_PRI〓" & TASK_PRI
            strFlds(9) = "TASK_APPOINT〓" & TASK_APPOINT
            strFlds(10) = "TASK_OPERATER〓" & TASK_OPERATER
            strFlds(11) = "TASK_USER〓" & TASK_USER
            strFlds(12) = "TASK_HEADSHIP〓" & TASK_HEADSHIP
            strFlds(13) = "TASK_USER_HEADSHIP〓" & TASK_USER_HEADSHIP
            strFlds(14) = "TASK_STARTTIME〓" & TASK_STARTTIME
            strFlds(15) = "TASK_USETIME〓" & TASK_USETIME
            strFlds(16) = "TASK_ACTION〓" & TASK_ACTION
            ' From here on, the array order departs from the parameter order: TASK_REMARK sits
            ' before TASK_PROCESS_TYPE, TASK_SVG, TASK_SITE and TASK_HSS.
            strFlds(17) = "TASK_REMARK〓" & TASK_REMARK
            strFlds(18) = "TASK_PROCESS_TYPE〓" & TASK_PROCESS_TYPE
            strFlds(19) = "TASK_SVG〓" & TASK_SVG
            strFlds(20) = "TASK_SITE〓" & TASK_SITE
            strFlds(21) = "TASK_HSS〓" & TASK_HSS
            ' TASK_DOWITH fills the last slot, index 22, matching the array's upper bound.
            strFlds(22) = "TASK_DOWITH〓" & TASK_DOWITH

            ' TASK_ID is named as the key column; the id is not among the supplied fields and is
            ' read back from the DataSet that AddNew returns.
            dtA = AppDB.AddNew(sysParams, mTable, "TASK_ID", strFlds, True, Nothing)

            If dtA.Tables(0).Rows.Count > 0 Then
                ' Only the first returned row is read.
                strTASK_ID = dtA.Tables(0).Rows(0).Item("TASK_ID").ToString
            End If
        Catch ex As Exception
            Dim strErrMsg As String = "Public Function Add_TASK(ByVal sysParams As String()"
            ApplicationLog.WriteToFile(sysParams, ex, strErrMsg, Nothing)

        End Try
        Return strTASK_ID
    End Function

    ''' <summary>
    ''' 取得表單設計
    ''' </summary>
    ''' <param name="TASK_ID">文件主鍵</param>
    Public Function Get_SvgContent(ByVal sysParams() As String, ByVal TASK_ID As String) As String
        Dim dt As DataSet = Nothing
        Dim strContent As String = ""
        Try

            Dim cc As New ConditionCollection
            Dim ci As New ConditionItem

            ' Every column is requested, but only the TASK_SVG of the first row matching this
            ' TASK_ID is used; with no match the result is "".
            ci.FldName = "TASK_ID"
            ci.FldDataType = FieldDataType.FldString
            ci.FldValue = TASK_ID
            ci.CompareOp = CompareOp.Equal
            ci.LogicOp = LogicOp.And
            cc.Add(ci)

            dt = AppDB.QueryData(sysParams, cc, mTable, "*", "", "")
            If dt.Tables(0).Rows.Count > 0 Then
                strContent = dt.Tables(0).Rows(0).Item("TASK_SVG").ToString
            End If
        Catch ex As Exception
            Dim strErrMsg As String = "Public Function Get_ProcessContent(ByVal sysParams As String(), ByVal PROCESS_ID As String) As String"
            ApplicationLog.WriteToFile(sysParams, ex, strErrMsg, Nothing)

        End Try
        ' Empty when the task is missing, when its TASK_SVG is empty, or when the query threw.
        Return strContent
    End Function

End Class
