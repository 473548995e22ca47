' Hands out sequential bill and reimbursement numbers from counters kept per site and per HS
' system in TBILLNO_FACTORY. It also turns a bill's saved XML into TBUDGET_DATA rows.
' GenerateBillNo and GenerateApplyBillNo read the counter row through GetBillNoData and advance it
' with a conditional UPDATE. They then build prefix, zero-padded number and suffix. The voucher
' counter is read and written by two separate public calls, so the caller picks the new value.
' Budget first gathers header fields from the TBILL node, then builds one 22-slot row for each
' non-zero yearly or monthly amount in each TBILL_CONTENT node.
Imports System.Data
Imports System.Xml


'取单据编号类，参数取自表.TBILLNO_FACTORY
Public Class BillNoGenerator
    Enum BudgetPoint As Integer
        Submit = 1          '提交办公室审批
        Business = 2        '商务审批保存 
        Account = 3
        Pay = 4             '付款完成保存
    End Enum
    '取单据号
    Private Shared Function GetBillNoData(ByVal SysParams As String(), ByVal HSsystem As String, ByVal G_WS As DBBase.localhost.WebService) As DataSet
        Dim strSql As String

        ' Looks up the counter row for the site in SysParams(0) and the HSsystem code. Single
        ' quotes are doubled so both values stay inside their SQL string literals. Callers use
        ' only the first row returned.
        strSql = "SELECT BILLNOF_PREFIX, BILLNOF_SUFFIX, BILLNOF_LENGTH, BILLNOF_VALUE, BILLNOF_APPLY_PREFIX,BILLNOF_APPLY_SUFFIX,BILLNOF_APPLY_LENGTH,BILLNOF_APPLY_VALUE,BILLNOF_VOUCHER_VALUE "
        strSql &= " FROM TBILLNO_FACTORY "
        strSql &= " WHERE BILLNOF_SITE = '{0}' AND"
        strSql &= " BILLNOF_HS_SYSTEM = '{1}' "
        strSql = String.Format(strSql, Replace(SysParams(0), "'", "''"), Replace(HSsystem, "'", "''"))

        Return DBBase.AppDB.getDataSet(SysParams, strSql, G_WS)
    End Function
    ''' <summary>
    ''' Works as a compare-and-set. With a stored 41, passing 42 matches the WHERE clause and writes
    ''' 42.
    ''' </summary>
    Private Shared Sub UpdateBillNoData(ByVal SysParams As String(), ByVal HSsystem As String, ByVal Sequence As Integer)
        Dim strSql As String
        strSql = "UPDATE TBILLNO_FACTORY"
        strSql &= " SET BILLNOF_VALUE = {0} "
        strSql &= " WHERE BILLNOF_SITE = '{1}' AND"
        strSql &= " BILLNOF_HS_SYSTEM = '{2}' AND"
        strSql &= " BILLNOF_VALUE = {3}"
        strSql = String.Format(strSql, Sequence, Replace(SysParams(0), "'", "''"), Replace(HSsystem, "'", "''"), Sequence - 1)

        ' Exactly one row must change. No matching site/system row, several, or a stored
        ' value no longer equal to Sequence - 1 because another request advanced it, throws.
        If DBBase.AppDB.ExecuteSql(SysParams, strSql) <> 1 Then
            Throw New DBCommon.ACException(SysParams, "01.001.00008")
        End If
    End Sub
    '更新申请单号部分
    Private Shared Sub UpdateApplyBillNoData(ByVal SysParams As String(), ByVal HSsystem As String, ByVal Sequence As Integer)
        ' Does the same compare-and-set as UpdateBillNoData, but on BILLNOF_APPLY_VALUE, so the
        ' apply counter advances separately from the bill counter.
        Dim strSql As String
        strSql = "UPDATE TBILLNO_FACTORY"
        strSql &= " SET BILLNOF_APPLY_VALUE = {0} "
        strSql &= " WHERE BILLNOF_SITE = '{1}' AND"
        strSql &= " BILLNOF_HS_SYSTEM = '{2}' AND"
        strSql &= " BILLNOF_APPLY_VALUE = {3}"
        strSql = String.Format(strSql, Sequence, Replace(SysParams(0), "'", "''"), Replace(HSsystem, "'", "''"), Sequence - 1)

        If DBBase.AppDB.ExecuteSql(SysParams, strSql) <> 1 Then
            Throw New DBCommon.ACException(SysParams, "01.001.00008")
        End If
    End Sub

    '生成单据编号
    Public Shared Function GenerateBillNo(ByVal SysParams As String(), ByVal HSsystem As String, ByVal G_WS As DBBase.localhost.WebService) As String
        Dim ds As DataSet
        Dim dr As DataRow
        Dim Prefix As String
        Dim Suffix As String
        Dim Length As Integer
        Dim Sequence As Integer
        Dim i As Integer
        Prefix = String.Empty
        Suffix = String.Empty
        Dim BillNo As String = String.Empty
        Dim IncrementValue As Integer = 1
        ' These defaults apply when no counter row exists: no prefix or suffix, width 4 and base
        ' 1. The result is then "0002", and nothing is written back.
        Length = 4
        Sequence = 1

        ds = GetBillNoData(SysParams, HSsystem, G_WS)
        If ds.Tables(0).Rows.Count > 0 Then
            dr = ds.Tables(0).Rows(0)
            Prefix = dr("BILLNOF_PREFIX").ToString.Trim
            Suffix = dr("BILLNOF_SUFFIX").ToString.Trim
            ' A NULL or non-numeric length or value column makes Convert.ToInt32 throw before the
            ' counter is touched.
            Length = Convert.ToInt32(dr("BILLNOF_LENGTH").ToString.Trim)
            Sequence = Convert.ToInt32(dr("BILLNOF_VALUE").ToString.Trim)
            ' The counter is advanced before the number is built. If another request moved it
            ' first, the update throws and no number is returned.
            UpdateBillNoData(SysParams, HSsystem, Sequence + IncrementValue)
        End If

        If Prefix.Trim <> "" Then
            BillNo &= Prefix.Trim
        End If
        i = Sequence + IncrementValue
        ' Example: prefix BX, length 4 and stored value 41 give BX0042. PadLeft only widens, so a
        ' number longer than Length stays whole; 12345 with length 4 stays 12345.
        BillNo &= i.ToString.PadLeft(Length, "0")

        If Suffix.Trim <> "" Then
            BillNo &= Suffix.Trim
        End If
        Return BillNo
    End Function
    '生成报销单据编号
    Public Shared Function GenerateApplyBillNo(ByVal SysParams As String(), ByVal HSsystem As String, ByVal G_WS As DBBase.localhost.WebService) As String
        Dim ds As DataSet
        Dim dr As DataRow
        Dim Prefix As String
        Dim Suffix As String
        Dim Length As Integer
        Dim Sequence As Integer
        Dim i As Integer
        Prefix = String.Empty
        Suffix = String.Empty
        Dim BillNo As String = String.Empty
        Dim IncrementValue As Integer = 1
        Length = 4
        Sequence = 1

        ' Mirrors GenerateBillNo on the BILLNOF_APPLY_* columns: the apply prefix, suffix, width
        ' and counter, advanced through UpdateApplyBillNoData.
        ds = GetBillNoData(SysParams, HSsystem, G_WS)
        If ds.Tables(0).Rows.Count > 0 Then
            dr = ds.Tables(0).Rows(0)
            Prefix = dr("BILLNOF_APPLY_PREFIX").ToString.Trim
            Suffix = dr("BILLNOF_APPLY_SUFFIX").ToString.Trim
            Length = Convert.ToInt32(dr("BILLNOF_APPLY_LENGTH").ToString.Trim)
            Sequence = Convert.ToInt32(dr("BILLNOF_APPLY_VALUE").ToString.Trim)
            UpdateApplyBillNoData(SysParams, HSsystem, Sequence + IncrementValue)
        End If

        If Prefix.Trim <> "" Then
            BillNo &= Prefix.Trim
        End If
        i = Sequence + IncrementValue
        BillNo &= i.ToString.PadLeft(Length, "0")

        If Suffix.Trim <> "" Then
            BillNo &= Suffix.Trim
        End If
        Return BillNo
    End Function
    '得到立即付款编号
    Public Shared Function GetVoucherData(ByVal SysParams As String(), ByVal HSsystem As String, ByVal G_WS As DBBase.localhost.WebService) As Integer
        Dim ds As DataSet
        Dim dr As DataRow
        Dim Sequence As Integer

        ' Returns the stored voucher counter unchanged, or 0 when no counter row exists. Nothing
        ' is advanced here.
        Sequence = 0
        ds = GetBillNoData(SysParams, HSsystem, G_WS)
        If ds.Tables(0).Rows.Count > 0 Then
            dr = ds.Tables(0).Rows(0)
            Sequence = Convert.ToInt32(dr("BILLNOF_VOUCHER_VALUE").ToString.Trim)
        End If
        Return Sequence

    End Function
    '更新立即付款编号
    Public Shared Sub UpdateVoucherData(ByVal SysParams As String(), ByVal HSsystem As String, ByVal Sequence As Integer)
        ' Writes Sequence without checking the previous value, unlike the bill and apply updates.
        ' It throws only when the number of site/system rows changed is not exactly one, which
        ' includes a missing row.
        Dim strSql As String
        strSql = "UPDATE TBILLNO_FACTORY"
        strSql &= " SET BILLNOF_VOUCHER_VALUE = {0} "
        strSql &= " WHERE BILLNOF_SITE = '{1}' AND"
        strSql &= " BILLNOF_HS_SYSTEM = '{2}'"
        strSql = String.Format(strSql, Sequence, Replace(SysParams(0), "'", "''"), Replace(HSsystem, "'", "''"))

        If DBBase.AppDB.ExecuteSql(SysParams, strSql) <> 1 Then
            Throw New DBCommon.ACException(SysParams, "01.001.00008")
        End If
    End Sub
