' Runs a budget check on a bill and builds coloured HTML tips showing, for each budget line, its
' budget, its spending and the bill's amount. BudgetControlJudge reads the bill's budget subjects
' and merges the bill's detail rows by budget dimension with GetBillBudgetData. It passes each
' merged row to GetBudgetResult, which fetches the matching budget rows with GetBudgetData.
' GetTipsByRollBudget then compares those rows with the spending from GetBudgetCCbyBudgetType and
' formats the result with GetTipsbyBudgetType. The check fails only when a line is over budget and
' its BUDGET_RIGID flag is "Y"; lines over budget without that flag only add a tip.
Imports DBBase
Public Class BudgetControl

#Region "预算控制"
#Region "新增"

#Region "新增"
    ''' <summary>
    ''' Returns False if any rigid budget line on the bill is over budget, and True otherwise,
    ''' including when the bill has no budget subjects. Str collects the tips of every checked line
    ''' in order. A failure does not stop the loops, so tips for all lines are still gathered.
    ''' Subject types 4 to 7 are combinations: each is checked once for each single dimension it
    ''' contains, with "1" department, "2" project and "3" person. Any other type is passed through
    ''' unchanged.
    ''' </summary>
    Public Function BudgetControlJudge(ByVal sysParams() As String, ByVal BillID As String, ByRef Str As String, ByVal G_WS As DBBase.localhost.WebService) As Boolean
        Str = ""
        Dim ds, dsSubject As DataSet

        Dim StrTips As String = ""
        Dim Rigid As Boolean    '是否强控制
        ' The result starts True and can only be set to False below, so one failing rigid line
        ' decides the outcome even if later lines pass.
        BudgetControlJudge = True
        Rigid = False
        ' One row is returned for each distinct pair of budget subject and subject type on the
        ' bill; the switch below reads the type from that row.
        dsSubject = GetBillBudgetSubject(sysParams, BillID, G_WS)
        For Each subjectDR As DataRow In dsSubject.Tables(0).Rows
            Select Case subjectDR("SUBJECTB_TYPE").ToString
                ' Type 4 checks the same subject twice: first with the bill rows merged by
                ' department against department budgets, then merged by project against project
                ' budgets.
                Case "4"
                    ds = GetBillBudgetData(sysParams, BillID, "1", subjectDR("BILLB_SUBJECT_BUDGET").ToString.Trim, G_WS)
                    For Each BillBudgetDR As DataRow In ds.Tables(0).Rows
                        ' The rigid flag is read again for each merged row, so one line's setting
                        ' never carries over to the next call.
                        If BillBudgetDR("BUDGET_RIGID").ToString.Trim.ToUpper = "Y" Then
                            Rigid = True
                        Else
                            Rigid = False
                        End If
                        '判断是否存在一个科目强控，如存在则返回false。
                        If Not GetBudgetResult(sysParams, BillID, BillBudgetDR("BUDGET_ROLL"), "1", BillBudgetDR, Rigid, StrTips, G_WS) Then
                            If Rigid Then
                                BudgetControlJudge = False
                            End If
                        End If
                        Str = Str + StrTips
                    Next
                    ds = GetBillBudgetData(sysParams, BillID, "2", subjectDR("BILLB_SUBJECT_BUDGET").ToString.Trim, G_WS)
                    For Each BillBudgetDR As DataRow In ds.Tables(0).Rows
                        If BillBudgetDR("BUDGET_RIGID").ToString.Trim.ToUpper = "Y" Then
                            Rigid = True
                        Else
                            Rigid = False
                        End If
                        If Not GetBudgetResult(sysParams, BillID, BillBudgetDR("BUDGET_ROLL"), "2", BillBudgetDR, Rigid, StrTips, G_WS) Then
                            If Rigid Then
                                BudgetControlJudge = False
                            End If
                        End If
                        Str = Str + StrTips
                    Next
                ' Type 5 pairs the department check ("1") with the person check ("3").
                Case "5"
                    ds = GetBillBudgetData(sysParams, BillID, "1", subjectDR("BILLB_SUBJECT_BUDGET").ToString.Trim, G_WS)
                    For Each BillBudgetDR As DataRow In ds.Tables(0).Rows
                        If BillBudgetDR("BUDGET_RIGID").ToString.Trim.ToUpper = "Y" Then
                            Rigid = True
                        Else
                            Rigid = False
                        End If
                        If Not GetBudgetResult(sysParams, BillID, BillBudgetDR("BUDGET_ROLL"), "1", BillBudgetDR, Rigid, StrTips, G_WS) Then
                            If Rigid Then
                                BudgetControlJudge = False
                            End If
                        End If
                        Str = Str + StrTips
                    Next
                    ds = GetBillBudgetData(sysParams, BillID, "3", subjectDR("BILLB_SUBJECT_BUDGET").ToString.Trim, G_WS)
                    For Each BillBudgetDR As DataRow In ds.Tables(0).Rows
                        If BillBudgetDR("BUDGET_RIGID").ToString.Trim.ToUpper = "Y" Then
                            Rigid = True
                        Else
                            Rigid = False
                        End If
                        If Not GetBudgetResult(sysParams, BillID, BillBudgetDR("BUDGET_ROLL"), "3", BillBudgetDR, Rigid, StrTips, G_WS) Then
                            If Rigid Then
                                BudgetControlJudge = False
                            End If
                        End If
                        Str = Str + StrTips
                    Next
                ' Type 6 pairs the project check ("2") with the person check ("3").
                Case "6"
                    ds = GetBillBudgetData(sysParams, BillID, "2", subjectDR("BILLB_SUBJECT_BUDGET").ToString.Trim, G_WS)
                    For Each BillBudgetDR As DataRow In ds.Tables(0).Rows
                        If BillBudgetDR("BUDGET_RIGID").ToString.Trim.ToUpper = "Y" Then
                            Rigid = True
                        Else
                            Rigid = False
                        End If
                        If Not GetBudgetResult(sysParams, BillID, BillBudgetDR("BUDGET_ROLL"), "2", BillBudgetDR, Rigid, StrTips, G_WS) Then
                            If Rigid Then
                                BudgetControlJudge = False
                            End If
                        End If
                        Str = Str + StrTips
                    Next
                    ds = GetBillBudgetData(sysParams, BillID, "3", subjectDR("BILLB_SUBJECT_BUDGET").ToString.Trim, G_WS)
                    For Each BillBudgetDR As DataRow In ds.Tables(0).Rows
                        If BillBudgetDR("BUDGET_RIGID").ToString.Trim.ToUpper = "Y" Then
                            Rigid = True
                        Else
                            Rigid = False
                        End If
                        If Not GetBudgetResult(sysParams, BillID, BillBudgetDR("BUDGET_ROLL"), "3", BillBudgetDR, Rigid, StrTips, G_WS) Then
                            If Rigid Then
                                BudgetControlJudge = False
                            End If
                        End If
                        Str = Str + StrTips
                    Next
                ' Type 7 runs all three single-dimension checks: department, project and person.
                Case "7"
                    ds = GetBillBudgetData(sysParams, BillID, "1", subjectDR("BILLB_SUBJECT_BUDGET").ToString.Trim, G_WS)
                    For Each BillBudgetDR As DataRow In ds.Tables(0).Rows
                        If BillBudgetDR("BUDGET_RIGID").ToString.Trim.ToUpper = "Y" Then
                            Rigid = True
                        Else
                            Rigid = False
                        End If
                        If Not GetBudgetResult(sysParams, BillID, BillBudgetDR("BUDGET_ROLL"), "1", BillBudgetDR, Rigid, StrTips, G_WS) Then
                            If Rigid Then
                                BudgetControlJudge = False
                            End If
                        End If
                        Str = Str + StrTips
                    Next
                    ds = GetBillBudgetData(sysParams, BillID, "2", subjectDR("BILLB_SUBJECT_BUDGET").ToString.Trim, G_WS)
                    For Each BillBudgetDR As DataRow In ds.Tables(0).Rows
                        If BillBudgetDR("BUDGET_RIGID").ToString.Trim.ToUpper = "Y" Then
                            Rigid = True
                        Else
                            Rigid = False
                        End If
                        If Not GetBudgetResult(sysParams, BillID, BillBudgetDR("BUDGET_ROLL"), "2", BillBudgetDR, Rigid, StrTips, G_WS) Then
                            If Rigid Then
                                BudgetControlJudge = False
                            End If
                        End If
                        Str = Str + StrTips
                    Next
                    ds = GetBillBudgetData(sysParams, BillID, "3", subjectDR("BILLB_SUBJECT_BUDGET").ToString.Trim, G_WS)
                    For Each BillBudgetDR As DataRow In ds.Tables(0).Rows
                        If BillBudgetDR("BUDGET_RIGID").ToString.Trim.ToUpper = "Y" Then
                            Rigid = True
                        Else
                            Rigid = False
                        End If
                        If Not GetBudgetResult(sysParams, BillID, BillBudgetDR("BUDGET_ROLL"), "3", BillBudgetDR, Rigid, StrTips, G_WS) Then
                            If Rigid Then
                                BudgetControlJudge = False
                            End If
                        End If
                        Str = Str + StrTips
                    Next
                ' For any other subject type, the type itself is used both to merge the bill rows
                ' and to select the budget rows, so types 1 to 3 and 8 to 11 are checked once.
                Case Else
                    ds = GetBillBudgetData(sysParams, BillID, subjectDR("SUBJECTB_TYPE").ToString.Trim, subjectDR("BILLB_SUBJECT_BUDGET").ToString.Trim, G_WS)
                    For Each BillBudgetDR As DataRow In ds.Tables(0).Rows
                        If BillBudgetDR("BUDGET_RIGID").ToString.Trim.ToUpper = "Y" Then
                            Rigid = True
                        Else
                            Rigid = False
                        End If
                        If Not GetBudgetResult(sysParams, BillID, BillBudgetDR("BUDGET_ROLL"), subjectDR("SUBJECTB_TYPE").ToString.Trim, BillBudgetDR, Rigid, StrTips, G_WS) Then
                            If Rigid Then
                                BudgetControlJudge = False
                            End If
                        End If
                        Str = Str + StrTips
                    Next

            End Select
        Next

    End Function
    ''' <summary>
    ''' 根据滚动原则获取总预算并判断是否在该滚动原则中(圆线代表1年中的滚动原则，竖线代表按照跨度。调整则说明起始时间不一致)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetTipsByRollBudget(ByVal sysParams() As String, ByVal RollType As Integer, ByVal ds As DataSet, ByVal BillID As String, ByVal billbudgetDR As DataRow, ByVal Rigid As Boolean, ByRef Str As String, ByVal G_WS As DBBase.localhost.WebService) As Boolean
        ' Starts True and is cleared only by a failed rigid check in the second pass below. The
        ' rolled check in the first pass adds a tip, but its return value is not read.
        Dim balanceControlRoll As Boolean = True
        Str = ""
        Dim TotalAccountBudgect As Decimal
        Dim TotalAccount As Decimal
        Dim CCBudget As Decimal
        Dim ccdata As Decimal
        Dim strwhere As String

        Dim StrTips As String
        ' When no budget rows match, no tips are produced and the method returns True, so a line
        ' with no budget never blocks the bill here.
        If ds.Tables(0).Rows.Count > 0 Then
            TotalAccountBudgect = 0
            TotalAccount = 0
            CCBudget = 0           '实际金额
            ccdata = 0
            StrTips = ""
            '根据每类的滚动原则得到滚动点对应的总控制预算

            If RollType <> 0 Then
                '判断滚动点之前的总额
                If RollType = 3 Then
                    ' For quarter rolling (RollType 3), this sums every nonzero month code below
                    ' the current quarter's code. For a date in August the code is (8 - 1) \ 3 +
                    ' 13 = 15, so rows coded 1 to 14 in ds are included.
                    For Each BudgetDataDR As DataRow In ds.Tables(0).Select("BUDGETD_MONTH <> 0 and BUDGETD_MONTH < " & (CDate(billbudgetDR("BILL_BUDGET_DATE")).Month - 1) \ 3 + 13)
                        TotalAccountBudgect = TotalAccountBudgect + BudgetDataDR("BUDGETD_AMOUNT")
                    Next
                Else
                    ' Quarter rolling (RollType 1) takes only the earlier months of the quarter, as
                    ' its spending below runs from the quarter's first month.
                    For Each BudgetDataDR As DataRow In ds.Tables(0).Select("BUDGETD_MONTH <> 0 and BUDGETD_MONTH < " & CDate(billbudgetDR("BILL_BUDGET_DATE")).Month & If(RollType = 1, " and BUDGETD_MONTH >= " & ((CDate(billbudgetDR("BILL_BUDGET_DATE")).Month - 1) \ 3) * 3 + 1, ""))
                        TotalAccountBudgect = TotalAccountBudgect + BudgetDataDR("BUDGETD_AMOUNT")
                    Next
                End If
                '获取当前状态下预算已发生数（按照发生数预算）
                If RollType = 3 Then
                    ' Spending in the rolled period before the current one, matching the budget
                    ' just summed. RollType is passed so GetBudgetCCbyBudgetType chooses the
                    ' rolling date range rather than the single-period range. The flag is read
                    ' from the first budget row.
                    CCBudget = GetBudgetCCbyBudgetType(sysParams, BillID, billbudgetDR("BILL_HS_SYSTEM").ToString, billbudgetDR("BILLB_SUBJECT_BUDGET").ToString, ds.Tables(0).Rows(0)("BUDGETD_FLAG").ToString, CDate(billbudgetDR("BILL_BUDGET_DATE")).Year, (CDate(billbudgetDR("BILL_BUDGET_DATE")).Month - 1) \ 3 + 13, billbudgetDR("BILLB_BUDGET_DEPARTMENT").ToString, billbudgetDR("BILLB_BUDGET_PROJECT").ToString, billbudgetDR("BILLB_USER").ToString, RollType, G_WS)
                Else
                    CCBudget = GetBudgetCCbyBudgetType(sysParams, BillID, billbudgetDR("BILL_HS_SYSTEM").ToString, billbudgetDR("BILLB_SUBJECT_BUDGET").ToString, ds.Tables(0).Rows(0)("BUDGETD_FLAG").ToString, CDate(billbudgetDR("BILL_BUDGET_DATE")).Year, CDate(billbudgetDR("BILL_BUDGET_DATE")).Month, billbudgetDR("BILLB_BUDGET_DEPARTMENT").ToString, billbudgetDR("BILLB_BUDGET_PROJECT").ToString, billbudgetDR("BILLB_USER").ToString, RollType, G_WS)
                End If
                '获取预算总控制数
                If RollType = 3 Then
                    ' The current period's own budget: the quarter-code row for RollType 3,
                    ' otherwise the row for the bill's month.
                    For Each BudgetDataDR As DataRow In ds.Tables(0).Select("BUDGETD_MONTH <> 0 and BUDGETD_MONTH = " & (CDate(billbudgetDR("BILL_BUDGET_DATE")).Month - 1) \ 3 + 13)

                        TotalAccount = TotalAccount + BudgetDataDR("BUDGETD_AMOUNT")
                    Next
                Else
                    For Each BudgetDataDR As DataRow In ds.Tables(0).Select("BUDGETD_MONTH <> 0 and BUDGETD_MONTH = " & CDate(billbudgetDR("BILL_BUDGET_DATE")).Month)

                        TotalAccount = TotalAccount + BudgetDataDR("BUDGETD_AMOUNT")
                    Next
                End If

                ' Unspent budget from earlier periods is carried into the current period. For
                ' example, a current budget of 1000, earlier budget of 3000 and earlier spending
                ' of 2500 give 1000 + (3000 - 2500) = 1500 available.
                TotalAccount = TotalAccount + (TotalAccountBudgect - CCBudget)

                If RollType = 3 Then
                    ' Spending inside the current period alone. RollType 0 selects the plain
                    ' single-period date range.
                    ccdata = GetBudgetCCbyBudgetType(sysParams, BillID, billbudgetDR("BILL_HS_SYSTEM").ToString, billbudgetDR("BILLB_SUBJECT_BUDGET").ToString, ds.Tables(0).Rows(0)("BUDGETD_FLAG").ToString, CDate(billbudgetDR("BILL_BUDGET_DATE")).Year, (CDate(billbudgetDR("BILL_BUDGET_DATE")).Month - 1) \ 3 + 13, billbudgetDR("BILLB_BUDGET_DEPARTMENT").ToString, billbudgetDR("BILLB_BUDGET_PROJECT").ToString, billbudgetDR("BILLB_USER").ToString, 0, G_WS)
                Else
                    ccdata = GetBudgetCCbyBudgetType(sysParams, BillID, billbudgetDR("BILL_HS_SYSTEM").ToString, billbudgetDR("BILLB_SUBJECT_BUDGET").ToString, ds.Tables(0).Rows(0)("BUDGETD_FLAG").ToString, CDate(billbudgetDR("BILL_BUDGET_DATE")).Year, CDate(billbudgetDR("BILL_BUDGET_DATE")).Month, billbudgetDR("BILLB_BUDGET_DEPARTMENT").ToString, billbudgetDR("BILLB_BUDGET_PROJECT").ToString, billbudgetDR("BILLB_USER").ToString, 0, G_WS)
                End If

                If RollType = 3 Then
                    ' The rolled tip passes the rolling type so the message carries the rolling
                    ' wording for the quarter. The Boolean result is discarded here.
                    GetTipsbyBudgetType(sysParams, billbudgetDR("BILLB_SUBJECTB_NAME").ToString, ds.Tables(0).Rows(0)("BUDGETD_FLAG").ToString, CDate(billbudgetDR("BILL_BUDGET_DATE")).Year, (CDate(billbudgetDR("BILL_BUDGET_DATE")).Month - 1) \ 3 + 13, billbudgetDR("BILLB_BUDGET_DEPARTMENT_NAME").ToString, billbudgetDR("BILLB_BUDGET_PROJECT_NAME").ToString, billbudgetDR("BILLB_USER_NAME").ToString, ccdata, TotalAccount, billbudgetDR("BILLB_AMOUNT"), RollType, StrTips)
                Else
                    GetTipsbyBudgetType(sysParams, billbudgetDR("BILLB_SUBJECTB_NAME").ToString, ds.Tables(0).Rows(0)("BUDGETD_FLAG").ToString, CDate(billbudgetDR("BILL_BUDGET_DATE")).Year, CDate(billbudgetDR("BILL_BUDGET_DATE")).Month, billbudgetDR("BILLB_BUDGET_DEPARTMENT_NAME").ToString, billbudgetDR("BILLB_BUDGET_PROJECT_NAME").ToString, billbudgetDR("BILLB_USER_NAME").ToString, ccdata, TotalAccount, billbudgetDR("BILLB_AMOUNT"), RollType, StrTips)
                End If
                ' The rolled tip comes first in Str, ahead of the period totals added below.
                Str = Str + StrTips
            End If

            '分段滚动与分段累计的类别需要取特殊的月份的总额

            TotalAccountBudgect = 0
            ' The totals are reset so the second pass does not mix in the rolled figures.
            TotalAccount = 0
            CCBudget = 0           '实际金额
            ccdata = 0
            strwhere = ""
            ' Picks which budget rows are checked on their own: every fetched row when there is no
            ' rolling, the current quarter's row for RollType 1, and the year row (month 0) for
            ' the other rolling types.
            If RollType <> 0 Then
                If RollType = 1 Then
                    strwhere = "BUDGETD_MONTH = " & (CDate(billbudgetDR("BILL_BUDGET_DATE")).Month - 1) \ 3 + 13
                Else
                    strwhere = "BUDGETD_MONTH = 0"
                End If
            Else
                strwhere = "1=1"
            End If
            ' With no rolling, each fetched row is checked separately. For example, a month row
            ' and its quarter row each get their own tip and their own chance to fail.
            For Each BudgetDataDR As DataRow In ds.Tables(0).Select(strwhere)
                ' This is an assignment, not a sum, because each row is compared against its own
                ' amount.
                TotalAccount = BudgetDataDR("BUDGETD_AMOUNT")

                ' Spending is measured over the row's own period code: 0 for the year, 1 to 12 for
                ' a month, 13 to 16 for a quarter. The RollType argument is 0, so no rolling range
                ' is used.
                ccdata = GetBudgetCCbyBudgetType(sysParams, BillID, billbudgetDR("BILL_HS_SYSTEM").ToString, billbudgetDR("BILLB_SUBJECT_BUDGET").ToString, BudgetDataDR("BUDGETD_FLAG").ToString, CDate(billbudgetDR("BILL_BUDGET_DATE")).Year, BudgetDataDR("BUDGETD_MONTH"), billbudgetDR("BILLB_BUDGET_DEPARTMENT").ToString, billbudgetDR("BILLB_BUDGET_PROJECT").ToString, billbudgetDR("BILLB_USER").ToString, 0, G_WS)
                ' Only this comparison can fail the line, and only when the line is rigid.
                If Not GetTipsbyBudgetType(sysParams, billbudgetDR("BILLB_SUBJECTB_NAME").ToString, BudgetDataDR("BUDGETD_FLAG").ToString, CDate(billbudgetDR("BILL_BUDGET_DATE")).Year, BudgetDataDR("BUDGETD_MONTH"), billbudgetDR("BILLB_BUDGET_DEPARTMENT_NAME").ToString, billbudgetDR("BILLB_BUDGET_PROJECT_NAME").ToString, billbudgetDR("BILLB_USER_NAME").ToString, ccdata, TotalAccount, billbudgetDR("BILLB_AMOUNT"), 0, StrTips) Then
                    If Rigid Then
                        balanceControlRoll = False
                    End If
                End If
                Str = Str + StrTips
            Next
        End If

        ' Returns False only if some row in the second pass was over budget while Rigid was set.
        Return balanceControlRoll
    End Function
    ''' <summary>
    ''' Builds one HTML tip and returns whether the bill fits the budget. Amount is the spending so
    ''' far, dataAmount is the budget and billAmount is this bill's amount. The dimension names come
    ''' from the flag, and the period wording comes from the month code and RollType. All fixed
    ''' wording comes from ReadErrorMessage.
    ''' </summary>
    Private Function GetTipsbyBudgetType(ByVal sysParams() As String, ByVal subBudgetName As String, ByVal type As String, ByVal year As Integer, ByVal month As Integer, ByVal dptName As String, ByVal prjName As String, ByVal userName As String, ByVal Amount As Decimal, ByVal dataAmount As Decimal, ByVal billAmount As Decimal, ByVal RollType As Integer, ByRef Tipmessage As String) As Boolean
        Dim str As String
        str = subBudgetName + " "
        ' A flag not listed here adds no dimension names, and the tip keeps only the subject name.
        Select Case type.Trim.ToUpper
            Case "DPT"
                str = str & dptName.Trim & DBCommon.ResourceCenter.ReadErrorMessage(sysParams, "01.002.00101")
            Case "PRJ"
                str = str & prjName.Trim & DBCommon.ResourceCenter.ReadErrorMessage(sysParams, "01.002.00102")
            Case "PER"
                str = str & userName.Trim & DBCommon.ResourceCenter.ReadErrorMessage(sysParams, "01.002.00100")
            Case "DPT-PRJ"
                str = str & dptName.Trim & DBCommon.ResourceCenter.ReadErrorMessage(sysParams, "01.002.00101")
                str = str & prjName.Trim & DBCommon.ResourceCenter.ReadErrorMessage(sysParams, "01.002.00102")
            Case "DPT-PER"
                str = str & dptName.Trim & DBCommon.ResourceCenter.ReadErrorMessage(sysParams, "01.002.00101")
                str = str & userName.Trim & DBCommon.ResourceCenter.ReadErrorMessage(sysParams, "01.002.00100")
            Case "PRJ-PER"
                str = str & prjName.Trim & DBCommon.ResourceCenter.ReadErrorMessage(sysParams, "01.002.00102")
                str = str & userName.Trim & DBCommon.ResourceCenter.ReadErrorMessage(sysParams, "01.002.00100")
            Case "DPT-PRJ-PER"
                str = str & dptName.Trim & DBCommon.ResourceCenter.ReadErrorMessage(sysParams, "01.002.00101")
                str = str & prjName.Trim & DBCommon.ResourceCenter.ReadErrorMessage(sysParams, "01.002.00102")
                str = str & userName.Trim & DBCommon.ResourceCenter.ReadErrorMessage(sysParams, "01.002.00100")
        End Select
        ' Month code 0 stands for the whole year, 1 to 12 for months, and 13 to 16 for quarters 1
        ' to 4. Any other code adds no period text.
        Select Case month
            Case 0
                str = str & year.ToString & DBCommon.ResourceCenter.ReadErrorMessage(sysParams, "01.002.00105")
                str = str & DBCommon.ResourceCenter.ReadErrorMessage(sysParams, "01.002.00106") & ":"
            Case 1 To 12
                str = str & month.ToString & DBCommon.ResourceCenter.ReadErrorMessage(sysParams, "01.002.00103")
                Select Case RollType
                    ' Monthly rolling (1 or 2) gets the rolling wording; any other RollType gets
                    ' the plain wording.
                    Case 1, 2
                        str = str & DBCommon.ResourceCenter.ReadErrorMessage(sysParams, "01.002.00112") & ":"
                    Case Else
                        str = str & DBCommon.ResourceCenter.ReadErrorMessage(sysParams, "01.002.00106") & ":"
                End Select
            Case 13 To 16
                ' The quarter number is code minus 12; for example, code 14 is shown as 2.
                str = str & (month - 12).ToString & DBCommon.ResourceCenter.ReadErrorMessage(sysParams, "01.002.00104")
                If RollType = 3 Then
                    str = str & DBCommon.ResourceCenter.ReadErrorMessage(sysParams, "01.002.00112") & ":"
                Else
                    str = str & DBCommon.ResourceCenter.ReadErrorMessage(sysParams, "01.002.00106") & ":"
                End If

        End Select
        ' The three figures are shown in the order budget, spending, bill amount, as their plain
        ' decimal text.
        str = str & DBCommon.ResourceCenter.ReadErrorMessage(sysParams, "01.002.00107") & dataAmount.ToString & ","
        str = str & DBCommon.ResourceCenter.ReadErrorMessage(sysParams, "01.002.00108") & Amount.ToString & ","
        str = str & DBCommon.ResourceCenter.ReadErrorMessage(sysParams, "01.002.00109") & billAmount.ToString
        ' A zero budget skips the ratio tests, which would otherwise divide by zero. It always
        ' fails and shows red.
        If dataAmount <> 0 Then
            ' Spending plus the bill is compared with the budget. For example, a budget of 1000
            ' with 700 spent and a bill of 200 gives 900, which fits; a bill of 400 gives 1100,
            ' which does not.
            If (billAmount + Amount) > dataAmount Then
                str = str & DBCommon.ResourceCenter.ReadErrorMessage(sysParams, "01.002.00110")
                ' Above 120% of the budget the tip is red, otherwise orange. In the example, 1100
                ' / 1000 = 1.1 gives orange.
                If (billAmount + Amount) / dataAmount > 1.2 Then
                    Tipmessage = "<span style='color:#ff0000'>" & str & "</span><br>"
                Else
                    Tipmessage = "<span style='color:#ff9900'>" & str & "</span><br>"
                End If
                Return False
            Else
                ' Within budget, use above 80% is shown bright green and lower use dark green. In
                ' the example, 900 / 1000 = 0.9 gives bright green.
                If (billAmount + Amount) / dataAmount > 0.8 Then
                    Tipmessage = "<span style='color:#00ff00'>" & str & "</span><br>"
                Else
                    Tipmessage = "<span style='color:#006600'>" & str & "</span><br>"
                End If
                Return True
            End If
        Else
            str = str & DBCommon.ResourceCenter.ReadErrorMessage(sysParams, "01.002.00110")
            Tipmessage = "<span style='color:#ff0000'>" & str & "</span><br>"
            Return False
        End If
    End Function
    ''' <summary>
    ''' 获取实际发生数
    ''' </summary>
    ''' <param name="type">类型</param>
    ''' <param name="year">年</param>
    ''' <param name="month">月</param>
    ''' <param name="dpt">部门</param>
    ''' <param name="prj">项目</param>
    ''' <param name="user">人员</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetBudgetCCbyBudgetType(ByVal sysParams() As String, ByVal BillID As String, ByVal BillHS As String, ByVal subBudget As String, ByVal type As String, ByVal year As Integer, ByVal month As Integer, ByVal dpt As String, ByVal prj As String, ByVal user As String, ByVal RollType As Integer, ByVal G_WS As DBBase.localhost.WebService) As Decimal
        ' Returns spending for one budget line and period as a Decimal summed from
        ' VBILL_BUDGET_CONTROL rows. The query is limited to the bill, its system and its subject,
        ' then narrowed by the dimension values the flag names. The month code and RollType set
        ' the date range.
        Dim strsql As String
        Dim budgetdata As DataSet
        ' Every value is put through SqlText before it is placed inside a quoted SQL literal.
        strsql = "select * from VBILL_BUDGET_CONTROL where BILL_ID='" & SqlText(BillID) & "' and BILL_HS_SYSTEM='" & SqlText(BillHS) & "' and BILLB_SUBJECT_BUDGET='" & SqlText(subBudget) & "'"

        ' An unknown flag adds no dimension filter, so rows for every dimension of the subject are
        ' summed.
        Select Case type.Trim.ToUpper
            Case "DPT"
                strsql = strsql & " and BILLB_BUDGET_DEPARTMENT='" & SqlText(dpt) & "'"

            Case "PRJ"
                strsql = strsql & " and BILLB_BUDGET_PROJECT='" & SqlText(prj) & "'"

            Case "PER"
                strsql = strsql & " and BILLB_USER='" & SqlText(user) & "'"

            Case "DPT-PRJ"
                strsql = strsql & " and BILLB_BUDGET_DEPARTMENT='" & SqlText(dpt) & "' and BILLB_BUDGET_PROJECT='" & SqlText(prj) & "'"

            Case "DPT-PER"
                strsql = strsql & " and BILLB_BUDGET_DEPARTMENT='" & SqlText(dpt) & "' and BILLB_USER='" & SqlText(user) & "'"

            Case "PRJ-PER"
                strsql = strsql & " and BILLB_BUDGET_PROJECT='" & SqlText(prj) & "' and BILLB_USER='" & SqlText(user) & "'"

            Case "DPT-PRJ-PER"
                ' The three-part flag filters on all of project, person and department; the order
                ' of the conditions does not change the result.
                strsql = strsql & " and BILLB_BUDGET_PROJECT='" & SqlText(prj) & "' and BILLB_USER='" & SqlText(user) & "' and BILLB_BUDGET_DEPARTMENT='" & SqlText(dpt) & "'"

        End Select
        ' The period code picks the date range of the spending; each range ends before the first day
        ' of the next period, so a bill dated on that day counts in one period only. For RollType 1
        ' the range runs from the first month of the quarter to the start of the current month. May
        ' gives ((5 - 1) \ 3) * 3 + 1 = 4, so the range is April 1 up to May 1. RollType 2 starts at
        ' January 1. A combination not listed adds no date condition.
        Select Case month
            Case 0
                strsql = strsql & " and BILL_BUDGET_DATE>='" & year.ToString & "-01-01' and BILL_BUDGET_DATE<'" & (year + 1).ToString & "-01-01'"
            ' For months 1 to 11 with RollType 0 the range is the month itself, ending at the
            ' first day of the next month.
            Case 1 To 11
                If RollType = 0 Then
                    strsql = strsql & " and BILL_BUDGET_DATE>='" & year.ToString & "-" & month.ToString & "-01' and BILL_BUDGET_DATE<'" & year.ToString & "-" & (month + 1).ToString & "-01'"
                ElseIf RollType = 1 Then
                    strsql = strsql & " and BILL_BUDGET_DATE>='" & year.ToString & "-" & (((month - 1) \ 3) * 3 + 1).ToString & "-01' and BILL_BUDGET_DATE<'" & year.ToString & "-" & month.ToString & "-01'"
                ElseIf RollType = 2 Then
                    strsql = strsql & " and BILL_BUDGET_DATE>='" & year.ToString & "-01-01' and BILL_BUDGET_DATE<'" & year.ToString & "-" & month.ToString & "-01'"

                End If
            ' December is handled separately because month + 1 would give month 13. RollType 0
            ' ends at the next year's January 1, and RollType 1 runs from October 1 up to December
            ' 1.
            Case 12
                If RollType = 0 Then
                    strsql = strsql & " and BILL_BUDGET_DATE>='" & year.ToString & "-" & month.ToString & "-01' and BILL_BUDGET_DATE<'" & (year + 1).ToString & "-01-01'"
                ElseIf RollType = 1 Then
                    strsql = strsql & " and BILL_BUDGET_DATE>='" & year.ToString & "-10-01' and BILL_BUDGET_DATE<'" & year.ToString & "-" & month.ToString & "-01'"
                ElseIf RollType = 2 Then
                    strsql = strsql & " and BILL_BUDGET_DATE>='" & year.ToString & "-01-01' and BILL_BUDGET_DATE<'" & year.ToString & "-" & month.ToString & "-01'"

                End If
            ' A quarter code q gives the month range (q - 12) * 3 - 2 up to (q - 12) * 3 + 1. Code
            ' 14 covers months 4 up to 7; with RollType 3 it covers January 1 up to April 1.
            Case 13 To 15
                If RollType = 0 Then
                    strsql = strsql & " and BILL_BUDGET_DATE>='" & year.ToString & "-" & ((month - 12) * 3 - 2).ToString & "-01' and BILL_BUDGET_DATE<'" & year.ToString & "-" & ((month - 12) * 3 + 1).ToString & "-01'"
                ElseIf RollType = 3 Then
                    strsql = strsql & " and BILL_BUDGET_DATE>='" & year.ToString & "-01-01' and BILL_BUDGET_DATE<'" & year.ToString & "-" & ((month - 12) * 3 - 2).ToString & "-01'"
                End If
            ' Quarter 4 is handled separately because its end falls in the next year.
            Case 16
                If RollType = 0 Then
                    strsql = strsql & " and BILL_BUDGET_DATE>='" & year.ToString & "-10-01' and BILL_BUDGET_DATE<'" & (year + 1).ToString & "-01-01'"
                ElseIf RollType = 3 Then
                    strsql = strsql & " and BILL_BUDGET_DATE>='" & year.ToString & "-01-01' and BILL_BUDGET_DATE<'" & year.ToString & "-10-01'"
                End If

        End Select
        ' The built SQL is run through AppDB with the caller's parameters and web service.
        budgetdata = DBBase.AppDB.getDataSet(sysParams, strsql, G_WS)

        ' The spending is the first column summed over the rows found: no rows, or blank cells, give 0.
        For Each spentDR As DataRow In budgetdata.Tables(0).Rows
            If spentDR(0).ToString.Trim <> "" Then GetBudgetCCbyBudgetType += spentDR(0)
        Next

    End Function

#End Region

#Region "获取预算数据"
    ''' <summary>
    ''' 获取预算数据
    ''' </summary>
    ''' <param name="BudgetDate">预算发生日期(单据填写触发的预算发生日期)</param>
    ''' <param name="Roll">获取总预算 True 还是只获取预算金额（预算数据中的滚动月份金额）</param>
    ''' <returns></returns>
    ''' <remarks>Roll  True 获取总预算 False 则只获取滚动预算金额，使用于判断多个预算科目时统计多个科目期间发生数，该数值只获一次</remarks>
    Public Function GetBudgetData(ByVal sysParams() As String, ByVal BillHS As String, ByVal SubBudgetType As String, ByVal SubBudgetControlMode As String, ByVal BudgetDate As Date, ByVal subjectBudget As String, ByVal dept As String, ByVal prj As String, ByVal per As String, ByVal Roll As Boolean, ByVal G_WS As DBBase.localhost.WebService) As DataSet
        ' Returns budget rows from VBUDGET_DATA for one system and subject. They are narrowed by
        ' the dimension type (1 to 11) and by the control mode, which sets which period codes of
        ' the bill's year are fetched. An unknown type or mode adds no condition for that part.
        Dim strsql As String
        Dim dsReturn As New DataSet
        ' Each parameter value is put through SqlText before it is placed inside the quoted SQL
        ' text.
        strsql = "select * from VBUDGET_DATA where BUDGETD_HSS='" & SqlText(BillHS) & "' and BUDGETD_SUBJECT_BUDGET='" & SqlText(subjectBudget) & "'"
        Select Case SubBudgetType.Trim
            Case "1"
                strsql = strsql & " and BUDGETD_FLAG='DPT' and BUDGETD_DEPARTMENT='" & SqlText(dept) & "'"
            Case "2"
                strsql = strsql & " and BUDGETD_FLAG='PRJ' and BUDGETD_PROJECT='" & SqlText(prj) & "'"
            Case "3"
                strsql = strsql & " and BUDGETD_FLAG='PER' and BUDGETD_USER='" & SqlText(per) & "'"
            Case "4"
                ' Types 4 to 7 fetch rows for more than one flag at once, each matched on its own
                ' dimension value.
                strsql = strsql & " and ((BUDGETD_FLAG='DPT' and BUDGETD_DEPARTMENT='" & SqlText(dept) & "') or (BUDGETD_FLAG='PRJ' and BUDGETD_PROJECT='" & SqlText(prj) & "'))"
            Case "5"
                strsql = strsql & " and ((BUDGETD_FLAG='DPT' and BUDGETD_DEPARTMENT='" & SqlText(dept) & "') or (BUDGETD_FLAG='PER' and BUDGETD_USER='" & SqlText(per) & "'))"
            Case "6"
                strsql = strsql & " and ((BUDGETD_FLAG='PRJ' and BUDGETD_PROJECT='" & SqlText(prj) & "') or (BUDGETD_FLAG='PER' and BUDGETD_USER='" & SqlText(per) & "'))"
            Case "7"
                strsql = strsql & " and ((BUDGETD_FLAG='DPT' and BUDGETD_DEPARTMENT='" & SqlText(dept) & "') or (BUDGETD_FLAG='PRJ' and BUDGETD_PROJECT='" & SqlText(prj) & "') or (BUDGETD_FLAG='PER' and BUDGETD_USER='" & SqlText(per) & "'))"
            ' Types 8 to 11 match a single combined flag and require every named dimension to
            ' match.
            Case "8"
                strsql = strsql & " and BUDGETD_FLAG='DPT-PRJ' and BUDGETD_DEPARTMENT='" & SqlText(dept) & "' and BUDGETD_PROJECT='" & SqlText(prj) & "'"
            Case "9"
                strsql = strsql & " and BUDGETD_FLAG='DPT-PER' and BUDGETD_DEPARTMENT='" & SqlText(dept) & "' and BUDGETD_USER='" & SqlText(per) & "'"
            Case "10"
                strsql = strsql & " and BUDGETD_FLAG='PRJ-PER' and BUDGETD_PROJECT='" & SqlText(prj) & "' and BUDGETD_USER='" & SqlText(per) & "'"
            Case "11"
                strsql = strsql & " and BUDGETD_FLAG='DPT-PRJ-PER' and BUDGETD_PROJECT='" & SqlText(prj) & "' and BUDGETD_USER='" & SqlText(per) & "' and BUDGETD_DEPARTMENT='" & SqlText(dept) & "'"
        End Select

        '预算控制月份方式
        Select Case SubBudgetControlMode.Trim
            Case "1"    '按照月份
                strsql = strsql & " and BUDGETD_YEAR=" & BudgetDate.Year.ToString & " and BUDGETD_MONTH=" & BudgetDate.Month.ToString
            Case "2"    '按照季度
                ' The quarter code is (month - 1) \ 3 + 13; for example, May gives 14.
                strsql = strsql & " and BUDGETD_YEAR=" & BudgetDate.Year.ToString & " and BUDGETD_MONTH=" & ((BudgetDate.Month - 1) \ 3 + 13).ToString
            Case "3"    '按照年度
                strsql = strsql & " and BUDGETD_YEAR=" & BudgetDate.Year.ToString & " and BUDGETD_MONTH=0"
            Case "4"    '按照跨期-季度
                ' Cross-period quarter mode: without Roll, it fetches the bill's month and its
                ' quarter row. With Roll, it also fetches the quarter's first month, which is 4
                ' for May.
                strsql = strsql & " and BUDGETD_YEAR=" & BudgetDate.Year.ToString
                ' Both branches leave one parenthesis open, which the line after this If closes.
                ' They must stay paired so the OR conditions remain grouped under the year filter.
                If Not Roll Then
                    strsql = strsql & " and (BUDGETD_MONTH=" & BudgetDate.Month.ToString
                Else
                    strsql = strsql & " and ((BUDGETD_MONTH=" & (((BudgetDate.Month - 1) \ 3) * 3 + 1).ToString & " or BUDGETD_MONTH=" & BudgetDate.Month.ToString & ")"
                End If
                strsql = strsql & " or BUDGETD_MONTH=" & ((BudgetDate.Month - 1) \ 3 + 13).ToString & ")"
            Case "5"    '按照跨期-月份
                ' Cross-period month mode: the bill's month and the year row (month 0), plus
                ' January when Roll is set.
                strsql = strsql & " and BUDGETD_YEAR=" & BudgetDate.Year.ToString
                If Not Roll Then
                    strsql = strsql & " and (BUDGETD_MONTH=" & BudgetDate.Month.ToString
                Else
                    strsql = strsql & " and ((BUDGETD_MONTH=1 or BUDGETD_MONTH=" & BudgetDate.Month.ToString & ")"
                End If
                strsql = strsql & " or BUDGETD_MONTH=0)"
            Case "6"    '跨期-年度
                ' Cross-period year mode: the bill's quarter row and the year row, plus the first
                ' quarter's row (13) when Roll is set.
                strsql = strsql & " and BUDGETD_YEAR=" & BudgetDate.Year.ToString
                If Not Roll Then
                    strsql = strsql & " and (BUDGETD_MONTH=" & ((BudgetDate.Month - 1) \ 3 + 13).ToString
                Else
                    strsql = strsql & " and ((BUDGETD_MONTH=13 or BUDGETD_MONTH=" & ((BudgetDate.Month - 1) \ 3 + 13).ToString & ")"
                End If
                strsql = strsql & " or BUDGETD_MONTH=0) "
        End Select

        ' The DataSet from AppDB is returned directly, and callers read its first table.
        dsReturn = DBBase.AppDB.getDataSet(sysParams, strsql, G_WS)

        Return dsReturn
    End Function
