' Reads and writes rows of the TWBS_CONDITION_RESULT table through the DBase base class, which the
' constructor binds to that table name. Each method builds DBCommon condition or key collections
' and passes them to the base Search, Add, GetItemByKey or Update calls. Both read methods keep
' only rows whose BCONDITION_R_FLAG is "0", so changing that flag through modify_CR_Flag hides a
' row from them without removing it. The three modify methods share one sequence: fetch by
' BCONDITION_R_ID, edit the first row, write the dataset back, or raise an ACException when no row
' matches. Every method except Add_CONDITION_RESULT reports failures through PreHandleBllException
' and then rethrows them.
Imports DBCommon
Imports DBBase

Public Class BConditionResult
    Inherits DBCommon.DBase

    Public Sub New()
        ' The table name given here is the one that every later Search, GetStruct, GetItemByKey,
        ' Add and Update call on this object works against.
        MyBase.New("TWBS_CONDITION_RESULT")
    End Sub

    '返回 确定条件后的结果数据集
    Public Function Get_CONDITION_RESULT(ByVal sysParams() As String, ByVal strCG_ID As String) As DataSet
        Try
            ' Prepares the base object with the caller's system parameters before the conditions
            ' are built and the search runs.
            Me.Initialize(sysParams)
            ' The two conditions are joined with And, so a row is returned only when it has both
            ' the given group ID and an undeleted flag.
            Dim strConditionItems As DBCommon.ConditionCollection = New DBCommon.ConditionCollection
            Dim strConditionItem As DBCommon.ConditionItem = New DBCommon.ConditionItem

            strConditionItem.FldName = "BCONDITION_R_CG_ID"
            strConditionItem.FldDataType = DBCommon.FieldDataType.FldString
            strConditionItem.FldValue = strCG_ID

            strConditionItem.CompareOp = DBCommon.CompareOp.Equal
            strConditionItem.LogicOp = DBCommon.LogicOp.And
            strConditionItems.Add(strConditionItem)

            strConditionItem = New DBCommon.ConditionItem
            strConditionItem.FldName = "BCONDITION_R_FLAG"
            strConditionItem.FldDataType = DBCommon.FieldDataType.FldString
            ' Filtering on "0" leaves out rows that modify_CR_Flag has set to any other value,
            ' such as "1".
            strConditionItem.FldValue = "0"    '0未删除   1.已删除

            strConditionItem.CompareOp = DBCommon.CompareOp.Equal
            strConditionItem.LogicOp = DBCommon.LogicOp.And
            strConditionItems.Add(strConditionItem)

            ' The whole DataSet is returned unchanged, and any number of matching rows may be in
            ' its first table.
            Dim ds As DataSet = MyBase.Search(sysParams, strConditionItems)
            Return ds
        Catch ex As Exception
            Dim strSource As String = "public Get_CONDITION_RESULT(sysParams,strCG_ID) as DataSet"
            ' The exception is handed to the base handler along with this method's label, and then
            ' it is rethrown so the caller still sees it.
            Me.PreHandleBllException(sysParams, Me, strSource, ex)
            Throw ex
        End Try
    End Function

    '添加
    Public Sub Add_CONDITION_RESULT( _
                                        ByVal sysParams() As String, _
                                        ByVal CONDITION_R_CG_ID As String, _
                                        ByVal CONDITION_R_VALUE As String, _
                                        ByVal CONDITION_R_MEMBEI As String, _
                                        ByVal BCONDITION_R_M_ROLE As String, _
                                        ByVal BCONDITION_R_M_PART As String, _
                                        ByVal BCONDITION_R_M_USER As String, _
                                        ByVal BCONDITION_R_M_SQL As String, _
                                        ByVal BCONDITION_R_M_OTHER As String, _
                                        ByVal BCONDITION_R_M_TYPE As String, _
                                        ByVal CONDITION_R_ACTION As String, _
                                        ByVal BCONDITION_R_ACTION_SHOW As String, _
                                        ByVal BCONDITION_R_ACTION_DO As String, _
                                        ByVal BCONDITION_R_MAIL_SEND As String, _
                                        ByVal BCONDITION_R_MAIL_SCONTENT As String, _
                                        ByVal BCONDITION_R_MAIL_AUDIT As String, _
                                        ByVal BCONDITION_R_MAIL_ACONTENT As String, _
                                        ByVal BCONDITION_R_SMS_SEND As String, _
                                        ByVal BCONDITION_R_SMS_SCONTENT As String, _
                                        ByVal BCONDITION_R_SMS_AUDIT As String, _
                                        ByVal BCONDITION_R_SMS_ACONTENT As String, _
                                        ByVal BCONDITION_R_FORMID_FIELD As String, _
                                        ByVal BCONDITION_R_FORM_FIELD As String, _
                                        ByVal BCONDITION_R_FORM_TABLE As String, _
                                        ByVal BCONDITION_R_ADD_PROCESS As String, _
                                        ByVal BCONDITION_R_STATUS As String, _
                                        ByVal BCONDITION_R_REMARK As String)

        Dim drNewRow As DataRow
        Dim dsTemp As DataSet
        Dim idx As Object

        ' GetStruct supplies a DataSet shaped like the table, so that NewRow below has every
        ' column that is assigned next.
        dsTemp = GetStruct(sysParams)
        ' idx is typed as Object, so the idx.next call below is bound at run time to Random.Next.
        idx = New Random
        drNewRow = dsTemp.Tables(0).NewRow
        ' The code is the 14-digit timestamp followed by Next(100, 999), which gives 100 to 998,
        ' so the code is always 17 characters long. Two rows added within the same second differ
        ' only in those last three digits.
        drNewRow.Item("BCONDITION_R_CODE") = Format(Now(), "yyyyMMddHHmmss") & idx.next(100, 999).ToString
        drNewRow.Item("BCONDITION_R_CG_ID") = CONDITION_R_CG_ID
        drNewRow.Item("BCONDITION_R_VALUE") = CONDITION_R_VALUE
        drNewRow.Item("BCONDITION_R_MEMBEI") = CONDITION_R_MEMBEI
        drNewRow.Item("BCONDITION_R_M_ROLE") = BCONDITION_R_M_ROLE
        drNewRow.Item("BCONDITION_R_M_PART") = BCONDITION_R_M_PART
        drNewRow.Item("BCONDITION_R_M_USER") = BCONDITION_R_M_USER
        drNewRow.Item("BCONDITION_R_M_SQL") = BCONDITION_R_M_SQL
        drNewRow.Item("BCONDITION_R_M_OTHER") = BCONDITION_R_M_OTHER
        drNewRow.Item("BCONDITION_R_M_TYPE") = BCONDITION_R_M_TYPE
        drNewRow.Item("BCONDITION_R_ACTION") = CONDITION_R_ACTION
        drNewRow.Item("BCONDITION_R_ACTION_SHOW") = BCONDITION_R_ACTION_SHOW
        drNewRow.Item("BCONDITION_R_ACTION_DO") = BCONDITION_R_ACTION_DO
        drNewRow.Item("BCONDITION_R_MAIL_SEND") = BCONDITION_R_MAIL_SEND
        drNewRow.Item("BCONDITION_R_MAIL_SCONTENT") = BCONDITION_R_MAIL_SCONTENT
        drNewRow.Item("BCONDITION_R_MAIL_AUDIT") = BCONDITION_R_MAIL_AUDIT
        drNewRow.Item("BCONDITION_R_MAIL_ACONTENT") = BCONDITION_R_MAIL_ACONTENT
        drNewRow.Item("BCONDITION_R_SMS_SEND") = BCONDITION_R_SMS_SEND
        drNewRow.Item("BCONDITION_R_SMS_SCONTENT") = BCONDITION_R_SMS_SCONTENT
        drNewRow.Item("BCONDITION_R_SMS_AUDIT") = BCONDITION_R_SMS_AUDIT
        drNewRow.Item("BCONDITION_R_SMS_ACONTENT") = BCONDITION_R_SMS_ACONTENT
        ' The form table and form field columns are assigned in the opposite order to their
        ' parameters. Each value still goes to the column that matches its own name.
        drNewRow.Item("BCONDITION_R_FORMID_FIELD") = BCONDITION_R_FORMID_FIELD
        drNewRow.Item("BCONDITION_R_FORM_TABLE") = BCONDITION_R_FORM_TABLE
        drNewRow.Item("BCONDITION_R_FORM_FIELD") = BCONDITION_R_FORM_FIELD
        drNewRow.Item("BCONDITION_R_ADD_PROCESS") = BCONDITION_R_ADD_PROCESS
        drNewRow.Item("BCONDITION_R_STATUS") = BCONDITION_R_STATUS
        drNewRow.Item("BCONDITION_R_REMARK") = BCONDITION_R_REMARK

        ' The row must be attached to the table before the base Add call, because that call
        ' receives the whole DataSet and not the row.
        dsTemp.Tables(0).Rows.Add(drNewRow)
        ' This method has no Try block, so an exception from GetStruct or Add reaches the caller
        ' without going through PreHandleBllException.
        MyBase.Add(sysParams, dsTemp)
    End Sub

    '修改删除标志
    Public Sub modify_CR_Flag(ByVal sysParams() As String, _
                           ByVal CONDITION_R_ID As String, _
                           ByVal CONDITION_R_FLAG As String)
        Try
            Dim dsTemp As DataSet
            Dim fldtemp As DBCommon.Field

            Dim fldcolPK As DBCommon.FieldCollection = New DBCommon.FieldCollection

            fldtemp = New DBCommon.Field
            fldtemp.FldName = "BCONDITION_R_ID"
            fldtemp.FldDataType = DBCommon.FieldDataType.FldString
            fldtemp.FldValue = CONDITION_R_ID
            fldcolPK.Add(fldtemp)

            ' Looks up the row by its single key column, BCONDITION_R_ID.
            dsTemp = MyBase.GetItemByKey(sysParams, fldcolPK)

            ' Only the first returned row is changed. An empty result means the ID matched
            ' nothing, and that case goes to the Else branch.
            If dsTemp.Tables(0).Rows.Count > 0 Then
                ' BeginEdit and EndEdit wrap the assignment so the row change is committed as one
                ' edit before Update writes the DataSet back.
                dsTemp.Tables(0).Rows(0).BeginEdit()
                ' The flag is stored as passed in. Per the comment on the read filters, "0" means
                ' not deleted and "1" means deleted.
                dsTemp.Tables(0).Rows(0).Item("BCONDITION_R_FLAG") = CONDITION_R_FLAG
                dsTemp.Tables(0).Rows(0).EndEdit()
                MyBase.Update(sysParams, dsTemp)
            Else
                ' The error code is thrown inside the Try, so it also passes through the Catch
                ' below, which handles it and rethrows it.
                Throw New DBCommon.ACException(sysParams, "01.002.00003")
            End If
        Catch ex As Exception
            Dim strSource As String = "Public Sub modify_CL_FlagAndIndex"
            Me.PreHandleBllException(sysParams, Me, strSource, ex)
            Throw ex
        End Try
    End Sub

    '修改状态
    Public Sub modify_CR_STATUS(ByVal sysParams() As String, _
                           ByVal CONDITION_R_ID As String, _
                           ByVal CONDITION_R_STATUS As String)
        Try
            Dim dsTemp As DataSet
            Dim fldtemp As DBCommon.Field

            Dim fldcolPK As DBCommon.FieldCollection = New DBCommon.FieldCollection

            fldtemp = New DBCommon.Field
            fldtemp.FldName = "BCONDITION_R_ID"
            fldtemp.FldDataType = DBCommon.FieldDataType.FldString
            fldtemp.FldValue = CONDITION_R_ID
            fldcolPK.Add(fldtemp)

            ' This follows the same key lookup as modify_CR_Flag, and only the BCONDITION_R_STATUS
            ' column is changed afterwards.
            dsTemp = MyBase.GetItemByKey(sysParams, fldcolPK)

            If dsTemp.Tables(0).Rows.Count > 0 Then
                dsTemp.Tables(0).Rows(0).BeginEdit()
                dsTemp.Tables(0).Rows(0).Item("BCONDITION_R_STATUS") = CONDITION_R_STATUS
                dsTemp.Tables(0).Rows(0).EndEdit()
                MyBase.Update(sysParams, dsTemp)
            Else
                ' An ID that matches no row raises the same error code that the other modify
                ' methods use.
                Throw New DBCommon.ACException(sysParams, "01.002.00003")
            End If
        Catch ex As Exception
            Dim strSource As String = "Public Sub modify_CR_STATUS"
            Me.PreHandleBllException(sysParams, Me, strSource, ex)
            Throw ex
        End Try
    End Sub

    '获取 条件结果表ID
    Public Function Get_CR_ReusltID(ByVal sysParams() As String, ByVal CONDITION_R_VALUE As String, ByVal CONDITION_R_CG_ID As String) As String
        ' Starts as an empty string, which is what the caller receives when no row matches.
        Dim strCR_ReusltID As String = ""
        Try
            Me.Initialize(sysParams)
            Dim strConditionItems As DBCommon.ConditionCollection = New DBCommon.ConditionCollection
            Dim strConditionItem As DBCommon.ConditionItem = New DBCommon.ConditionItem

            strConditionItem.FldName = "BCONDITION_R_CG_ID"
            strConditionItem.FldDataType = DBCommon.FieldDataType.FldString
            strConditionItem.FldValue = CONDITION_R_CG_ID

            strConditionItem.CompareOp = DBCommon.CompareOp.Equal
            strConditionItem.LogicOp = DBCommon.LogicOp.And
            strConditionItems.Add(strConditionItem)

            ' An empty value drops the value condition. For example, a call with an empty value
            ' and group "G1" matches every undeleted row of G1, and it returns whichever of those
            ' rows Search gives first.
            If CONDITION_R_VALUE <> "" Then
                strConditionItem = New DBCommon.ConditionItem
                strConditionItem.FldName = "BCONDITION_R_VALUE"
                strConditionItem.FldDataType = DBCommon.FieldDataType.FldString
                strConditionItem.FldValue = CONDITION_R_VALUE

                strConditionItem.CompareOp = DBCommon.CompareOp.Equal
                strConditionItem.LogicOp = DBCommon.LogicOp.And
                strConditionItems.Add(strConditionItem)
            End If

            strConditionItem = New DBCommon.ConditionItem
            strConditionItem.FldName = "BCONDITION_R_FLAG"
            strConditionItem.FldDataType = DBCommon.FieldDataType.FldString
            strConditionItem.FldValue = "0"    '0未删除   1.已删除

            strConditionItem.CompareOp = DBCommon.CompareOp.Equal
            strConditionItem.LogicOp = DBCommon.LogicOp.And
            strConditionItems.Add(strConditionItem)

            Dim ds As DataSet = MyBase.Search(sysParams, strConditionItems)
            ' When several rows match, only the ID of the first row is returned.
            If ds.Tables(0).Rows.Count > 0 Then
                ' ToString turns a DBNull ID into an empty string, so the caller cannot tell that
                ' case apart from having no match.
                strCR_ReusltID = ds.Tables(0).Rows(0).Item("BCONDITION_R_ID").ToString()
            End If
            Return strCR_ReusltID
        Catch ex As Exception
            Dim strSource As String = "Public Function Get_CR_ReusltID"
            Me.PreHandleBllException(sysParams, Me, strSource, ex)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Overwrites value, MEMBEI, action, status and remark on the row with the given ID, and leaves
    ''' every other column as stored. It follows the same fetch, edit, update sequence as the other
    ''' modify methods.
    ''' </summary>
    Public Sub modify_CR_Content(ByVal sysParams() As String, _
                           ByVal CONDITION_R_ID As String, _
                           ByVal CONDITION_R_VALUE As String, _
                           ByVal CONDITION_R_MEMBEI As String, _
                           ByVal CONDITION_R_ACTION As String, _
                           ByVal CONDITION_R_STATUS As String, _
                           ByVal CONDITION_R_REMARK As String)
        Try
            Dim dsTemp As DataSet
            Dim fldtemp As DBCommon.Field

            Dim fldcolPK As DBCommon.FieldCollection = New DBCommon.FieldCollection

            fldtemp = New DBCommon.Field
            fldtemp.FldName = "BCONDITION_R_ID"
            fldtemp.FldDataType = DBCommon.FieldDataType.FldString
            fldtemp.FldValue = CONDITION_R_ID
            fldcolPK.Add(fldtemp)

            dsTemp = MyBase.GetItemByKey(sysParams, fldcolPK)

            ' If the row is missing, none of the five columns is touched, and the Else branch
            ' raises the shared error code.
            If dsTemp.Tables(0).Rows.Count > 0 Then
                dsTemp.Tables(0).Rows(0).BeginEdit()
                dsTemp.Tables(0).Rows(0).Item("BCONDITION_R_VALUE") = CONDITION_R_VALUE
                dsTemp.Tables(0).Rows(0).Item("BCONDITION_R_MEMBEI") = CONDITION_R_MEMBEI
                dsTemp.Tables(0).Rows(0).Item("BCONDITION_R_ACTION") = CONDITION_R_ACTION
                dsTemp.Tables(0).Rows(0).Item("BCONDITION_R_STATUS") = CONDITION_R_STATUS
                dsTemp.Tables(0).Rows(0).Item("BCONDITION_R_REMARK") = CONDITION_R_REMARK
                dsTemp.Tables(0).Rows(0).EndEdit()
                ' Update receives the DataSet that holds the edited row fetched above, and writes
                ' that change back to the bound table.
                MyBase.Update(sysParams, dsTemp)
            Else
                Throw New DBCommon.ACException(sysParams, "01.002.00003")
            End If
        Catch ex As Exception
            Dim strSource As String = "Public Sub modifyCONDITION_RESULT"
            Me.PreHandleBllException(sysParams, Me, strSource, ex)
            Throw ex
        End Try
    End Sub

End Class