End Class


''' <summary>
''' Turns an approved bill's XML into rows for TBUDGET_DATA, one row per non-zero amount.
''' </summary>
Public Class Budget
    Function insert_Budget_Data(ByVal sysParams As String(), ByVal xmlData As String, ByVal Bill_ID As String) As DataSet
        ' Any exception is caught by the outer handler and shown in a message box. This includes a
        ' missing SaveTable node or a non-numeric ALLYEAR amount. Rows already inserted for
        ' earlier TBILL_CONTENT nodes stay in the table.
        Dim ds As DataSet = Nothing
        Try
            Dim doc As New XmlDocument
            ' With no resolver, external entities and DTD references in xmlData are not fetched.
            doc.XmlResolver = Nothing
            doc.LoadXml(xmlData)
            Dim XmlNode As System.Xml.XmlNode = doc.SelectSingleNode("//XmlData/SaveTable")

            ' The array is sized (21, j): 22 field slots by j rows. ReDim Preserve can only resize
            ' the last dimension, which is why rows sit on the second index.
            Dim FiledAndValue(,) As String = Nothing
            Dim j As Integer = 0
            Dim BUDGETD_HSS As String = ""     '用户名先暂时这么记录着
            Dim BUDGETD_DEPARTMENT As String = "" '费用所属部门 
            Dim BUDGETD_PROJECT As String = ""    '费用所属项目
            Dim BUDGETD_USER As String = ""      '登陆用户，费用归属人
            Dim BUDGET_CONTROL_ID As String = ""
            Dim YEAR_NAME As String = ""         '费用归属年
            ' TBILL must come before TBILL_CONTENT inside SaveTable, because header values are
            ' copied into rows at the moment each content node is read.
            If XmlNode.LocalName = "SaveTable" Then
                For Each node As Xml.XmlNode In XmlNode.ChildNodes
                    '表单信息（收集创建预算明细所需要的信息）
                    Select Case node.LocalName.Trim.ToUpper
                        Case "TBILL"
                            For Each InterNode As Xml.XmlNode In node.ChildNodes
                                If InterNode.LocalName.Trim.ToUpper = "BILL_HS_SYSTEM" Then
                                    ' Each header field keeps its first non-empty value. An empty
                                    ' first occurrence can still be filled by a later element.
                                    If BUDGETD_HSS = "" Then
                                        BUDGETD_HSS = InterNode.InnerText
                                    End If
                                End If
                                If InterNode.LocalName.Trim.ToUpper = "BILL_DEPARTMENT" Then
                                    If BUDGETD_DEPARTMENT = "" Then
                                        BUDGETD_DEPARTMENT = InterNode.InnerText
                                    End If
                                End If
                                If InterNode.LocalName.Trim.ToUpper = "BILL_PROJECT" Then
                                    If BUDGETD_PROJECT = "" Then
                                        BUDGETD_PROJECT = InterNode.InnerText
                                    End If
                                End If
                                If InterNode.LocalName.Trim.ToUpper = "BILL_USER" Then
                                    If BUDGETD_USER = "" Then
                                        BUDGETD_USER = InterNode.InnerText
                                    End If
                                End If
                                If InterNode.LocalName.Trim.ToUpper = "BUDGET_CONTROLS_ID" Then
                                    If BUDGET_CONTROL_ID = "" Then
                                        BUDGET_CONTROL_ID = InterNode.InnerText
                                    End If
                                End If
                                If InterNode.LocalName.Trim.ToUpper = "YEAR_NAME" Then
                                    If YEAR_NAME = "" Then
                                        YEAR_NAME = InterNode.InnerText
                                    End If
                                End If
                            Next
                        Case "TBILL_CONTENT"
                            ' The subject starts empty for each content node. It applies only to
                            ' amounts that follow BILLC_SUBJECT_FEE within that node.
                            Dim SUBJECT_BUDGET As String = ""   '预算科目
                            For Each InterNode As Xml.XmlNode In node.ChildNodes
                                If InterNode.LocalName.Trim.ToUpper = "BILLC_SUBJECT_FEE" Then
                                    SUBJECT_BUDGET = InterNode.InnerText
                                End If

                                If InterNode.LocalName.Trim.ToUpper = "ALLYEAR" Then
                                    ' A non-zero ALLYEAR becomes a row with month "0". Non-numeric
                                    ' text makes CSng throw out to the outer handler.
                                    If Not CSng(InterNode.InnerText) = 0 Then
                                        ReDim Preserve FiledAndValue(21, j)
                                        ' The header's BUDGETD_USER is passed into the USER
                                        ' parameter, which fills the create and last-user fields.
                                        ' The BUDGETD_USER column receives the empty string.
                                        addNewBudgetData(FiledAndValue, j, BUDGETD_HSS, BUDGETD_USER, Bill_ID, "", BUDGETD_DEPARTMENT, BUDGETD_PROJECT, YEAR_NAME, "0", SUBJECT_BUDGET, InterNode.InnerText, BUDGET_CONTROL_ID)
                                        j = j + 1
                                    End If
                                End If
                                Try
                                    ' The element name minus MONTH becomes the month, so MONTH03
                                    ' gives "03". A non-numeric amount here is swallowed by the
                                    ' inner Try, and that element is skipped.
                                    If Left(InterNode.LocalName.Trim.ToUpper, 5) = "MONTH" Then
                                        If Not CSng(InterNode.InnerText) = 0 Then
                                            ReDim Preserve FiledAndValue(21, j)
                                            addNewBudgetData(FiledAndValue, j, BUDGETD_HSS, BUDGETD_USER, Bill_ID, "", BUDGETD_DEPARTMENT, BUDGETD_PROJECT, YEAR_NAME, CStr(InterNode.LocalName.ToUpper.ToUpper.Replace("MONTH", "")), SUBJECT_BUDGET, InterNode.InnerText, BUDGET_CONTROL_ID)
                                            j = j + 1
                                        End If
                                    End If
                                Catch ex As Exception

                                End Try
                            Next
                            If j > 0 Then
                                ' Resetting j lets the next content node's first ReDim Preserve
                                ' cut the array back to one row, so already inserted rows are
                                ' overwritten, not inserted again. Each content node's rows go in
                                ' one AddNewReDim call.
                                j = 0
                                DBBase.AppDB.AddNewReDim(sysParams, "TBUDGET_DATA", "", FiledAndValue, True)
                            End If
                    End Select
                Next
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "系统提示")
        End Try
        Return ds
    End Function           '审批完后把填的数据放到 BUDGET_DATA 表中

    ''' <summary>
    ''' Fills column i of the caller's array. Arrays are reference types, so ByVal still writes into
    ''' the caller's array. An i outside the array's bounds is caught and shown in a message box.
    ''' </summary>
    Private Sub addNewBudgetData(ByVal strFiledAndValue(,) As String, ByVal i As Integer, ByVal BUDGETD_HSS As String, ByVal USER As String, ByVal BILL_ID As String, ByVal BUDGETD_USER As String, ByVal BUDGETD_DEPARTMENT As String, ByVal BUDGETD_PROJECT As String, ByVal BUDGETD_YEAR As String, ByVal BUDGETD_MONTH As String, ByVal SUBJECT_BUDGET As String, ByVal AMOUNT As String, ByVal BUDGET_CONTROL_ID As String)
        Try
            ' Each slot holds "FIELD〓value". Fields with nothing after the separator are left
            ' blank, and used and lock amounts start at 0.
            strFiledAndValue(0, i) = "BUDGETD_BILL_ID〓" & BILL_ID
            strFiledAndValue(1, i) = "BUDGETD_HSS〓" & BUDGETD_HSS
            strFiledAndValue(2, i) = "BUDGETD_USER〓" & BUDGETD_USER
            strFiledAndValue(3, i) = "BUDGETD_DEPARTMENT〓" & BUDGETD_DEPARTMENT
            strFiledAndValue(4, i) = "BUDGETD_PROJECT〓" & BUDGETD_PROJECT
            strFiledAndValue(5, i) = "BUDGETD_YEAR〓" & BUDGETD_YEAR
            strFiledAndValue(6, i) = "BUDGETD_MONTH〓" & BUDGETD_MONTH
            strFiledAndValue(7, i) = "BUDGETD_SUBJECT_BUDGET〓" & SUBJECT_BUDGET
            strFiledAndValue(8, i) = "BUDGETD_AMOUNT〓" & AMOUNT
            strFiledAndValue(9, i) = "BUDGETD_USED_AMOUNT〓" & "0"
            strFiledAndValue(10, i) = "BUDGETD_OWNER_DEPT_ID〓"
            strFiledAndValue(11, i) = "BUDGETD_FLAG〓"
            strFiledAndValue(12, i) = "BUDGETD_ID_YEAR_MONTH_FLAG〓"
            strFiledAndValue(13, i) = "BUDGETD_REMARK〓"
            strFiledAndValue(14, i) = "BUDGETD_CREATE_USER〓" & USER
            ' Both timestamps come from separate Now calls in local time, formatted yyyy-MM-dd
            ' HH:mm:ss, so they can differ slightly.
            strFiledAndValue(15, i) = "BUDGETD_CREATE_DATE〓" & Format(Now, "yyyy-MM-dd HH:mm:ss")
            strFiledAndValue(16, i) = "BUDGETD_LAST_USER〓" & USER
            strFiledAndValue(17, i) = "BUDGETD_LAST_DATETIME〓" & Format(Now, "yyyy-MM-dd HH:mm:ss")
            strFiledAndValue(18, i) = "BUDGETD_PERIOD〓"
            strFiledAndValue(19, i) = "BUDGETD_BUDGET〓" & BUDGET_CONTROL_ID    '保存预算项目编号
            strFiledAndValue(20, i) = "BUDGETD_BU_ID〓"
            strFiledAndValue(21, i) = "BUDGETD_LOCK_AMOUNT〓" & "0"
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "系统提示")
        End Try
    End Sub

End Class