#End Region

#Region "预算控制流程"
#Region "获取预算控制科目"
    ''' <summary>
    ''' 获取预算控制科目
    ''' </summary>
    ''' <param name="BillID">单据ID</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetBillBudgetSubject(ByVal sysParams() As String, ByVal BillID As String, ByVal G_WS As DBBase.localhost.WebService) As DataSet
        ' Lists the bill's budget subjects, one row for each distinct subject and subject type,
        ' taken from VBILL_BUDGET.
        Dim strsql As String

        strsql = "select DISTINCT BILLB_SUBJECT_BUDGET,SUBJECTB_TYPE from VBILL_BUDGET where BILL_ID='" & SqlText(BillID) & "' "

        Return DBBase.AppDB.getDataSet(sysParams, strsql, G_WS)

    End Function

#End Region

#Region "根据单据上预算控制科目-获取预算控制结果"
    ''' <summary>
    ''' 根据单据上预算控制科目-获取预算控制结果
    ''' </summary>
    ''' <param name="SubBudgetType">单据中预算方式不一定与预算控制方式相同是单据中预算方式</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetBudgetResult(ByVal sysParams() As String, ByVal BillID As String, ByVal RollType As Integer, ByVal SubBudgetType As String, ByVal billbudgetDR As DataRow, ByVal Rigid As Boolean, ByRef Str As String, ByVal G_WS As DBBase.localhost.WebService) As Boolean
        ' Checks one merged bill line. Its budget rows are fetched using the line's control mode,
        ' date and dimension values. The comparison is then left to GetTipsByRollBudget, and this
        ' returns False only when that check fails and the line is rigid.
        Dim ds As DataSet
        Dim balanceControl As Boolean = True
        ' Any nonzero rolling type asks GetBudgetData for the extra rows the rolling checks read.
        ' RollType 0 fetches only the single period.
        Dim roll As Boolean = True
        If RollType = 0 Then
            roll = False
        End If
        Str = ""
        ' SubBudgetType comes from the caller and can differ from the subject's own type, which is
        ' how types 4 to 7 are checked one dimension at a time.
        ds = GetBudgetData(sysParams, billbudgetDR("BILL_HS_SYSTEM").ToString, SubBudgetType, billbudgetDR("BUDGET_CONTROL_MODE").ToString, CDate(billbudgetDR("BILL_BUDGET_DATE")), billbudgetDR("BILLB_SUBJECT_BUDGET").ToString, billbudgetDR("BILLB_BUDGET_DEPARTMENT").ToString, billbudgetDR("BILLB_BUDGET_PROJECT").ToString, billbudgetDR("BILLB_USER").ToString, roll, G_WS)
        '根据滚动类别计算预算
        Dim StrTips As String = ""
        If Not GetTipsByRollBudget(sysParams, RollType, ds, BillID, billbudgetDR, Rigid, StrTips, G_WS) Then
            If Rigid Then
                balanceControl = False
            End If
        End If
        Str = Str + StrTips
        Return balanceControl
    End Function
