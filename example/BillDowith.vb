' BILLDOWITH's jobs B1-B7 against the SQL Server stand-in (db/50_billdowith.sql holds the rows they
' start from). Input: a form XML file (defaults under data/); "cs" anywhere in the input runs the
' calls that take G_WS in C/S mode, through the data web service.
Imports BILL_DOWITH
Imports DBBase
Imports DBCommon

Module BillJobs

    Private Function Params(ByVal args() As String) As String()
        Dim sp() As String = Program.SysParams()
        If args.Contains("cs") Then sp(6) = "1"
        Return sp
    End Function

    Private Function Input(ByVal args() As String, ByVal name As String) As String
        Dim given() As String = args.Where(Function(a) a <> "cs").ToArray()
        Return IO.File.ReadAllText(If(given.Length > 0, given(0), IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", name)))
    End Function

    Function Run(ByVal job As String, ByVal args() As String) As Boolean
        If Not {"B1", "B2", "B3", "B4", "B5", "B6", "B7"}.Contains(job) Then Return False
        Dim sp() As String = Params(args)
        Select Case job
            Case "B1"
                Dim id As String = "", xml As String = ""
                BillDowith.BillAdd(sp, "", Input(args, "bill.xml"), "", "FV01", "T-C", id, xml, "", "", "", Nothing)
                Console.WriteLine("draft " & id)
                Show(sp, "TBILL", "BILL_ID", id)
            Case "B2"
                Dim xml As String = Input(args, "bill.xml")
                Dim id As String = Submit(sp, xml, "Y")
                ' The accountant's audit submit, with 300 of an earlier loan repaid: the
                ' repayment moves to TBILL_LOAN_PAY and the payee gets the rest.
                AppDB.ExecuteSql(sp, "insert into TBILL_LOAN_PAY_TEMP (BILLLP_ID, BILLLP_BILL, BILLLP_LOAN_BILL, BILLLP_AMOUNT) values ('L" & id & "', '" & id & "', 'B-LOAN-1', 300)")
                Dim tip As String = "", ok As Boolean
                Call New BillDowith().BillSubmit(sp, id, xml, True, True, tip, ok, "", "T-C", "N", "NEW", "", Nothing)
                Console.WriteLine("BillSubmit (audit) " & id & ": isSuccess=" & ok & " TipMessage=" & tip)
                Show(sp, "TBILL", "BILL_ID", id)
                For Each t As String In {"TBILL_LOAN_PAY.BILLLP_BILL", "TBILL_LOAN_PAY_TEMP.BILLLP_BILL", "TBILL_CONTENT.BILLC_BILL_ID", "TBILL_HANDLER.BILLH_BILL_ID", "TBILL_OUTGO.BILLO_BILL_ID", "TBILL_ITEM.BILLI_BILL_ID", "TBUDGET_EXECUTE.BDE_BILL_ID", "TBILL_ATTACHMENT.BILLATT_BILL_ID", "TBILL_ATTACHMENT_TEMP.BILLATT_BILL_ID"}
                    Show(sp, t.Split("."c)(0), t.Split("."c)(1), id)
                Next
            Case "B3"
                Dim id As String = Submit(sp, Input(args, "bill.xml"), "Y")
                Console.WriteLine("BillDel " & id & ": " & BillDowith.BillDel(sp, id))
                For Each t As String In {"TBILL.BILL_ID", "TBILL_CONTENT.BILLC_BILL_ID", "TBILL_HANDLER.BILLH_BILL_ID", "TBILL_OUTGO.BILLO_BILL_ID", "TBILL_ITEM.BILLI_BILL_ID", "TBUDGET_EXECUTE.BDE_BILL_ID"}
                    Show(sp, t.Split("."c)(0), t.Split("."c)(1), id)
                Next
            Case "B4"
                Dim template As String = Input(args, "autobill.xml")
                Dim auto As New AutoBill()
                auto.dowith_AutoBill(sp, Numbered(template, "A" & Now.ToString("HHmmssfff")), "B-TEMPLATE", "FV02", "T-C", Nothing)
                Show(sp, "TBILL", "BILL_SIGN_TYPE", "AUTO")
                Print(AppDB.getDataSet(sp, "select BILLC_ID, BILLC_BILL_ID, BILLC_USER, BILLC_AMOUNT from TBILL_CONTENT where BILLC_BILL_ID in (select BILL_ID from TBILL where BILL_SIGN_TYPE='AUTO')"), "TBILL_CONTENT")
                Print(AppDB.getDataSet(sp, "select BILLD_ID, BILLD_BILL_ID, BILLD_FORMV_ID, BILLD_CREATE_USER from TBILL_DATA"), "TBILL_DATA")
            Case "B5"
                Console.WriteLine("GenerateBillNo: " & BillNoGenerator.GenerateBillNo(sp, "HSS01", Nothing))
                Console.WriteLine("GenerateBillNo: " & BillNoGenerator.GenerateBillNo(sp, "HSS01", Nothing))
                Console.WriteLine("GenerateApplyBillNo: " & BillNoGenerator.GenerateApplyBillNo(sp, "HSS01", Nothing))
                Dim voucher As Integer = BillNoGenerator.GetVoucherData(sp, "HSS01", Nothing)
                Console.WriteLine("GetVoucherData: " & voucher)
                BillNoGenerator.UpdateVoucherData(sp, "HSS01", voucher + 1)
                Console.WriteLine("GetVoucherData after UpdateVoucherData: " & BillNoGenerator.GetVoucherData(sp, "HSS01", Nothing))
                Show(sp, "TBILLNO_FACTORY", "BILLNOF_SITE", "S0001")
            Case "B6"
                Dim budget As New Budget()
                budget.insert_Budget_Data(sp, Input(args, "budget.xml"), "B-BUDGET-2024")
                Print(AppDB.getDataSet(sp, "select BUDGETD_ID, BUDGETD_BILL_ID, BUDGETD_HSS, BUDGETD_DEPARTMENT, BUDGETD_PROJECT, BUDGETD_YEAR, BUDGETD_MONTH, BUDGETD_SUBJECT_BUDGET, BUDGETD_AMOUNT, BUDGETD_BUDGET, BUDGETD_CREATE_USER from TBUDGET_DATA where BUDGETD_BILL_ID='B-BUDGET-2024'"), "TBUDGET_DATA")
            Case "B7"
                ' 财务部's 2024 budgets: 差旅费 (F01, rigid) 1000, 办公费 (F02, soft) 200. A bill of 700
                ' on 差旅费 is submitted, then one of 400 more, then one of 250 on 办公费; the host
                ' stores the budget lines each submit returns, and checks the last two.
                Dim xml As String = Input(args, "bill.xml")
                Submit(sp, OneLine(xml, "F01", 700), "N", True)
                Dim control As New BudgetControl()
                For Each id As String In {Submit(sp, OneLine(xml, "F01", 400), "N", True), Submit(sp, OneLine(xml, "F02", 250), "N", True)}
                    Dim note As String = ""
                    Console.WriteLine("BudgetControlJudge " & id & ": " & control.BudgetControlJudge(sp, id, note, Nothing))
                    Console.WriteLine("  " & note)
                Next
                Print(control.GetBudgetData(sp, "HSS01", "1", "3", #3/15/2024#, "SB01", "D01", "", "", False, Nothing), "GetBudgetData 差旅费 财务部 2024")
        End Select
        Return True
    End Function

    ' Saves the bill XML as a draft (B1), puts an attachment beside it and submits it (B2), xml
    ' coming back as the submit returns it;
    ' storeBudget stores the budget lines the submit returns, as the host does.
    Private Function Submit(ByVal sp() As String, ByRef xml As String, ByVal booBudget As String, Optional ByVal storeBudget As Boolean = False) As String
        Dim id As String = "", saved As String = ""
        BillDowith.BillAdd(sp, "", xml, "", "FV01", "T-C", id, saved, "", "", "", Nothing)
        saved = Numbered(saved, id)
        AppDB.ExecuteSql(sp, "insert into TBILL_ATTACHMENT_TEMP (BILLATT_ID, BILLATT_BILL_ID, BILLATT_NAME, BILLATT_PATH) values ('A" & id & "', '" & id & "', '发票.pdf', 'upload/" & id & "/发票.pdf')")
        Dim tip As String = "", ok As Boolean
        Dim ds As DataSet = New BillDowith().BillSubmit(sp, id, saved, False, True, tip, ok, "", "T-C", booBudget, "NEW", "", Nothing)
        xml = saved
        Console.WriteLine("BillSubmit " & id & ": isSuccess=" & ok & " TipMessage=" & tip)
        Dim bill As DataRow = AppDB.getDataSet(sp, "select BILL_NO, BILL_FLAG, BILL_BARCODE, BILL_SUBMIT_USER from TBILL where BILL_ID='" & id & "'").Tables(0).Rows.Cast(Of DataRow)().FirstOrDefault()
        If bill IsNot Nothing Then Console.WriteLine("  TBILL: " & String.Join(" ", bill.ItemArray))
        If storeBudget AndAlso ok Then
            Dim lines As New DataSet()
            lines.Tables.Add(ds.Tables("TBILL_BUDGET").Copy())
            AppDB.AddNew(sp, lines)
            Print(lines, "  TBILL_BUDGET stored")
        End If
        Return id
    End Function

    ' The XML with its content lines numbered prefix-1, prefix-2, ... (BILLC_ID, as the form numbers
    ' the lines of a new bill).
    Private Function Numbered(ByVal xml As String, ByVal prefix As String) As String
        Dim doc As New Xml.XmlDocument()
        doc.LoadXml(xml)
        Dim n As Integer = 0
        For Each line As Xml.XmlNode In doc.SelectNodes("//XmlData/SaveTable/TBILL_CONTENT/BILLC_ID")
            n += 1
            line.InnerText = prefix & "-" & n
        Next
        Return doc.OuterXml
    End Function

    ' The bill XML with its first content line only, on the given fee and amount.
    Private Function OneLine(ByVal xml As String, ByVal fee As String, ByVal amount As Decimal) As String
        Dim doc As New Xml.XmlDocument()
        doc.LoadXml(xml)
        Dim lines As Xml.XmlNodeList = doc.SelectNodes("//XmlData/SaveTable/TBILL_CONTENT")
        For i As Integer = 1 To lines.Count - 1
            lines(i).ParentNode.RemoveChild(lines(i))
        Next
        lines(0)("BILLC_SUBJECT_FEE").InnerText = fee
        lines(0)("BILLC_AMOUNT").InnerText = amount.ToString()
        lines(0)("BILLC_CURR_AMOUNT").InnerText = amount.ToString()
        doc.SelectSingleNode("//XmlData/SaveTable/TBILL/BILL_AMOUNT").InnerText = amount.ToString()
        Return doc.OuterXml
    End Function

    Private Sub Show(ByVal sp() As String, ByVal table As String, ByVal key As String, ByVal value As String)
        Print(AppDB.getDataSet(sp, "select * from " & table & " where " & key & "='" & value.Replace("'", "''") & "'"), table)
    End Sub

    ' Prints each row as column=value (empty columns left out).
    Private Sub Print(ByVal ds As DataSet, ByVal title As String)
        Dim t As DataTable = ds.Tables(0)
        Console.WriteLine(title & ": " & t.Rows.Count & " row(s)")
        For Each r As DataRow In t.Rows
            Console.WriteLine("  " & String.Join(" ", t.Columns.Cast(Of DataColumn)().Where(Function(c) r(c).ToString() <> "").Select(Function(c) c.ColumnName & "=" & Format(r(c)))))
        Next
    End Sub

    Private Function Format(ByVal v As Object) As String
        If TypeOf v Is Date Then Return CDate(v).ToString("yyyy-MM-dd HH:mm:ss")
        Dim s As String = v.ToString()
        Return If(s.Length > 80, s.Substring(0, 80) & "…", s)
    End Function

End Module
