' Creates, submits and deletes expense bills, which consist of a TBILL header row and rows in
' several child tables, using XML from the client form as both input and output. BillAdd turns the
' TBILL node of that XML into a draft header, saves it through AppDB, and writes the stored values
' back into the XML. BillSubmit re-reads the stored header, rebuilds content, handler, outgo,
' budget, item, loan and income rows from the XML, and runs the amount and budget checks. It
' writes the rows when the caller confirms and the checks up to that point pass; a check that
' fails at any stage removes the bill through BillDel. The private helpers resolve sub-budgets and
' the local currency, build a default payee row, record and check budget execution, and move
' attachment and loan-pay rows out of their temp tables. SQL text is built by concatenation, with
' string values passed through QuoteSql, and SysParams(0) serves as the site and SysParams(1) as
' the acting user.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Xml
Imports Microsoft.VisualBasic
Imports DBBase
Imports modBasic = DBBase.modBasic
Imports system.Collections.Specialized
Imports DBBase.localhost
''' <summary>
''' Shared entry points add and delete bills, while BillSubmit and its helpers are instance members;
''' the class has no fields, so each call works only on its parameters and the database.
''' </summary>
Public Class BillDowith

    ''' <summary>
    ''' Builds one TBILL row from the first TBILL child of XmlData/SaveTable and saves it with
    ''' AppDB.AddNew. An empty BillNo gives a temporary number. An empty sBill_ID makes a new id,
    ''' while a given sBill_ID is reused and makes BILL_AMOUNT come from the BillAmount argument. On
    ''' return sBill_ID holds the stored id and sXml the XML updated with the saved values.
    ''' </summary>
    Shared Function BillAdd(ByVal SysParams() As String, ByVal filepath As String, ByVal xmlString As String, ByVal uri As String, ByVal templateid As String, ByVal templatetype As String, ByRef sBill_ID As String, ByRef sXml As String, ByVal BillNo As String, ByVal BillAmount As String, ByVal BillApplyNo As String, ByVal G_WS As DBBase.localhost.WebService) As DataSet

        Dim BILLDST As DataSet = Nothing
        Dim Vo_SPONSOR As String = ""
        Dim BILLDS As DataSet '单据主档
        Dim BILLROW As DataRow
        Try

            ' GetStruct supplies the TBILL column layout that the XML child nodes are matched
            ' against below.
            BILLDS = AppDB.GetStruct(SysParams, "TBILL", "")
            BILLROW = BILLDS.Tables(0).NewRow()
            Dim BILLDATA As DataSet = Nothing


            Dim DocNo As String = ""
            ' A caller-supplied number is kept. Otherwise the draft gets TEMP_, the value of
            ' SysParams(5), an underscore and a 14-digit local timestamp, so two drafts made for
            ' the same SysParams(5) within one second get the same number.
            If BillNo <> "" Then
                DocNo = BillNo
            Else
                DocNo = "TEMP_" & SysParams(5) & "_" & Date.Now.ToString("yyyyMMddHHmmss")
            End If

            Dim hxmlDoc As XmlDocument
            ' Only the SaveTable element under the XmlData root is read; its children are named
            ' after the tables they fill.
            hxmlDoc = New XmlDocument
            '读取xml
            hxmlDoc.LoadXml(xmlString)
            '取得xml的根节点
            Dim hroot As XmlNode = hxmlDoc.SelectSingleNode("//XmlData/SaveTable")


            ' Only the first TBILL child is used, because the Exit For at the end of its block
            ' stops the scan.
            For Each ChildNodes As XmlNode In hroot.ChildNodes
                If ChildNodes.LocalName.Trim.ToUpper = "TBILL" Then


                    Dim d As DataColumn
                    ' Each column is compared with each child node by trimmed, upper-cased name,
                    ' so node names may differ in case from the column names.
                    For Each d In BILLDS.Tables(0).Columns
                        Dim c As XmlNode
                        For Each c In ChildNodes.ChildNodes
                            If d.ColumnName.Trim.ToUpper = c.LocalName.Trim.ToUpper Then
                                ' BILL_NO in the XML is replaced by DocNo so the client sees the
                                ' number that will be stored; the row value is also forced to
                                ' DocNo further down.
                                If c.LocalName.Trim.ToUpper = "BILL_NO" Then
                                    c.InnerText = DocNo
                                Else
                                    ' A node with blank text leaves its column as NewRow left it,
                                    ' so a blank field in the form does not write an empty string
                                    ' into the row.
                                    If c.InnerText.Trim <> "" Then
                                        ' With an existing id, the amount comes from the
                                        ' BillAmount argument rather than from the XML. A new bill
                                        ' takes every non-blank node as it is.
                                        If sBill_ID <> "" Then
                                            If c.LocalName.Trim.ToUpper <> "BILL_AMOUNT" Then
                                                BILLROW(d.ColumnName) = c.InnerText
                                            Else
                                                BILLROW(d.ColumnName) = BillAmount '更新单据金额
                                            End If
                                        Else
                                            BILLROW(d.ColumnName) = c.InnerText
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    Next
                    ' These assignments run after the XML copy, so they win over nodes of the same
                    ' names: the site comes from SysParams(0), the creating and last user from
                    ' SysParams(1), the flag is DFT, the budget point is 0 and the stored XML
                    ' content is empty.
                    BILLROW("BILL_SITE") = SysParams(0)
                    BILLROW("BILL_NO") = DocNo
                    BILLROW("BILL_TEMPLATE") = templateid
                    BILLROW("BILL_TEMPLATE_TYPE") = templatetype
                    BILLROW("BILL_XML_CONTENT") = ""
                    BILLROW("BILL_APPLY") = BillApplyNo
                    BILLROW("BILL_FLAG") = "DFT"
                    BILLROW("BILL_BUDGET_POINT") = 0
                    BILLROW("BILL_CREATE_USER") = SysParams(1)
                    BILLROW("BILL_LAST_USER") = SysParams(1)
                    Exit For
                End If
            Next
            ' The row is added to the table before BILL_ID is set; both branches below fill it
            ' before AddNew runs.
            BILLDS.Tables(0).Rows.Add(BILLROW)
            If sBill_ID = "" Then
                ' A new id comes from IDGenerator under the key BILL_ID; a given id is reused so
                ' that the header keeps its identity.
                BILLROW("BILL_ID") = IDGenerator.GenerateID(SysParams, "BILL_ID")
            Else
                BILLROW("BILL_ID") = sBill_ID
            End If
            ' The dataset returned by AddNew, not BILLDS, is what this method returns and what
            ' feeds the XML write-back below.
            BILLDATA = AppDB.AddNew(SysParams, BILLDS, G_WS)

            BILLDST = BILLDATA


            '将此处产生的ID回传至前台单据
            If BILLDATA.Tables(0).Rows.Count > 0 Then
                For Each ChildNodes As XmlNode In hroot.ChildNodes
                    If ChildNodes.LocalName.Trim.ToUpper = "TBILL" Then
                        Dim d As DataColumn
                        For Each d In BILLDATA.Tables(0).Columns
                            Dim c As XmlNode
                            For Each c In ChildNodes.ChildNodes
                                ' This match is exact in case, unlike the case-insensitive match
                                ' used when reading the XML, so a node named in lower case is read
                                ' but not refreshed here.
                                If d.ColumnName = c.LocalName Then
                                    c.InnerText = BILLDATA.Tables(0).Rows(0).Item(d.ColumnName).ToString()
                                End If
                            Next
                        Next
                    End If
                Next
                ' sBill_ID is ByRef, so the caller receives the stored id, trimmed.
                sBill_ID = BILLDATA.Tables(0).Rows(0).Item("BILL_ID").ToString.Trim
            End If
            ' InnerXml returns the whole document, including the BILL_NO change and the write-back
            ' edits.
            sXml = hxmlDoc.InnerXml
            hxmlDoc = Nothing
        Catch ex As Exception
            Dim FunctionName As String = "Public Shared Function BillAdd"
            ' The error is logged with SysParams and then rethrown, so the caller still sees it
            ' and no dataset is returned.
            ApplicationLog.WriteToFile(SysParams, ex, FunctionName)
            Throw ex
        Finally
        End Try

        Return BILLDST
    End Function

    ''' <summary>
    ''' Deletes the header and then the bill's rows in nine child tables, one statement each through
    ''' AppDB.ExecuteSql. Returns True when every statement ran. The first exception stops the
    ''' sequence, is discarded, and makes the method return False. BillSubmit calls this whenever
    ''' one of its checks fails.
    ''' </summary>
    Shared Function BillDel(ByVal SysParams() As String, ByVal BillID As String) As Boolean
        Try
            Dim SqlStr As String = ""

            ' The same quoted id goes into every statement. QuoteSql doubles apostrophes, so an id
            ' that contains one stays inside its literal.
            SqlStr = "delete TBILL where BILL_ID='" & QuoteSql(BillID) & "'"
            AppDB.ExecuteSql(SysParams, SqlStr)


            SqlStr = "delete TBILL_CONTENT where BILLC_BILL_ID='" & QuoteSql(BillID) & "'"
            AppDB.ExecuteSql(SysParams, SqlStr)

            SqlStr = "delete TBILL_HANDLER where BILLH_BILL_ID='" & QuoteSql(BillID) & "'"
            AppDB.ExecuteSql(SysParams, SqlStr)

            SqlStr = "delete TBILL_OUTGO where BILLO_BILL_ID='" & QuoteSql(BillID) & "'"
            AppDB.ExecuteSql(SysParams, SqlStr)

            SqlStr = "delete TBILL_BUDGET where BILLB_BILL_ID='" & QuoteSql(BillID) & "'"
            AppDB.ExecuteSql(SysParams, SqlStr)

            SqlStr = "delete TBILL_ITEM where BILLI_BILL_ID='" & QuoteSql(BillID) & "'"
            AppDB.ExecuteSql(SysParams, SqlStr)

            ' The loan-pay temp table is keyed by BILLLP_BILL, unlike the other child tables.
            SqlStr = "delete TBILL_LOAN_PAY_TEMP where BILLLP_BILL='" & QuoteSql(BillID) & "'"
            AppDB.ExecuteSql(SysParams, SqlStr)

            SqlStr = "delete TBILL_LOAN where BILLL_BILL_ID='" & QuoteSql(BillID) & "'"
            AppDB.ExecuteSql(SysParams, SqlStr)

            SqlStr = "delete TBILL_INCOME where BILL_INCOME_BILL_ID='" & QuoteSql(BillID) & "'"
            AppDB.ExecuteSql(SysParams, SqlStr)

            ' The execution rows that boo_TBUDGET_EXECUTE inserted for this bill are removed
            ' together with the bill.
            SqlStr = "delete TBUDGET_EXECUTE where BDE_BILL_ID='" & QuoteSql(BillID) & "'"
            AppDB.ExecuteSql(SysParams, SqlStr)

            Return True
        Catch ex As Exception
        Finally
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Validates a stored bill against the XML from the client and, when confirm is True, stores
    ''' the rebuilt child rows. AuditSubmit marks an audit adjustment: the bill number is kept and
    ''' accumulated currency amounts are added in. The returned dataset holds copies of the header
    ''' and child tables. TipMessage collects messages from the checks and isSuccess reports their
    ''' result. booBudget "Y" adds the budget-execution check. sXml is read as input and replaced
    ''' with the updated XML.
    ''' </summary>
    Public Function BillSubmit(ByVal SysParams() As String, ByVal BillID As String, ByRef sXml As String, ByVal AuditSubmit As Boolean, _
                               ByVal confirm As Boolean, ByRef TipMessage As String, ByRef isSuccess As Boolean, _
                               ByVal BillNo As String, ByVal FormType As String, ByVal booBudget As String, ByVal BILL_FLAG As String, ByVal BILL_SIGN_TYPE As String, ByVal G_WS As DBBase.localhost.WebService) As DataSet


        Dim xmlDoc As New XmlDocument
        Dim BillDS As New DataSet
        ' Every later check can only turn isSuccess to False. The results of BudgetControlJudge,
        ' SumAmountEquals and boo_TBUDGET_EXECUTE are copied in only while it is still True.
        isSuccess = True	'预释放
        TipMessage = ""
        Dim userid As String = ""
        Dim user_dept As String = ""
        Dim user_prj As String = ""
        Dim user_hss As String = ""
        Dim Vo_SPONSOR As String = ""
        Dim BillType As String = ""
        Dim BillLoan As String = "N"
        Dim BillApply As String = "N"

        Try
            ' The bool_ flags record which child tables appear in the XML; the first pass sets
            ' them, and the second pass uses them to decide which rows each node produces.
            Dim ask As Boolean = False

            Dim bool_Item As Boolean = False
            Dim bool_Loan As Boolean = False
            Dim bool_LoanPay As Boolean = False
            Dim bool_Outgo As Boolean = False
            Dim bool_Income As Boolean = False

            ' Defaults to today but is replaced by the header's stored BILL_BUDGET_DATE. It is the
            ' date passed to GetBudgetIDs and written back to the header.
            Dim MISC_TODAY As DateTime = Date.Today
            Dim Budget_Table As String = ""
            Dim mount_HandSum As Decimal = 0    '呈报中所有的金额
            Dim mount_LoanHandSum As Decimal = 0    '借款呈报中所有的金额
            Dim mount_LoanSum As Decimal = 0    '项目报销中涉及到的冲借款的金额
            Dim mount_ItemSum As Decimal = 0    '项目报销中所有的项目的金额
            Dim mount_OutgoSum As Decimal = 0   '报销中所有支付的
            Dim mount_IncomeSum As Decimal = 0  '收入金额，主要对用收入用

            Dim BillContentDs As DataSet
            Dim MainBillDS As DataSet
            Dim BillHandlerDs As DataSet
            Dim TBILL_OUTGO_DS As DataSet
            Dim TBILL_ITEM_DS As DataSet
            Dim TBILL_LOAN_DS As DataSet
            Dim TBILL_LOAN_PAY_DS As DataSet
            Dim TBILL_INCOME_DS As DataSet
            Dim TBILL_BUDGET_DS As DataSet
            ' These two rows are shared by the content, outgo and loan cases, and each case
            ' assigns fresh rows to them before use.
            Dim BillOutgoSignData As DataRow
            '保存预算执行表（TBUDGET_EXECUTE）数据
            Dim BillBudgetSignData As DataRow
            Dim strSQL As String

            ' Each GetStruct call supplies the column layout of one child table. Rows built from
            ' the XML are added to these datasets, which are later written to the database and
            ' copied into the result.
            BillContentDs = AppDB.GetStruct(SysParams, "TBILL_CONTENT", "")

            BillHandlerDs = AppDB.GetStruct(SysParams, "TBILL_HANDLER", "")

            TBILL_OUTGO_DS = AppDB.GetStruct(SysParams, "TBILL_OUTGO", "")

            TBILL_BUDGET_DS = AppDB.GetStruct(SysParams, "TBILL_BUDGET", "")

            TBILL_ITEM_DS = AppDB.GetStruct(SysParams, "TBILL_ITEM", "")

            '得到借款和支付凭证的结构数据集
            Dim LoanPayTable As String = "TBILL_LOAN_PAY_TEMP"

            ' This structure is replaced below by the bill's stored temp rows, which are read for
            ' their amounts.
            TBILL_LOAN_PAY_DS = AppDB.GetStruct(SysParams, "TBILL_LOAN_PAY_TEMP", "")

            TBILL_LOAN_DS = AppDB.GetStruct(SysParams, "TBILL_LOAN", "")

            TBILL_INCOME_DS = AppDB.GetStruct(SysParams, "TBILL_INCOME", "")

            '数据修改后，更新数据使用的数据集
            MainBillDS = Nothing
            ' The header is loaded through GetStruct with a query so that the row can be edited
            ' and written back with CommonManipulate.
            strSQL = "select * from TBill where BILL_ID='" & QuoteSql(BillID) & "'"
            MainBillDS = AppDB.GetStruct(SysParams, "TBill", strSQL)
            '取到单据原始数据，用于更新
            If MainBillDS.Tables(0).Rows.Count > 0 Then
                ' User, department, project and accounting system come from the stored header, not
                ' from the XML, and are forced onto the child rows below.
                userid = MainBillDS.Tables(0).Rows(0).Item("BILL_USER").ToString
                user_dept = MainBillDS.Tables(0).Rows(0).Item("BILL_DEPARTMENT").ToString
                user_prj = MainBillDS.Tables(0).Rows(0).Item("BILL_PROJECT").ToString
                user_hss = MainBillDS.Tables(0).Rows(0).Item("BILL_HS_SYSTEM").ToString
                BillType = MainBillDS.Tables(0).Rows(0).Item("BILL_TEMPLATE_TYPE").ToString.Trim
                ' The loan and apply flags drive the rule that decides whether content rows
                ' produce budget rows, and the loan flag is copied into BILLB_IS_LOAN.
                BillLoan = MainBillDS.Tables(0).Rows(0).Item("BILL_IS_LOAN").ToString.Trim
                BillApply = MainBillDS.Tables(0).Rows(0).Item("BILL_IS_APPLY").ToString.Trim
                ' DirectCast needs a Date in BILL_BUDGET_DATE. A null value throws, and the Catch
                ' below logs the exception and rethrows it.
                MISC_TODAY = DirectCast(MainBillDS.Tables(0).Rows(0).Item("BILL_BUDGET_DATE"), Date)

                ' The accounting-system row turns on two modes: budget control with a named budget
                ' table, and loan offsetting. With no matching row, both modes stay off and
                ' Budget_Table stays empty.
                strSQL = "select * from THS_SYSTEM where HSS_ID='" & QuoteSql(user_hss) & "'"
                Dim HssDS As DataSet = AppDB.getDataSet(SysParams, strSQL, G_WS)
                Dim bootb_Budget As Boolean = False
                Dim bootb_Loan As Boolean = False
                If HssDS.Tables(0).Rows.Count > 0 Then
                    If HssDS.Tables(0).Rows(0).Item("HSS_IS_BUDGET").ToString.Trim.ToUpper = "Y" Then
                        '如果系统中采用预算控制,不考虑冲借款的行为
                        bootb_Budget = True
                        ' Budget control without a budget table name is reported and fails the
                        ' submit, but processing continues so that further messages can be
                        ' collected.
                        If HssDS.Tables(0).Rows(0).Item("HSS_BUDGET_TABLE").ToString.Trim <> "" Then
                            Budget_Table = HssDS.Tables(0).Rows(0).Item("HSS_BUDGET_TABLE").ToString.Trim.ToUpper
                        Else

                            TipMessage += "<span style='color:#ff0000'>" & ResourceCenter.ReadErrorMessage(SysParams, "01.002.00021") & "</span><br>"
                            isSuccess = False
                        End If
                    End If

                    If HssDS.Tables(0).Rows(0).Item("HSS_BORROW_MSG").ToString.Trim.ToUpper = "Y" Then
                        '如果系统中采用冲借款,不考虑预算
                        bootb_Loan = True
                    End If
                End If


                ' The offset rows staged for the bill are totalled into mount_LoanSum. The running
                ' total is written to BILL_STRICK_AMOUNT on each pass, so the header ends with the
                ' full sum. Example: temp rows of 200 and 150 leave 350 in both.
                strSQL = "select * from TBILL_LOAN_PAY_TEMP where BILLLP_BILL='" & QuoteSql(BillID) & "'"
                TBILL_LOAN_PAY_DS = AppDB.getDataSet(SysParams, strSQL, G_WS)
                For Each rowLoan As DataRow In TBILL_LOAN_PAY_DS.Tables(0).Rows
                    mount_LoanSum += Convert.ToDecimal(rowLoan.Item("BILLLP_AMOUNT"))
                    MainBillDS.Tables(0).Rows(0).BeginEdit()
                    MainBillDS.Tables(0).Rows(0).Item("BILL_STRICK_AMOUNT") = mount_LoanSum
                    MainBillDS.Tables(0).Rows(0).EndEdit()
                Next

                ' sXml must be well-formed; otherwise LoadXml throws, and the exception is logged
                ' and rethrown.
                xmlDoc.LoadXml(sXml)
                Dim xn As XmlNode = xmlDoc.SelectSingleNode("//XmlData/SaveTable")
                ' When SaveTable is not under XmlData, the document's top-level children are
                ' searched, which finds it only when SaveTable is the root element.
                If xn Is Nothing Then
                    For Each cNode As XmlNode In xmlDoc.ChildNodes
                        If cNode.LocalName = "SaveTable" Then
                            xn = cNode
                        End If
                    Next
                End If
                ' If SaveTable was found in neither place, xn is Nothing, and reading LocalName
                ' throws into the Catch.
                If xn.LocalName = "SaveTable" Then
                    ' This first pass only records which child tables are present, so the builder
                    ' below does not depend on the order of the nodes. Names are compared exactly
                    ' here, while the builder upper-cases them, so the XML must use upper-case
                    ' table names for the two passes to agree.
                    For Each cNode As XmlNode In xn.ChildNodes
                        If ask = False And cNode.LocalName = "TBILL_CONTENT" Then
                            ask = True
                        End If
                        If bool_Outgo = False And cNode.LocalName = "TBILL_OUTGO" Then
                            bool_Outgo = True
                        End If
                        If bool_Item = False And cNode.LocalName = "TBILL_ITEM" Then
                            bool_Item = True
                        End If
                        If bool_LoanPay = False And cNode.LocalName = "TBILL_LOAN_PAY" Then
                            bool_LoanPay = True
                        End If
                        If bool_Loan = False And cNode.LocalName = "TBILL_LOAN" Then
                            bool_Loan = True
                        End If
                        If bool_Income = False And cNode.LocalName = "TBILL_INCOME" Then
                            bool_Income = True
                        End If
                        ' The header node is matched case-insensitively, and its values update the
                        ' stored row only on a confirmed submit that is not an audit adjustment.
                        If cNode.LocalName.Trim.ToUpper = "TBill".Trim.ToUpper Then
                            If confirm = True AndAlso AuditSubmit = False Then
                                '如果是提交，需要更新一些提交才能得到的数据，如单号
                                MainBillDS.Tables(0).Rows(0).BeginEdit()
                                ' Template type T-A draws a number from the apply series; every
                                ' other type draws from the general series. Both series are scoped
                                ' by the bill's accounting system.
                                If AuditSubmit = False Then
                                    '审计调整时，单号不能改变
                                    If BillType.Trim.ToUpper = "T-A" Then
                                        BillNo = BillNoGenerator.GenerateApplyBillNo(SysParams, MainBillDS.Tables(0).Rows(0).Item("BILL_HS_SYSTEM").ToString.Trim, G_WS)
                                    Else
                                        BillNo = BillNoGenerator.GenerateBillNo(SysParams, MainBillDS.Tables(0).Rows(0).Item("BILL_HS_SYSTEM").ToString.Trim, G_WS)
                                    End If
                                End If
                                ' The generated number is stored here and is also used for the
                                ' barcode below.
                                MainBillDS.Tables(0).Rows(0).Item("BILL_NO") = BillNo
                                MainBillDS.Tables(0).Rows(0).Item("BILL_SUBMIT_USER") = SysParams(1)
                                MainBillDS.Tables(0).Rows(0).Item("BILL_SUBMIT_DATETIME") = Date.Now.ToString
                                MainBillDS.Tables(0).Rows(0).Item("BILL_BUDGET_DATE") = Date.Now.ToString
                                MainBillDS.Tables(0).Rows(0).Item("BILL_FLAG") = BILL_FLAG
                                MainBillDS.Tables(0).Rows(0).Item("BILL_SIGN_TYPE") = BILL_SIGN_TYPE

                                ' BILL_BUDGET_DATE is set twice, and this later assignment wins:
                                ' it keeps MISC_TODAY, the budget date already stored on the
                                ' header.
                                MainBillDS.Tables(0).Rows(0).Item("BILL_BUDGET_DATE") = MISC_TODAY
                                For Each TBILL_CHILD_NODE As XmlNode In cNode.ChildNodes
                                    ' Only header nodes whose upper-cased name is a column are
                                    ' touched. An empty BILL_BARCODE gets the new number wrapped
                                    ' in asterisks. Every node except BILL_AMOUNT is then
                                    ' overwritten with the row's value, so the returned XML shows
                                    ' the number, submit user and barcode that will be saved.
                                    If MainBillDS.Tables(0).Columns.Contains(TBILL_CHILD_NODE.LocalName.Trim.ToUpper) Then
                                        If AuditSubmit = False And TBILL_CHILD_NODE.LocalName = "BILL_BARCODE" And TBILL_CHILD_NODE.InnerText.Trim = "" Then
                                            MainBillDS.Tables(0).Rows(0).Item("BILL_BARCODE") = "*" & BillNo & "*"
                                        End If
                                        If AuditSubmit = False And TBILL_CHILD_NODE.LocalName <> "BILL_AMOUNT" Then
                                            '审核时，不能更新
                                            TBILL_CHILD_NODE.InnerText = MainBillDS.Tables(0).Rows(0).Item(TBILL_CHILD_NODE.LocalName.Trim.ToUpper).ToString
                                        End If
                                    End If
                                Next
                                MainBillDS.Tables(0).Rows(0).EndEdit()
                            End If
                        End If
                    Next
                    '加入单据主档的数据
                    BillDS.Tables.Add(MainBillDS.Tables(0).Copy())
                    '如果是修改，则先将原内容全部删除，然后重新添加
                    If AuditSubmit = True AndAlso confirm = True Then
                        ' On AuditSubmit the child rows are cleared before the rows rebuilt from
                        ' XML are added. These deletes run only when confirm is True, even if later
                        ' checks fail. TBILL_LOAN_PAY_TEMP and TBUDGET_EXECUTE are kept here, and
                        ' SetLoanPay reads the temp rows later.
                        Dim sqlstr As String
                        '删除单据明细数据
                        sqlstr = "delete TBILL_CONTENT where BILLC_BILL_ID='" & QuoteSql(BillID) & "'"
                        AppDB.ExecuteSql(SysParams, sqlstr)

                        '删除单据呈报数据
                        sqlstr = "delete TBILL_HANDLER where BILLH_BILL_ID='" & QuoteSql(BillID) & "'"
                        AppDB.ExecuteSql(SysParams, sqlstr)

                        '删除单据费用支付数据
                        sqlstr = "delete TBILL_OUTGO where BILLO_BILL_ID='" & QuoteSql(BillID) & "'"
                        AppDB.ExecuteSql(SysParams, sqlstr)

                        '删除预算控制表数据
                        sqlstr = "delete TBILL_BUDGET where BILLB_BILL_ID='" & QuoteSql(BillID) & "'"
                        AppDB.ExecuteSql(SysParams, sqlstr)

                        '删除单据费用项目数据
                        sqlstr = "delete TBILL_ITEM where BILLI_BILL_ID='" & QuoteSql(BillID) & "'"
                        AppDB.ExecuteSql(SysParams, sqlstr)

                        '删除单据借款单数据
                        sqlstr = "delete TBILL_LOAN where BILLL_BILL_ID='" & QuoteSql(BillID) & "'"
                        AppDB.ExecuteSql(SysParams, sqlstr)

                        '删除收入指标分配数据
                        sqlstr = "delete TBILL_INCOME where BILL_INCOME_BILL_ID='" & QuoteSql(BillID) & "'"
                        AppDB.ExecuteSql(SysParams, sqlstr)

                    End If


                    ' Second pass: each child node becomes rows in the matching datasets. Every
                    ' column is matched against the node's children by upper-cased name, and the
                    ' Exit For statements end the search for a column once it has been forced to a
                    ' bill value.
                    For Each TBILL_CHILD_NODE As XmlNode In xn.ChildNodes
                        Select Case TBILL_CHILD_NODE.LocalName.Trim.ToUpper
                            Case "TBILL_CONTENT"
                                ' Each content node yields a content row and a handler row. It may
                                ' also yield an outgo row and a budget row, held in the shared
                                ' variables.
                                Dim BillConTentSignData As DataRow = BillContentDs.Tables(0).NewRow

                                '保存呈报信息表呈报时数据
                                Dim BillHandlerSignData As DataRow = BillHandlerDs.Tables(0).NewRow

                                BillOutgoSignData = TBILL_OUTGO_DS.Tables(0).NewRow
                                '保存预算执行表（TBUDGET_EXECUTE）数据
                                BillBudgetSignData = TBILL_BUDGET_DS.Tables(0).NewRow

                                For Each drTable As DataColumn In BillContentDs.Tables(0).Columns
                                    For Each TBILL_C_GrandChildNode As XmlNode In TBILL_CHILD_NODE.ChildNodes
                                        If TBILL_C_GrandChildNode.LocalName.Trim.ToUpper = drTable.ColumnName.Trim.ToUpper Then
                                            BillConTentSignData.Item(drTable.ColumnName) = TBILL_C_GrandChildNode.InnerText
                                            Dim Bill_H_Colname As String = ""
                                            ' Handler columns mirror content columns, with the
                                            ' BILLC_ prefix replaced by BILLH_; a value is copied
                                            ' only when the handler table has the resulting
                                            ' column. Example: BILLC_AMOUNT feeds BILLH_AMOUNT if
                                            ' that column exists.
                                            Bill_H_Colname = TBILL_C_GrandChildNode.LocalName.Trim.ToUpper.Replace("BILLC_", "BILLH_")
                                            If BillHandlerDs.Tables(0).Columns.Contains(Bill_H_Colname) Then
                                                BillHandlerSignData.Item(Bill_H_Colname) = TBILL_C_GrandChildNode.InnerText
                                            End If

                                            ' Without outgo nodes, each content row also stands in
                                            ' for an outgo row and a budget row, using the
                                            ' prefixes BILLO_ and BILLB_.
                                            If bool_Outgo = False Then
                                                Dim Bill_O_Colname As String = ""
                                                Bill_O_Colname = TBILL_C_GrandChildNode.LocalName.Trim.ToUpper.Replace("BILLC_", "BILLO_")
                                                If TBILL_OUTGO_DS.Tables(0).Columns.Contains(Bill_O_Colname) Then
                                                    BillOutgoSignData.Item(Bill_O_Colname) = TBILL_C_GrandChildNode.InnerText
                                                End If
                                                Bill_O_Colname = TBILL_C_GrandChildNode.LocalName.Trim.ToUpper.Replace("BILLC_", "BILLB_")
                                                If TBILL_BUDGET_DS.Tables(0).Columns.Contains(Bill_O_Colname) Then
                                                    BillBudgetSignData.Item(Bill_O_Colname) = TBILL_C_GrandChildNode.InnerText
                                                End If
                                            Else
                                                ' With outgo nodes, content still feeds the budget
                                                ' row when the handler table drives the budget, and
                                                ' outgo columns are left to the outgo nodes.
                                                If Budget_Table = "TBILL_HANDLER" Then
                                                    Dim Bill_O_Colname As String = ""
                                                    Bill_O_Colname = TBILL_C_GrandChildNode.LocalName.Trim.ToUpper.Replace("BILLC_", "BILLB_")
                                                    If TBILL_BUDGET_DS.Tables(0).Columns.Contains(Bill_O_Colname) Then
                                                        BillBudgetSignData.Item(Bill_O_Colname) = TBILL_C_GrandChildNode.InnerText
                                                    End If
                                                End If

                                            End If
                                            ' Amounts are summed from the node text, and
                                            ' Convert.ToDecimal throws on empty or non-numeric
                                            ' text, which aborts the submit through the Catch.
                                            ' Without outgo or item nodes, the content amount also
                                            ' counts toward those totals, so the sums compared
                                            ' later agree.
                                            If drTable.ColumnName = "BILLC_AMOUNT" Then
                                                mount_HandSum += Convert.ToDecimal(TBILL_C_GrandChildNode.InnerText)
                                                If bool_Outgo = False Then mount_OutgoSum += Convert.ToDecimal(TBILL_C_GrandChildNode.InnerText)
                                                If bool_Item = False Then mount_ItemSum += Convert.ToDecimal(TBILL_C_GrandChildNode.InnerText)
                                            End If

                                            ' Bill id, user, department, project and handler date
                                            ' are first copied from the node, then overwritten
                                            ' here with the header's values or today's date on
                                            ' every row this node feeds. Exit For then moves on to
                                            ' the next column.
                                            If drTable.ColumnName = "BILLC_BILL_ID" Then
                                                BillConTentSignData.Item(drTable.ColumnName) = BillID
                                                BillHandlerSignData.Item("BILLH_BILL_ID") = BillID
                                                If bool_Outgo = False Then
                                                    BillOutgoSignData.Item("BILLO_BILL_ID") = BillID

                                                    BillBudgetSignData.Item("BILLB_BILL_ID") = BillID
                                                    ' BILLB_IS_LOAN carries the header's BILL_IS_LOAN
                                                    ' flag into the budget row.
                                                    BillBudgetSignData.Item("BILLB_IS_LOAN") = BillLoan

                                                Else
                                                    If Budget_Table = "TBILL_HANDLER" Then
                                                        BillBudgetSignData.Item("BILLB_BILL_ID") = BillID
                                                        BillBudgetSignData.Item("BILLB_IS_LOAN") = BillLoan
                                                    End If
                                                End If

                                                Exit For
                                            End If

                                            If drTable.ColumnName = "BILLC_USER" Then
                                                BillConTentSignData.Item(drTable.ColumnName) = userid
                                                BillHandlerSignData.Item("BILLH_USER") = userid
                                                If bool_Outgo = False Then
                                                    BillOutgoSignData.Item("BILLO_USER") = userid
                                                    BillBudgetSignData.Item("BILLB_USER") = userid
                                                Else
                                                    If Budget_Table = "TBILL_HANDLER" Then
                                                        BillBudgetSignData.Item("BILLB_USER") = userid
                                                    End If
                                                End If

                                                Exit For
                                            End If

                                            If drTable.ColumnName = "BILLC_DEPARTMENT" Then
                                                BillConTentSignData.Item(drTable.ColumnName) = user_dept
                                                BillHandlerSignData.Item("BILLH_DEPARTMENT") = user_dept
                                                If bool_Outgo = False Then
                                                    BillOutgoSignData.Item("BILLO_DEPARTMENT") = user_dept
                                                    BillBudgetSignData.Item("BILLB_DEPARTMENT") = user_dept
                                                Else
                                                    If Budget_Table = "TBILL_HANDLER" Then
                                                        BillBudgetSignData.Item("BILLB_DEPARTMENT") = user_dept
                                                    End If
                                                End If

                                                Exit For
                                            End If
                                            If drTable.ColumnName = "BILLC_PROJECT" Then
                                                BillConTentSignData.Item(drTable.ColumnName) = user_prj
                                                BillHandlerSignData.Item("BILLH_PROJECT") = user_prj
                                                If bool_Outgo = False Then

                                                    BillOutgoSignData.Item("BILLO_PROJECT") = user_prj
                                                    BillBudgetSignData.Item("BILLB_PROJECT") = user_prj
                                                Else
                                                    If Budget_Table = "TBILL_HANDLER" Then
                                                        BillBudgetSignData.Item("BILLB_PROJECT") = user_prj
                                                    End If
                                                End If

                                                Exit For
                                            End If

                                            If drTable.ColumnName = "BILLC_HANDLER_DATE" Then
                                                BillConTentSignData.Item(drTable.ColumnName) = Date.Today
                                                BillHandlerSignData.Item("BILLH_HANDLER_DATE") = Date.Today
                                                If bool_Outgo = False Then
                                                    BillOutgoSignData.Item("BILLO_HANDLER_DATE") = Date.Today
                                                    BillBudgetSignData.Item("BILLB_HANDLER_DATE") = Date.Today
                                                Else
                                                    If Budget_Table = "TBILL_HANDLER" Then
                                                        BillBudgetSignData.Item("BILLB_HANDLER_DATE") = Date.Today
                                                    End If
                                                End If

                                                Exit For
                                            End If

                                            '如果是呈报预算执行
                                            If drTable.ColumnName = "BILLC_SUBJECT_FEE" Then
                                                '需要将子费用转换成子科目插入
                                                If bool_Outgo = False And Budget_Table = "TBILL_HANDLER" Then
                                                    ' A non-blank fee is mapped to its sub-budget
                                                    ' through TSUBJECT_FEE. An unknown fee stores an
                                                    ' empty sub-budget and adds GetSubBudget's message
                                                    ' to TipMessage, but isSuccess is not changed.
                                                    If TBILL_C_GrandChildNode.InnerText.Trim <> "" Then
                                                        Dim errmsg As String = ""
                                                        Dim subfee As String = GetSubBudget(SysParams, TBILL_C_GrandChildNode.InnerText, errmsg, G_WS)

                                                        BillBudgetSignData.Item("BILLB_SUBJECT_BUDGET") = subfee
                                                        ' The budget-data id is computed from the
                                                        ' sub-budget, the budget date, and the header's
                                                        ' department, project and user.
                                                        BillBudgetSignData.Item("BILLB_BUDGET_DATA_ID") = GetBudgetIDs(SysParams, subfee, MISC_TODAY, user_dept, user_prj, userid)
                                                        TipMessage += errmsg
                                                    End If

                                                End If


                                            End If


                                        End If
                                    Next
                                Next
                                ' On an audit adjustment, the accumulated currency amount is added
                                ' to the current one, and the sum is copied to the handler row and
                                ' to whichever outgo and budget rows this node feeds. Example:
                                ' BILLC_CURR_AMOUNT 300 and BILLC_ACC_CURR_AMOUNT 50 give 350 in
                                ' each.
                                If AuditSubmit = True Then
                                    BillConTentSignData.Item("BILLC_CURR_AMOUNT") = Convert.ToDecimal(BillConTentSignData.Item("BILLC_CURR_AMOUNT")) + Convert.ToDecimal(BillConTentSignData.Item("BILLC_ACC_CURR_AMOUNT"))
                                    BillHandlerSignData.Item("BILLH_CURR_AMOUNT") = Convert.ToDecimal(BillConTentSignData.Item("BILLC_CURR_AMOUNT"))
                                    If bool_Outgo = False Then
                                        BillOutgoSignData.Item("BILLO_CURR_AMOUNT") = Convert.ToDecimal(BillConTentSignData.Item("BILLC_CURR_AMOUNT"))
                                        BillBudgetSignData.Item("BILLB_CURR_AMOUNT") = Convert.ToDecimal(BillConTentSignData.Item("BILLC_CURR_AMOUNT"))
                                    Else
                                        If Budget_Table = "TBILL_HANDLER" Then
                                            BillBudgetSignData.Item("BILLB_CURR_AMOUNT") = Convert.ToDecimal(BillConTentSignData.Item("BILLC_CURR_AMOUNT"))
                                        End If
                                    End If
                                End If
                                '加入单据明细的数据
                                BillContentDs.Tables(0).Rows.Add(BillConTentSignData)
                                '加入申请表信息
                                BillHandlerDs.Tables(0).Rows.Add(BillHandlerSignData)
                                If bool_Outgo = False Then
                                    TBILL_OUTGO_DS.Tables(0).Rows.Add(BillOutgoSignData)
                                    ' The Then branch is empty, so the budget row is added only in
                                    ' the Else case. With BILL_IS_APPLY Y, the condition reduces
                                    ' to BILL_IS_LOAN N or HSS_APPLY_BUDGET not Y. Example: an
                                    ' apply bill with loan Y on a system whose HSS_APPLY_BUDGET is
                                    ' Y gets a budget row; the same bill with loan N does not; a
                                    ' bill whose apply flag is not Y gets one.
                                    If (BillApply.ToUpper.Trim = "Y") AndAlso (BillApply.ToUpper.Trim <> "Y" OrElse BillLoan.ToUpper.Trim = "N" OrElse HssDS.Tables(0).Rows(0).Item("HSS_APPLY_BUDGET").ToString.Trim.ToUpper <> "Y") Then
                                    Else
                                        '加入预算控制信息
                                        TBILL_BUDGET_DS.Tables(0).Rows.Add(BillBudgetSignData)
                                    End If
                                Else
                                    If Budget_Table = "TBILL_HANDLER" Then
                                        ' The same apply-bill rule is used when outgo nodes exist
                                        ' and the handler table drives the budget.
                                        If (BillApply.ToUpper.Trim = "Y") AndAlso (BillApply.ToUpper.Trim <> "Y" OrElse BillLoan.ToUpper.Trim = "N" OrElse HssDS.Tables(0).Rows(0).Item("HSS_APPLY_BUDGET").ToString.Trim.ToUpper <> "Y") Then
                                        Else
                                            '加入预算控制信息
                                            TBILL_BUDGET_DS.Tables(0).Rows.Add(BillBudgetSignData)
                                        End If
                                    End If
                                End If

                            Case "TBILL_OUTGO"

                                ' An outgo node gets fresh outgo and budget rows, replacing
                                ' whatever a content node left in these variables.
                                BillOutgoSignData = TBILL_OUTGO_DS.Tables(0).NewRow

                                '保存预算执行表（TBUDGET_EXECUTE）数据
                                BillBudgetSignData = TBILL_BUDGET_DS.Tables(0).NewRow

                                For Each drTable As DataColumn In TBILL_OUTGO_DS.Tables(0).Columns
                                    For Each TBILL_C_GrandChildNode As XmlNode In TBILL_CHILD_NODE.ChildNodes
                                        If TBILL_C_GrandChildNode.LocalName.Trim.ToUpper = drTable.ColumnName.Trim.ToUpper Then
                                            BillOutgoSignData.Item(drTable.ColumnName) = TBILL_C_GrandChildNode.InnerText
                                            ' When TBILL_OUTGO drives the budget, each matched
                                            ' outgo column is also copied to the column of the
                                            ' same name with the BILLB_ prefix.
                                            If Budget_Table = "TBILL_OUTGO" Then
                                                Dim Bill_O_Colname As String = ""
                                                Bill_O_Colname = TBILL_C_GrandChildNode.LocalName.Trim.ToUpper.Replace("BILLO_", "BILLB_")
                                                BillBudgetSignData.Item(Bill_O_Colname) = TBILL_C_GrandChildNode.InnerText
                                            End If


                                            If drTable.ColumnName = "BILLO_AMOUNT" Then
                                                mount_OutgoSum += Convert.ToDecimal(TBILL_C_GrandChildNode.InnerText)
                                            End If
                                            ' Bill id and user are always forced to the header's
                                            ' values, and Exit For ends the scan for that column.
                                            If drTable.ColumnName = "BILLO_BILL_ID" Then
                                                BillOutgoSignData.Item(drTable.ColumnName) = BillID
                                                If Budget_Table = "TBILL_OUTGO" Then
                                                    BillBudgetSignData.Item("BILLB_BILL_ID") = BillID
                                                    BillBudgetSignData.Item("BILLB_IS_LOAN") = BillLoan
                                                End If
                                                Exit For
                                            End If

                                            If drTable.ColumnName = "BILLO_USER" Then
                                                BillOutgoSignData.Item(drTable.ColumnName) = userid
                                                If Budget_Table = "TBILL_OUTGO" Then
                                                    BillBudgetSignData.Item("BILLB_USER") = userid
                                                End If


                                                Exit For
                                            End If

                                            ' Department and project fall back to the header's
                                            ' values only when the node is blank, so an outgo line
                                            ' may charge another department or project.
                                            If drTable.ColumnName = "BILLO_DEPARTMENT" AndAlso TBILL_C_GrandChildNode.InnerText.Trim = "" Then
                                                BillOutgoSignData.Item(drTable.ColumnName) = user_dept
                                                If Budget_Table = "TBILL_OUTGO" Then
                                                    BillBudgetSignData.Item("BILLB_DEPARTMENT") = user_dept
                                                End If
                                                Exit For
                                            End If
                                            If drTable.ColumnName = "BILLO_PROJECT" AndAlso TBILL_C_GrandChildNode.InnerText.Trim = "" Then
                                                BillOutgoSignData.Item(drTable.ColumnName) = user_prj
                                                If Budget_Table = "TBILL_OUTGO" Then
                                                    BillBudgetSignData.Item("BILLB_PROJECT") = user_prj
                                                End If
                                                Exit For
                                            End If


                                            If drTable.ColumnName = "BILLO_HANDLER_DATE" Then
                                                BillOutgoSignData.Item(drTable.ColumnName) = Date.Today
                                                If Budget_Table = "TBILL_OUTGO" Then
                                                    BillBudgetSignData.Item("BILLB_HANDLER_DATE") = Date.Today
                                                End If
                                                Exit For
                                            End If
                                            ' The sub-budget is resolved here, and the budget-data
                                            ' id after the column loop, once department, project
                                            ' and user are all known.
                                            If drTable.ColumnName = "BILLO_SUBJECT_FEE" Then
                                                '需要将子费用转换成子科目插入
                                                If TBILL_C_GrandChildNode.InnerText.Trim <> "" AndAlso Budget_Table = "TBILL_OUTGO" Then
                                                    Dim errmsg As String = ""
                                                    Dim subfee As String = GetSubBudget(SysParams, TBILL_C_GrandChildNode.InnerText, errmsg, G_WS)

                                                    BillBudgetSignData.Item("BILLB_SUBJECT_BUDGET") = subfee
                                                    TipMessage += errmsg
                                                End If
                                            End If
                                        End If
                                    Next
                                Next
                                ' The budget row is added only when TBILL_OUTGO drives the budget;
                                ' the outgo row is always added.
                                If Budget_Table = "TBILL_OUTGO" Then
                                    ' Department, project and user are read from the budget row,
                                    ' so an outgo line's own department or project is used when it
                                    ' gives one.
                                    BillBudgetSignData.Item("BILLB_BUDGET_DATA_ID") = GetBudgetIDs(SysParams, BillBudgetSignData.Item("BILLB_SUBJECT_BUDGET").ToString.Trim, MISC_TODAY, BillBudgetSignData.Item("BILLB_DEPARTMENT").ToString.Trim, BillBudgetSignData.Item("BILLB_PROJECT").ToString.Trim, BillBudgetSignData.Item("BILLB_USER").ToString.Trim)
                                    TBILL_BUDGET_DS.Tables(0).Rows.Add(BillBudgetSignData)
                                End If

                                TBILL_OUTGO_DS.Tables(0).Rows.Add(BillOutgoSignData)
                            Case "TBILL_ITEM"
                                ' Item rows are copied as given, with only the bill id forced, and
                                ' their amounts feed mount_ItemSum. This case has no Exit For, so
                                ' all nodes are scanned for each column.
                                Dim BillItemSignData As DataRow = TBILL_ITEM_DS.Tables(0).NewRow
                                For Each drTable As DataColumn In TBILL_ITEM_DS.Tables(0).Columns
                                    For Each TBILL_C_GrandChildNode As XmlNode In TBILL_CHILD_NODE.ChildNodes
                                        If TBILL_C_GrandChildNode.LocalName.Trim.ToUpper = drTable.ColumnName.Trim.ToUpper Then
                                            BillItemSignData.Item(drTable.ColumnName) = TBILL_C_GrandChildNode.InnerText
                                            If drTable.ColumnName = "BILLI_AMOUNT" Then
                                                mount_ItemSum += Convert.ToDecimal(TBILL_C_GrandChildNode.InnerText)
                                            End If
                                            If drTable.ColumnName = "BILLI_BILL_ID" Then
                                                BillItemSignData.Item(drTable.ColumnName) = BillID
                                            End If
                                        End If
                                    Next
                                Next
                                TBILL_ITEM_DS.Tables(0).Rows.Add(BillItemSignData)
                            Case "TBILL_LOAN"

                                ' A loan node yields a loan row, plus a budget row when the system
                                ' uses loan offsetting.
                                Dim BillLoanSignData As DataRow = TBILL_LOAN_DS.Tables(0).NewRow
                                BillOutgoSignData = TBILL_OUTGO_DS.Tables(0).NewRow

                                '保存预算执行表（TBUDGET_EXECUTE）数据
                                BillBudgetSignData = TBILL_BUDGET_DS.Tables(0).NewRow
                                For Each drTable As DataColumn In TBILL_LOAN_DS.Tables(0).Columns
                                    For Each TBILL_C_GrandChildNode As XmlNode In TBILL_CHILD_NODE.ChildNodes
                                        If TBILL_C_GrandChildNode.LocalName.Trim.ToUpper = drTable.ColumnName.Trim.ToUpper Then
                                            BillLoanSignData.Item(drTable.ColumnName) = TBILL_C_GrandChildNode.InnerText
                                            ' In loan-offset mode, BILLL_ columns map to BILLB_
                                            ' columns, but only where the budget table has them.
                                            If bootb_Loan = True Then
                                                Dim Bill_O_Colname As String = ""
                                                Bill_O_Colname = TBILL_C_GrandChildNode.LocalName.Trim.ToUpper.Replace("BILLL_", "BILLB_")
                                                If TBILL_BUDGET_DS.Tables(0).Columns.Contains(Bill_O_Colname) Then
                                                    BillBudgetSignData.Item(Bill_O_Colname) = TBILL_C_GrandChildNode.InnerText
                                                End If
                                            End If


                                            ' Loan amounts build mount_LoanHandSum, which takes
                                            ' the place of the content total when the payee amount
                                            ' is derived and in the final loan check.
                                            If drTable.ColumnName = "BILLL_AMOUNT" Then
                                                mount_LoanHandSum += Convert.ToDecimal(TBILL_C_GrandChildNode.InnerText)
                                            End If

                                            If drTable.ColumnName = "BILLL_BILL_ID" Then
                                                BillLoanSignData.Item(drTable.ColumnName) = BillID
                                                If bootb_Loan = True Then
                                                    BillBudgetSignData.Item("BILLB_BILL_ID") = BillID
                                                    BillBudgetSignData.Item("BILLB_IS_LOAN") = BillLoan
                                                End If
                                                Exit For
                                            End If

                                            If drTable.ColumnName = "BILLL_USER" Then
                                                BillLoanSignData.Item(drTable.ColumnName) = userid
                                                If bootb_Loan = True Then
                                                    BillBudgetSignData.Item("BILLB_USER") = userid
                                                End If

                                                Exit For
                                            End If

                                            If drTable.ColumnName = "BILLL_DEPARTMENT" AndAlso TBILL_C_GrandChildNode.InnerText.Trim = "" Then
                                                BillLoanSignData.Item(drTable.ColumnName) = user_dept
                                                If bootb_Loan = True Then
                                                    BillBudgetSignData.Item("BILLB_DEPARTMENT") = user_dept
                                                End If
                                                Exit For
                                            End If
                                            If drTable.ColumnName = "BILLL_PROJECT" AndAlso TBILL_C_GrandChildNode.InnerText.Trim = "" Then
                                                BillLoanSignData.Item(drTable.ColumnName) = user_prj
                                                If bootb_Loan = True Then
                                                    BillBudgetSignData.Item("BILLB_PROJECT") = user_prj
                                                End If
                                                Exit For
                                            End If

                                            If drTable.ColumnName = "BILLL_HANDLER_DATE" Then
                                                BillLoanSignData.Item(drTable.ColumnName) = Date.Today
                                                If bootb_Loan = True Then
                                                    BillBudgetSignData.Item("BILLB_HANDLER_DATE") = Date.Today
                                                End If

                                                Exit For
                                            End If

                                            If drTable.ColumnName = "BILLL_SUBJECT_FEE" Then
                                                '需要将子费用转换成子科目插入
                                                If bootb_Loan = True Then
                                                    Dim errmsg As String = ""

                                                    Dim subfee As String = GetSubBudget(SysParams, TBILL_C_GrandChildNode.InnerText, errmsg, G_WS)
                                                    BillBudgetSignData.Item("BILLB_SUBJECT_BUDGET") = subfee
                                                    BillBudgetSignData.Item("BILLB_BUDGET_DATA_ID") = GetBudgetIDs(SysParams, subfee, MISC_TODAY, user_dept, user_prj, userid)
                                                    TipMessage += errmsg

                                                End If

                                            End If

                                        End If
                                    Next
                                Next
                                ' An audit adjustment adds BILLL_ACC_CURR_AMOUNT into
                                ' BILLL_CURR_AMOUNT, as it does for content rows.
                                If AuditSubmit = True Then
                                    BillLoanSignData.Item("BILLL_CURR_AMOUNT") = Convert.ToDecimal(BillLoanSignData.Item("BILLL_CURR_AMOUNT")) + Convert.ToDecimal(BillLoanSignData.Item("BILLL_ACC_CURR_AMOUNT"))
                                End If
                                TBILL_LOAN_DS.Tables(0).Rows.Add(BillLoanSignData)

                                If bootb_Loan = True Then
                                    TBILL_BUDGET_DS.Tables(0).Rows.Add(BillBudgetSignData)
                                End If
                            Case "TBILL_INCOME"
                                ' Income rows are copied with the bill id forced. The
                                ' BILL_INCOME_AMOUNT values are totalled for the income check at
                                ' the end, and an audit adjustment adds the accumulated amount
                                ' into the current one.
                                Dim BillIncomeSignData As DataRow = TBILL_INCOME_DS.Tables(0).NewRow
                                For Each drTable As DataColumn In TBILL_INCOME_DS.Tables(0).Columns
                                    For Each TBILL_C_GrandChildNode As XmlNode In TBILL_CHILD_NODE.ChildNodes
                                        If TBILL_C_GrandChildNode.LocalName.Trim.ToUpper = drTable.ColumnName.Trim.ToUpper Then
                                            BillIncomeSignData.Item(drTable.ColumnName) = TBILL_C_GrandChildNode.InnerText
                                            If drTable.ColumnName = "BILL_INCOME_AMOUNT" Then
                                                mount_IncomeSum += Convert.ToDecimal(TBILL_C_GrandChildNode.InnerText)
                                            End If
                                            If drTable.ColumnName = "BILL_INCOME_BILL_ID" Then
                                                BillIncomeSignData.Item(drTable.ColumnName) = BillID
                                                Exit For
                                            End If
                                        End If
                                    Next
                                Next
                                If AuditSubmit = True Then
                                    BillIncomeSignData.Item("BILL_INCOME_CURR_AMOUNT") = Convert.ToDecimal(BillIncomeSignData.Item("BILL_INCOME_CURR_AMOUNT")) + Convert.ToDecimal(BillIncomeSignData.Item("BILL_INCOME_ACC_CURR_AMOUNT"))
                                End If
                                TBILL_INCOME_DS.Tables(0).Rows.Add(BillIncomeSignData)
                        End Select
                    Next

                    '不能没有费用啊.
                    If bool_Item = False AndAlso bool_Income = False Then
                        ' Without item or income nodes, a payee row is derived, except for T-OA
                        ' and T-B forms and the AUTO sign type. The payable amount is the content
                        ' total, or the loan total when loan nodes exist, minus the offset total.
                        ' Example: content 1000 and offsets 400 give 600; offsets of 1200 give
                        ' -200, which fails with 01.002.00023.
                        If FormType.ToUpper <> "T-OA" AndAlso FormType.ToUpper <> "T-B" AndAlso BILL_SIGN_TYPE.ToUpper <> "AUTO" Then
                            If bool_Loan = False Then
                                mount_ItemSum = mount_HandSum - mount_LoanSum
                            Else
                                mount_ItemSum = mount_LoanHandSum - mount_LoanSum
                            End If

                            If mount_ItemSum < 0 Then
                                TipMessage += ResourceCenter.ReadErrorMessage(SysParams, "01.002.00023") & vbCrLf
                                isSuccess = False
                            End If
                            Dim local_Curr As String = "" '获取本位币
                            local_Curr = GetLocalCurr(SysParams, G_WS)
                            ' GetUserBank replaces the item dataset with at most one row, paid to
                            ' the user's default account. With no such account the dataset is
                            ' empty, and that fails the submit only when there is something to
                            ' pay.
                            TBILL_ITEM_DS = GetUserBank(SysParams, userid, BillID, mount_ItemSum, local_Curr, 1, mount_ItemSum, G_WS)
                            If mount_ItemSum > 0 AndAlso TBILL_ITEM_DS.Tables(0).Rows.Count = 0 Then
                                TipMessage += ResourceCenter.ReadErrorMessage(SysParams, "01.002.00009") & vbCrLf '"无收款人信息！"
                                isSuccess = False

                            End If

                        End If

                    End If

                    '加入单据明细的数据
                    BillDS.Tables.Add(BillContentDs.Tables(0).Copy())

                    ' Together with the header and content copies added before, BillDS ends up
                    ' with tables in this order: header, content, handler, outgo, budget, item and
                    ' loan. The income table follows only when income nodes exist, and then come
                    ' the attachment and loan-pay temp tables added by SetAtt and SetLoanPay.
                    ' Callers that read tables by index must allow for the optional income table.
                    BillDS.Tables.Add(BillHandlerDs.Tables(0).Copy())
                    BillDS.Tables.Add(TBILL_OUTGO_DS.Tables(0).Copy())
                    BillDS.Tables.Add(TBILL_BUDGET_DS.Tables(0).Copy())
                    BillDS.Tables.Add(TBILL_ITEM_DS.Tables(0).Copy())
                    BillDS.Tables.Add(TBILL_LOAN_DS.Tables(0).Copy())
                    If bool_Income = True Then
                        BillDS.Tables.Add(TBILL_INCOME_DS.Tables(0).Copy())
                    End If
                    '如果是T-OA单，可以不输入
                    If FormType.ToUpper <> "T-OA" AndAlso FormType.ToUpper <> "T-B" Then
                        ' Other forms need a non-zero content total unless loan or income nodes
                        ' carry the amount; otherwise the submit fails with error 01.002.00012.
                        If mount_HandSum = 0 AndAlso bool_Loan = False AndAlso bool_Income = False Then
                            '没有费用明细
                            TipMessage += ResourceCenter.ReadErrorMessage(SysParams, "01.002.00012") & vbCrLf
                            isSuccess = False
                        Else
                            If bool_Income = False Then
                                If bootb_Budget = True Then
                                    ' BudgetControlJudge runs only under budget control, only for
                                    ' bills without income nodes, and only when the system asks
                                    ' for it at this stage: HSS_SUBMIT_MSG on a normal submit,
                                    ' HSS_ACCOUNT_MSG on an audit adjustment. It is given only the
                                    ' bill id, not the rows built above.
                                    If (HssDS.Tables(0).Rows(0).Item("HSS_SUBMIT_MSG").ToString.Trim.ToUpper = "Y" AndAlso AuditSubmit = False) OrElse (HssDS.Tables(0).Rows(0).Item("HSS_ACCOUNT_MSG").ToString.Trim.ToUpper = "Y" AndAlso AuditSubmit = True) Then
                                        Dim boo_BudgetCon As New BudgetControl
                                        Dim result As Boolean
                                        Dim ErrMsg As String = ""
                                        result = boo_BudgetCon.BudgetControlJudge(SysParams, BillID, ErrMsg, G_WS)
                                        ' The judge can only turn a passing result into a failure,
                                        ' and its message is appended in either case.
                                        If isSuccess = True Then
                                            isSuccess = result
                                        End If
                                        TipMessage += ErrMsg
                                    End If
                                End If
                            End If
                        End If
                    End If

                    ' Rows are written only when the caller confirms and every check so far has
                    ' passed.
                    If confirm = True AndAlso isSuccess = True Then
                        ' A T-C bill whose payable total is zero is marked as paid and output at
                        ' once.
                        If BillType.Trim.ToUpper = "T-C" AndAlso mount_ItemSum = 0 Then
                            ' These edits come after the header copy was added to BillDS, so they
                            ' reach the database but not the returned table.
                            MainBillDS.Tables(0).Rows(0).BeginEdit()
                            MainBillDS.Tables(0).Rows(0).Item("BILL_IF_PAY") = "Y"
                            MainBillDS.Tables(0).Rows(0).Item("BILL_IF_OUTPUT") = "Y"
                            MainBillDS.Tables(0).Rows(0).EndEdit()
                        End If

                        ' The header already exists, so it is written back with CommonManipulate,
                        ' while child rows go through AddNew. The budget dataset is returned in
                        ' BillDS but is not among the datasets written here.
                        AppDB.CommonManipulate(SysParams, MainBillDS)
                        AppDB.AddNew(SysParams, BillContentDs, G_WS)
                        AppDB.AddNew(SysParams, BillHandlerDs, G_WS)
                        AppDB.AddNew(SysParams, TBILL_OUTGO_DS, G_WS)
                        AppDB.AddNew(SysParams, TBILL_ITEM_DS, G_WS)
                        AppDB.AddNew(SysParams, TBILL_LOAN_DS, G_WS)
                        If bool_Income = True Then
                            AppDB.AddNew(SysParams, TBILL_INCOME_DS, G_WS)
                        End If

                    End If

                    '更新附件的数据
                    If confirm = True AndAlso isSuccess = True AndAlso AuditSubmit = False AndAlso bool_Income = False Then
                        ' Attachments move out of the temp table only on a confirmed, successful
                        ' submit that is neither an audit adjustment nor an income bill. Otherwise
                        ' SetAtt only adds the temp rows to BillDS.
                        SetAtt(SysParams, BillID, BillDS, True, G_WS)
                    Else
                        SetAtt(SysParams, BillID, BillDS, False, G_WS)
                    End If


                    '更新冲借款的数据
                    If confirm = True AndAlso isSuccess = True AndAlso AuditSubmit = True AndAlso bool_Income = False Then
                        ' Loan-pay rows move only on a confirmed, successful audit adjustment of a
                        ' bill without income nodes. In every other case the temp rows are only
                        ' copied into BillDS.
                        SetLoanPay(SysParams, BillID, BillDS, True, G_WS)
                    Else
                        SetLoanPay(SysParams, BillID, BillDS, False, G_WS)
                    End If

                End If

                ' These checks run after the rows may already have been written, and a failure
                ' here still reaches BillDel below. With loan nodes, the payable total must equal
                ' the loan total or be zero. Example, without item nodes: loan 500 and offsets 0
                ' give 500, which passes; offsets of 100 give 400, which fails with 01.002.00010.
                If bool_Loan = True Then
                    If mount_ItemSum <> mount_LoanHandSum Then
                        If mount_ItemSum <> 0 Then
                            '冲借款的时候，要么全冲，要么分请款单退
                            TipMessage += ResourceCenter.ReadErrorMessage(SysParams, "01.002.00010") & "<br>"
                            isSuccess = False
                        End If
                    End If
                ElseIf bool_Income = True Then
                    ' An income bill with offsets must have income lines that add up to the offset
                    ' total; without offsets this check is skipped.
                    If mount_LoanSum <> 0 Then
                        '必须等于，明细之和必须等于呈报的金额
                        If mount_IncomeSum <> mount_LoanSum Then
                            TipMessage += ResourceCenter.ReadErrorMessage(SysParams, "01.002.00025") & "<br>"
                            isSuccess = False
                        End If
                    End If
                Else
                    Dim errmsg As String = ""
                    ' All other bills go through SumAmountEquals with the content, outgo, item and
                    ' offset totals.
                    Dim result As Boolean = SumAmountEquals(SysParams, mount_HandSum, mount_OutgoSum, mount_ItemSum, mount_LoanSum, errmsg)
                    If isSuccess = True Then
                        isSuccess = result
                    End If

                    TipMessage += errmsg
                End If
                If isSuccess = True Then
                    ' booBudget is compared with the string Y. Only the outgo dataset is checked,
                    ' which includes the outgo rows derived from content. With no outgo rows,
                    ' nothing is recorded and the bill passes.
                    If booBudget = "Y" Then
                        Dim ExecBeforeDS As DataSet = Nothing
                        If confirm = False Then
                            ' On a check without confirm, the execution rows that already exist
                            ' are remembered, so that only the rows inserted by this check are
                            ' removed afterwards.
                            ExecBeforeDS = AppDB.getDataSet(SysParams, "select BDE_ID from TBUDGET_EXECUTE where BDE_BILL_ID='" & QuoteSql(BillID) & "'", G_WS)
                        End If
                        ' boo_TBUDGET_EXECUTE returns True on an overspend or an error, hence the
                        ' Not. It also assigns its own budget summary to TipMessage, replacing the
                        ' text gathered so far.
                        isSuccess = Not (boo_TBUDGET_EXECUTE(SysParams, TBILL_OUTGO_DS, user_hss, TipMessage, G_WS))
                        If confirm = False AndAlso isSuccess = True Then
                            ' A check without confirm keeps only the execute rows stored before it.
                            Dim ExecDelSql As String = "delete TBUDGET_EXECUTE where BDE_BILL_ID='" & QuoteSql(BillID) & "'"
                            ' Each earlier BDE_ID is excluded from the delete. Example: stored ids
                            ' A and B plus new id C give a statement that removes only C.
                            For Each rowExec As DataRow In ExecBeforeDS.Tables(0).Rows
                                ExecDelSql += " and BDE_ID<>'" & QuoteSql(rowExec.Item("BDE_ID").ToString) & "'"
                            Next
                            AppDB.ExecuteSql(SysParams, ExecDelSql)
                        End If
                    End If
                End If


                ' Any failed check, whether or not confirm was given, removes the whole bill
                ' through BillDel, including the header and child rows stored before this call.
                If isSuccess = False Then
                    BillDel(SysParams, BillID)
                End If

                ' The XML returned to the client carries the header values that were pushed into
                ' it above.
                sXml = xmlDoc.InnerXml
            End If

        Catch ex As Exception
            Dim FunctionName As String = "public DataSet BillSubmit(string[] SysParams, string BillID, bool AuditSubmit, bool confirm, out string TipMessage, out bool isSuccess)"
            ApplicationLog.WriteToFile(SysParams, ex, FunctionName)
            Throw ex
        Finally
            xmlDoc = Nothing
        End Try
        Return BillDS
    End Function
    ''' <summary>
    ''' 控制预算执行表
    ''' </summary>
    Private Function boo_TBUDGET_EXECUTE(ByVal SysParams() As String, ByVal dso As DataSet, ByVal HSS As String, ByRef Msg As String, ByVal G_WS As DBBase.localhost.WebService) As Boolean
        ' Records and checks budget execution for the outgo rows in dso. A first pass inserts
        ' TBUDGET_EXECUTE entries for each outgo row whose fee maps to a sub-budget with active
        ' budget data. A second pass totals the budget per department and project, by year and by
        ' month, and compares it with all execution rows of those years. Returns True when a limit
        ' in mode 1 is exceeded or any error occurs, and Msg receives the per-limit summary.
        Dim result As Boolean = False
        Try
            Dim strFields(,) As String = Nothing
            Dim Fieldnum As Integer = 0
            ' An outgo row is skipped when its fee has no sub-budget in TSUBJECT_FEE, or when no
            ' active positive budget data exists for its fact year and the accounting system HSS.
            If dso.Tables(0).Rows.Count > 0 Then
                Dim dr As DataRow
                Dim strSQL As String
                Dim FactDS As DataSet

                For Each dr In dso.Tables(0).Rows
                    Dim strfee As String = dr.Item("BILLO_SUBJECT_FEE").ToString
                    strSQL = "select SUBJECTF_SUB_BUDGET from TSUBJECT_FEE where SUBJECTF_ID='" & QuoteSql(strfee) & "'"
                    FactDS = AppDB.getDataSet(SysParams, strSQL, G_WS)
                    If FactDS.Tables(0).Rows.Count > 0 Then
                        Dim fee As DataRow = FactDS.Tables(0).Rows(0)
                        Dim budgetFactDs As DataSet = Nothing
                        ' BILLO_FACT_DATE must parse as a date, because its year filters the
                        ' budget data.
                        strSQL = "select BC_OBJECT,BC_ID,BUDGETD_AMOUNT,BUDGETD_DEPARTMENT,BUDGETD_MONTH,BUDGETD_PROJECT,DEPARTMENT_NAME,PROJECT_NAME" & _
                        " from VBUDGET_DATA_NEW" & _
                        " where BUDGETD_HSS='" & QuoteSql(HSS) & "'" & _
                        " and BUDGETD_YEAR=" & Format(CType(dr.Item("BILLO_FACT_DATE").ToString, Date), "yyyy") & _
                        " and BUDGETD_SUBJECT_BUDGET='" & QuoteSql(fee.Item("SUBJECTF_SUB_BUDGET").ToString) & "'" & _
                        " and BUDGETD_AMOUNT>0 and BC_ACTIVE='Y'"
                        budgetFactDs = AppDB.getDataSet(SysParams, strSQL, G_WS)
                        If budgetFactDs.Tables(0).Rows.Count > 0 Then
                            Dim StrDept As String = ""
                            ' Up to four entries are made for each outgo row: department yearly
                            ' (month 0), project yearly, department monthly and project monthly.
                            ' StrDept holds the sub-budgets already used in the current pass. The
                            ' sub-budget is fixed for the outgo row, so only the first matching
                            ' control row of each pass is taken.
                            For Each drcst As DataRow In budgetFactDs.Tables(0).Select("BUDGETD_DEPARTMENT='" & QuoteSql(dr.Item("BILLO_DEPARTMENT").ToString) & "' and BUDGETD_MONTH=0")
                                If drcst.Item("BC_OBJECT").ToString = "DPT" Then
                                    If StrDept.IndexOf(fee.Item("SUBJECTF_SUB_BUDGET").ToString & "|") = -1 Then
                                        StrDept += fee.Item("SUBJECTF_SUB_BUDGET").ToString & "|"
                                        ' ReDim Preserve can grow only the last dimension, so the
                                        ' first index holds the ten fields and the second holds
                                        ' the entry number. Each field is a column name and a
                                        ' value joined by 〓, the form AppDB.AddNewReDim receives.
                                        ReDim Preserve strFields(9, Fieldnum)
                                        strFields(0, Fieldnum) = "BDE_BC_ID〓" & drcst.Item("BC_ID").ToString
                                        strFields(1, Fieldnum) = "BDE_BILL_ID〓" & dr.Item("BILLO_BILL_ID").ToString
                                        strFields(2, Fieldnum) = "BDE_FEE〓" & strfee
                                        strFields(3, Fieldnum) = "BDE_BUDGET〓" & fee.Item("SUBJECTF_SUB_BUDGET").ToString
                                        strFields(4, Fieldnum) = "BDE_AMOUNT〓" & dr.Item("BILLO_AMOUNT").ToString
                                        ' The department entry leaves user and project empty, and
                                        ' the project entries leave user and department empty, so
                                        ' each entry counts against one budget object.
                                        strFields(5, Fieldnum) = "BDE_USER〓"
                                        strFields(6, Fieldnum) = "BDE_DEPARTMENT〓" & dr.Item("BILLO_DEPARTMENT").ToString
                                        strFields(7, Fieldnum) = "BDE_PROJECT〓"
                                        strFields(8, Fieldnum) = "BDE_YEAR〓" & Format(CType(dr.Item("BILLO_FACT_DATE").ToString, Date), "yyyy")
                                        strFields(9, Fieldnum) = "BDE_MONTH〓0"
                                        Fieldnum = Fieldnum + 1
                                    End If

                                End If
                            Next

                            StrDept = ""
                            For Each drcst As DataRow In budgetFactDs.Tables(0).Select("BUDGETD_PROJECT='" & QuoteSql(dr.Item("BILLO_PROJECT").ToString) & "' and BUDGETD_MONTH=0")
                                If drcst.Item("BC_OBJECT").ToString = "PRJ" Then
                                    If StrDept.IndexOf(fee.Item("SUBJECTF_SUB_BUDGET").ToString & "|") = -1 Then
                                        StrDept += fee.Item("SUBJECTF_SUB_BUDGET").ToString & "|"
                                        ReDim Preserve strFields(9, Fieldnum)
                                        strFields(0, Fieldnum) = "BDE_BC_ID〓" & drcst.Item("BC_ID").ToString
                                        strFields(1, Fieldnum) = "BDE_BILL_ID〓" & dr.Item("BILLO_BILL_ID").ToString
                                        strFields(2, Fieldnum) = "BDE_FEE〓" & strfee
                                        strFields(3, Fieldnum) = "BDE_BUDGET〓" & fee.Item("SUBJECTF_SUB_BUDGET").ToString
                                        strFields(4, Fieldnum) = "BDE_AMOUNT〓" & dr.Item("BILLO_AMOUNT").ToString
                                        strFields(5, Fieldnum) = "BDE_USER〓"
                                        strFields(6, Fieldnum) = "BDE_DEPARTMENT〓"
                                        strFields(7, Fieldnum) = "BDE_PROJECT〓" & dr.Item("BILLO_PROJECT").ToString
                                        strFields(8, Fieldnum) = "BDE_YEAR〓" & Format(CType(dr.Item("BILLO_FACT_DATE").ToString, Date), "yyyy")
                                        strFields(9, Fieldnum) = "BDE_MONTH〓0"
                                        Fieldnum = Fieldnum + 1
                                    End If

                                End If
                            Next

                            StrDept = ""
                            For Each drcst As DataRow In budgetFactDs.Tables(0).Select("BUDGETD_DEPARTMENT='" & QuoteSql(dr.Item("BILLO_DEPARTMENT").ToString) & "' and BUDGETD_MONTH>0")
                                If drcst.Item("BC_OBJECT").ToString = "DPT" Then
                                    If StrDept.IndexOf(fee.Item("SUBJECTF_SUB_BUDGET").ToString & "|") = -1 Then
                                        StrDept += fee.Item("SUBJECTF_SUB_BUDGET").ToString & "|"
                                        ReDim Preserve strFields(9, Fieldnum)
                                        strFields(0, Fieldnum) = "BDE_BC_ID〓" & drcst.Item("BC_ID").ToString
                                        strFields(1, Fieldnum) = "BDE_BILL_ID〓" & dr.Item("BILLO_BILL_ID").ToString
                                        strFields(2, Fieldnum) = "BDE_FEE〓" & strfee
                                        strFields(3, Fieldnum) = "BDE_BUDGET〓" & fee.Item("SUBJECTF_SUB_BUDGET").ToString
                                        strFields(4, Fieldnum) = "BDE_AMOUNT〓" & dr.Item("BILLO_AMOUNT").ToString
                                        strFields(5, Fieldnum) = "BDE_USER〓"
                                        strFields(6, Fieldnum) = "BDE_DEPARTMENT〓" & dr.Item("BILLO_DEPARTMENT").ToString
                                        strFields(7, Fieldnum) = "BDE_PROJECT〓"
                                        strFields(8, Fieldnum) = "BDE_YEAR〓" & Format(CType(dr.Item("BILLO_FACT_DATE").ToString, Date), "yyyy")
                                        ' Monthly entries store the month of BILLO_FACT_DATE as a
                                        ' number from 1 to 12; yearly entries store 0.
                                        strFields(9, Fieldnum) = "BDE_MONTH〓" & CInt(Format(CType(dr.Item("BILLO_FACT_DATE").ToString, Date), "MM"))
                                        Fieldnum = Fieldnum + 1
                                    End If

                                End If
                            Next

                            StrDept = ""
                            For Each drcst As DataRow In budgetFactDs.Tables(0).Select("BUDGETD_PROJECT='" & QuoteSql(dr.Item("BILLO_PROJECT").ToString) & "' and BUDGETD_MONTH>0")
                                If drcst.Item("BC_OBJECT").ToString = "PRJ" Then
                                    If StrDept.IndexOf(fee.Item("SUBJECTF_SUB_BUDGET").ToString & "|") = -1 Then
                                        StrDept += fee.Item("SUBJECTF_SUB_BUDGET").ToString & "|"
                                        ReDim Preserve strFields(9, Fieldnum)
                                        strFields(0, Fieldnum) = "BDE_BC_ID〓" & drcst.Item("BC_ID").ToString
                                        strFields(1, Fieldnum) = "BDE_BILL_ID〓" & dr.Item("BILLO_BILL_ID").ToString
                                        strFields(2, Fieldnum) = "BDE_FEE〓" & strfee
                                        strFields(3, Fieldnum) = "BDE_BUDGET〓" & fee.Item("SUBJECTF_SUB_BUDGET").ToString
                                        strFields(4, Fieldnum) = "BDE_AMOUNT〓" & dr.Item("BILLO_AMOUNT").ToString
                                        strFields(5, Fieldnum) = "BDE_USER〓"
                                        strFields(6, Fieldnum) = "BDE_DEPARTMENT〓"
                                        strFields(7, Fieldnum) = "BDE_PROJECT〓" & dr.Item("BILLO_PROJECT").ToString
                                        strFields(8, Fieldnum) = "BDE_YEAR〓" & Format(CType(dr.Item("BILLO_FACT_DATE").ToString, Date), "yyyy")
                                        strFields(9, Fieldnum) = "BDE_MONTH〓" & CInt(Format(CType(dr.Item("BILLO_FACT_DATE").ToString, Date), "MM"))
                                        Fieldnum = Fieldnum + 1
                                    End If

                                End If
                            Next
                        End If
                    End If

                Next
                ' Nothing is inserted when no entry was made. The insert runs before the checks
                ' below, so this bill's amounts are part of the totals read there.
                If Not strFields Is Nothing Then
                    AppDB.AddNewReDim(SysParams, "TBUDGET_EXECUTE", "BDE_ID", strFields, True, G_WS)
                End If
            End If

            Dim msgCst As String = ""
            Dim BudgetMsg As String = ""
            ' Second pass: the budget data for each outgo row is read again, with the mode and
            ' name columns, to build one summary record per row.
            If dso.Tables(0).Rows.Count > 0 Then

                For Each drcst As DataRow In dso.Tables(0).Rows
                    Dim strfee As String = drcst.Item("BILLO_SUBJECT_FEE").ToString
                    Dim strSQL As String = "select SUBJECTF_SUB_BUDGET from TSUBJECT_FEE where SUBJECTF_ID='" & QuoteSql(strfee) & "'"
                    Dim FactDS As DataSet = AppDB.getDataSet(SysParams, strSQL, G_WS)

                    If FactDS.Tables(0).Rows.Count > 0 Then
                        Dim fee As DataRow = FactDS.Tables(0).Rows(0)
                        strSQL = "select BC_OBJECT,BC_ID,BUDGETD_SUBJECT_BUDGET,BUDGETD_AMOUNT,BUDGETD_DEPARTMENT,BUDGETD_MONTH,BUDGETD_PROJECT,DEPARTMENT_NAME,PROJECT_NAME,SUBJECTB_NAME,BC_YEAR_MODE,BC_MONTH_MODE" & _
                        " from VBUDGET_DATA_NEW" & _
                        " where BUDGETD_HSS='" & QuoteSql(HSS) & "'" & _
                        " and BUDGETD_YEAR=" & Format(CType(drcst.Item("BILLO_FACT_DATE").ToString, Date), "yyyy") & _
                        " and BUDGETD_SUBJECT_BUDGET='" & QuoteSql(fee.Item("SUBJECTF_SUB_BUDGET").ToString) & "'" & _
                        " and BUDGETD_AMOUNT>0 and BC_ACTIVE='Y'"
                        Dim budgetFactDs As DataSet = AppDB.getDataSet(SysParams, strSQL, G_WS)
                        '如果有预算控制则进行预算控制
                        If budgetFactDs.Tables(0).Rows.Count > 0 Then
                            Dim BUDGETD_DEPARTMENT As String = ""
                            ' Budget and execution totals are Double, which holds about fifteen
                            ' significant digits, so amounts with cents keep them when compared.
                            Dim BUDGETD_DEPTA As Double = 0
                            Dim BUDGETD_DEPTA_MONTH As String = ""

                            Dim BUDGETD_DEPTA_month2 As Double = 0
                            For Each budgetF As DataRow In budgetFactDs.Tables(0).Select("BUDGETD_DEPARTMENT='" & QuoteSql(drcst.Item("BILLO_DEPARTMENT").ToString) & "' and BUDGETD_MONTH=0")
                                ' Each segment holds year, month (0 for yearly), control mode,
                                ' department or project id, its name, sub-budget and sub-budget
                                ' name; the summed budget is appended as an eighth field.
                                If BUDGETD_DEPARTMENT = "" Then
                                    BUDGETD_DEPARTMENT = Format(CType(drcst.Item("BILLO_FACT_DATE").ToString, Date), "yyyy") & "|0|" & budgetF.Item("BC_YEAR_MODE").ToString & "|" & drcst.Item("BILLO_DEPARTMENT").ToString & "|" & budgetF.Item("DEPARTMENT_NAME").ToString & "|" & budgetF.Item("BUDGETD_SUBJECT_BUDGET").ToString & "|" & budgetF.Item("SUBJECTB_NAME").ToString
                                End If
                                If budgetF.Item("BC_OBJECT").ToString = "DPT" Then
                                    BUDGETD_DEPTA += CType(budgetF.Item("BUDGETD_AMOUNT").ToString, Double)
                                End If
                            Next
                            ' The total counts only DPT control rows, while the leading fields
                            ' come from the first matching row. A total of zero clears the
                            ' segment, and an empty segment is skipped later.
                            If BUDGETD_DEPTA > 0 Then
                                BUDGETD_DEPARTMENT += "|" & CType(BUDGETD_DEPTA, String)
                            Else
                                BUDGETD_DEPARTMENT = ""
                            End If


                            For Each budgetF As DataRow In budgetFactDs.Tables(0).Select("BUDGETD_DEPARTMENT='" & QuoteSql(drcst.Item("BILLO_DEPARTMENT").ToString) & "' and BUDGETD_MONTH=" & CInt(Format(CType(drcst.Item("BILLO_FACT_DATE").ToString, Date), "MM")))
                                If budgetF.Item("BC_OBJECT").ToString = "DPT" Then
                                    If BUDGETD_DEPTA_MONTH = "" Then
                                        BUDGETD_DEPTA_MONTH = Format(CType(drcst.Item("BILLO_FACT_DATE").ToString, Date), "yyyy") & "|" & CInt(Format(CType(drcst.Item("BILLO_FACT_DATE").ToString, Date), "MM")) & "|" & budgetF.Item("BC_MONTH_MODE").ToString & "|" & drcst.Item("BILLO_DEPARTMENT").ToString & "|" & budgetF.Item("DEPARTMENT_NAME").ToString & "|" & budgetF.Item("BUDGETD_SUBJECT_BUDGET").ToString & "|" & budgetF.Item("SUBJECTB_NAME").ToString
                                    End If
                                    BUDGETD_DEPTA_month2 += CType(budgetF.Item("BUDGETD_AMOUNT").ToString, Double)
                                End If
                            Next

                            If BUDGETD_DEPTA_month2 > 0 Then
                                BUDGETD_DEPTA_MONTH += "|" & CType(BUDGETD_DEPTA_month2, String)
                            Else
                                BUDGETD_DEPTA_MONTH = ""
                            End If
                            Dim BUDGETD_PRJA_year As String = ""
                            Dim BUDGETD_PRJA_M As String = ""
                            Dim BUDGETD_PRJA_year2 As Double = 0
                            Dim BUDGETD_PRJA_M2 As Double = 0

                            ' The project segments repeat the department logic, using PRJ control
                            ' rows and the project id and name.
                            For Each budgetF As DataRow In budgetFactDs.Tables(0).Select("BUDGETD_PROJECT='" & QuoteSql(drcst.Item("BILLO_PROJECT").ToString) & "' and BUDGETD_MONTH=0")
                                If budgetF.Item("BC_OBJECT").ToString = "PRJ" Then
                                    If BUDGETD_PRJA_year = "" Then
                                        BUDGETD_PRJA_year = Format(CType(drcst.Item("BILLO_FACT_DATE").ToString, Date), "yyyy") & "|0|" & budgetF.Item("BC_YEAR_MODE").ToString & "|" & drcst.Item("BILLO_PROJECT").ToString & "|" & budgetF.Item("PROJECT_NAME").ToString & "|" & budgetF.Item("BUDGETD_SUBJECT_BUDGET").ToString & "|" & budgetF.Item("SUBJECTB_NAME").ToString
                                    End If
                                    BUDGETD_PRJA_year2 += CType(budgetF.Item("BUDGETD_AMOUNT").ToString, Double)
                                End If
                            Next

                            If BUDGETD_PRJA_year2 > 0 Then
                                BUDGETD_PRJA_year += "|" & CType(BUDGETD_PRJA_year2, String)
                            Else
                                BUDGETD_PRJA_year = ""
                            End If

                            For Each budgetF As DataRow In budgetFactDs.Tables(0).Select("BUDGETD_PROJECT='" & QuoteSql(drcst.Item("BILLO_PROJECT").ToString) & "' and BUDGETD_MONTH=" & CInt(Format(CType(drcst.Item("BILLO_FACT_DATE").ToString, Date), "MM")))
                                If budgetF.Item("BC_OBJECT").ToString = "PRJ" Then
                                    If BUDGETD_PRJA_M = "" Then
                                        BUDGETD_PRJA_M = Format(CType(drcst.Item("BILLO_FACT_DATE").ToString, Date), "yyyy") & "|" & CInt(Format(CType(drcst.Item("BILLO_FACT_DATE").ToString, Date), "MM")) & "|" & budgetF.Item("BC_MONTH_MODE").ToString & "|" & drcst.Item("BILLO_PROJECT").ToString & "|" & budgetF.Item("PROJECT_NAME").ToString & "|" & budgetF.Item("BUDGETD_SUBJECT_BUDGET").ToString & "|" & budgetF.Item("SUBJECTB_NAME").ToString
                                    End If
                                    BUDGETD_PRJA_M2 += CType(budgetF.Item("BUDGETD_AMOUNT").ToString, Double)
                                End If
                            Next
                            If BUDGETD_PRJA_M2 > 0 Then
                                BUDGETD_PRJA_M += "|" & CType(BUDGETD_PRJA_M2, String)
                            Else
                                BUDGETD_PRJA_M = ""
                            End If

                            ' Segments are joined by ◆ in the order department year, department
                            ' month, project year, project month, and each outgo row's record ends
                            ' with ■.
                            BudgetMsg += BUDGETD_DEPARTMENT & "◆" & BUDGETD_DEPTA_MONTH & "◆" & BUDGETD_PRJA_year & "◆" & BUDGETD_PRJA_M & "■"
                        End If
                    End If
                Next

                '匹配

                If BudgetMsg <> "" Then
                    Dim dr As DataRow
                    dr = dso.Tables(0).Rows(0)
                    ' factYears lists the fact year of every outgo row. The first row's year
                    ' appears twice, which an IN list accepts.
                    Dim factYears As String = Format(CType(dr.Item("BILLO_FACT_DATE").ToString, Date), "yyyy")
                    For Each drYear As DataRow In dso.Tables(0).Rows
                        factYears += "," & Format(CType(drYear.Item("BILLO_FACT_DATE").ToString, Date), "yyyy")
                    Next

                    ' Execution rows are read for the fact years of all outgo rows. The
                    ' filters below select within this set.
                    Dim strSQL As String = "SELECT " & _
                    " BDE_ID, BDE_BC_ID, BDE_BILL_ID, BDE_FEE, BDE_BUDGET, BDE_AMOUNT, BDE_USER, BDE_DEPARTMENT, BDE_PROJECT, BDE_YEAR, " & _
                    " BDE_MONTH, BILL_NO, BILL_FLAG" & _
                    " FROM  VBUDGET_EXECUTE" & _
                    " where BDE_YEAR in (" & factYears & ")"
                    Dim TBUDGET_EXECUTEDS As DataSet
                    TBUDGET_EXECUTEDS = AppDB.getDataSet(SysParams, strSQL, G_WS)
                    ' With no execution rows for those years, nothing is checked and result stays
                    ' False.
                    If TBUDGET_EXECUTEDS.Tables(0).Rows.Count > 0 Then
                        ' Each record is split back into its four segments. In each segment, the
                        ' field at index 7 is the budget total appended earlier.
                        Dim B_strRowsBudget() As String = BudgetMsg.Split("■")

                        For Each drBMSG As String In B_strRowsBudget
                            If drBMSG.Trim <> "" Then
                                Dim strRowsBudget() As String = drBMSG.Split("◆") '年，月，部门，项目
                                Dim strYear() As String
                                Dim strDeptMonth() As String
                                Dim strPrjYear() As String = Nothing

                                Dim StrMsgs As String = ""
                                ' An empty segment means no positive budget of that kind, so it is
                                ' neither checked nor reported.
                                StrMsgs = strRowsBudget(0)
                                If StrMsgs.Trim <> "" Then
                                    strYear = StrMsgs.Split("|")
                                    Dim factYear As Double = 0
                                    Dim factMonth As Double = 0
                                    Dim factTempMonth As Double = 0
                                    ' Execution amounts for the same year, month, department and
                                    ' sub-budget are summed: those of CLOSE bills into
                                    ' factTempMonth, the rest into factMonth, and all of them into
                                    ' factYear. afterMonth is the budget left over.
                                    For Each cstF As DataRow In TBUDGET_EXECUTEDS.Tables(0).Select("BDE_YEAR=" & strYear(0) & " and BDE_MONTH=0 and BDE_DEPARTMENT='" & QuoteSql(strYear(3)) & "' and BDE_BUDGET='" & strYear(5) & "'")
                                        If cstF.Item("BILL_FLAG").ToString.ToUpper = "CLOSE" Then
                                            factTempMonth += CType(cstF.Item("BDE_AMOUNT").ToString, Double)
                                        Else
                                            factMonth += CType(cstF.Item("BDE_AMOUNT").ToString, Double)
                                        End If
                                        factYear += CType(cstF.Item("BDE_AMOUNT").ToString, Double)
                                    Next
                                    Dim afterMonth As Double = 0
                                    afterMonth = CType(strYear(7), Double) - factYear
                                    ' Only control mode 1 blocks the bill. Example: a yearly
                                    ' budget of 1000 with 700 already executed and 400 from this
                                    ' bill gives afterMonth -100, so result becomes True. In other
                                    ' modes the shortfall is reported but not enforced.
                                    If strYear(2) = "1" Then
                                        If afterMonth < 0 Then
                                            '"年度预算超额,不能提呈！"
                                            result = True

                                        End If
                                    End If
                                    ' Each checked segment appends its own fields plus the
                                    ' executed total, open total, closed total and remaining
                                    ' amount, followed by ◆. This text is what Msg receives.
                                    msgCst += StrMsgs & "|" & factYear & "|" & factMonth & "|" & factTempMonth & "|" & afterMonth & "◆"
                                End If
                                StrMsgs = strRowsBudget(1)
                                If StrMsgs.Trim <> "" Then
                                    strDeptMonth = StrMsgs.Split("|")
                                    Dim factYear As Double = 0
                                    Dim factMonth As Double = 0
                                    Dim factTempMonth As Double = 0
                                    ' The monthly department check filters on the month held in
                                    ' the segment's second field.
                                    For Each cstF As DataRow In TBUDGET_EXECUTEDS.Tables(0).Select("BDE_YEAR=" & strDeptMonth(0) & " and BDE_MONTH=" & strDeptMonth(1) & " and BDE_DEPARTMENT='" & QuoteSql(strDeptMonth(3)) & "' and BDE_BUDGET='" & strDeptMonth(5) & "'")
                                        If cstF.Item("BILL_FLAG").ToString.ToUpper = "CLOSE" Then
                                            factTempMonth += CType(cstF.Item("BDE_AMOUNT").ToString, Double)
                                        Else
                                            factMonth += CType(cstF.Item("BDE_AMOUNT").ToString, Double)
                                        End If
                                        factYear += CType(cstF.Item("BDE_AMOUNT").ToString, Double)
                                    Next
                                    Dim afterMonth As Double = 0
                                    afterMonth = CType(strDeptMonth(7), Double) - factYear

                                    If strDeptMonth(2) = "1" Then
                                        If afterMonth < 0 Then
                                            result = True
                                        End If
                                    End If
                                    msgCst += StrMsgs & "|" & factYear & "|" & factMonth & "|" & factTempMonth & "|" & afterMonth & "◆"

                                End If

                                StrMsgs = strRowsBudget(2)
                                If StrMsgs.Trim <> "" Then
                                    strPrjYear = StrMsgs.Split("|")
                                    Dim factYear As Double = 0
                                    Dim factMonth As Double = 0
                                    Dim factTempMonth As Double = 0
                                    ' The project segments filter on BDE_PROJECT instead of
                                    ' BDE_DEPARTMENT; otherwise they follow the department checks.
                                    For Each cstF As DataRow In TBUDGET_EXECUTEDS.Tables(0).Select("BDE_YEAR=" & strPrjYear(0) & " and BDE_MONTH=0 and BDE_PROJECT='" & QuoteSql(strPrjYear(3)) & "' and BDE_BUDGET='" & strPrjYear(5) & "'")
                                        If cstF.Item("BILL_FLAG").ToString.ToUpper = "CLOSE" Then
                                            factTempMonth += CType(cstF.Item("BDE_AMOUNT").ToString, Double)
                                        Else
                                            factMonth += CType(cstF.Item("BDE_AMOUNT").ToString, Double)
                                        End If
                                        factYear += CType(cstF.Item("BDE_AMOUNT").ToString, Double)
                                    Next
                                    Dim afterMonth As Double = 0
                                    afterMonth = CType(strPrjYear(7), Double) - factYear
                                    If strPrjYear(2) = "1" Then
                                        If afterMonth < 0 Then
                                            result = True
                                        End If
                                    End If
                                    msgCst += StrMsgs & "|" & factYear & "|" & factMonth & "|" & factTempMonth & "|" & afterMonth & "◆"
                                End If

                                StrMsgs = strRowsBudget(3)
                                If StrMsgs.Trim <> "" Then
                                    Dim strPrjMonthdate() As String = StrMsgs.Split("|")
                                    Dim factYear As Double = 0
                                    Dim factMonth As Double = 0
                                    Dim factTempMonth As Double = 0
                                    For Each cstF As DataRow In TBUDGET_EXECUTEDS.Tables(0).Select("BDE_YEAR=" & strPrjMonthdate(0) & " and BDE_MONTH=" & strPrjMonthdate(1) & " and BDE_PROJECT='" & QuoteSql(strPrjMonthdate(3)) & "' and BDE_BUDGET='" & strPrjMonthdate(5) & "'")
                                        If cstF.Item("BILL_FLAG").ToString.ToUpper = "CLOSE" Then
                                            factTempMonth += CType(cstF.Item("BDE_AMOUNT").ToString, Double)
                                        Else
                                            factMonth += CType(cstF.Item("BDE_AMOUNT").ToString, Double)
                                        End If
                                        factYear += CType(cstF.Item("BDE_AMOUNT").ToString, Double)
                                    Next
                                    Dim afterMonth As Double = 0
                                    afterMonth = CType(strPrjMonthdate(7), Double) - factYear
                                    If strPrjMonthdate(2) = "1" Then
                                        If afterMonth < 0 Then
                                            result = True
                                        End If
                                    End If
                                    msgCst += StrMsgs & "|" & factYear & "|" & factMonth & "|" & factTempMonth & "|" & afterMonth & "◆"
                                End If

                            End If
                        Next
                    End If
                End If
            End If
            ' Msg is assigned rather than appended to, so any text the caller gathered before this
            ' call is replaced.
            Msg = msgCst

        Catch ex As Exception
            ' The exception is shown and not rethrown. Any failure returns True, so the bill
            ' fails this check, and Msg keeps its earlier text.
            modBasic.ShowStandardError(ex, "boo_TBUDGET_EXECUTE")
            result = True
        End Try

        Return result
    End Function
    '判断前台，后台的金额是否相同
    Private Function SumAmountEquals(ByVal sysParams() As String, ByVal HandleSum As Decimal, ByVal OutgoSum As Decimal, ByVal ItemSum As Decimal, ByVal LoanPaySum As Decimal, ByRef ErrMessage As String) As Boolean
        '前台金额不等于后台金额,不能提交！
        ErrMessage = ""
        ' Compares the totals gathered by BillSubmit. The outgo total must equal the content
        ' total, and that check comes first, failing with 01.002.00004. Item plus offset must then
        ' equal the content total, except that an item total of zero is accepted when there are no
        ' offsets. ErrMessage is reset on entry and holds at most one message.
        If OutgoSum <> HandleSum Then
            ErrMessage += ResourceCenter.ReadErrorMessage(sysParams, "01.002.00004") & "<br>"
            Return False
        End If

        ' Example: content 500, outgo 500, items 300 and offsets 200 pass. Items 300 without
        ' offsets fail with 01.002.00005, while items 0 without offsets pass.
        If ItemSum + LoanPaySum <> HandleSum Then
            If LoanPaySum = 0 Then
                '没有冲借款的时候，费用项中的金额必须等于呈报金额
                If ItemSum <> 0 Then
                    ErrMessage += ResourceCenter.ReadErrorMessage(sysParams, "01.002.00005") & "<br>"
                    Return False
                End If

            Else
                '有冲借款，费用项中的金额+冲借款金额必须等于审批金额
                ErrMessage += ResourceCenter.ReadErrorMessage(sysParams, "01.002.00006") & "<br>"
                ' With offsets, any difference fails. Example: content 500, offsets 100 and items
                ' 300 add up to 400, giving error 01.002.00006.
                Return False
            End If

        End If

        Return True
    End Function
    '保存借款支付信息
    Private Sub SetLoanPay(ByVal sysParams() As String, ByVal BillID As String, ByVal BillDS As DataSet, ByVal isChanger As Boolean, ByVal G_WS As DBBase.localhost.WebService)
        ' Always adds a copy of the bill's loan-pay temp rows to BillDS. When isChanger is True
        ' and rows exist, each row is copied into a new TBILL_LOAN_PAY row and the temp row is
        ' marked deleted, and both datasets then go to AppDB.AddNew. The copy for BillDS is taken
        ' before the deletes, so the caller still sees the staged rows.
        Dim LoanPayDs As DataSet
        Dim strSQL As String = "select * from TBILL_LOAN_PAY_TEMP where BILLLP_BILL='" & QuoteSql(BillID) & "'"
        ' GetStruct with a query loads the rows so that they can be edited and saved back.
        LoanPayDs = AppDB.GetStruct(sysParams, "TBILL_LOAN_PAY_TEMP", strSQL)
        BillDS.Tables.Add(LoanPayDs.Tables(0).Copy())
        If isChanger = True Then
            If LoanPayDs.Tables(0).Rows.Count > 0 Then
                Dim BILL_LOAN_PAY_DS As DataSet
                BILL_LOAN_PAY_DS = AppDB.GetStruct(sysParams, "TBILL_LOAN_PAY", "")
                For Each dr As DataRow In LoanPayDs.Tables(0).Rows
                    Dim drcst As DataRow = BILL_LOAN_PAY_DS.Tables(0).NewRow
                    For Each drc As DataColumn In LoanPayDs.Tables(0).Columns
                        ' Values are copied as strings by column name, so TBILL_LOAN_PAY must have
                        ' every column of the temp table; a missing column makes Item throw.
                        drcst.Item(drc.ColumnName) = dr.Item(drc.ColumnName).ToString
                    Next

                    BILL_LOAN_PAY_DS.Tables(0).Rows.Add(drcst)
                    ' Delete on a loaded row only marks it as Deleted, so the loop over Rows is
                    ' not disturbed.
                    dr.Delete()
                Next

                AppDB.AddNew(sysParams, BILL_LOAN_PAY_DS, G_WS)	'添加borrow_pay数据
                AppDB.AddNew(sysParams, LoanPayDs, G_WS)
            End If
        End If
    End Sub
    '保存附件信息
    Private Sub SetAtt(ByVal sysParams() As String, ByVal BillID As String, ByVal BillDS As DataSet, ByVal isChanger As Boolean, ByVal G_WS As DBBase.localhost.WebService)
        ' Follows the same pattern for attachments. The temp rows for the bill are always copied
        ' into BillDS. When isChanger is True, each is copied into a new TBILL_ATTACHMENT row and
        ' marked deleted, and both datasets are saved through CommonManipulate. BILLATT_ID is not
        ' copied, so the new row does not reuse the temp row's id.
        Dim ATT_TEMP_DS As DataSet
        Dim strSQL As String = "select * from TBILL_ATTACHMENT_TEMP where BILLATT_BILL_ID='" & QuoteSql(BillID) & "'"
        ATT_TEMP_DS = AppDB.GetStruct(sysParams, "TBILL_ATTACHMENT_TEMP", strSQL, G_WS)
        BillDS.Tables.Add(ATT_TEMP_DS.Tables(0).Copy())
        If isChanger = True Then
            If ATT_TEMP_DS.Tables(0).Rows.Count > 0 Then
                Dim ATT_DS As DataSet
                ATT_DS = AppDB.GetStruct(sysParams, "TBILL_ATTACHMENT", "")

                For Each dr As DataRow In ATT_TEMP_DS.Tables(0).Rows
                    Dim drcst As DataRow = ATT_DS.Tables(0).NewRow
                    For Each drc As DataColumn In ATT_TEMP_DS.Tables(0).Columns
                        If drc.ColumnName <> "BILLATT_ID" Then
                            drcst.Item(drc.ColumnName) = dr.Item(drc.ColumnName).ToString
                        End If
                    Next

                    ATT_DS.Tables(0).Rows.Add(drcst)
                    dr.Delete()
                Next

                AppDB.CommonManipulate(sysParams, ATT_DS)
                AppDB.CommonManipulate(sysParams, ATT_TEMP_DS)
            End If

        End If
    End Sub
    '得到用户信息
    Private Function GetUserBank(ByVal sysParams() As String, ByVal UserID As String, ByVal BillID As String, ByVal CurrAmount As Decimal, ByVal Curr As String, ByVal CurrRate As Decimal, ByVal Amount As Decimal, ByVal G_WS As DBBase.localhost.WebService) As DataSet
        ' Builds a TBILL_ITEM dataset with one row taken from the user's default bank account,
        ' using the given amounts, currency and rate. With no default account the dataset has no
        ' rows. BillSubmit passes the payable total as both the currency amount and the local
        ' amount, with a rate of 1.
        Dim strSQL As String
        Dim UserBankDS As DataSet

        strSQL = "SELECT * FROM TUSER_BANK where USERB_USER='" & QuoteSql(UserID) & "' and USERB_DEFAULT_ACC='Y'"
        UserBankDS = AppDB.getDataSet(sysParams, strSQL, G_WS)

        Dim ViewBankDS As DataSet = AppDB.GetStruct(sysParams, "TBILL_ITEM", "")
        ' Only the first row is used when several accounts are marked as default.
        If UserBankDS.Tables(0).Rows.Count > 0 Then
            Dim drVB As DataRow = ViewBankDS.Tables(0).NewRow
            drVB.Item("BILLI_BILL_ID") = BillID
            ' The derived payee line is always sequence 1, since it is the only item row on the
            ' bill.
            drVB.Item("BILLI_SEQ") = 1
            drVB.Item("BILLI_TO_NAME") = UserBankDS.Tables(0).Rows(0).Item("USERB_TO_NAME").ToString
            drVB.Item("BILLI_TO_BANK") = UserBankDS.Tables(0).Rows(0).Item("USERB_TO_BANK").ToString
            drVB.Item("BILLI_TO_ACCNO") = UserBankDS.Tables(0).Rows(0).Item("USERB_TO_ACCNO").ToString
            drVB.Item("BILLI_TO_CITY") = UserBankDS.Tables(0).Rows(0).Item("USERB_CITY").ToString

            drVB.Item("BILLI_TO_PROVINCE") = UserBankDS.Tables(0).Rows(0).Item("USERB_PROVINCE").ToString
            drVB.Item("BILLI_BANK_NO") = UserBankDS.Tables(0).Rows(0).Item("USERB_BANK_NO").ToString
            drVB.Item("BILLI_COUNT_NO") = UserBankDS.Tables(0).Rows(0).Item("USERB_COUNT_NO").ToString
            drVB.Item("BILLI_CURR_AMOUNT") = CurrAmount
            drVB.Item("BILLI_CURR") = Curr
            drVB.Item("BILLI_CURR_RATE") = CurrRate
            drVB.Item("BILLI_AMOUNT") = Amount
            ViewBankDS.Tables(0).Rows.Add(drVB)

        End If

        Return ViewBankDS

    End Function
    '获取本位币
    Public Function GetLocalCurr(ByVal sysParams() As String, ByVal G_WS As DBBase.localhost.WebService) As String
        ' Returns the currency marked as local for the site in SysParams(0), or an empty string
        ' when none is set; if several are marked, the first row returned wins.
        Dim DS As DataSet = Nothing

        Dim strSQL As String
        strSQL = "select CURRENCY_ID from TCURRENCY where CURRENCY_LOCAL='Y' and CURRENCY_SITE='" & QuoteSql(sysParams(0)) & "'"
        DS = AppDB.getDataSet(sysParams, strSQL, G_WS)
        If DS.Tables(0).Rows.Count > 0 Then
            Return DS.Tables(0).Rows(0).Item("CURRENCY_ID").ToString
        End If
        Return ""
    End Function

    '获取子预算
    Private Function GetSubBudget(ByVal sysParams() As String, ByVal SubFee As String, ByRef ErrMessage As String, ByVal G_WS As DBBase.localhost.WebService) As String
        ' Maps a fee id to its sub-budget through TSUBJECT_FEE. ErrMessage is reset on each call
        ' and receives error 01.002.00011 when the fee is unknown, in which case the result is
        ' empty; callers append that message to TipMessage.
        ErrMessage = ""
        Dim DS As DataSet = Nothing

        Dim strSQL As String
        strSQL = "select SUBJECTF_SUB_BUDGET from TSUBJECT_FEE where SUBJECTF_ID='" & QuoteSql(SubFee) & "'"
        DS = AppDB.getDataSet(sysParams, strSQL, G_WS)
        If DS.Tables(0).Rows.Count > 0 Then
            Return DS.Tables(0).Rows(0).Item("SUBJECTF_SUB_BUDGET").ToString
        Else
            ErrMessage += ResourceCenter.ReadErrorMessage(sysParams, "01.002.00011") & "<br>"
            Return ""
        End If
    End Function
    ''' <summary>
    ''' 得到预算控制的SUBJECT,主要是PROG
    ''' </summary>
    Private Function GetBudgetIDs(ByVal sysParams() As String, ByVal SubBudget As String, ByVal SubmitDate As DateTime, ByVal dept As String, ByVal prj As String, ByVal per As String) As String
        Dim strreturn As String = ""

        Return strreturn
    End Function

    ''' <summary>
    ''' Doubles each single quote so that a value can sit inside a quoted literal, in SQL text as
    ''' well as in DataTable.Select filters, and turns Nothing into an empty string. Example: a'b
    ''' becomes a''b. Other characters are left unchanged, so the result is meant only for values
    ''' placed between quotes.
    ''' </summary>
    Private Shared Function QuoteSql(ByVal value As String) As String
        If value Is Nothing Then
            Return ""
        End If
        Return value.Replace("'", "''")
    End Function
End Class
