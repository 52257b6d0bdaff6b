Imports DLL_Connection
Imports DLL_Report
Imports Xunit

Public Class StockTests
    Private Shared Function Column(db As clsDB, psColumn As String) As String
        Return Rows(db.DataTable, psColumn)
    End Function
    Private ReadOnly rpt As New clsReport("tc", 0)

    <Fact>
    Public Sub StockJob()
        ' With "py" the herb_name_en column holds pinyin, and the stock for location L1 is given
        ' to two decimals.
        Dim info = rpt.fetchStockInfo("BrandD", "", False, "py", "L1")
        Assert.Equal("HD1,HD2|Gan Cao,Huang Qi|30.00,100.00", Column(info, "herb_id") & "|" & Column(info, "herb_name_en") & "|" & Column(info, "stock_qty"))
        ' The sort column is passed in as text. Here it puts HD2 ahead of HD1.
        Assert.Equal("HD2,HD1", Column(rpt.fetch_STListDetail("py", "BrandD", "stock_qty", False, 0, False), "herb_id"))
        Dim sThis = rpt.dtLongStkTakeDT("ST2")
        ' The stocktake time comes back as text in yyyy/MM/dd HH:mm:ss form, ready to pass back
        ' into readStkVarience.
        Assert.Equal("2026/10/31 18:00:00", sThis)
        ' Comparing stocktake ST2 with the earlier ST1 at location L1 gives a variance per herb:
        ' −2 for HD1 and −1 for HD2.
        Dim var = rpt.readStkVarience("ST2", "ST1", sThis, rpt.dtLongStkTakeDT("ST1"), "", "L1")
        Assert.Equal("HD1,HD2|-2.00,-1.00", Column(var, "herb_id") & "|" & Column(var, "varience_qty"))
    End Sub

    <Fact>
    Public Sub StockDocumentsJob()
        Assert.Equal("總店", rpt.fetch_POInfo("PO1").DataTable.Rows(0)("location_name"))
        ' "lt" puts the Latin names in herb_name_en, and the order amounts keep four decimals.
        Dim po = rpt.fetch_PODetail("PO1", "lt")
        Assert.Equal("Radix Glycyrrhizae,Radix Astragali|20.0000,25.0000", Column(po, "herb_name_en") & "|" & Column(po, "docDtl_amt"))
        ' Last: another type's document not found.
        Assert.Equal("50.00|5.00|55.00,97.00|-2.00|", Column(rpt.fetch_SIDetail("SI1", ""), "docDtl_qty") & "|" & Column(rpt.fetch_SSDetail("SS1", ""), "docDtl_qty") & "|" &
            Column(rpt.fetch_STDetail("ST2", ""), "docDtl_qty") & "|" & Column(rpt.fetch_SADetail("SA1", ""), "docDtl_qty") & "|" & Column(rpt.fetch_STDetail("SA1", ""), "herb_id"))
        ' Each Info call finds only its own document type, so passing the order PO1 to
        ' fetch_SIInfo gives no row.
        Assert.Equal("SI1|SS1|ST2|SA1|", Column(rpt.fetch_SIInfo("SI1"), "doc_id") & "|" & Column(rpt.fetch_SSInfo("SS1"), "doc_id") & "|" &
            Column(rpt.fetch_STInfo("ST2"), "doc_id") & "|" & Column(rpt.fetch_SAInfo("SA1"), "doc_id") & "|" & Column(rpt.fetch_SIInfo("PO1"), "doc_id"))
    End Sub

    <Fact>
    Public Sub UsageAndCostJob()
        ' With the final flag True, HD1's usage reads 12, where the False call in UsageFilters
        ' gives 6.
        Dim used = rpt.fetchHerbUsed("", "2026-10-01", "2026-10-31", "BrandD", "", "py", "", True)
        Assert.Equal("Gan Cao,Huang Qi|12.00,2.00", Column(used, "herb_name_en") & "|" & Column(used, "used_qty"))
        ' Monthly cost per herb at location L1 is given to four decimals.
        Assert.Equal("1.2000,1.0000", Column(rpt.fetchHerbCost("2026", "10", "L1"), "total_cost"))
        Dim cmp = rpt.fetchCMPUsageCost("2026-10-01", "2026-10-31", "py", "S2", "", "", True)
        Assert.Equal("6.00|1.2000", Column(cmp, "used_qty") & "|" & Column(cmp, "total_cost"))
        ' Batch BD1 lists its consultations CD01 and CD02.
        Assert.Equal("CD01,CD02", Column(rpt.fetchBatchConsult("", "BD1", "py"), "reg_no"))
    End Sub

    <Fact>
    Public Sub SalaryAndSummariesJob()
        ' Commission rates and basic salaries are listed in staff order with two decimals.
        Assert.Equal("10.00,5.00|20000.00,18000.00", Column(rpt.fetchSalary(), "staff_commission_rate") & "|" & Column(rpt.fetchBasicSalary(), "staff_basic_salary"))
        ' PAY3 is voided.
        Assert.Equal("330.00,300.00|20.00,0.00", Column(rpt.fetchAmount("2026", "12"), "pay_amount") & "|" & Column(rpt.fetchDisctAmt("2026", "12"), "pay_discount"))
        Assert.Equal("VD1,VD2", Column(rpt.fetchVoucher("2026-10-01", "2026-10-31", "", "", ""), "voucher_id"))
        ' pbMode False: one row a package name with the count and sums.
        Dim pack = rpt.fetchPackage("2026", "10", "針灸十次", False, "")
        Assert.Equal("2|3800.00", Column(pack, "pack_count") & "|" & Column(pack, "patpack_amt"))
    End Sub

    <Fact>
    Public Sub StockFiltersAndSorting()
        ' The five calls, in order: the third flag True keeps only HD1; the sixth flag True brings
        ' in HD3; type 粉劑 keeps HD2; the herb id filter keeps HD2; and location L2 has no BrandD
        ' stock.
        Assert.Equal("HD1|HD1,HD2,HD3|HD2|HD2|", Column(rpt.fetchStockInfo("BrandD", "", True, "", "L1"), "herb_id") & "|" &
            Column(rpt.fetchStockInfo("BrandD", "", False, "", "L1", True), "herb_id") & "|" & Column(rpt.fetchStockInfo("BrandD", "粉劑", False, "", ""), "herb_id") & "|" &
            Column(rpt.fetchStockInfo("", "", False, "", "", False, "HD2"), "herb_id") & "|" & Column(rpt.fetchStockInfo("BrandD", "", False, "", "L2"), "herb_id"))
        ' Deactivated and no-stock items in; a name not in the list sorts by herb_id; sort by the picked English name.
        Assert.Equal("HD3,HD1,HD2|HD1,HD2|HD3,HD2,HD1", Column(rpt.fetch_STListDetail("", "BrandD", "stock_qty", True, 0, True), "herb_id") & "|" &
            Column(rpt.fetch_STListDetail("", "BrandD", "herb_name_en DESC, herb_id", True, 1, True), "herb_id") & "|" &
            Column(rpt.fetch_STListDetail("lt", "BrandD", "herb_name_en", True, 0, True), "herb_id"))
        ' dvStkTakeDate fills dv through its argument, so dv starts as Nothing and is read after
        ' the call.
        Dim dv As DataView = Nothing
        rpt.dvStkTakeDate(dv, "", "2025")
        ' L1 has two stocktake years, and the stocktake for 2025 is ST3.
        Assert.Equal("2,ST3", rpt.dvStkTakeYear("L1").Count & "," & dv(0)("stkTake_id"))
        ' An id that is not a stocktake, such as the order PO1, makes dtLongStkTakeDT throw rather
        ' than return an empty date.
        Assert.ThrowsAny(Of Exception)(Function() rpt.dtLongStkTakeDT("PO1"))
        ' One item; a last date after RD1 leaves its usage out.
        Assert.Equal("-3.00", Column(rpt.readStkVarience("ST2", "ST1", "2026/10/31 18:00", "2026/10/10 12:00", "", "", "HD2"), "varience_qty"))
    End Sub

    <Fact>
    Public Sub UsageFilters()
        ' Not at site (HD1 at L2) out; practitioner code, period, location, item.
        Assert.Equal("6.00,2.00|6.00|6.00,2.00|6.00", Column(rpt.fetchHerbUsed("", "2026-10-01", "2026-10-31", "BrandD", "", "", "", False), "used_qty") & "|" &
            Column(rpt.fetchHerbUsed("CMP002", "2026-10-01", "2026-10-31", "BrandD", "", "", "", True), "used_qty") & "|" &
            Column(rpt.fetchHerbUsed("", "2026-10-01", "2026-10-15", "", "", "", "", True), "used_qty") & "|" & Column(rpt.fetchHerbUsed("", "", "", "", "HD1", "", "L2", True), "used_qty"))
        ' Item HD1 alone, no costs in month 9 at L1, and with the flag False one S1 row for each
        ' herb rather than one per practitioner.
        Assert.Equal("HD1||S1,S1", Column(rpt.fetchHerbCost("2026", "10", "", "HD1"), "herb_id") & "|" & Column(rpt.fetchHerbCost("2026", "9", "L1"), "herb_id") & "|" &
            Column(rpt.fetchCMPUsageCost("2026-10-01", "2026-10-31", "", "", "", "", False), "staff_id"))
        ' BD2 under CD01 with Latin names gives HD2, and CD02 with no batch still finds itself.
        Assert.Equal("HD2|CD02", Column(rpt.fetchBatchConsult("CD01", "BD2", "lt"), "herb_id") & "|" & Column(rpt.fetchBatchConsult("CD02", "", ""), "reg_no"))
    End Sub

    <Fact>
    Public Sub SummaryFilters()
        Dim f = "2026-10-01", t = "2026-10-31"
        ' The four calls filter by staff S1, by patient P2, by location L1, and by a date range
        ' that holds no voucher.
        Assert.Equal("VD1|VD2|VD1|", Column(rpt.fetchVoucher(f, t, "S1", "", ""), "voucher_id") & "|" & Column(rpt.fetchVoucher(f, t, "", "P2", ""), "voucher_id") & "|" &
            Column(rpt.fetchVoucher(f, t, "", "", "L1"), "voucher_id") & "|" & Column(rpt.fetchVoucher("2026-10-11", "2026-10-19", "", "", ""), "voucher_id"))
        ' Year and month can be left empty when a package name is given, and the patient filter
        ' narrows the rows to P1's packages.
        Assert.Equal("PKD1|PKD1,PKD2,PKD3|PKD3", Column(rpt.fetchPackage("2026", "10", "", True, "L1", "P1"), "patpack_id") & "|" &
            Column(rpt.fetchPackage("2026", "10", "", True, ""), "patpack_id") & "|" & Column(rpt.fetchPackage("", "", "推拿五次", True, "L2", "P1"), "patpack_id"))
    End Sub
End Class
