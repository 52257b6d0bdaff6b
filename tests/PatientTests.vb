Imports System.Drawing
Imports System.IO
Imports DLL_Connection
Imports DLL_Report
Imports Xunit
Imports ZXing

''' <summary>
''' These tests check patient reads against fixed rows, with "tcma" as the key that decrypts names
''' and "wrong" or "" as keys that do not.
''' </summary>
Public Class PatientTests
    Private ReadOnly report As New clsReport("tc", 0)

    <Fact>
    Public Sub PatientLabelAndDetails()
        Dim label As DataRow = report.getPatLabelData("PA1", "tcma").DataTable.Rows(0)
        Assert.Equal("張小明|CHEUNG SIU MING", label("pat_chi_name") & "|" & label("pat_eng_name"))
        ' getBarCode returns image bytes; decoding them back to "CA001" with ZXing shows the
        ' barcode encodes the code and not only its picture.
        Dim bmp As New Bitmap(New MemoryStream(report.getBarCode("CA001")))
        Assert.Equal("CA001", New BarcodeReader().Decode(bmp).Text)
        Dim info As DataRowView = report.fetchPatInfo("PA1", "RA1", "tcma", 2).DataView(0)
        Assert.Equal("張小明|CHEUNG SIU MING|Dr Chan|總店", String.Join("|", info("pat_chi_name"), info("pat_eng_name"), info("staff_name"), info("location_name")))
        Assert.Equal("附子;麻黃", report.fetchAllergy("PA1"))
        Assert.Equal(2, report.readPatData().ToTable().Select("pat_id IN ('PA1', 'PA2')").Length)
        ' A birth date exactly 30 years ago counts as 30, while one day later counts as 29, so the
        ' birthday must have been reached.
        Assert.Equal(30, report.GetCurrentAge(Today.AddYears(-30)))
        Assert.Equal("成人", report.fetchAgeSetting("30", 0))
    End Sub

    <Fact>
    Public Sub NameDecryption()
        ' The row is read straight through clsSQL, not through the report, so stored holds the
        ' name as saved rather than decrypted.
        Dim db As New clsDB(New DLL_SQL.clsSQL().patInfo_getPatData("PA2", False))
        Dim stored As String = db.DataTable.Rows(0)("pat_eng_name")
        Dim row As DataRow = report.decryptPatName(db, "tcma").DataTable.Rows(0)
        Assert.Equal("AMY HO|AMY HO", row("pat_chi_name") & "|" & row("pat_eng_name"))
        Assert.Equal("AMY HO", report.decryptCombineRptpatInfo(stored, "tcma"))
        ' A wrong key or text that is not Base64 gives "" instead of throwing.
        Assert.Equal("", report.decryptCombineRptpatInfo(stored, "wrong"))
        Assert.Equal("", report.decryptCombineRptpatInfo("not base64!", "tcma"))
        ' decryptPatName, unlike decryptCombineRptpatInfo, returns Nothing when the key is wrong.
        Assert.Null(report.decryptPatName(New clsDB(New DLL_SQL.clsSQL().patInfo_getPatData("PA1", False)), "wrong"))
    End Sub

    <Fact>
    Public Sub AcupunctureAndMassageText()
        Assert.Equal(vbCrLf & vbCrLf & "其它詳情 1: " & vbCrLf & "    頭-百會；手-合谷" & vbCrLf & vbCrLf & "其它詳情 2: " & vbCrLf & "    足-足三里；手-內關",
                     report.fetchAcupointHistFree("RA1"))
        Assert.Equal("Other Details 1: " & vbCrLf & "    Head-GV20(Needling, Left)；Hand-LI4" & vbCrLf & "       Remark 1: " & vbCrLf & "    留針" & vbCrLf &
                     "Other Details 2: " & vbCrLf & "    Leg-ST36(Moxibustion)；Arm-PC6(右)", report.fetchAcupointENHist("RA1"))
        ' The expected text starts with full-width spaces followed by a normal space.
        Assert.Equal("　　 推拿背部", report.fetchAcupointHist("RA1"))
        Assert.Equal("留針", report.fetchAcupointRemark("RA1"))
        Assert.Equal("RA1-A1", report.fetchAcupoint("RA1")(0)("acup_id"))
        Assert.Equal("百會", report.fetchAcupointDetail("RA1")(0)("acupDtl_main"))
        ' Method names translate in both directions, and a name with no match, such as "刺", is
        ' returned unchanged.
        Assert.Equal("Needling|針|刺", report.getMethodName("ENG", "針") & "|" & report.getMethodName("TC", "Needling") & "|" & report.getMethodName("ENG", "刺"))
        Assert.Equal("Left|左|右", report.getPositionName("ENG", "左") & "|" & report.getPositionName("", "Left") & "|" & report.getPositionName("ENG", "右"))
    End Sub

    <Fact>
    Public Sub RegistrationWithoutAcupunctureGivesEmptyText()
        ' For a registration with no acupuncture, all four texts are empty and the list is empty,
        ' which gives "||||0".
        Assert.Equal("||||0", report.fetchAcupointHistFree("RA2") & "|" & report.fetchAcupointENHist("RA2") & "|" & report.fetchAcupointHist("RA2") & "|" &
                     report.fetchAcupointRemark("RA2") & "|" & report.fetchAcupoint("RA2").Count)
    End Sub

    <Fact>
    Public Sub PatientInfoKeyLanguageAndFilters()
        ' A wrong key and no patient id still give a row, with empty names and the doctor's name
        ' in simplified characters for language 1.
        Dim info As DataRowView = report.fetchPatInfo("", "RA1", "wrong", 1).DataView(0)
        Assert.Equal("||陈医师", info("pat_chi_name") & "|" & info("pat_eng_name") & "|" & info("staff_name"))
        info = report.fetchPatInfo("PA1", "RA1", "", 0).DataView(0)
        Assert.Equal("陳醫師", info("staff_name"))
        Assert.NotEqual("張小明", info("pat_chi_name"))
        ' PA2 is not the patient of registration RA1, so no row comes back.
        Assert.Equal(0, report.fetchPatInfo("PA2", "RA1", "tcma", 0).DataView.Count)
        Assert.Equal("", report.fetchAllergy("PA2"))
        Assert.Equal("PA1 張小明", DataText.Rows(report.readPatData("PA1").ToTable(), "pat_id", "pat_chi_name"))
        ' The filter matches "AMY HO", the decrypted English name, so it is applied after
        ' decryption with "tcma".
        Assert.Equal("PA2", DataText.Rows(report.readPatData("", "tcma", "pat_eng_name = 'AMY HO'").ToTable(), "pat_id"))
        Dim sql As New DLL_SQL.clsSQL
        ' The True argument leaves PA2 out but keeps PA1.
        Assert.Equal(0, New clsDB(sql.patInfo_getPatData("PA2", True)).DataTable.Rows.Count)
        Assert.Equal(1, New clsDB(sql.patInfo_getPatData("PA1", True)).DataTable.Rows.Count)
    End Sub

    <Fact>
    Public Sub AgeAndAgeGroupBoundaries()
        Assert.Equal(29, report.GetCurrentAge(Today.AddYears(-30).AddDays(1)))
        ' 12 is still 兒童 and 13 is the first 青年; 0 maps to no group. The last argument picks the
        ' wording: English for 2 and 3, simplified for 1.
        Assert.Equal("|兒童|青年|Adult|Elderly|长者", String.Join("|", report.fetchAgeSetting("0", 0), report.fetchAgeSetting("12", 0),
            report.fetchAgeSetting("13", 1), report.fetchAgeSetting("64", 2), report.fetchAgeSetting("65", 3), report.fetchAgeSetting("120", 1)))
    End Sub
End Class
