Imports DLL_Connection
Imports DLL_Report
Imports Xunit

''' <summary>
''' Each test builds its expected text with DataText.Rows and compares it with a clsReport read, so
''' every expected string depends on the rows already in the database the report reads.
''' </summary>
Public Class IncomeTests
    Private ReadOnly report As New clsReport("tc", 0)

    ''' <summary>
    ''' With no columns named, only pay_id is compared, so "PAYC1,PAYC2" means exactly two rows in
    ''' that order.
    ''' </summary>
    Private Function Rows(db As clsDB, ParamArray columns() As String) As String
        Return DataText.Rows(db.DataTable, If(columns.Length = 0, {"pay_id"}, columns))
    End Function

    <Fact>
    Public Sub DailyIncomeListsPaymentsAndMethodTotals()
        Assert.Equal("PAYC1 陳大文,PAYC2 MARY LEE", Rows(report.readDialyIncomeDetail("", "2026-09-01", "tcma", ""), "pay_id", "pat_chi_name"))
        Assert.Equal("PAYC1,PAYC2", Rows(report.readDialyIncomeDetail("", "2026-09-01", "tcma", "0")))
        ' The True argument keeps voided payments as their own rows, so cash appears twice: 150.00
        ' with pay_void 0 and 100.00 with pay_void 1.
        Assert.Equal("八達通 0 200.00 MARY LEE,現金 0 150.00 陳大文,現金 1 100.00 陳大文",
                     Rows(report.readPayMethodSummary("", "", True, "2026-09-01", "tcma"), "pay_method", "pay_void", "pay_amount", "pat_names"))
    End Sub

    <Fact>
    Public Sub MonthlyIncomeSumsEachDay()
        ' 350.00 is the 150.00 cash plus the 200.00 Octopus from the summary above, with the
        ' voided 100.00 left out, which is why the count is 2.
        Assert.Equal("2026-09-01 2 350.00,2026-09-02 1 60.00", Rows(report.readMonthlyIncomeOverview("", "2026", "9", ""), "pay_day", "pay_count", "pay_amount"))
        ' The month is given here as "09" and in MonthlyIncomeFilters as "9".
        Assert.Equal("PAYC1 現金,PAYC2 八達通,PAYC4 信用卡", Rows(report.readMonthlyIncomeOverviewCrossTab("", "", False, "2026", "09"), "pay_id", "pay_method"))
    End Sub

    <Fact>
    Public Sub DailyDetailFiltersAndFailsOnAWrongKey()
        ' Each call sets a single filter, a company code, a location or a pay method, so each
        ' assertion checks that filter on its own.
        Dim count = Function(cmp, location, method) Rows(report.readDialyIncomeDetailCount(cmp, "2026-09-01", "", location, method))
        Assert.Equal("PAYC1", count("CMP001", "", ""))
        Assert.Equal("PAYC2", count("", "L2", ""))
        Assert.Equal("PAYC1", count("", "", "現金"))
        ' A wrong key makes the read return Nothing rather than a result with unreadable names.
        Assert.Null(report.readDialyIncomeDetail("", "2026-09-01", "wrong", ""))
    End Sub

    <Fact>
    Public Sub DailyCrossTabAndSummaryFilters()
        Dim crossTab = Function(cmp, location, method, payId, patId, customize) Rows(report.readDialyIncomeDetailCrossTab(cmp, location, True, "2026-09-01", "", method, payId, patId, customize))
        Assert.Equal("PAYC1 陳大文,PAYC2 ", Rows(report.readDialyIncomeDetailCrossTab("", "", False, "2026-09-01", "tcma"), "pay_id", "pat_chi_name"))
        Assert.Equal("PAYC2", crossTab("CMP002", "", "", "", "", ""))
        Assert.Equal("PAYC1,PAYC3", crossTab("", "L1", "", "", "", ""))
        Assert.Equal("PAYC2", crossTab("", "", "八達通", "", "", ""))
        Assert.Equal("PAYC3", crossTab("", "", "", "PAYC3", "", ""))
        ' Patient P9 matches no payment, so Rows joins nothing and gives "".
        Assert.Equal("", crossTab("", "", "", "", "P9", ""))
        Assert.Equal("PAYC2", crossTab("", "", "", "", "", "針灸套票"))
        Assert.Equal("現金 150.00", Rows(report.readPayMethodSummary("CMP001", "L1", False, "2026-09-01", "", "現金"), "pay_method", "pay_amount"))
    End Sub

    <Fact>
    Public Sub DailyRecordPeriodAndFeeKindFilters()
        ' A "Y" in herb, consult, cure or inspect turns on that fee-kind filter, and widening the
        ' end date to 2026-09-02 is what brings PAYC4 into the result.
        Dim record = Function(until, herb, consult, cure, inspect) Rows(report.readDailyRecord("", "2026-09-01", until, "", "", False, herb, consult, cure, inspect))
        Assert.Equal("PAYC1,PAYC2", record("2026-09-01", "", "", "", ""))
        Assert.Equal("PAYC1,PAYC4", record("2026-09-02", "Y", "", "", ""))
        Assert.Equal("PAYC1", record("2026-09-02", "Y", "Y", "", ""))
        Assert.Equal("PAYC2", record("2026-09-02", "", "", "Y", "Y"))
        Assert.Equal("PAYC4,PAY4", Rows(report.readDailyRecord("CMP001", "2026-09-02", "", "L1", "信用卡", False, "", "", "", "")))
        ' The True argument admits PAYC3, which the calls that pass False leave out.
        Assert.Equal("PAYC1,PAYC3", Rows(report.readDailyRecord("", "2026-09-01", "2026-09-01", "", "現金", True, "", "", "", "")))
    End Sub

    <Fact>
    Public Sub DailyOverviewFollowsScheduleUseAndVoid()
        Dim overview = Function(showVoid, location) Rows(report.readDailyIncomeOverview("2026-09-01", showVoid, location), "staff_cmp_code", "pay_count", "pay_amount")
        ' With void shown, CMP001 gets two rows, 150.00 and 100.00, instead of one total.
        Assert.Equal("CMP001 1 150.00,CMP001 1 100.00,CMP002 1 200.00", overview(True, ""))
        Assert.Equal("CMP002 1 200.00", overview(False, "L2"))
        ' Setting the value to 1 minus itself flips it between 0 and 1, so running the same
        ' statement a second time restores it.
        Dim toggleScheduleUse = "UPDATE general_setting SET genSet_val = 1 - genSet_val WHERE genSet_name = 'schedule_use'"
        Try
            Dim schedule As New clsDB(toggleScheduleUse)
            ' 210.00 equals the 150.00 and 60.00 that MonthlyIncomeFilters lists for CMP001, so
            ' the toggled setting also counts the 2026-09-02 payment.
            Assert.Equal("CMP001 2 210.00,CMP002 1 200.00", overview(False, ""))
        Finally
            ' This runs in Finally so the setting is restored even when the assertion fails,
            ' keeping the other tests' expected totals valid.
            Dim restore As New clsDB(toggleScheduleUse)
        End Try
    End Sub

    <Fact>
    Public Sub MonthlyIncomeFilters()
        Dim monthly = Function(cmp, year, location) Rows(report.readMonthlyIncomeOverview(cmp, year, "9", location), "pay_day", "pay_amount")
        Assert.Equal("2026-09-01 150.00,2026-09-02 60.00", monthly("CMP001", "2026", ""))
        Assert.Equal("2026-09-01 200.00", monthly("", "2026", "L2"))
        ' No payments are expected in 2025, so the result is the empty string.
        Assert.Equal("", monthly("", "2025", ""))
        Assert.Equal("PAYC1,PAYC3,PAYC4", Rows(report.readMonthlyIncomeOverviewCrossTab("CMP001", "L1", True, "2026", "9")))
    End Sub
End Class
