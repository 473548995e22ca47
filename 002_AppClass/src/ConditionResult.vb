' Reads and writes rows of the TWFE_CONDITION_RESULT table through the DBCommon.DBase base class,
' whose constructor receives that table name. The lookups build a ConditionCollection of Equal
' tests, each marked LogicOp.And, and pass it to Search. Both lookups keep only rows whose
' CONDITION_R_FLAG is "0". Inserts fill a new row in the structure returned by GetStruct. Every
' update follows one pattern: load the row by CONDITION_R_ID with GetItemByKey, edit its first
' row, then hand the DataSet to Update. Each public method forwards its sysParams array to every
' base-class call it makes.
Imports DBCommon
Public Class ConditionResult
    Inherits DBCommon.DBase
    Public Sub New()
        MyBase.New("TWFE_CONDITION_RESULT")
    End Sub

    ''' <summary>
    ''' Returns the rows of one condition group, given by strCG_ID, whose flag is "0". A row whose
    ''' flag modify_CR_Flag has set to anything else drops out of this result.
    ''' </summary>
    Public Function Get_CONDITION_RESULT(ByVal sysParams() As String, ByVal strCG_ID As String) As DataSet

        Try
            ' Initialize runs before the conditions are built, as in Get_CR_ReusltID. The modify
            ' methods and Add_CONDITION_RESULT do not call it.
            Initialize(sysParams)
            Dim Conds As ConditionCollection = New ConditionCollection
            Dim objConds As New ConditionItem

            objConds.FldName = "CONDITION_R_CG_ID"
            objConds.FldDataType = FieldDataType.FldString
            objConds.FldValue = strCG_ID
            objConds.CompareOp = CompareOp.Equal
            objConds.LogicOp = LogicOp.And
            Conds.Add(objConds)
            ' A new ConditionItem is created before the second field is set, so the item already
            ' added is not altered through objConds.
            objConds = New ConditionItem
            objConds.FldName = "CONDITION_R_FLAG"
            objConds.FldDataType = FieldDataType.FldString
            ' The flag is typed FldString here, while Pctype passes its flag as FldNumber.
            objConds.FldValue = "0"
            objConds.CompareOp = CompareOp.Equal
            objConds.LogicOp = LogicOp.And
            Conds.Add(objConds)
            Return Search(sysParams, Conds)
        Catch ex As Exception
            Dim strErr As String = "public Get_CONDITION_RESULT(sysParams,strCG_ID) as DataSet"
            ' On any failure, the method label and the exception go to PreHandleBllException, and
            ' the same exception is rethrown, so the caller still receives it.
            PreHandleBllException(sysParams, Me, strErr, ex)
            Throw ex
        End Try

    End Function
    ''' <summary>
    ''' Inserts one result row, writing each argument to the column of the same name without its
    ''' leading B where it has one. There is no Try block, so a failure reaches the caller without
    ''' passing through PreHandleBllException. CONDITION_R_ID and CONDITION_R_FLAG are not assigned,
    ''' so whether the row appears in the flag-"0" searches depends on values supplied outside this
    ''' method.
    ''' </summary>
    Public Sub Add_CONDITION_RESULT(ByVal sysParams() As String, ByVal CONDITION_R_CG_ID As String, ByVal CONDITION_R_VALUE As String, ByVal CONDITION_R_MEMBEI As String, ByVal BCONDITION_R_M_ROLE As String, ByVal BCONDITION_R_M_PART As String, ByVal BCONDITION_R_M_USER As String, ByVal BCONDITION_R_M_SQL As String, ByVal BCONDITION_R_M_OTHER As String, ByVal BCONDITION_R_M_TYPE As String, ByVal CONDITION_R_ACTION As String, ByVal BCONDITION_R_ACTION_SHOW As String, ByVal BCONDITION_R_ACTION_DO As String, ByVal BCONDITION_R_MAIL_SEND As String, ByVal BCONDITION_R_MAIL_SCONTENT As String, ByVal BCONDITION_R_MAIL_AUDIT As String, ByVal BCONDITION_R_MAIL_ACONTENT As String, ByVal BCONDITION_R_SMS_SEND As String, ByVal BCONDITION_R_SMS_SCONTENT As String, ByVal BCONDITION_R_SMS_AUDIT As String, ByVal BCONDITION_R_SMS_ACONTENT As String, ByVal BCONDITION_R_FORMID_FIELD As String, ByVal BCONDITION_R_FORM_FIELD As String, ByVal BCONDITION_R_FORM_TABLE As String, ByVal BCONDITION_R_ADD_PROCESS As String, ByVal BCONDITION_R_STATUS As String, ByVal BCONDITION_R_REMARK As String)
        Dim ds As DataSet = GetStruct(sysParams)
        ' Declared as Object, so the Next call below is bound late, at run time.
        Dim myRnd As Object = New Random
        Dim dr As DataRow = ds.Tables(0).NewRow
        ' The code is a 14-digit timestamp, year through second, followed by Random.Next(100,
        ' 999). Next yields 100 to 998 because its upper bound is exclusive, so the code is always
        ' 17 characters, for example the 14 timestamp digits followed by 512.
        dr("CONDITION_R_CODE") = Format(Now, "yyyyMMddHHmmss") & myRnd.next(100, 999).ToString
        dr("CONDITION_R_CG_ID") = CONDITION_R_CG_ID
        dr("CONDITION_R_VALUE") = CONDITION_R_VALUE
        dr("CONDITION_R_MEMBEI") = CONDITION_R_MEMBEI
        dr("CONDITION_R_M_ROLE") = BCONDITION_R_M_ROLE
        dr("CONDITION_R_M_PART") = BCONDITION_R_M_PART
        dr("CONDITION_R_M_USER") = BCONDITION_R_M_USER
        dr("CONDITION_R_M_SQL") = BCONDITION_R_M_SQL
        dr("CONDITION_R_M_OTHER") = BCONDITION_R_M_OTHER
        dr("CONDITION_R_M_TYPE") = BCONDITION_R_M_TYPE
        dr("CONDITION_R_ACTION") = CONDITION_R_ACTION
        dr("CONDITION_R_ACTION_SHOW") = BCONDITION_R_ACTION_SHOW
        dr("CONDITION_R_ACTION_DO") = BCONDITION_R_ACTION_DO
        dr("CONDITION_R_MAIL_SEND") = BCONDITION_R_MAIL_SEND
        dr("CONDITION_R_MAIL_SCONTENT") = BCONDITION_R_MAIL_SCONTENT
        dr("CONDITION_R_MAIL_AUDIT") = BCONDITION_R_MAIL_AUDIT
        dr("CONDITION_R_MAIL_ACONTENT") = BCONDITION_R_MAIL_ACONTENT
        dr("CONDITION_R_SMS_SEND") = BCONDITION_R_SMS_SEND
        dr("CONDITION_R_SMS_SCONTENT") = BCONDITION_R_SMS_SCONTENT
        dr("CONDITION_R_SMS_AUDIT") = BCONDITION_R_SMS_AUDIT
        dr("CONDITION_R_SMS_ACONTENT") = BCONDITION_R_SMS_ACONTENT
        dr("CONDITION_R_FORM_TABLE") = BCONDITION_R_FORM_TABLE
        dr("CONDITION_R_FORMID_FIELD") = BCONDITION_R_FORMID_FIELD
        dr("CONDITION_R_FORM_FIELD") = BCONDITION_R_FORM_FIELD
        dr("CONDITION_R_ADD_PROCESS") = BCONDITION_R_ADD_PROCESS
        dr("CONDITION_R_STATUS") = BCONDITION_R_STATUS
        dr("CONDITION_R_REMARK") = BCONDITION_R_REMARK
        ' The row joins the table only after all columns are filled, and Add then receives the
        ' whole DataSet.
        ds.Tables(0).Rows.Add(dr)
        Add(sysParams, ds)
    End Sub
    ''' <summary>
    ''' Sets CONDITION_R_FLAG on the row keyed by CONDITION_R_ID. Any value other than "0" hides
    ''' that row from Get_CONDITION_RESULT and Get_CR_ReusltID.
    ''' </summary>
    Public Sub modify_CR_Flag(ByVal sysParams() As String, ByVal CONDITION_R_ID As String, ByVal CONDITION_R_FLAG As String)
        Try
            '取得结构
            Dim dsOld As DataSet
            Dim objFlds As FieldCollection = New FieldCollection '定义字段对象集合
            Dim objFld As Field = New Field              '定义字段对象
            objFld.FldName = "CONDITION_R_ID"              '设置键值字段名
            objFld.FldDataType = FieldDataType.FldString
            objFld.FldValue = CONDITION_R_ID               '设置键值
            objFlds.Add(objFld)
            '取得数据结构 
            dsOld = GetItemByKey(sysParams, objFlds)
            ' An empty first table means no row has this ID. The else branch then throws
            ' ACException with code 01.002.00003 inside the Try, so it too passes through the
            ' Catch, reaches PreHandleBllException and is rethrown.
            If dsOld.Tables(0).Rows.Count > 0 Then
                ' EndEdit commits the proposed value to the row, marking it Modified, before the
                ' DataSet is passed to Update.
                dsOld.Tables(0).Rows(0).BeginEdit()
                dsOld.Tables(0).Rows(0)("CONDITION_R_FLAG") = CONDITION_R_FLAG
                dsOld.Tables(0).Rows(0).EndEdit()

                Update(sysParams, dsOld)
            Else
                Throw New ACException(sysParams, "01.002.00003")
            End If
        Catch ex As Exception
            Dim strErr As String = "Public Sub modify_CL_FlagAndIndex"
            PreHandleBllException(sysParams, Me, strErr, ex)
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Same load, edit and Update pattern as modify_CR_Flag, but writes CONDITION_R_STATUS, which
    ''' none of the searches in this class filter on.
    ''' </summary>
    Public Sub modify_CR_STATUS(ByVal sysParams() As String, ByVal CONDITION_R_ID As String, ByVal CONDITION_R_STATUS As String)
        Try
            '取得结构
            Dim dsOld As DataSet
            Dim objFlds As FieldCollection = New FieldCollection '定义字段对象集合
            Dim objFld As Field = New Field              '定义字段对象
            objFld.FldName = "CONDITION_R_ID"              '设置键值字段名
            objFld.FldDataType = FieldDataType.FldString
            objFld.FldValue = CONDITION_R_ID               '设置键值
            objFlds.Add(objFld)
            '取得数据结构 
            dsOld = GetItemByKey(sysParams, objFlds)
            If dsOld.Tables(0).Rows.Count > 0 Then
                dsOld.Tables(0).Rows(0).BeginEdit()
                dsOld.Tables(0).Rows(0)("CONDITION_R_STATUS") = CONDITION_R_STATUS
                dsOld.Tables(0).Rows(0).EndEdit()

                Update(sysParams, dsOld)
            Else
                Throw New ACException(sysParams, "01.002.00003")
            End If
        Catch ex As Exception
            Dim strErr As String = "Public Sub modify_CR_STATUS"
            PreHandleBllException(sysParams, Me, strErr, ex)
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Finds the CONDITION_R_ID of the row with flag "0" that has the given value within the given
    ''' condition group. It returns an empty string when no row matches.
    ''' </summary>
    Public Function Get_CR_ReusltID(ByVal sysParams() As String, ByVal CONDITION_R_VALUE As String, ByVal CONDITION_R_CG_ID As String) As String
        Dim strID As String = ""
        Dim Conds2 As DataSet
        Try
            Initialize(sysParams)
            Dim Conds As ConditionCollection = New ConditionCollection
            Dim objConds As New ConditionItem

            objConds.FldName = "CONDITION_R_CG_ID"
            objConds.FldDataType = FieldDataType.FldString
            objConds.FldValue = CONDITION_R_CG_ID
            objConds.CompareOp = CompareOp.Equal
            objConds.LogicOp = LogicOp.And
            Conds.Add(objConds)
            objConds = New ConditionItem
            objConds.FldName = "CONDITION_R_VALUE"
            objConds.FldDataType = FieldDataType.FldString
            objConds.FldValue = CONDITION_R_VALUE
            objConds.CompareOp = CompareOp.Equal
            objConds.LogicOp = LogicOp.And
            Conds.Add(objConds)
            objConds = New ConditionItem
            objConds.FldName = "CONDITION_R_FLAG"
            objConds.FldDataType = FieldDataType.FldString
            objConds.FldValue = "0"
            objConds.CompareOp = CompareOp.Equal
            objConds.LogicOp = LogicOp.And

            Conds.Add(objConds)
            Conds2 = Search(sysParams, Conds)
            If Conds2.Tables(0).Rows.Count > 0 Then
                ' Only the first row Search returns is read when several match. ToString turns a
                ' DBNull ID into an empty string, the same value returned when nothing matches.
                strID = Conds2.Tables(0).Rows(0)("CONDITION_R_ID").ToString()
            End If
        Catch ex As Exception
            Dim strErr As String = "Public Function Get_CR_ReusltID"
            PreHandleBllException(sysParams, Me, strErr, ex)
            Throw ex
        End Try
        Return strID
    End Function

    ''' <summary>
    ''' Rewrites value, CONDITION_R_MEMBEI, action, status and remark of one row by ID. The group,
    ''' flag, CONDITION_R_M_ columns and the mail, SMS and form columns keep their stored values. A
    ''' changed value also changes what Get_CR_ReusltID finds for that group.
    ''' </summary>
    Public Sub modify_CR_Content(ByVal sysParams() As String, ByVal CONDITION_R_ID As String, ByVal CONDITION_R_VALUE As String, ByVal CONDITION_R_MEMBEI As String, ByVal CONDITION_R_ACTION As String, ByVal CONDITION_R_STATUS As String, ByVal CONDITION_R_REMARK As String)
        Try
            '取得结构
            Dim dsOld As DataSet
            Dim objFlds As FieldCollection = New FieldCollection '定义字段对象集合
            Dim objFld As Field = New Field              '定义字段对象
            objFld.FldName = "CONDITION_R_ID"              '设置键值字段名
            objFld.FldDataType = FieldDataType.FldString
            objFld.FldValue = CONDITION_R_ID               '设置键值
            objFlds.Add(objFld)
            '取得数据结构 
            dsOld = GetItemByKey(sysParams, objFlds)
            If dsOld.Tables(0).Rows.Count > 0 Then
                dsOld.Tables(0).Rows(0).BeginEdit()
                dsOld.Tables(0).Rows(0)("CONDITION_R_VALUE") = CONDITION_R_VALUE
                dsOld.Tables(0).Rows(0)("CONDITION_R_MEMBEI") = CONDITION_R_MEMBEI
                dsOld.Tables(0).Rows(0)("CONDITION_R_ACTION") = CONDITION_R_ACTION
                dsOld.Tables(0).Rows(0)("CONDITION_R_STATUS") = CONDITION_R_STATUS
                dsOld.Tables(0).Rows(0)("CONDITION_R_REMARK") = CONDITION_R_REMARK

                dsOld.Tables(0).Rows(0).EndEdit()

                Update(sysParams, dsOld)
            Else
                Throw New ACException(sysParams, "01.002.00003")
            End If
        Catch ex As Exception
            Dim strErr As String = "Public Sub modifyCONDITION_RESULT"
            PreHandleBllException(sysParams, Me, strErr, ex)
            Throw ex
        End Try
    End Sub
End Class
