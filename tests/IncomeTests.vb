Imports DLL_Connection
Imports DLL_Report
Imports Xunit

Public Class IncomeTests
    ''' <summary>The rows as "a b,a b": the given columns, space-separated.</summary>
    Private Function Rows(db As clsDB, ParamArray columns() As String) As String
        Return String.Join(",", From row As DataRow In db.DataTable.Rows Select String.Join(" ", columns.Select(Function(column) row(column))))
    End Function

    <Fact>
    Public Sub DailyIncomeListsTheDaysPaymentsAndMethodTotals()
        Dim report As New clsReport("tc", 0)
        Assert.Equal("PAYC1 陳大文,PAYC2 MARY LEE", Rows(report.readDialyIncomeDetail("", "2026-09-01", "tcma", ""), "pay_id", "pat_chi_name"))
        Assert.Equal("八達通 0 200.00 ,現金 0 150.00 陳大文,現金 1 100.00 陳大文",
                     Rows(report.readPayMethodSummary("", "", True, "2026-09-01", "tcma"), "pay_method", "pay_void", "pay_amount", "pat_names"))
    End Sub

    <Fact>
    Public Sub MonthlyIncomeSumsEachDay()
        Dim report As New clsReport("tc", 0)
        Assert.Equal("2026-09-01 2 350.00,2026-09-02 1 60.00", Rows(report.readMonthlyIncomeOverview("", "2026", "9", ""), "pay_day", "pay_count", "pay_amount"))
        Assert.Equal("PAYC1 現金,PAYC2 八達通,PAYC4 信用卡", Rows(report.readMonthlyIncomeOverviewCrossTab("", "", False, "2026", "09"), "pay_id", "pay_method"))
    End Sub
End Class
