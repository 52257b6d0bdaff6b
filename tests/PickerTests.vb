Imports DLL_Connection
Imports DLL_Report
Imports Xunit

Public Class PickerTests
    <Fact>
    Public Sub PickersListTheAllRowThenTheDatabaseRows()
        ' With language "en", the leading row reads "All" for locations, types and payment methods
        ' but "全部" for pay groups and packages, and it is empty for practitioner codes.
        ' fetchPayGrp gives the database rows without it.
        Dim rpt As New clsReport("en", 0)
        Assert.Equal("0,L1,L2", Rows(rpt.dvLocation().ToTable(), "location_id"))
        Assert.Equal("All,總店,分店", Rows(rpt.dvLocation().ToTable(), "location_name"))
        Assert.Equal(",CMP001", Rows(rpt.dvCMP().ToTable(), "staff_cmp_code"))
        Assert.Equal("全部,普通,長者", Rows(rpt.dvPayGrp().ToTable(), "payGrp_item_name"))
        Assert.Equal("普通,長者", Rows(rpt.fetchPayGrp().ToTable(), "payGrp_item_name"))
        Assert.Equal("All,針灸十次", Rows(rpt.dvType("2026-12-20").ToTable(), "patpack_pack_name"))
        Assert.Equal("全部,推拿五次", Rows(rpt.readPackage("2026-11-01").ToTable(), "patpack_pack_name"))
        Assert.Equal("All,八達通,現金", Rows(rpt.readPaymentMethod("2026-12-01").ToTable(), "pay_Method"))
        Assert.Contains("BrandA", Rows(rpt.fetchCMBBrand().ToTable(), "herb_brand"))
        Assert.Equal("單味", Rows(rpt.fetchCMBType("BrandA").ToTable(), "herb_type"))
        ' The extreme dates come back as yyyy-MM-dd strings.
        Assert.Equal("2027-01-02", rpt.fetchMaxDt())
        Assert.Equal("2025-12-31", rpt.fetchMinDt())
    End Sub

    <Fact>
    Public Sub AllRowFollowsTheLanguage()
        ' The leading row's name follows the language code: "tc" and "sc" both give "全部", while an
        ' unknown code such as "jp" leaves it as DBNull.
        Assert.Equal("全部", New clsReport("tc", 0).dvLocation()(0)("location_name"))
        Assert.Equal("全部", New clsReport("sc", 0).readPaymentMethod("")(0)("pay_Method"))
        Assert.Equal(DBNull.Value, New clsReport("jp", 0).dvType("")(0)("patpack_pack_name"))
    End Sub

    <Fact>
    Public Sub ClinicSettingsAndHeaderComeFromTheDatabase()
        Dim rpt As New clsReport("tc", 0)
        Assert.Equal(2, rpt.fetchAllCMPSetting("R1").Rows(0)("cmpSet_print_unit"))
        Assert.Equal(1, rpt.fetchCMPSetting("S1")(0)("cmpSet_display_method"))
        ' S2 has no clinic setting row, so the view is empty, yet fetchCMPInfo still finds S2's
        ' practitioner code.
        Assert.Equal(0, rpt.fetchCMPSetting("S2").Count)
        Assert.Equal("CMP002", rpt.fetchCMPInfo("S2")(0)("staff_cmp_code"))
        Assert.Equal("中醫診所", rpt.fetchReportHeader().DataView(0)("rptHdr_name_tc"))
        Assert.Equal(2, rpt.fetchRptHeaderSetting().Count)
        ' The partition comes back as a string, not a number.
        Assert.Equal("4", rpt.getItemPartition())
        Dim bLogo() As Byte = rpt.readLogoImage()
        ' Only the first two bytes of the stored logo are checked.
        Assert.Equal(New Byte() {&HFF, &HD8}, bLogo.Take(2).ToArray)
    End Sub

    <Fact>
    Public Sub ItemPartitionIsZeroWhenUnset()
        ' The clsDB constructor runs the statement at once. The Finally block puts the '4' row
        ' back, so the other tests that expect "4" still find it.
        Dim clsDB As New clsDB("DELETE FROM general_setting WHERE genSet_name = 'pres_item_partition'")
        Try
            Assert.Equal("0", New clsReport("tc", 0).getItemPartition())
        Finally
            clsDB = New clsDB("INSERT INTO general_setting VALUES ('pres_item_partition', '4')")
        End Try
    End Sub

    <Fact>
    Public Sub RoundValueRoundsHalvesToEvenAndGivesZeroForText()
        Dim rpt As New clsReport("tc", 0)
        ' Halves go to the even neighbour, so 2.5 gives 2 and 3.5 gives 4. Text that is not a
        ' number gives 0 instead of throwing.
        Assert.Equal(2.0, rpt.getRoundValue("2.5", 0))
        Assert.Equal(4.0, rpt.getRoundValue("3.5", 0))
        Assert.Equal(1.24, rpt.getRoundValue("1.235", 2))
        Assert.Equal(0, rpt.getRoundValue("abc", 1))
    End Sub
End Class
