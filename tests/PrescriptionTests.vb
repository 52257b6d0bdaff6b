Imports System.IO
Imports DLL_Connection
Imports DLL_Report
Imports Xunit

Public Class PrescriptionTests
    Private ReadOnly rpt As New clsReport("tc", 0)
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test reloads these shared setting and
    ''' herb tables.
    ''' </summary>
    Private ReadOnly gs As DataTable = New clsDB("SELECT * FROM general_setting").DataTable
    Private ReadOnly items As DataTable = New clsDB("SELECT * FROM herb").DataTable

    ' The report's pdetail rows, as fillPresDetails writes them, cells joined by "|".
    Private Function Details(piOrder As Integer, lang As Integer, printDetail As Integer, showCombo As Integer, unit As Integer, method As Integer) As String()
        ' The columns are added in this order because Details joins each row's ItemArray, and the
        ' expected strings depend on the column positions.
        Dim ds As New DataSet, t As DataTable = ds.Tables.Add("pdetail")
        For Each c In "o_herb_regcode pres_id item_order o_item_no o_item_marker o_item_name o_item_qty o_item_unit o_item_method e_item_no e_item_marker e_item_name e_item_qty e_item_unit e_item_method e_herb_regcode".Split(" "c)
            t.Columns.Add(c)
        Next
        ' fetchPresDetail reads prescription RB1-01 in the chosen item order, and fillPresDetails
        ' adds its rows to the pdetail table in ds.
        rpt.fillPresDetails(ds, rpt.fetchPresDetail("RB1-01", piOrder).DataTable, gs, items, 0, lang, printDetail, showCombo, unit, method)
        ' Empty cells show up as adjacent bars, so each position in the expected strings maps to
        ' one column above.
        Return t.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)).ToArray()
    End Function
    Private Function Remark(iRow As Integer, lang As Integer) As String
        ' fillPresRemark writes the dosage sentence into pres_day of the fetched row. iRow picks
        ' P1's first or second prescription under RB1.
        Dim r As DataRow = rpt.fetchPresList("P1", "RB1").DataTable.Rows(iRow)
        rpt.fillPresRemark(r, gs, 0, lang)
        Return r("pres_day")
    End Function

    <Fact>
    Public Sub PrescriptionPrinting()
        Dim r As DataRow = rpt.fetchPresList("P1", "RB1").DataTable.Rows(0), dtl = rpt.fetchPresDetail("RB1-01", 0).DataTable
        ' The four fill steps write pres_day, pres_remark, pres_regCode and pres_herb on the same
        ' row.
        rpt.fillPresRemark(r, gs, 0, 0)
        rpt.fillPresRedispRemarks(r, gs, 0, 0)
        rpt.fillRegCode(r, dtl, items)
        rpt.fillComboDetails(r, dtl, gs, items, "", 0)
        ' The 1.5-pack dose is written "1 包 半", and the total is 3 days × 2 times × 1.5 = 9 packs.
        Assert.Equal("內服 3 天, 每天 2 次, 每次 1 包 半, 共 9 包, 飯後服", r("pres_day"))
        Assert.Equal("可重配至2026/09/10, 共3劑", r("pres_remark"))
        ' Each entry is an item code and its registration code followed by "; ", the combo C1
        ' first, then H1.
        Assert.Equal("C1: HK-9; H1: HK-1; ", r("pres_regCode"))
        ' The combo line lists C1's component herbs with their amounts and ends with two line
        ' breaks.
        Assert.Equal("C1: 熟地黃(1.2 克)，當歸 (0.8 克)" & vbCrLf & vbCrLf, r("pres_herb"))
        ' Two items a row, each with its own registration code; the last odd one still gets its row.
        Assert.Equal({"|1|1|H2||當歸|6.0|克||C1|*|六味地黃丸|50.0|克||HK-9", "HK-1|1|2|H1||熟地黃|9.0|克|先煎|||||||"}, Details(0, 0, 1, 1, 2, 1))
    End Sub

    <Fact>
    Public Sub DispensingLabel()
        ' The barcode image decodes back to the dispensing id and number joined by a hyphen.
        Dim bmp As New Drawing.Bitmap(New MemoryStream(rpt.getBarCode("DB1", "2")))
        Assert.Equal("DB1-2", New ZXing.BarcodeReader().Decode(bmp).Text)
        ' decryptPatName turns the stored Chinese name into readable text using "tcma".
        Dim lst = rpt.decryptPatName(rpt.fetchDispList("RB1", "2"), "tcma").DataTable
        Assert.Equal({"RB1-01", "陳大文"}, {lst.Rows(0)("pres_id"), lst.Rows(0)("pat_chi_name")})
        ' An empty dispensing number lists every dispensing of RB1, here in the order DB0 1, DB1
        ' 1, DB1 2.
        Assert.Equal("DB0 1,DB1 1,DB1 2", DataText.Rows(rpt.fetchDispList("RB1", "").DataTable, "disp_id", "disp_no"))
        Dim dtl = rpt.fetchDispDetail("DB1", "1").DataTable
        Assert.Equal({3D, 6D}, {CDec(dtl.Rows.Count), CDec(dtl.Rows(0)("presDtl_total_qty"))})
    End Sub

    <Fact>
    Public Sub Receipt()
        Dim pat = rpt.readRecPatInfo("RB1", "P1", "tcma", 0).DataTable.Rows(0)
        Assert.Equal({"陳大文", "陳醫師"}, {pat("pat_chi_name"), pat("staff_name")})
        Assert.Equal(400D, CDec(rpt.readPayDetail("PAYB1").DataTable.Rows(0)("pay_amount")))
        ' Without a key, readCombinePatInfo returns the stored name, which
        ' decryptCombineRptpatInfo then decodes.
        Dim stored = rpt.readCombinePatInfo("RB1", "P1", 0).DataTable.Rows(0)("pat_chi_name")
        Assert.Equal("陳大文", rpt.decryptCombineRptpatInfo(stored, "tcma"))
        ' With language 2 the names come back in English, while the payment group name stays in
        ' Chinese.
        Dim pg = rpt.readCombinePatInfo("RB1", "P1", 2, "tcma").DataTable.Rows(0)
        Assert.Equal({"CHAN TAI MAN", "Dr Chan", "長者"}, {pg("pat_eng_name"), pg("staff_name"), pg("payGrp_item_name")})
        Assert.Equal("C0801", rpt.fetchHLConsultInfo("RB1")(0)("reg_no"))
        Assert.Equal(400D, CDec(rpt.fetchHLTotalFee("RB1")(0)("total_fee")))
    End Sub

    <Fact>
    Public Sub CaseNotes()
        Dim pat = rpt.fetchPatCN("RB1").DataTable.Rows(0)
        Assert.Equal("陳醫師", pat("staff_name"))
        Assert.Equal("陳大文", rpt.decryptCombineRptpatInfo(pat("pat_chi_name"), "tcma"))
        Assert.Equal(2, rpt.fetchPresListCN("RB1").DataTable.Rows.Count)
        Assert.Equal("當歸", rpt.fetchPresDtlCN("RB1").DataTable.Rows(0)("herb_name_tc"))
        Assert.Equal("長者", rpt.fetchPaymentGrp("RB1").DataTable.Rows(0)("payGrp_item_name"))
    End Sub

    <Fact>
    Public Sub DosageSentenceByLanguageUseAndHalfPack()
        ' Half a pack on its own is written "半 包", with the total "半包". English writes 0.5.
        Assert.Equal("外用 1 天, 每天 1 次, 每次 半 包, 共 半包", Remark(1, 0))
        Assert.Equal("External Use 1 Day(s), 1 Time(s) Per Day, Each Time 0.5 Pack(s), Total 0.5 Pack(s)", Remark(1, 2))
        ' Language 1 gives the simplified "内服", but the stored instruction "飯後服" is kept as
        ' written, in English too.
        Assert.Equal("内服 3 天, 每天 2 次, 每次 1 包 半, 共 9 包, 飯後服", Remark(0, 1))
        Assert.Equal("Internal Use 3 Day(s), 2 Time(s) Per Day, Each Time 1.5 Pack(s), Total 9 Pack(s), 飯後服", Remark(0, 3))
    End Sub

    <Fact>
    Public Sub EnglishOneItemARowInCodeOrderWithoutComboName()
        ' With language 2 and unit 3, every item takes its own row in item order, and the combo
        ' row has no name. Gram amounts become qian at 3 g each: 9 → 3.0, 6 → 2.0, 50 → 16.7.
        Assert.Equal({"HK-9|1|0|C1|||16.7|qian||||||||", "HK-1|1|1|H1||Radix Rehmanniae Praeparata|3.0|qian|Decoct First|||||||", "|1|2|H2||Radix Angelicae Sinensis|2.0|qian||||||||"},
                     Details(1, 2, 0, 0, 3, 1))
    End Sub

    <Fact>
    Public Sub UnitComboAndLanguageRules()
        ' For example, 9 克 at ratio 5 gives 1.8 克(濃), and 1 钱 (3 克) at ratio 5 gives 0.6. A 包
        ' amount passes through unchanged as 7.
        Assert.Equal({1.8, 2, 0.6, 7}, {rpt.UnitConversion(9, 5, "克", "克(濃)"), rpt.UnitConversion(6, 1, "g", "qian"), rpt.UnitConversion(1, 5, "钱", "克(浓)"), rpt.UnitConversion(7, 5, "包", "克")})
        ' The last two cases divide by 5 into concentrate (50 → 10) or multiply by 5 out of it (10
        ' → 50), and then divide by 25, giving 0.4 and 2.
        Assert.Equal({1, 0.4, 2}, {rpt.dblPresComboRatio("錢", "g(Conc.)", 2, 5, 1.5), rpt.dblPresComboRatio("克", "克(濃)", 50, 5, 25), rpt.dblPresComboRatio("克(濃)", "克", 10, 5, 25)})
        ' A copy is changed so the shared gs keeps its default language for the other asserts.
        Dim sc As DataTable = gs.Copy()
        sc.Select("genSet_name = 'default_language'")(0)("genSet_val") = "sc"
        Assert.Equal({2, 3, 1, 0, 1}, {rpt.getSelectedLang(gs, 1, 1), rpt.getSelectedLang(gs, 1, 2), rpt.getSelectedLang(gs, 0, 1), rpt.getSelectedLang(gs, 0, 9), rpt.getSelectedLang(sc, 1, 1)})
        ' "py" with 1 gives the simplified herb name, pinyin and simplified units for the combo's
        ' components.
        Dim combo = rpt.fetchPresComboDetail("C1", "py", 1).DataTable.Rows(0)
        Assert.Equal({"熟地黄", "Shu Di Huang", "克", "克(浓)"}, {combo("herbComboDtl_herb_name"), combo("herbComboDtl_herb_eng_name"), combo("herbComboDtl_herb_unit"), combo("herbComboDtl_combo_unit")})
    End Sub

    <Fact>
    Public Sub FiltersAndBlankNames()
        ' An empty patient id lists both of RB1's prescriptions, and a patient with none gives an
        ' empty table.
        Assert.Equal({0, 2, 1}, {rpt.fetchPresList("P2", "RB1").DataTable.Rows.Count, rpt.fetchPresList("", "RB1").DataTable.Rows.Count, rpt.fetchPresListByPresID("RB1-02").DataTable.Rows.Count})
        ' A patient without a Chinese name gets an empty string rather than DBNull.
        Assert.Equal("", rpt.readRecPatInfo("R2", "P2", "tcma", 2).DataTable.Rows(0)("pat_chi_name"))
    End Sub
End Class
