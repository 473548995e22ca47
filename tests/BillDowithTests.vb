Imports BILL_DOWITH
Imports DBCommon
Imports Xunit

' BILLDOWITH against the SQL Server stand-in (db/50_billdowith.sql). Bills are 财务部's (D01); each
' test that checks a budget has a subject of its own, so that the budgets and spending of one test
' never meet those of another.
Module Bills

    ''' <summary>
    ''' Runs a setup or change statement with the parameters of Sys.Params() called with no
    ''' argument, which most tests use.
    ''' </summary>
    Sub Exec(ByVal sql As String)
        DbUtil.ExecuteSql(Sys.Params(), sql)
    End Sub

    ''' <summary>
    ''' Only the first table of the returned DataSet is read, and callers index (0) straight into
    ''' it, so a query that finds nothing throws rather than yielding Nothing.
    ''' </summary>
    Function Rows(ByVal sql As String) As DataRowCollection
        Return DbUtil.GetDataSet(Sys.Params(), sql).Tables(0).Rows
    End Function

    ''' <summary>
    ''' The value is put between quotes, so every key is compared as text; the count is of the rows
    ''' returned by a select *, not a SQL count.
    ''' </summary>
    Function Count(ByVal table As String, ByVal key As String, ByVal value As String) As Integer
        Return Rows("select * from " & table & " where " & key & "='" & value & "'").Count
    End Function

    ' A bill's form XML: the TBILL node and one TBILL_CONTENT node per fee and amount.
    Function BillXml(ByVal dept As String, ByVal user As String, ByVal hss As String, ByVal ParamArray lines() As Object) As String
        ' BILL_ID and BILL_NO are left empty so that BillAdd assigns them. BILL_AMOUNT is always
        ' 1, whatever the lines add up to.
        Dim x As New Text.StringBuilder("<XmlData><SaveTable><TBILL><BILL_ID></BILL_ID><BILL_NO></BILL_NO>")
        x.AppendFormat("<BILL_USER>{0}</BILL_USER><BILL_DEPARTMENT>{1}</BILL_DEPARTMENT><BILL_PROJECT>PJ01</BILL_PROJECT><BILL_HS_SYSTEM>{2}</BILL_HS_SYSTEM>", user, dept, hss)
        x.Append("<BILL_AMOUNT>1</BILL_AMOUNT><BILL_BUDGET_DATE>2024-03-15</BILL_BUDGET_DATE><BILL_BARCODE></BILL_BARCODE></TBILL>")
        ' The ParamArray holds fee and amount pairs and needs an even count: ("TF2", 300, "TF2",
        ' 200) gives two TBILL_CONTENT nodes, with lines(i) as the fee and lines(i + 1) as the
        ' amount.
        For i As Integer = 0 To lines.Length - 1 Step 2
            ' Each content node gets a fresh Guid in "N" format (32 hex digits, no hyphens), so no
            ' two lines of a bill share a BILLC_ID.
            x.AppendFormat("<TBILL_CONTENT><BILLC_ID>{0}</BILLC_ID><BILLC_BILL_ID></BILLC_BILL_ID><BILLC_USER></BILLC_USER><BILLC_DEPARTMENT></BILLC_DEPARTMENT><BILLC_PROJECT></BILLC_PROJECT>", Guid.NewGuid().ToString("N"))
            x.AppendFormat("<BILLC_HANDLER_DATE>2024-03-15</BILLC_HANDLER_DATE><BILLC_SUBJECT_FEE>{0}</BILLC_SUBJECT_FEE><BILLC_FACT_DATE>2024-03-12</BILLC_FACT_DATE>", lines(i))
            ' The {0} placeholder fills both BILLC_AMOUNT and BILLC_CURR_AMOUNT with the same
            ' amount, and the accumulated amount always starts at 0.
            x.AppendFormat("<BILLC_AMOUNT>{0}</BILLC_AMOUNT><BILLC_CURR_AMOUNT>{0}</BILLC_CURR_AMOUNT><BILLC_ACC_CURR_AMOUNT>0</BILLC_ACC_CURR_AMOUNT></TBILL_CONTENT>", lines(i + 1))
        Next
        Return x.Append("</SaveTable></XmlData>").ToString()
    End Function

    ''' <summary>
    ''' BillAdd fills id and saved through ByRef. B1 reads BILL_ID and BILL_NO back out of saved,
    ''' and Submit is given saved as the bill's form. Mode "1" is passed only by the client-server
    ''' test.
    ''' </summary>
    Function Draft(ByVal xml As String, ByRef saved As String, Optional ByVal mode As String = "0") As String
        Dim id As String = ""
        ' "FV01" is what B1 later finds in BILL_TEMPLATE. The id variable starts empty, so BillAdd
        ' makes a new bill.
        BillDowith.BillAdd(Sys.Params(mode), "", xml, "", "FV01", "T-C", id, saved, "", "", "", Nothing)
        Return id
    End Function

    ''' <summary>
    ''' The fourth and fifth flags are fixed at False and True here. The rule tests call BillSubmit
    ''' directly to set them to True/True and True/False. xml is ByRef, so after a submit the
    ''' caller's copy carries the final bill number (B2 checks this).
    ''' </summary>
    Function Submit(ByVal id As String, ByRef xml As String, ByVal booBudget As String, ByRef tip As String, ByRef ok As Boolean, Optional ByVal mode As String = "0") As DataSet
        Return New BillDowith().BillSubmit(Sys.Params(mode), id, xml, False, True, tip, ok, "", "T-C", booBudget, "NEW", "", Nothing)
    End Function

    ' A subject of its own (type 1: by department, roll 0, by year) with a 2024 budget for dept;
    ' each test has its own subject, so that its budgets and spending meet no other test's.
    Sub AddBudget(ByVal subject As String, ByVal fee As String, ByVal rigid As String, ByVal dept As String, ByVal amount As Decimal)
        ' The fee row links the fee to the subject through SUBJECTF_SUB_BUDGET, which is how a
        ' bill line's fee reaches its subject (B2 finds its execution rows under TSB2). The budget
        ' row is month 0, project PJ01, budget BC01 and an empty flag. Even so, B7 gets DPT back
        ' as the flag from GetBudgetData.
        Exec("insert into TSUBJECT_BUDGET (SUBJECTB_ID, SUBJECTB_NAME, SUBJECTB_TYPE, SUBJECTB_RIGID, SUBJECTB_ROLL, SUBJECTB_CONTROL_MODE) values ('" & subject & "', '" & subject & "科目', '1', '" & rigid & "', 0, '3')")
        Exec("insert into TSUBJECT_FEE (SUBJECTF_ID, SUBJECTF_NAME, SUBJECTF_SUB_BUDGET) values ('" & fee & "', '" & fee & "', '" & subject & "')")
        Exec("insert into TBUDGET_DATA (BUDGETD_HSS, BUDGETD_DEPARTMENT, BUDGETD_PROJECT, BUDGETD_YEAR, BUDGETD_MONTH, BUDGETD_SUBJECT_BUDGET, BUDGETD_AMOUNT, BUDGETD_FLAG, BUDGETD_BUDGET) values ('HSS01', '" & dept & "', 'PJ01', 2024, 0, '" & subject & "', " & amount & ", '', 'BC01')")
    End Sub

    ' One DPT budget row of dept for a month of 2024 (0 the year, 13-16 the quarters).
    Sub BudgetRow(ByVal subject As String, ByVal dept As String, ByVal month As Integer, ByVal amount As Decimal)
        ' Unlike AddBudget, this leaves the project and budget columns unset and marks the row
        ' DPT. It inserts only a budget row, with no subject or fee.
        Exec("insert into TBUDGET_DATA (BUDGETD_HSS, BUDGETD_DEPARTMENT, BUDGETD_YEAR, BUDGETD_MONTH, BUDGETD_SUBJECT_BUDGET, BUDGETD_AMOUNT, BUDGETD_FLAG) values ('HSS01', '" & dept & "', 2024, " & month & ", '" & subject & "', " & amount & ", 'DPT')")
    End Sub

    ' A submitted bill (flag NEW) of dept with one stored budget line, as the host stores them.
    Sub BillWithLine(ByVal id As String, ByVal flag As String, ByVal subject As String, ByVal dept As String, ByVal amount As Decimal, Optional ByVal budgetDate As String = "2024-03-15")
        ' Every bill made here is on site S0001, accounting system HSS01 and user U0001. The flag
        ' can also be DFT or CANCEL, and budgetDate lets B7 place bills in other months.
        Exec("insert into TBILL (BILL_ID, BILL_SITE, BILL_HS_SYSTEM, BILL_FLAG, BILL_USER, BILL_DEPARTMENT, BILL_BUDGET_DATE) values ('" & id & "', 'S0001', 'HSS01', '" & flag & "', 'U0001', '" & dept & "', '" & budgetDate & "')")
        ' The line id is the bill id plus "-1", so there is one line per bill. Its amount is what
        ' BudgetControlJudge counts as used for other bills, or as the judged bill's own amount.
        Exec("insert into TBILL_BUDGET (BILLB_ID, BILLB_BILL_ID, BILLB_USER, BILLB_DEPARTMENT, BILLB_PROJECT, BILLB_SUBJECT_BUDGET, BILLB_AMOUNT) values ('" & id & "-1', '" & id & "', 'U0001', '" & dept & "', 'PJ01', '" & subject & "', " & amount & ")")
    End Sub