#End Region

#Region "获取单据预算明细"
    ''' <summary>
    ''' 获取单据预算明细(按预算方式合并金额)
    ''' </summary>
    ''' <param name="SubBudgetType">预算方式</param>
    ''' <param name="SubBudget">预算科目</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetBillBudgetData(ByVal sysParams() As String, ByVal BillID As String, ByVal SubBudgetType As String, ByVal SubBudget As String, ByVal G_WS As DBBase.localhost.WebService) As DataSet
        ' Returns the bill's rows for one subject, with amounts added together for rows that share
        ' the same values in the dimensions that SubBudgetType names. For example, under type "1",
        ' two department D rows of 100 and 50 become one row of 150. The first row seen keeps its
        ' other columns.
        Dim ds, dsReturn As DataSet
        Dim strFilter As String = ""
        Dim strsql As String
        Dim sameRows() As DataRow
        strsql = "select * from VBILL_BUDGET where BILL_ID='" & SqlText(BillID) & "' and BILLB_SUBJECT_BUDGET='" & SqlText(SubBudget) & "'"
        ds = DBBase.AppDB.getDataSet(sysParams, strsql, G_WS)
        ' Clone copies only the schema, so dsReturn starts empty and fills with merged rows.
        dsReturn = ds.Clone
        For Each billDR As DataRow In ds.Tables(0).Rows
            Select Case SubBudgetType
                Case "1"
                    strFilter = "BILLB_BUDGET_DEPARTMENT = '" & SqlText(billDR("BILLB_BUDGET_DEPARTMENT").ToString) & "'"
                Case "2"
                    strFilter = "BILLB_BUDGET_PROJECT = '" & SqlText(billDR("BILLB_BUDGET_PROJECT").ToString) & "'"
                Case "3"
                    strFilter = "BILLB_USER = '" & SqlText(billDR("BILLB_USER").ToString) & "'"
                Case "8"
                    strFilter = "BILLB_BUDGET_DEPARTMENT = '" & SqlText(billDR("BILLB_BUDGET_DEPARTMENT").ToString) & "' AND BILLB_BUDGET_PROJECT = '" & SqlText(billDR("BILLB_BUDGET_PROJECT").ToString) & "'"
                Case "9"
                    strFilter = "BILLB_BUDGET_DEPARTMENT = '" & SqlText(billDR("BILLB_BUDGET_DEPARTMENT").ToString) & "' AND BILLB_USER = '" & SqlText(billDR("BILLB_USER").ToString) & "'"
                Case "10"
                    strFilter = "BILLB_BUDGET_PROJECT = '" & SqlText(billDR("BILLB_BUDGET_PROJECT").ToString) & "' AND BILLB_USER = '" & SqlText(billDR("BILLB_USER").ToString) & "'"
                Case "11"
                    strFilter = "BILLB_BUDGET_DEPARTMENT = '" & SqlText(billDR("BILLB_BUDGET_DEPARTMENT").ToString) & "' AND BILLB_USER = '" & SqlText(billDR("BILLB_USER").ToString) & "' AND BILLB_BUDGET_PROJECT = '" & SqlText(billDR("BILLB_BUDGET_PROJECT").ToString) & "'"
            End Select
            ' The subject is added to the filter; it repeats the SQL condition, so every row in
            ' the loop already matches it.
            strFilter = strFilter & " AND BILLB_SUBJECT_BUDGET = '" & SqlText(SubBudget) & "'"
            sameRows = dsReturn.Tables(0).Select(strFilter)
            ' Only the first match is updated, because each key is imported once and later rows
            ' add to it.
            If sameRows.Length > 0 Then
                sameRows(0).BeginEdit()
                ' CDec needs both amounts to convert to Decimal; the sum is written back into the
                ' kept row.
                sameRows(0)("BILLB_AMOUNT") = CDec(sameRows(0)("BILLB_AMOUNT")) + CDec(billDR("BILLB_AMOUNT"))
                sameRows(0).EndEdit()
            Else
                ' ImportRow copies the row into the table with the cloned schema.
                dsReturn.Tables(0).ImportRow(billDR)
            End If
        Next
        Return dsReturn
    End Function
#End Region

#End Region

#End Region

#End Region

    ''' <summary>
    ''' 文本值中的单引号转义
    ''' </summary>
    Private Function SqlText(ByVal value As String) As String
        ' Returns "" for Nothing; otherwise doubles each single quote so the value stays inside a
        ' quoted literal. For example, a'b becomes a''b. This works both in the SQL text and in
        ' DataTable.Select filters.
        If value Is Nothing Then Return ""
        Return value.Replace("'", "''")
    End Function

End Class
