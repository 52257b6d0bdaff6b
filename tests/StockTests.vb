Imports DLL_Connection
Imports DLL_Report
Imports Xunit

Public Class StockTests
    Private ReadOnly rpt As New clsReport("tc", 0)
    Private Shared Function Col(db As clsDB, psColumn As String) As String
        Return String.Join(",", db.DataTable.Rows.Cast(Of DataRow)().Select(Function(r) r(psColumn).ToString()))
    End Function

    <Fact>
    Public Sub StockJob()
        Dim info = rpt.fetchStockInfo("BrandD", "", False, "py", "L1")
        Assert.Equal("HD1,HD2|Gan Cao,Huang Qi|30.00,100.00", Col(info, "herb_id") & "|" & Col(info, "herb_name_en") & "|" & Col(info, "stock_qty"))
        Assert.Equal("HD2,HD1", Col(rpt.fetch_STListDetail("py", "BrandD", "stock_qty", False, 0, False), "herb_id"))
        Dim sThis = rpt.dtLongStkTakeDT("ST2")
        Assert.Equal("2026/10/31 18:00:00", sThis)
        Dim var = rpt.readStkVarience("ST2", "ST1", sThis, rpt.dtLongStkTakeDT("ST1"), "", "L1")
        Assert.Equal("HD1,HD2|-2.00,-1.00", Col(var, "herb_id") & "|" & Col(var, "varience_qty"))
    End Sub

    <Fact>
    Public Sub StockDocumentsJob()
        Assert.Equal("總店", rpt.fetch_POInfo("PO1").DataTable.Rows(0)("location_name"))
        Dim po = rpt.fetch_PODetail("PO1", "lt")
        Assert.Equal("Radix Glycyrrhizae,Radix Astragali|20.0000,25.0000", Col(po, "herb_name_en") & "|" & Col(po, "docDtl_amt"))
        ' Last: another type's document not found.
        Assert.Equal("50.00|5.00|55.00,97.00|-2.00|", Col(rpt.fetch_SIDetail("SI1", ""), "docDtl_qty") & "|" & Col(rpt.fetch_SSDetail("SS1", ""), "docDtl_qty") & "|" &
            Col(rpt.fetch_STDetail("ST2", ""), "docDtl_qty") & "|" & Col(rpt.fetch_SADetail("SA1", ""), "docDtl_qty") & "|" & Col(rpt.fetch_STDetail("SA1", ""), "herb_id"))
        Assert.Equal("SI1|SS1|ST2|SA1|", Col(rpt.fetch_SIInfo("SI1"), "doc_id") & "|" & Col(rpt.fetch_SSInfo("SS1"), "doc_id") & "|" &
            Col(rpt.fetch_STInfo("ST2"), "doc_id") & "|" & Col(rpt.fetch_SAInfo("SA1"), "doc_id") & "|" & Col(rpt.fetch_SIInfo("PO1"), "doc_id"))
    End Sub

    <Fact>
    Public Sub UsageAndCostJob()
        Dim used = rpt.fetchHerbUsed("", "2026-10-01", "2026-10-31", "BrandD", "", "py", "", True)
        Assert.Equal("Gan Cao,Huang Qi|12.00,2.00", Col(used, "herb_name_en") & "|" & Col(used, "used_qty"))
        Assert.Equal("1.2000,1.0000", Col(rpt.fetchHerbCost("2026", "10", "L1"), "total_cost"))
        Dim cmp = rpt.fetchCMPUsageCost("2026-10-01", "2026-10-31", "py", "S2", "", "", True)
        Assert.Equal("6.00|1.2000", Col(cmp, "used_qty") & "|" & Col(cmp, "total_cost"))
        Assert.Equal("CD01,CD02", Col(rpt.fetchBatchConsult("", "BD1", "py"), "reg_no"))
    End Sub

    <Fact>
    Public Sub SalaryAndSummariesJob()
        Assert.Equal("10.00,5.00|20000.00,18000.00", Col(rpt.fetchSalary(), "staff_commission_rate") & "|" & Col(rpt.fetchBasicSalary(), "staff_basic_salary"))
        ' PAY3 is voided.
        Assert.Equal("330.00,300.00|20.00,0.00", Col(rpt.fetchAmount("2026", "12"), "pay_amount") & "|" & Col(rpt.fetchDisctAmt("2026", "12"), "pay_discount"))
        Assert.Equal("VD1,VD2", Col(rpt.fetchVoucher("2026-10-01", "2026-10-31", "", "", ""), "voucher_id"))
        ' pbMode False: one row a package name with the count and sums.
        Dim pack = rpt.fetchPackage("2026", "10", "針灸十次", False, "")
        Assert.Equal("2|3800.00", Col(pack, "pack_count") & "|" & Col(pack, "patpack_amt"))
    End Sub

    <Fact>
    Public Sub StockFiltersAndSorting()
        Assert.Equal("HD1|HD1,HD2,HD3|HD2|HD2|", Col(rpt.fetchStockInfo("BrandD", "", True, "", "L1"), "herb_id") & "|" &
            Col(rpt.fetchStockInfo("BrandD", "", False, "", "L1", True), "herb_id") & "|" & Col(rpt.fetchStockInfo("BrandD", "粉劑", False, "", ""), "herb_id") & "|" &
            Col(rpt.fetchStockInfo("", "", False, "", "", False, "HD2"), "herb_id") & "|" & Col(rpt.fetchStockInfo("BrandD", "", False, "", "L2"), "herb_id"))
        ' Deactivated and no-stock items in; a name not in the list sorts by herb_id; sort by the picked English name.
        Assert.Equal("HD3,HD1,HD2|HD1,HD2|HD3,HD2,HD1", Col(rpt.fetch_STListDetail("", "BrandD", "stock_qty", True, 0, True), "herb_id") & "|" &
            Col(rpt.fetch_STListDetail("", "BrandD", "herb_name_en DESC, herb_id", True, 1, True), "herb_id") & "|" &
            Col(rpt.fetch_STListDetail("lt", "BrandD", "herb_name_en", True, 0, True), "herb_id"))
        Dim dv As DataView = Nothing
        rpt.dvStkTakeDate(dv, "", "2025")
        Assert.Equal("2,ST3", rpt.dvStkTakeYear("L1").Count & "," & dv(0)("stkTake_id"))
        Assert.ThrowsAny(Of Exception)(Function() rpt.dtLongStkTakeDT("PO1"))
        ' One item; a last date after RD1 leaves its usage out.
        Assert.Equal("-3.00", Col(rpt.readStkVarience("ST2", "ST1", "2026/10/31 18:00", "2026/10/10 12:00", "", "", "HD2"), "varience_qty"))
    End Sub

    <Fact>
    Public Sub UsageFilters()
        ' Not at site (HD1 at L2) out; practitioner code, period, location, item.
        Assert.Equal("6.00,2.00|6.00|6.00,2.00|6.00", Col(rpt.fetchHerbUsed("", "2026-10-01", "2026-10-31", "BrandD", "", "", "", False), "used_qty") & "|" &
            Col(rpt.fetchHerbUsed("CMP002", "2026-10-01", "2026-10-31", "BrandD", "", "", "", True), "used_qty") & "|" &
            Col(rpt.fetchHerbUsed("", "2026-10-01", "2026-10-15", "", "", "", "", True), "used_qty") & "|" & Col(rpt.fetchHerbUsed("", "", "", "", "HD1", "", "L2", True), "used_qty"))
        Assert.Equal("HD1||S1,S1", Col(rpt.fetchHerbCost("2026", "10", "", "HD1"), "herb_id") & "|" & Col(rpt.fetchHerbCost("2026", "9", "L1"), "herb_id") & "|" &
            Col(rpt.fetchCMPUsageCost("2026-10-01", "2026-10-31", "", "", "", "", False), "staff_id"))
        Assert.Equal("HD2|CD02", Col(rpt.fetchBatchConsult("CD01", "BD2", "lt"), "herb_id") & "|" & Col(rpt.fetchBatchConsult("CD02", "", ""), "reg_no"))
    End Sub

    <Fact>
    Public Sub SummaryFilters()
        Dim f = "2026-10-01", t = "2026-10-31"
        Assert.Equal("VD1|VD2|VD1|", Col(rpt.fetchVoucher(f, t, "S1", "", ""), "voucher_id") & "|" & Col(rpt.fetchVoucher(f, t, "", "P2", ""), "voucher_id") & "|" &
            Col(rpt.fetchVoucher(f, t, "", "", "L1"), "voucher_id") & "|" & Col(rpt.fetchVoucher("2026-10-11", "2026-10-19", "", "", ""), "voucher_id"))
        Assert.Equal("PKD1|PKD1,PKD2,PKD3|PKD3", Col(rpt.fetchPackage("2026", "10", "", True, "L1", "P1"), "patpack_id") & "|" &
            Col(rpt.fetchPackage("2026", "10", "", True, ""), "patpack_id") & "|" & Col(rpt.fetchPackage("", "", "推拿五次", True, "L2", "P1"), "patpack_id"))
    End Sub
End Class