End Module

' One test a job, B1-B7, as the host calls them.
Public Class BillJobTests

    <Fact>
    Public Sub B1_DraftIsSavedWithAnIdAndATemporaryNumber()
        Dim saved As String = ""
        Dim id As String = Draft(BillXml("D01", "U0001", "HSS01", "F01", 300), saved)
        ' A draft's id is "B" followed by exactly six digits.
        Assert.Matches("^B\d{6}$", id)
        Dim bill As DataRow = Rows("select * from TBILL where BILL_ID='" & id & "'")(0)
        Assert.Equal("DFT", bill("BILL_FLAG"))
        ' Until it is submitted, a draft's number is "TEMP_" followed by the accounting system and
        ' an underscore.
        Assert.StartsWith("TEMP_HSS01_", bill("BILL_NO").ToString())
        Assert.Equal("D01", bill("BILL_DEPARTMENT"))
        Assert.Equal("S0001", bill("BILL_SITE"))
        Assert.Equal("FV01", bill("BILL_TEMPLATE"))
        Assert.Equal("U0001", bill("BILL_CREATE_USER"))
        Dim doc As New Xml.XmlDocument()
        ' The saved form must carry the same id and number as the stored row, so that the caller's
        ' XML and the table agree.
        doc.LoadXml(saved)
        Assert.Equal(id, doc.SelectSingleNode("//TBILL/BILL_ID").InnerText)
        Assert.Equal(bill("BILL_NO"), doc.SelectSingleNode("//TBILL/BILL_NO").InnerText)
    End Sub

    <Fact>
    Public Sub B2_SubmitNumbersStoresAndExecutesTheBill()
        ' The two lines (300 + 200 = 500) stay within this rigid budget of 1000, so the budget
        ' check passes.
        AddBudget("TSB2", "TF2", "Y", "D01", 1000)
        Dim saved As String = ""
        Dim id As String = Draft(BillXml("D01", "U0001", "HSS01", "TF2", 300, "TF2", 200), saved)
        Exec("insert into TBILL_ATTACHMENT_TEMP (BILLATT_ID, BILLATT_BILL_ID, BILLATT_NAME) values ('T2', '" & id & "', 'a.pdf')")
        ' The counter is read before the submit. The expected number is "FY" plus counter + 1,
        ' padded to four digits: a counter of 41 gives FY0042.
        Dim counter As Integer = CInt(Rows("select BILLNOF_VALUE from TBILLNO_FACTORY where BILLNOF_HS_SYSTEM='HSS01'")(0)(0))
        Dim tip As String = "", ok As Boolean
        Dim ds As DataSet = Submit(id, saved, "Y", tip, ok)
        Assert.True(ok, tip)
        Dim no As String = "FY" & (counter + 1).ToString().PadLeft(4, "0"c)
        Dim bill As DataRow = Rows("select * from TBILL where BILL_ID='" & id & "'")(0)
        Assert.Equal(no, bill("BILL_NO"))
        Assert.Equal("NEW", bill("BILL_FLAG"))
        ' The barcode is the bill number wrapped in asterisks.
        Assert.Equal("*" & no & "*", bill("BILL_BARCODE"))
        Assert.Contains("<BILL_NO>" & no & "</BILL_NO>", saved)
        ' Each of the two content lines gives its own handler and outgo row, but only one
        ' TBILL_ITEM row is made, holding their sum of 500.
        Assert.Equal(2, Count("TBILL_CONTENT", "BILLC_BILL_ID", id))
        Assert.Equal(2, Count("TBILL_HANDLER", "BILLH_BILL_ID", id))
        Assert.Equal(2, Count("TBILL_OUTGO", "BILLO_BILL_ID", id))
        Dim item As DataRow = Rows("select * from TBILL_ITEM where BILLI_BILL_ID='" & id & "'")(0)
        Assert.Equal(500D, CDec(item("BILLI_AMOUNT")))
        Assert.Equal("CNY", item("BILLI_CURR"))
        ' The payee account comes from U0001's default bank account. FailedSubmitRemovesTheBill
        ' shows that a user without one makes the submit fail.
        Assert.Equal("6222000011112222", item("BILLI_TO_ACCNO"))
        Assert.Equal(0, Count("TBILL_ATTACHMENT_TEMP", "BILLATT_BILL_ID", id))
        Assert.Equal(1, Count("TBILL_ATTACHMENT", "BILLATT_BILL_ID", id))
        ' One department-year execution row per outgo line, charged to the fee's subject.
        Dim spent As DataRowCollection = Rows("select * from TBUDGET_EXECUTE where BDE_BILL_ID='" & id & "' and BDE_MONTH=0")
        ' The BDE_MONTH=0 filter keeps only the department-year rows, one per outgo line.
        Assert.Equal(2, spent.Count)
        Assert.Equal("TSB2", spent(0)("BDE_BUDGET"))
        ' The returned budget lines carry the fee's subject, and are not stored.
        Assert.Equal("TSB2", ds.Tables("TBILL_BUDGET").Rows(0)("BILLB_SUBJECT_BUDGET"))
        Assert.Equal(0, Count("TBILL_BUDGET", "BILLB_BILL_ID", id))
    End Sub

    <Fact>
    Public Sub B3_DeleteRemovesTheBillAndEveryDetail()
        AddBudget("TSB3", "TF3", "Y", "D01", 1000)
        ' B3 submits first, so that every detail table listed below has rows for the bill before
        ' it is deleted.
        Dim saved As String = "", tip As String = "", ok As Boolean
        Dim id As String = Draft(BillXml("D01", "U0001", "HSS01", "TF3", 300), saved)
        Submit(id, saved, "Y", tip, ok)
        Assert.True(ok, tip)
        Assert.True(BillDowith.BillDel(Sys.Params(), id))
        ' Each entry has the form "table.column" and is split on the dot into the table and the
        ' key for Count. The list includes the budget execution rows as well as the bill's own
        ' tables.
        For Each t As String In {"TBILL.BILL_ID", "TBILL_CONTENT.BILLC_BILL_ID", "TBILL_HANDLER.BILLH_BILL_ID", "TBILL_OUTGO.BILLO_BILL_ID", "TBILL_ITEM.BILLI_BILL_ID", "TBUDGET_EXECUTE.BDE_BILL_ID"}
            Assert.Equal(0, Count(t.Split("."c)(0), t.Split("."c)(1), id))
        Next
    End Sub

    <Fact>
    Public Sub B4_AutoBillMakesOneSubmittedBillPerLine()
        ' BILL_USER is left empty, each content line gets a {u} user marker, and BILL_AMOUNT is
        ' emptied, with an empty BILL_ACC_AMOUNT added, so that AutoBill fills them per bill.
        Dim template As String = BillXml("D01", "", "HSS01", "F02", 120, "F02", 80).Replace("<BILLC_USER></BILLC_USER>", "<BILLC_USER>{u}</BILLC_USER>").Replace("<BILL_AMOUNT>1</BILL_AMOUNT>", "<BILL_AMOUNT></BILL_AMOUNT><BILL_ACC_AMOUNT></BILL_ACC_AMOUNT>")
        Dim at As Integer = template.IndexOf("{u}")
        ' A plain Replace would give both lines the same user. Instead, the first marker (the 120
        ' line) becomes U0001 and the rest (the 80 line) become U0002. The "+ 3" skips the three
        ' characters of "{u}".
        template = template.Substring(0, at) & "U0001" & template.Substring(at + 3).Replace("{u}", "U0002")
        ' dowith_AutoBill returns Nothing when it succeeds. The bills are then found by their
        ' template FV04.
        Dim result As DataSet = New AutoBill().dowith_AutoBill(Sys.Params(), template, "B-T4", "FV04", "T-C", Nothing)
        Assert.Null(result)
        ' Ordering by user makes made(0) U0001's 120 bill and made(1) U0002's 80 bill.
        Dim made As DataRowCollection = Rows("select * from TBILL where BILL_TEMPLATE='FV04' order by BILL_USER")
        Assert.Equal(2, made.Count)
        Assert.Equal("U0001 U0002", made(0)("BILL_USER").ToString() & " " & made(1)("BILL_USER").ToString())
        Assert.Equal({120D, 80D}, {CDec(made(0)("BILL_AMOUNT")), CDec(made(1)("BILL_AMOUNT"))})
        ' Only the second bill's accumulated amount is checked, and it equals that bill's own 80.
        Assert.Equal(80D, CDec(made(1)("BILL_ACC_AMOUNT")))
        For Each bill As DataRow In made
            Assert.Equal("NEW", bill("BILL_FLAG"))
            Assert.Equal("AUTO", bill("BILL_SIGN_TYPE"))
            Assert.StartsWith("FY", bill("BILL_NO").ToString())
            Dim content As DataRowCollection = Rows("select * from TBILL_CONTENT where BILLC_BILL_ID='" & bill("BILL_ID").ToString() & "'")
            Assert.Equal(1, content.Count)
            Assert.Equal(CDec(bill("BILL_AMOUNT")), CDec(content(0)("BILLC_AMOUNT")))
            ' TBILL_DATA keeps the form version and the form XML, which already holds the number
            ' assigned to the bill.
            Dim data As DataRow = Rows("select * from TBILL_DATA where BILLD_BILL_ID='" & bill("BILL_ID").ToString() & "'")(0)
            Assert.Equal("FV04", data("BILLD_FORMV_ID"))
            Assert.Contains("<BILL_NO>" & bill("BILL_NO").ToString() & "</BILL_NO>", data("BILLD_XML").ToString())
        Next
    End Sub

    <Fact>
    Public Sub B5_BillNumbersComeFromTheCounterRow()
        ' The bill counter is set to 41, the apply counter to 0 and the voucher counter to 7. The
        ' two bill numbers, FY0042 then FY0043, show that each call raises the stored value by one
        ' before formatting it.
        Exec("update TBILLNO_FACTORY set BILLNOF_VALUE=41, BILLNOF_APPLY_VALUE=0, BILLNOF_VOUCHER_VALUE=7 where BILLNOF_HS_SYSTEM='HSS01'")
        Assert.Equal("FY0042", BillNoGenerator.GenerateBillNo(Sys.Params(), "HSS01", Nothing))
        Assert.Equal("FY0043", BillNoGenerator.GenerateBillNo(Sys.Params(), "HSS01", Nothing))
        Assert.Equal("SQ00001-A", BillNoGenerator.GenerateApplyBillNo(Sys.Params(), "HSS01", Nothing))
        ' Reading the voucher value leaves it unchanged. UpdateVoucherData writes 8, so the final
        ' row reads 43, 1 and 8: the apply counter moved once and the voucher counter only through
        ' the update.
        Assert.Equal(7, BillNoGenerator.GetVoucherData(Sys.Params(), "HSS01", Nothing))
        BillNoGenerator.UpdateVoucherData(Sys.Params(), "HSS01", 8)
        Dim row As DataRow = Rows("select * from TBILLNO_FACTORY where BILLNOF_HS_SYSTEM='HSS01'")(0)
        Assert.Equal({43, 1, 8}, {CInt(row("BILLNOF_VALUE")), CInt(row("BILLNOF_APPLY_VALUE")), CInt(row("BILLNOF_VOUCHER_VALUE"))})
    End Sub

    <Fact>
    Public Sub B6_BudgetDataFromABillHasARowPerNonzeroAmount()
        ' Each TBILL_CONTENT node gives ALLYEAR and MONTHnn amounts for one fee. YEAR_NAME
        ' supplies the budget year and BUDGET_CONTROLS_ID the budget.
        Dim xml As String = "<XmlData><SaveTable><TBILL><BILL_HS_SYSTEM>HSS01</BILL_HS_SYSTEM><BILL_DEPARTMENT>TD6</BILL_DEPARTMENT><BILL_PROJECT>PJ01</BILL_PROJECT>" &
            "<BILL_USER>U0002</BILL_USER><BUDGET_CONTROLS_ID>BC02</BUDGET_CONTROLS_ID><YEAR_NAME>2024</YEAR_NAME></TBILL>" &
            "<TBILL_CONTENT><BILLC_SUBJECT_FEE>SB01</BILLC_SUBJECT_FEE><ALLYEAR>6000</ALLYEAR><MONTH01>500</MONTH01><MONTH02>0</MONTH02><MONTH03>450</MONTH03></TBILL_CONTENT>" &
            "<TBILL_CONTENT><BILLC_SUBJECT_FEE>SB02</BILLC_SUBJECT_FEE><ALLYEAR>1200</ALLYEAR></TBILL_CONTENT></SaveTable></XmlData>"
        ' insert_Budget_Data returns Nothing when it succeeds. The rows are then found through the
        ' bill id passed as the third argument.
        Assert.Null(New Budget().insert_Budget_Data(Sys.Params(), xml, "B-T6"))
        ' Each row becomes "subject/month/amount". ALLYEAR maps to month 0 and MONTH01 to month 1.
        ' MONTH02 is 0, so it is skipped, which leaves three SB01 rows and one SB02 row.
        Dim got = Rows("select * from TBUDGET_DATA where BUDGETD_BILL_ID='B-T6' order by BUDGETD_SUBJECT_BUDGET, BUDGETD_MONTH").Cast(Of DataRow)().
            Select(Function(r) r("BUDGETD_SUBJECT_BUDGET").ToString() & "/" & CInt(r("BUDGETD_MONTH")) & "/" & CDec(r("BUDGETD_AMOUNT")).ToString("0")).ToArray()
        Assert.Equal({"SB01/0/6000", "SB01/1/500", "SB01/3/450", "SB02/0/1200"}, got)
        Dim first As DataRow = Rows("select * from TBUDGET_DATA where BUDGETD_BILL_ID='B-T6'")(0)
        ' The last field, BUDGETD_USER, is empty (a DBNull converts to an empty string), hence the
        ' trailing space. U0002 lands only in BUDGETD_CREATE_USER.
        Assert.Equal("HSS01 TD6 PJ01 BC02 U0002 ", String.Join(" ", {first("BUDGETD_HSS"), first("BUDGETD_DEPARTMENT"), first("BUDGETD_PROJECT"), first("BUDGETD_BUDGET"), first("BUDGETD_CREATE_USER"), first("BUDGETD_USER")}))
        Assert.Equal(2024, CInt(first("BUDGETD_YEAR")))
    End Sub

    <Fact>
    Public Sub B7_BudgetControlJudgeChecksTheBillAgainstItsBudget()
        AddBudget("TSB7", "TF7", "Y", "D01", 1000)
        ' The NEW bill's 700 counts as used. The DFT bill's 200 is the one judged, and 700 + 200 =
        ' 900 stays within 1000.
        BillWithLine("B-T7A", "NEW", "TSB7", "D01", 700)
        BillWithLine("B-T7B", "DFT", "TSB7", "D01", 200)
        Dim note As String = ""
        ' The note gives the budget, used and this-bill amounts to two decimals, in the colour
        ' used for a bill within budget.
        Assert.True(New BudgetControl().BudgetControlJudge(Sys.Params(), "B-T7B", note, Nothing), note)
        Assert.Equal("<span style='color:#00ff00'>TSB7科目 财务部部门2024年度预算:预算金额：1000.00,已用金额：700.00,本单金额：200.00</span><br>", note)
        ' With mode "3", no roll and a date in March, GetBudgetData returns the year row of 1000.
        Dim ds As DataSet = New BudgetControl().GetBudgetData(Sys.Params(), "HSS01", "1", "3", #3/15/2024#, "TSB7", "D01", "", "", False, Nothing)
        Assert.Equal(1000D, CDec(ds.Tables(0).Rows(0)("BUDGETD_AMOUNT")))
        Assert.Equal("DPT", ds.Tables(0).Rows(0)("BUDGETD_FLAG"))
        ' Cross-period modes 4-6 take the bill's month or quarter with the quarter or year row, from
        ' the first month of the quarter or year (the first quarter for mode 6) when rolling.
        For Each m As Integer In {0, 1, 4, 5, 6, 13, 14}
            BudgetRow("TSB7P", "D01", m, 10)
        Next
        BudgetRow("TSB7P", "D02", 6, 10)
        ' months returns the sorted month numbers fetched for a June budget date, under the given
        ' control mode and roll.
        Dim months = Function(mode As String, roll As Boolean) String.Join(",", New BudgetControl().GetBudgetData(Sys.Params(), "HSS01", "1", mode, #6/10/2024#, "TSB7P", "D01", "", "", roll, Nothing).
            Tables(0).Rows.Cast(Of DataRow)().Select(Function(r) CInt(r("BUDGETD_MONTH"))).OrderBy(Function(x) x))
        ' For the June date: mode 4 gives June and the second quarter (6, 14), and rolling adds
        ' April (4) but not May. Mode 5 gives 0 and 6, and rolling adds January. Mode 6 gives 0
        ' and 14, and rolling adds quarter 13.
        Assert.Equal({"6,14", "4,6,14", "0,6", "0,1,6", "0,14", "0,13,14"}, {months("4", False), months("4", True), months("5", False), months("5", True), months("6", False), months("6", True)})
        ' Rolling within the quarter (roll 1): June's 100 and what April's 300 left after April's
        ' bill (mode 5 fetches no April row); the January bill and budget are outside the quarter,
        ' and the June 1 bill counts in June only.
        For Each s As String() In {({"TSB7R", "4", "350.00"}), ({"TSB7Y", "5", "50.00"})}
            Exec("insert into TSUBJECT_BUDGET (SUBJECTB_ID, SUBJECTB_NAME, SUBJECTB_TYPE, SUBJECTB_RIGID, SUBJECTB_ROLL, SUBJECTB_CONTROL_MODE) values ('" & s(0) & "', '" & s(0) & "科目', '1', 'N', 1, '" & s(1) & "')")
            ' Each pair is a month and its amount: January 500, April 300, June 100 and the second
            ' quarter 1000.
            For Each m As Integer() In {({1, 500}), ({4, 300}), ({6, 100}), ({14, 1000})}
                BudgetRow(s(0), "D01", m(0), m(1))
            Next
            ' The bill id is the subject plus the first item, so the bill judged below is the June
            ' 10 bill of 10. For mode 4, the expected 350 is June's 100 plus April's 300 less
            ' April's 50 bill.
            For Each b As String() In {({"1", "2024-01-10", "200"}), ({"2", "2024-04-10", "50"}), ({"4", "2024-06-01", "5"}), ({"3", "2024-06-10", "10"})}
                BillWithLine(s(0) & b(0), "NEW", s(0), "D01", CDec(b(2)), b(1))
            Next
            ' note is cleared before each subject is judged.
            note = ""
            Assert.True(New BudgetControl().BudgetControlJudge(Sys.Params(), s(0) & "3", note, Nothing), note)
            Assert.Contains("预算金额：" & s(2), note)
        Next
    End Sub

End Class

' The rules the jobs rest on.
Public Class BillRuleTests

    <Fact>
    Public Sub AuditSubmitMovesTheLoanRepaymentsAndPaysTheRest()
        Dim saved As String = "", tip As String = "", ok As Boolean
        Dim id As String = Draft(BillXml("D01", "U0001", "HSS01", "F02", 500), saved)
        Submit(id, saved, "N", tip, ok)
        Assert.True(ok, tip)
        Exec("insert into TBILL_LOAN_PAY_TEMP (BILLLP_ID, BILLLP_BILL, BILLLP_LOAN_BILL, BILLLP_AMOUNT) values ('TL', '" & id & "', 'B-LOAN', 300)")
        ' The fourth flag is True here. The loan repayment row inserted just before has to exist
        ' before this call for the 300 to be struck off.
        Call New BillDowith().BillSubmit(Sys.Params(), id, saved, True, True, tip, ok, "", "T-C", "N", "NEW", "", Nothing)
        Assert.True(ok, tip)
        ' Of the 500 line, the 300 loan repayment goes into BILL_STRICK_AMOUNT and the payment
        ' item keeps 500 - 300 = 200. The temp row moves to TBILL_LOAN_PAY, and the content is
        ' still one line, not a copy of it.
        Assert.Equal(300D, CDec(Rows("select BILL_STRICK_AMOUNT from TBILL where BILL_ID='" & id & "'")(0)(0)))
        Assert.Equal(0, Count("TBILL_LOAN_PAY_TEMP", "BILLLP_BILL", id))
        Assert.Equal(300D, CDec(Rows("select BILLLP_AMOUNT from TBILL_LOAN_PAY where BILLLP_BILL='" & id & "'")(0)(0)))
        Assert.Equal(200D, CDec(Rows("select BILLI_AMOUNT from TBILL_ITEM where BILLI_BILL_ID='" & id & "'")(0)(0)))
        Assert.Equal(1, Count("TBILL_CONTENT", "BILLC_BILL_ID", id))
    End Sub

    <Fact>
    Public Sub ACheckWithoutConfirmLeavesTheStoredBillAsItIs()
        AddBudget("TSBQ", "TFQ", "Y", "D01", 1000)
        Dim saved As String = "", tip As String = "", ok As Boolean
        Dim id As String = Draft(BillXml("D01", "U0001", "HSS01", "TFQ", 300), saved)
        Submit(id, saved, "Y", tip, ok)
        Assert.True(ok, tip)
        Dim executed As Integer = Count("TBUDGET_EXECUTE", "BDE_BILL_ID", id)
        ' The flags here are True and False. The checks after it expect the content lines and the
        ' number of execution rows to be exactly what the first submit left.
        Call New BillDowith().BillSubmit(Sys.Params(), id, saved, True, False, tip, ok, "", "T-C", "Y", "NEW", "", Nothing)
        Assert.True(ok, tip)
        Assert.Equal(1, Count("TBILL_CONTENT", "BILLC_BILL_ID", id))
        Assert.Equal(executed, Count("TBUDGET_EXECUTE", "BDE_BILL_ID", id))
    End Sub

    <Fact>
    Public Sub SubmitInClientServerModeGoesThroughTheWebService()
        AddBudget("TSBC", "TFC", "Y", "D01", 1000)
        Dim saved As String = "", tip As String = "", ok As Boolean
        ' Both draft and submit are given Sys.Params("1"). They are expected to store the same
        ' outgo, item and execution rows as the default mode.
        Dim id As String = Draft(BillXml("D01", "U0001", "HSS01", "TFC", 300), saved, "1")
        Submit(id, saved, "Y", tip, ok, "1")
        Assert.True(ok, tip)
        Assert.Equal("NEW", Rows("select BILL_FLAG from TBILL where BILL_ID='" & id & "'")(0)(0))
        Assert.Equal(1, Count("TBILL_OUTGO", "BILLO_BILL_ID", id))
        Assert.Equal(1, Count("TBILL_ITEM", "BILLI_BILL_ID", id))
        Assert.Equal(1, Count("TBUDGET_EXECUTE", "BDE_BILL_ID", id))
    End Sub

    <Fact>
    Public Sub BillNumberPaddingNeverTruncatesAndAMissingRowGivesTheDefault()
        ' With the counter at 12344 the next value, 12345, is longer than the four-digit padding,
        ' and it is kept whole as FY12345.
        Exec("update TBILLNO_FACTORY set BILLNOF_VALUE=12344 where BILLNOF_HS_SYSTEM='HSS01'")
        Assert.Equal("FY12345", BillNoGenerator.GenerateBillNo(Sys.Params(), "HSS01", Nothing))
        ' An accounting system with no counter row gives "0002" and adds no row, but
        ' UpdateVoucherData throws ACException for it.
        Assert.Equal("0002", BillNoGenerator.GenerateBillNo(Sys.Params(), "NOHSS", Nothing))
        Assert.Equal(0, Count("TBILLNO_FACTORY", "BILLNOF_HS_SYSTEM", "NOHSS"))
        Dim ex = Assert.Throws(Of ACException)(Sub() BillNoGenerator.UpdateVoucherData(Sys.Params(), "NOHSS", 1))
        Assert.Equal("生成关键字时发生错误！", ex.Message)
    End Sub

    <Fact>
    Public Sub BillOverARigidBudgetIsRefusedOneOverASoftBudgetPassesWithANote()
        AddBudget("TSBR", "TFR", "Y", "D01", 1000)
        AddBudget("TSBS", "TFS", "N", "D01", 1000)
        ' Each subject has 1000. Its earlier NEW bill of 700 plus the judged 400 or 600 comes to
        ' 1100 or 1300, so both are over budget.
        BillWithLine("B-TR1", "NEW", "TSBR", "D01", 700)
        BillWithLine("B-TR2", "NEW", "TSBR", "D01", 400)
        BillWithLine("B-TS1", "NEW", "TSBS", "D01", 700)
        BillWithLine("B-TS2", "NEW", "TSBS", "D01", 600)
        ' Cancelled bills spend nothing.
        BillWithLine("B-TS3", "CANCEL", "TSBS", "D01", 5000)
        Dim note As String = ""
        ' The rigid subject's judge returns False, with a note in #ff9900.
        Assert.False(New BudgetControl().BudgetControlJudge(Sys.Params(), "B-TR2", note, Nothing))
        Assert.Equal("<span style='color:#ff9900'>TSBR科目 财务部部门2024年度预算:预算金额：1000.00,已用金额：700.00,本单金额：400.00超出预算！</span><br>", note)
        ' The soft subject passes but is still marked over budget, in #ff0000. The note was not
        ' cleared before this call, yet it holds only the second message, so each judge replaces
        ' note rather than appending. The CANCEL bill's 5000 is missing from the used 700.
        Assert.True(New BudgetControl().BudgetControlJudge(Sys.Params(), "B-TS2", note, Nothing))
        Assert.Equal("<span style='color:#ff0000'>TSBS科目 财务部部门2024年度预算:预算金额：1000.00,已用金额：700.00,本单金额：600.00超出预算！</span><br>", note)
    End Sub

    <Fact>
    Public Sub FailedSubmitRemovesTheBill()
        ' U0002 has no default bank account: no payee.
        Dim saved As String = "", tip As String = "", ok As Boolean = True
        Dim id As String = Draft(BillXml("D01", "U0002", "HSS01", "F02", 100), saved)
        Exec("insert into TBILL_ATTACHMENT_TEMP (BILLATT_ID, BILLATT_BILL_ID, BILLATT_NAME) values ('TC', '" & id & "', 'a.pdf')")
        Submit(id, saved, "N", tip, ok)
        Assert.False(ok)
        Assert.Contains("无收款人信息！", tip)
        Assert.Equal(0, Count("TBILL", "BILL_ID", id))
        Assert.Equal(0, Count("TBILL_CONTENT", "BILLC_BILL_ID", id))
        ' Unlike a successful submit, a failed one leaves the temporary attachment where it was.
        Assert.Equal(1, Count("TBILL_ATTACHMENT_TEMP", "BILLATT_BILL_ID", id))
        ' A bill over a year budget that refuses (mode 1) at execution: its execution rows go too.
        AddBudget("TSBE", "TFE", "Y", "D01", 100)
        ' Draft writes over saved, so the second bill is submitted with its own form.
        id = Draft(BillXml("D01", "U0001", "HSS01", "TFE", 300), saved)
        Submit(id, saved, "Y", tip, ok)
        Assert.False(ok)
        ' tip holds pipe-separated fields for the year row. Among them are the budget of 100, the
        ' 300 charged and -200, which is 100 less 300.
        Assert.StartsWith("2024|0|1|D01|财务部|TSBE|TSBE科目|100|300|300|0|-200◆", tip)
        Assert.Equal(0, Count("TBILL", "BILL_ID", id))
        Assert.Equal(0, Count("TBUDGET_EXECUTE", "BDE_BILL_ID", id))
    End Sub

    <Fact>
    Public Sub AccountingSystemSwitchesDecideTheSubmitChecks()
        ' HSSW controls budgets, takes its budget table name from HSS_BUDGET_TABLE and has the
        ' submit switch HSS_SUBMIT_MSG on.
        Exec("insert into THS_SYSTEM (HSS_ID, HSS_IS_BUDGET, HSS_BUDGET_TABLE, HSS_BORROW_MSG, HSS_APPLY_BUDGET, HSS_SUBMIT_MSG, HSS_ACCOUNT_MSG) values ('HSSW', 'Y', 'TBILL_HANDLER', 'N', 'N', 'Y', 'N')")
        ' HSSW's counter has prefix W, length 3 and value 0, so its first number is W001.
        Exec("insert into TBILLNO_FACTORY (BILLNOF_SITE, BILLNOF_HS_SYSTEM, BILLNOF_PREFIX, BILLNOF_SUFFIX, BILLNOF_LENGTH, BILLNOF_VALUE) values ('S0001', 'HSSW', 'W', '', 3, 0)")
        AddBudget("TSBW", "TFW", "Y", "D01", 100)
        Dim saved As String = "", tip As String = "", ok As Boolean
        ' Budget lines already stored for the draft (as the host stores them) are over the rigid budget.
        Dim id As String = Draft(BillXml("D01", "U0001", "HSSW", "TFW", 300), saved)
        ' The submit is passed "N" below, yet the stored 300 line is checked against the budget of
        ' 100 because of the accounting system's switch.
        Exec("insert into TBILL_BUDGET (BILLB_ID, BILLB_BILL_ID, BILLB_USER, BILLB_DEPARTMENT, BILLB_SUBJECT_BUDGET, BILLB_AMOUNT) values ('" & id & "-1', '" & id & "', 'U0001', 'D01', 'TSBW', 300)")
        ' The budget row is moved to HSSW so that the check finds the 100 under the bill's
        ' accounting system.
        Exec("update TBUDGET_DATA set BUDGETD_HSS='HSSW' where BUDGETD_SUBJECT_BUDGET='TSBW'")
        Submit(id, saved, "N", tip, ok)
        Assert.False(ok)
        Assert.Contains("超出预算！", tip)
        Assert.Equal(0, Count("TBILL", "BILL_ID", id))
        ' Without the submit switch the budget is not checked.
        Exec("update THS_SYSTEM set HSS_SUBMIT_MSG='N' where HSS_ID='HSSW'")
        id = Draft(BillXml("D01", "U0001", "HSSW", "TFW", 300), saved)
        Exec("insert into TBILL_BUDGET (BILLB_ID, BILLB_BILL_ID, BILLB_USER, BILLB_DEPARTMENT, BILLB_SUBJECT_BUDGET, BILLB_AMOUNT) values ('" & id & "-1', '" & id & "', 'U0001', 'D01', 'TSBW', 300)")
        Submit(id, saved, "N", tip, ok)
        Assert.True(ok, tip)
        ' The refused bill above used up W001: the counter moves before the checks.
        Assert.Equal("W002", Rows("select BILL_NO from TBILL where BILL_ID='" & id & "'")(0)(0))
        ' A budget system without its budget table fails every submit.
        Exec("update THS_SYSTEM set HSS_BUDGET_TABLE='' where HSS_ID='HSSW'")
        ' The amount of 10 is within the budget, so the refusal can come only from the empty
        ' budget table.
        id = Draft(BillXml("D01", "U0001", "HSSW", "TFW", 10), saved)
        Submit(id, saved, "N", tip, ok)
        Assert.False(ok)
        Assert.Contains("核算系统没有设置预算数据表！", tip)
    End Sub

End Class
