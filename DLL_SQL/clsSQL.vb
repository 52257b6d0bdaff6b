Imports System.Globalization

''' <summary>
''' The SQL text of every report query, for DLL_Connection.clsDB, against db/schema.sql. clsDB takes
''' only the text, so each value goes into it through sQuote, sNum or sFlag, and an empty filter
''' value means all rows.
''' </summary>
Public Class clsSQL
#Region "Quoting and common parts"
    ''' <summary>
    ''' psValue as an SQL string literal, its backslashes and quotes escaped; Nothing gives ''.
    ''' </summary>
    Private Function sQuote(ByVal psValue As String) As String
        Return "'" & If(psValue, "").Replace("\", "\\").Replace("'", "''") & "'"
    End Function
    Private Function sNum(ByVal pdValue As Double) As String
        Return pdValue.ToString(CultureInfo.InvariantCulture)
    End Function
    Private Function sFlag(ByVal pbValue As Boolean) As String
        Return If(pbValue, "1", "0")
    End Function
    ''' <summary>
    ''' "psColumn = psValue", or a condition that every row meets when psValue is empty.
    ''' </summary>
    Private Function sFilter(ByVal psColumn As String, ByVal psValue As String) As String
        Return "(" & sQuote(psValue) & " = '' OR " & psColumn & " = " & sQuote(psValue) & ")"
    End Function
    ''' <summary>
    ''' sFilter on a location column, where "0" (the "all" row of clsReport.dvLocation) means all as "" does.
    ''' </summary>
    Private Function sLocation(ByVal psColumn As String, ByVal psLocationId As String) As String
        Return sFilter(psColumn, If(psLocationId = "0", "", psLocationId))
    End Function
    ''' <summary>
    ''' The column of a print language: psColumn with _sc for 1, _en for 2 and 3, _tc for any other.
    ''' </summary>
    Private Function sLangCol(ByVal psColumn As String, ByVal piPrintLang As Integer) As String
        Select Case piPrintLang
            Case 1
                Return psColumn & "_sc"
            Case 2, 3
                Return psColumn & "_en"
            Case Else
                Return psColumn & "_tc"
        End Select
    End Function
    ''' <summary>
    ''' psColumn decrypted in SQL with psKey, '' where it does not decrypt; with an empty key the
    ''' column as stored.
    ''' </summary>
    Private Function sDecrypt(ByVal psColumn As String, ByVal psKey As String) As String
        If psKey = "" Then Return psColumn
        Return "IFNULL(CAST(AES_DECRYPT(FROM_BASE64(" & psColumn & "), " & sQuote(psKey) & ") AS CHAR), '')"
    End Function
    ''' <summary>
    ''' psColumn from psFrom to psTo, both included; an empty bound leaves that end open.
    ''' </summary>
    Private Function sPeriod(ByVal psColumn As String, ByVal psFrom As String, ByVal psTo As String) As String
        Return "(" & sQuote(psFrom) & " = '' OR " & psColumn & " >= " & sQuote(psFrom) & ") AND (" & sQuote(psTo) & " = '' OR " & psColumn & " <= " & sQuote(psTo) & ")"
    End Function
    ''' <summary>
    ''' The date psColumn in the month psMonth of the year psYear (each empty: all).
    ''' </summary>
    Private Function sMonth(ByVal psColumn As String, ByVal psYear As String, ByVal psMonth As String) As String
        Return sFilter("YEAR(" & psColumn & ")", psYear) & " AND " & sFilter("MONTH(" & psColumn & ")", psMonth)
    End Function
    ''' <summary>
    ''' The English item name that psItemEngName picks from herb h: "py" the pinyin name, any other
    ''' value the Latin name.
    ''' </summary>
    Private Function sItemEngName(ByVal psItemEngName As String) As String
        If psItemEngName = "py" Then Return "h.herb_name_en_py"
        Return "h.herb_name_en_lt"
    End Function
    ''' <summary>
    ''' The columns of patient p and registration r, and psMoreCols, with their FROM: both names
    ''' decrypted with psKey (as stored when it is empty), and the practitioner's name of language piPrintLang.
    ''' </summary>
    Private Function sRegPat(ByVal psKey As String, ByVal piPrintLang As Integer, Optional ByVal psMoreCols As String = "") As String
        Return "p.pat_id, " & sDecrypt("p.pat_chi_name", psKey) & " AS pat_chi_name, " & sDecrypt("p.pat_eng_name", psKey) &
            " AS pat_eng_name, p.pat_sex, p.pat_dob, p.pat_tel, p.pat_address, r.reg_id, r.reg_no, r.reg_date, r.reg_diagnosis, r.staff_id, " &
            sLangCol("s.staff_name", piPrintLang) & " AS staff_name, s.staff_cmp_code, l.location_name" & psMoreCols & " FROM registration r JOIN patient p ON p.pat_id = r.pat_id " &
            "LEFT JOIN staff s ON s.staff_id = r.staff_id LEFT JOIN location l ON l.location_id = r.location_id"
    End Function
#End Region
#Region "Report pickers and settings"
    Public Function report_fetch_cmbBrand() As String
        Return "SELECT DISTINCT herb_brand FROM herb WHERE herb_brand <> '' ORDER BY herb_brand"
    End Function
    Public Function report_fetch_cmbType(ByVal psBrand As String) As String
        Return "SELECT DISTINCT herb_type FROM herb WHERE herb_type <> '' AND " & sFilter("herb_brand", psBrand) & " ORDER BY herb_type"
    End Function
    Public Function report_fetch_paygrp() As String
        Return patInfo_getPayGrp()
    End Function
    Public Function patInfo_getPayGrp() As String
        Return "SELECT payGrp_id, payGrp_item_name FROM pay_group ORDER BY payGrp_id"
    End Function
    ''' <summary>
    ''' The names of the packages bought in the month of psDate; an empty date gives every name.
    ''' </summary>
    Public Function report_fetchPackageName(ByVal psDate As String) As String
        Return "SELECT DISTINCT patpack_pack_name FROM patient_package WHERE " & sQuote(psDate) & " = '' OR " &
            "DATE_FORMAT(patpack_dt, '%Y%m') = DATE_FORMAT(" & sQuote(psDate) & ", '%Y%m') ORDER BY patpack_pack_name"
    End Function
    ''' <summary>
    ''' The payment methods used on the day psDate; an empty date gives every method.
    ''' </summary>
    Public Function report_fetchPaymentMethod(ByVal psDate As String) As String
        Return "SELECT DISTINCT pay_method AS pay_Method FROM payment WHERE " & sFilter("DATE(pay_date)", psDate) & " ORDER BY pay_method"
    End Function
    Public Function fetchLocation() As String
        Return "SELECT location_id, location_name, status FROM location ORDER BY location_id"
    End Function
    ''' <summary>
    ''' The practitioners (staff with a practitioner code), active ones only unless pbShowDisabled;
    ''' psStaffID narrows to one.
    ''' </summary>
    Public Function fetchCMP(ByVal pbShowDisabled As Boolean, ByVal psStaffID As String) As String
        Return "SELECT staff_id, staff_name_tc, staff_name_sc, staff_name_en, staff_cmp_code FROM staff WHERE staff_cmp_code <> '' AND (" &
            sFlag(pbShowDisabled) & " = 1 OR staff_status = 1) AND " & sFilter("staff_id", psStaffID) & " ORDER BY staff_id"
    End Function
    ''' <summary>
    ''' The last payment date, in the column min_dt that fetchMaxDt reads.
    ''' </summary>
    Public Function report_fetch_maxYear() As String
        Return "SELECT DATE_FORMAT(MAX(pay_date), '%Y-%m-%d') AS min_dt FROM payment"
    End Function
    Public Function report_fetch_minYear() As String
        Return "SELECT DATE_FORMAT(MIN(pay_date), '%Y-%m-%d') AS min_dt FROM payment"
    End Function
    Public Function report_fetchAllCMPSetting(ByVal psRegID As String) As String
        Return "SELECT c.* FROM registration r JOIN cmp_setting c ON c.staff_id = r.staff_id WHERE r.reg_id = " & sQuote(psRegID)
    End Function
    Public Function report_fetchCMPSetting(ByVal psStaffID As String) As String
        Return "SELECT * FROM cmp_setting WHERE staff_id = " & sQuote(psStaffID)
    End Function
    Public Function fetchCMPInfo(ByVal psStaffID As String) As String
        Return "SELECT staff_id, staff_name_tc, staff_name_sc, staff_name_en, staff_cmp_code FROM staff WHERE staff_id = " & sQuote(psStaffID)
    End Function
    Public Function report_fetchReportHeader() As String
        Return "SELECT * FROM report_header"
    End Function
    Public Function reportHL_fetchRptHeaderSetting() As String
        Return "SELECT genSet_name, genSet_val FROM general_setting WHERE genSet_name LIKE 'rpt\_header\_%'"
    End Function
    Public Function fetchAgeSetting() As String
        Return "SELECT genSet_name, genSet_val FROM general_setting WHERE genSet_name LIKE 'pres\_age\_grp%'"
    End Function
    Public Function GetScheduleUse() As String
        Return "SELECT genSet_val FROM general_setting WHERE genSet_name = 'schedule_use'"
    End Function
#End Region
#Region "Patients"
    ''' <summary>
    ''' The label fields of patient psPatID, names decrypted with psEncryptKey.
    ''' </summary>
    Public Function report_getPatLabelData(ByVal psPatID As String, ByVal psEncryptKey As String) As String
        Return "SELECT pat_id, " & sDecrypt("pat_chi_name", psEncryptKey) & " AS pat_chi_name, " &
            sDecrypt("pat_eng_name", psEncryptKey) & " AS pat_eng_name, pat_sex, pat_dob, pat_tel FROM patient WHERE pat_id = " & sQuote(psPatID)
    End Function
    ''' <summary>
    ''' The patient of registration regID, names decrypted with psEncrypt; patID "" takes the
    ''' registration's patient whoever it is. staff_name is the practitioner's name in piPrintLang.
    ''' </summary>
    Public Function report_fetchPatInfo(ByVal patID As String, ByVal regID As String, ByVal psEncrypt As String, ByVal piPrintLang As Integer) As String
        Return "SELECT " & sRegPat(psEncrypt, piPrintLang) & " WHERE r.reg_id = " & sQuote(regID) & " AND " & sFilter("p.pat_id", patID)
    End Function
    Public Function report_fetchAllergy(ByVal psPatID As String) As String
        Return "SELECT patAllergy_herb FROM patient_allergy WHERE pat_id = " & sQuote(psPatID) & " ORDER BY patAllergy_herb"
    End Function
    ''' <summary>
    ''' Patients with names as stored: psPatID "" gives every patient, pbActiveOnly only those with
    ''' pat_status 1.
    ''' </summary>
    Public Function patInfo_getPatData(ByVal psPatID As String, ByVal pbActiveOnly As Boolean) As String
        Return "SELECT pat_id, pat_chi_name, pat_eng_name, pat_sex, pat_dob, pat_tel, pat_address, payGrp_id, pat_status FROM patient WHERE " &
            sFilter("pat_id", psPatID) & " AND (" & sFlag(pbActiveOnly) & " = 0 OR pat_status = 1) ORDER BY pat_id"
    End Function
#End Region
#Region "Acupuncture and massage"
    ''' <summary>
    ''' The points of registration psRegID with their group's remark, sorted by acup_id and then
    ''' acupDtl_order.
    ''' </summary>
    Public Function report_fetchAcupoint(ByVal psRegID As String) As String
        Return "SELECT a.acup_id, a.acup_remark, d.acupDtl_order, d.acupDtl_grp, d.acupDtl_main, d.acupDtl_eng_grp, d.acupDtl_eng_main, " &
            "d.acupDtl_method, d.acupDtl_position FROM acupoint a JOIN acupoint_detail d ON d.acup_id = a.acup_id WHERE a.reg_id = " &
            sQuote(psRegID) & " ORDER BY a.acup_id, d.acupDtl_order"
    End Function
    Public Function report_fetchAcupointRemark(ByVal psRegID As String) As String
        Return "SELECT acup_id, acup_remark FROM acupoint WHERE reg_id = " & sQuote(psRegID) & " ORDER BY acup_id"
    End Function
    ''' <summary>
    ''' The method whose Chinese or English name is sName.
    ''' </summary>
    Public Function RefreshAcupMethod(ByVal sName As String) As String
        Return "SELECT acupMethod_chi_name, acupMethod_eng_name FROM acup_method WHERE " & sQuote(sName) & " IN (acupMethod_chi_name, acupMethod_eng_name)"
    End Function
    ''' <summary>
    ''' The position whose Chinese or English name is sName.
    ''' </summary>
    Public Function RefreshAcupPosition(ByVal sName As String) As String
        Return "SELECT acupPos_chi_name, acupPos_eng_name FROM acup_position WHERE " & sQuote(sName) & " IN (acupPos_chi_name, acupPos_eng_name)"
    End Function
    Public Function fetchAcupoint(ByVal psreg_id As String) As String
        Return "SELECT acup_id, reg_id, acup_remark FROM acupoint WHERE reg_id = " & sQuote(psreg_id) & " ORDER BY acup_id"
    End Function
    Public Function fetchAcupointDetail(ByVal psreg_id As String) As String
        Return "SELECT d.* FROM acupoint_detail d JOIN acupoint a ON a.acup_id = d.acup_id WHERE a.reg_id = " & sQuote(psreg_id) &
            " ORDER BY d.acup_id, d.acupDtl_order"
    End Function
    Public Function fetchMassage(ByVal psRegID As String) As String
        Return "SELECT massage_remark FROM massage WHERE reg_id = " & sQuote(psRegID)
    End Function
#End Region
#Region "Prescriptions, dispensing, receipts and case notes"
    ''' <summary>
    ''' The prescriptions p of registrations r up to WHERE: pres_day as text for the dosage sentence,
    ''' empty pres_regCode and pres_herb for the fill methods.
    ''' </summary>
    Private Function sPres() As String
        Return "SELECT p.pres_id, p.reg_id, CAST(p.pres_day AS CHAR) AS pres_day, p.pres_time, p.pres_pack, p.pres_pack_unit, p.pres_usage, p.pres_show, " &
            "p.pres_use, p.pres_remark, p.pres_redispense, p.pres_redispense_expiry_date, p.pres_redispense_total_times, '' AS pres_regCode, '' AS pres_herb " &
            "FROM prescription p JOIN registration r ON r.reg_id = p.reg_id WHERE "
    End Function
    ''' <summary>
    ''' The prescriptions of registration regID of patient patID (an empty value: all).
    ''' </summary>
    Public Function report_fetchPres(ByVal patID As String, ByVal regID As String) As String
        Return sPres() & sFilter("r.pat_id", patID) & " AND " & sFilter("p.reg_id", regID) & " ORDER BY p.pres_id"
    End Function
    Public Function report_fetchPresByID(ByVal presID As String) As String
        Return sPres() & "p.pres_id = " & sQuote(presID)
    End Function
    ''' <summary>
    ''' The items of prescription psPresID with the names, ratio and code of herb and the method
    ''' names; piOrder 1 sorts them by item code, any other value in entry order (presDtl_order).
    ''' </summary>
    Public Function report_fetchPresDetail(ByVal psPresID As String, ByVal piOrder As Integer) As String
        Return "SELECT d.pres_id, d.herb_id, h.herb_regcode, d.presDtl_combo, h.herb_name_tc AS presDtl_name_tc, h.herb_name_sc AS presDtl_name_sc, " &
            "h.herb_name_en_lt AS presDtl_name_en_lt, h.herb_name_en_py AS presDtl_name_en_py, d.presDtl_unit_tc, d.presDtl_unit_sc, d.presDtl_unit_en, " &
            "d.presDtl_qty, h.herb_ratio AS presDtl_ratio, d.presDtl_remark, d.presDtl_batch_no, IFNULL(m.presMethod_chi_name, '') AS presMethod_chi_name, " &
            "IFNULL(m.presMethod_eng_name, '') AS presMethod_eng_name FROM prescription_detail d JOIN herb h ON h.herb_id = d.herb_id " &
            "LEFT JOIN pres_method m ON m.presMethod_id = d.presMethod_id WHERE d.pres_id = " & sQuote(psPresID) &
            " ORDER BY CASE WHEN " & sNum(piOrder) & " = 1 THEN d.herb_id ELSE '' END, d.presDtl_order"
    End Function
    ''' <summary>
    ''' The herbs of combo item psHerbID: Chinese names and units simplified for piPrintLang 1, else
    ''' traditional; English name by psItemEngName. The combo unit is the combo item's own unit.
    ''' </summary>
    Public Function report_fetchPresComboDetail(ByVal psHerbID As String, ByVal psItemEngName As String, ByVal piPrintLang As Integer) As String
        Dim iLang As Integer = If(piPrintLang = 1, 1, 0)
        Return "SELECT cd.herbComboDtl_herb_id, " & sLangCol("h.herb_name", iLang) & " AS herbComboDtl_herb_name, " & sLangCol("h.herb_pres_unit", iLang) &
            " AS herbComboDtl_herb_unit, " & sLangCol("c.herb_pres_unit", iLang) & " AS herbComboDtl_combo_unit, " & sItemEngName(psItemEngName) &
            " AS herbComboDtl_herb_eng_name, h.herb_pres_unit_en AS herbComboDtl_herb_eng_unit, c.herb_pres_unit_en AS herbComboDtl_combo_eng_unit, " &
            "cd.herbComboDtl_herb_amt, cd.herbComboDtl_combo_amt FROM herb_combo_detail cd JOIN herb c ON c.herb_id = cd.herb_id " &
            "JOIN herb h ON h.herb_id = cd.herbComboDtl_herb_id WHERE cd.herb_id = " & sQuote(psHerbID) & " ORDER BY cd.herbComboDtl_order"
    End Function
    ''' <summary>
    ''' The dispensings of registration psRegID (psDispNo narrows to one number) with the patient
    ''' names as stored, for decryptPatName, and the prescription's dosage.
    ''' </summary>
    Public Function report_fetchDispList(ByVal psRegID As String, ByVal psDispNo As String) As String
        Return "SELECT ds.disp_id, ds.disp_no, ds.disp_dt, ds.pres_id, pr.pres_day, pr.pres_time, pr.pres_pack, pr.pres_pack_unit, pr.pres_usage, pr.pres_use, " &
            sRegPat("", 0) & " JOIN dispense ds ON ds.reg_id = r.reg_id JOIN prescription pr ON pr.pres_id = ds.pres_id WHERE r.reg_id = " & sQuote(psRegID) &
            " AND " & sFilter("ds.disp_no", psDispNo) & " ORDER BY ds.disp_no, ds.disp_id"
    End Function
    ''' <summary>
    ''' The items given in dispensing psDispID (psDispNo narrows to one number): total quantity =
    ''' daily quantity × days.
    ''' </summary>
    Public Function report_fetchDispDetail(ByVal psDispID As String, ByVal psDispNo As String) As String
        Return "SELECT ds.disp_id, ds.disp_no, d.herb_id, h.herb_name_tc, h.herb_name_sc, h.herb_name_en_lt, h.herb_name_en_py, d.presDtl_unit_tc, " &
            "d.presDtl_unit_sc, d.presDtl_unit_en, d.presDtl_qty, d.presDtl_qty * pr.pres_day AS presDtl_total_qty, d.presDtl_batch_no FROM dispense ds " &
            "JOIN prescription pr ON pr.pres_id = ds.pres_id JOIN prescription_detail d ON d.pres_id = ds.pres_id JOIN herb h ON h.herb_id = d.herb_id " &
            "WHERE ds.disp_id = " & sQuote(psDispID) & " AND " & sFilter("ds.disp_no", psDispNo) & " ORDER BY ds.disp_no, d.presDtl_order"
    End Function
    Public Function report_fetchPayDetail(ByVal psPayID As String) As String
        Return "SELECT y.*, r.reg_no, l.location_name FROM payment y LEFT JOIN registration r ON r.reg_id = y.reg_id " &
            "LEFT JOIN location l ON l.location_id = y.location_id WHERE y.pay_id = " & sQuote(psPayID)
    End Function
    Public Function reportHL_fetchConsultInfo(ByVal regId As String) As String
        Return "SELECT r.reg_id, r.reg_no, r.reg_date, r.reg_diagnosis, s.staff_name_tc, s.staff_name_sc, s.staff_name_en, s.staff_cmp_code, l.location_name " &
            "FROM registration r LEFT JOIN staff s ON s.staff_id = r.staff_id LEFT JOIN location l ON l.location_id = r.location_id WHERE r.reg_id = " & sQuote(regId)
    End Function
    ''' <summary>
    ''' One row: the fees and total of registration reg_id's payments, void ones left out.
    ''' </summary>
    Public Function reportHL_fetchTotalFee(ByVal reg_id As String) As String
        Return "SELECT IFNULL(SUM(pay_consult_fee), 0) AS consult_fee, IFNULL(SUM(pay_herb_fee), 0) AS herb_fee, IFNULL(SUM(pay_cure_fee), 0) AS cure_fee, " &
            "IFNULL(SUM(pay_inspect_fee), 0) AS inspect_fee, IFNULL(SUM(pay_discount), 0) AS discount, IFNULL(SUM(pay_amount), 0) AS total_fee " &
            "FROM payment WHERE pay_void = 0 AND reg_id = " & sQuote(reg_id)
    End Function
    ''' <summary>
    ''' The patient and registration on a receipt; psRegID and psPatID filter (empty: all), psEncrypt
    ''' is the name key, piPrintLang the practitioner's name language.
    ''' </summary>
    Public Function report_fetchRecPatInfo(ByVal psRegID As String, ByVal psPatID As String, ByVal psEncrypt As String, ByVal piPrintLang As Integer) As String
        Return "SELECT " & sRegPat(psEncrypt, piPrintLang) & " WHERE " & sFilter("r.reg_id", psRegID) & " AND " & sFilter("p.pat_id", psPatID) & " ORDER BY r.reg_id"
    End Function
    ''' <summary>
    ''' As report_fetchRecPatInfo, with the patient's pay group.
    ''' </summary>
    Public Function report_fetchPGInfo(ByVal psPatID As String, ByVal psRegID As String, ByVal psEncryptKey As String, ByVal piPrintLang As Integer) As String
        Return "SELECT " & sRegPat(psEncryptKey, piPrintLang, ", p.payGrp_id, IFNULL(g.payGrp_item_name, '') AS payGrp_item_name") &
            " LEFT JOIN pay_group g ON g.payGrp_id = p.payGrp_id WHERE " & sFilter("r.reg_id", psRegID) & " AND " & sFilter("p.pat_id", psPatID) & " ORDER BY r.reg_id"
    End Function
    ''' <summary>
    ''' The case notes' patient and registration psRegID; names decrypted with psEncryptKey, the
    ''' practitioner's name of language piPrintLang (-1 and 0: traditional).
    ''' </summary>
    Public Function fetchPatCN(ByVal psRegID As String, ByVal psEncryptKey As String, ByVal piPrintLang As Integer) As String
        Return "SELECT " & sRegPat(psEncryptKey, piPrintLang) & " WHERE r.reg_id = " & sQuote(psRegID)
    End Function
    Public Function fetchPresListCN(ByVal regID As String) As String
        Return "SELECT * FROM prescription WHERE reg_id = " & sQuote(regID) & " ORDER BY pres_id"
    End Function
    Public Function fetchPresDtlCN(ByVal regID As String) As String
        Return "SELECT d.*, h.herb_name_tc, h.herb_name_sc, h.herb_name_en_lt, h.herb_name_en_py, IFNULL(m.presMethod_chi_name, '') AS presMethod_chi_name, " &
            "IFNULL(m.presMethod_eng_name, '') AS presMethod_eng_name FROM prescription p JOIN prescription_detail d ON d.pres_id = p.pres_id JOIN herb h ON h.herb_id = d.herb_id " &
            "LEFT JOIN pres_method m ON m.presMethod_id = d.presMethod_id WHERE p.reg_id = " & sQuote(regID) & " ORDER BY d.pres_id, d.presDtl_order"
    End Function
    ''' <summary>
    ''' The pay group of registration regID's patient.
    ''' </summary>
    Public Function fetchPaymentGrp(ByVal regID As String) As String
        Return "SELECT g.payGrp_id, g.payGrp_item_name FROM registration r JOIN patient p ON p.pat_id = r.pat_id JOIN pay_group g ON g.payGrp_id = p.payGrp_id " &
            "WHERE r.reg_id = " & sQuote(regID)
    End Function
#End Region
#Region "Income"
    ''' <summary>
    ''' The joins of the income queries and WHERE: payment p, its registration r, the practitioner s and the patient pt of r.
    ''' </summary>
    Private Function sIncomeFrom() As String
        Return " FROM payment p JOIN registration r ON r.reg_id = p.reg_id JOIN staff s ON s.staff_id = r.staff_id" &
            " JOIN patient pt ON pt.pat_id = r.pat_id WHERE "
    End Function
    ''' <summary>
    ''' A condition that leaves voided payments out unless pbShowVoid.
    ''' </summary>
    Private Function sVoid(ByVal pbShowVoid As Boolean) As String
        Return "(" & sFlag(pbShowVoid) & " = 1 OR p.pay_void = 0)"
    End Function
    ''' <summary>
    ''' A fee-kind filter: a non-empty psFilter, whatever its text, keeps only payments whose psFeeColumn is above 0.
    ''' </summary>
    Private Function sCharges(ByVal psFilter As String, ByVal psFeeColumn As String) As String
        Return "(" & sQuote(psFilter) & " = '' OR " & psFeeColumn & " > 0)"
    End Function
    ''' <summary>
    ''' The payments of the day psDate, voided ones left out, patient names as stored (clsReport decrypts them).
    ''' psCMPCode is the practitioner code of the payment's registration, psLocationId the payment's location,
    ''' psMethod its payment method.
    ''' </summary>
    Public Function report_fetchDialyIncomeDetailData(ByVal psCMPCode As String, ByVal psDate As String, ByVal psLocationId As String, ByVal psMethod As String) As String
        Return "SELECT p.pay_id, p.pay_date, r.reg_no, pt.pat_id, pt.pat_chi_name, pt.pat_eng_name, s.staff_cmp_code, p.location_id, p.pay_method," &
            " p.pay_consult_fee, p.pay_herb_fee, p.pay_cure_fee, p.pay_inspect_fee, p.pay_discount, p.pay_amount, p.pay_customize" & sIncomeFrom() &
            "p.pay_void = 0 AND " & sFilter("s.staff_cmp_code", psCMPCode) & " AND " & sFilter("DATE(p.pay_date)", psDate) & " AND " &
            sLocation("p.location_id", psLocationId) & " AND " & sFilter("p.pay_method", psMethod) & " ORDER BY p.pay_date, p.pay_id"
    End Function
    ''' <summary>
    ''' The flat rows that the day's cross-tab pivots: a row per payment (pay_id, with its patient and practitioner),
    ''' pay_method the column key, pay_amount the value. psPayId, psPatId and psPayMethod narrow to one payment,
    ''' patient or method; psCustomize to the payments of that customised charge (pay_customize). Voided payments,
    ''' marked by pay_void, only with pbShowVoid. psEncryptKey decrypts the names; a name that does not decrypt gives ''.
    ''' </summary>
    Public Function report_fetchDialyIncomeDetailDataCrossTab(ByVal psCMPCode As String, ByVal psLocationID As String, ByVal pbShowVoid As Boolean, ByVal psDate As String, ByVal psEncryptKey As String, ByVal psPayMethod As String, ByVal psPayId As String, ByVal psPatId As String, ByVal psCustomize As String) As String
        Return "SELECT p.pay_id, p.pay_date, r.reg_no, pt.pat_id, " & sDecrypt("pt.pat_chi_name", psEncryptKey) & " AS pat_chi_name, " &
            sDecrypt("pt.pat_eng_name", psEncryptKey) & " AS pat_eng_name, s.staff_cmp_code, p.location_id, p.pay_customize, p.pay_void," &
            " p.pay_method, p.pay_amount" & sIncomeFrom() & sVoid(pbShowVoid) & " AND " & sFilter("s.staff_cmp_code", psCMPCode) & " AND " &
            sLocation("p.location_id", psLocationID) & " AND " & sFilter("DATE(p.pay_date)", psDate) & " AND " & sFilter("p.pay_method", psPayMethod) &
            " AND " & sFilter("p.pay_id", psPayId) & " AND " & sFilter("r.pat_id", psPatId) & " AND " & sFilter("p.pay_customize", psCustomize) &
            " ORDER BY p.pay_date, p.pay_id"
    End Function
    ''' <summary>
    ''' The day's totals per payment method: pay_count and pay_amount, and in pat_names the names of the patients who
    ''' paid so, decrypted with psEncryptKey (the English name where the Chinese one is blank). With pbShowVoid the voided payments come as rows of their own (pay_void 1),
    ''' never summed with the others.
    ''' </summary>
    Public Function report_fetchDailyPaymentMethodSummary(ByVal psCMPCode As String, ByVal psLocationID As String, ByVal pbShowVoid As Boolean, ByVal psDate As String, ByVal psEncryptKey As String, ByVal psPayMethod As String) As String
        Dim sChiName As String = sDecrypt("pt.pat_chi_name", psEncryptKey)
        Dim sName As String = "IF(" & sChiName & " = '', " & sDecrypt("pt.pat_eng_name", psEncryptKey) & ", " & sChiName & ")"
        Return "SELECT p.pay_method, p.pay_void, COUNT(*) AS pay_count, SUM(p.pay_amount) AS pay_amount, GROUP_CONCAT(DISTINCT " & sName &
            " ORDER BY " & sName & " SEPARATOR ', ') AS pat_names" & sIncomeFrom() & sVoid(pbShowVoid) & " AND " & sFilter("s.staff_cmp_code", psCMPCode) &
            " AND " & sLocation("p.location_id", psLocationID) & " AND " & sFilter("DATE(p.pay_date)", psDate) & " AND " & sFilter("p.pay_method", psPayMethod) &
            " GROUP BY p.pay_method, p.pay_void ORDER BY p.pay_method, p.pay_void"
    End Function
    ''' <summary>
    ''' The payments from psFromDate to psToDate (both days in; an empty one leaves that end open), one row each with
    ''' its fees. Each non-empty fee-kind filter keeps only the payments that charge that kind (fee above 0), whatever
    ''' its text: psHerbFilter pay_herb_fee, psConsultFilter pay_consult_fee, psCureFilter (treatment) pay_cure_fee,
    ''' psInspectFilter pay_inspect_fee; several narrow together. Voided payments only with pbShowVoid.
    ''' </summary>
    Public Function report_fetchPeriodDialyRecord(ByVal psCMPCode As String, ByVal psFromDate As String, ByVal psToDate As String, ByVal psLocationId As String, ByVal psPayMethod As String, ByVal pbShowVoid As Boolean, ByVal psHerbFilter As String, ByVal psConsultFilter As String, ByVal psCureFilter As String, ByVal psInspectFilter As String) As String
        Return "SELECT p.pay_id, p.pay_date, r.reg_no, pt.pat_id, s.staff_cmp_code, p.location_id, p.pay_method, p.pay_void, p.pay_consult_fee," &
            " p.pay_herb_fee, p.pay_cure_fee, p.pay_inspect_fee, p.pay_discount, p.pay_amount, p.pay_customize" & sIncomeFrom() & sVoid(pbShowVoid) &
            " AND " & sFilter("s.staff_cmp_code", psCMPCode) & " AND " & sPeriod("DATE(p.pay_date)", psFromDate, psToDate) & " AND " & sLocation("p.location_id", psLocationId) &
            " AND " & sFilter("p.pay_method", psPayMethod) & " AND " & sCharges(psHerbFilter, "p.pay_herb_fee") & " AND " &
            sCharges(psConsultFilter, "p.pay_consult_fee") & " AND " & sCharges(psCureFilter, "p.pay_cure_fee") & " AND " &
            sCharges(psInspectFilter, "p.pay_inspect_fee") & " ORDER BY p.pay_date, p.pay_id"
    End Function
    ''' <summary>
    ''' A row per day (pay_day, 'yyyy-MM-dd' text) of the month psMonth of psYear: pay_count and the sums of the fees, discounts and
    ''' amounts, voided payments left out.
    ''' </summary>
    Public Function report_fetchMonthlyIncomeOverviewlData(ByVal psCMPCode As String, ByVal psYear As String, ByVal psMonth As String, ByVal psLocationId As String) As String
        Return "SELECT DATE_FORMAT(p.pay_date, '%Y-%m-%d') AS pay_day, COUNT(*) AS pay_count, SUM(p.pay_consult_fee) AS pay_consult_fee, SUM(p.pay_herb_fee) AS pay_herb_fee," &
            " SUM(p.pay_cure_fee) AS pay_cure_fee, SUM(p.pay_inspect_fee) AS pay_inspect_fee, SUM(p.pay_discount) AS pay_discount," &
            " SUM(p.pay_amount) AS pay_amount" & sIncomeFrom() & "p.pay_void = 0 AND " & sFilter("s.staff_cmp_code", psCMPCode) & " AND " &
            sMonth("p.pay_date", psYear, psMonth) & " AND " & sLocation("p.location_id", psLocationId) &
            " GROUP BY pay_day ORDER BY pay_day"
    End Function
    ''' <summary>
    ''' The flat rows that the month's cross-tab pivots: a row per payment, pay_day the row key, pay_method the column
    ''' key, pay_amount the value. Voided payments, marked by pay_void, only with pbShowVoid.
    ''' </summary>
    Public Function report_fetchMonthlyIncomeOverviewlDataCrossTab(ByVal psCMPCode As String, ByVal psLocationID As String, ByVal pbShowVoid As Boolean, ByVal psYear As String, ByVal psMonth As String) As String
        Return "SELECT DATE_FORMAT(p.pay_date, '%Y-%m-%d') AS pay_day, p.pay_id, s.staff_cmp_code, p.location_id, p.pay_void, p.pay_method, p.pay_amount" & sIncomeFrom() &
            sVoid(pbShowVoid) & " AND " & sFilter("s.staff_cmp_code", psCMPCode) & " AND " & sLocation("p.location_id", psLocationID) & " AND " &
            sMonth("p.pay_date", psYear, psMonth) & " ORDER BY pay_day, p.pay_id"
    End Function
    ''' <summary>
    ''' The overview of the day psDtFilter: a row per practitioner with pay_count, pat_count and the sums of the fees,
    ''' discounts and amounts. With pbShowVoid the voided payments come as rows of their own (pay_void 1). iScheduleUse 1
    ''' (consultations are booked in the schedule) counts a payment on the day of its registration, any other value on
    ''' the day it was paid.
    ''' </summary>
    Public Function fetch_dailyIncomeOverview(ByVal psDtFilter As String, ByVal pbShowVoid As Boolean, ByVal iScheduleUse As Integer, ByVal psLocationId As String) As String
        Return "SELECT s.staff_id, s.staff_cmp_code, s.staff_name_tc, s.staff_name_sc, s.staff_name_en, p.pay_void, COUNT(*) AS pay_count," &
            " COUNT(DISTINCT r.pat_id) AS pat_count, SUM(p.pay_consult_fee) AS pay_consult_fee, SUM(p.pay_herb_fee) AS pay_herb_fee," &
            " SUM(p.pay_cure_fee) AS pay_cure_fee, SUM(p.pay_inspect_fee) AS pay_inspect_fee, SUM(p.pay_discount) AS pay_discount," &
            " SUM(p.pay_amount) AS pay_amount" & sIncomeFrom() & sVoid(pbShowVoid) & " AND " & sFilter("DATE(IF(" & sNum(iScheduleUse) &
            " = 1, r.reg_date, p.pay_date))", psDtFilter) & " AND " & sLocation("p.location_id", psLocationId) &
            " GROUP BY s.staff_id, p.pay_void ORDER BY s.staff_id, p.pay_void"
    End Function
#End Region
#Region "Stock and purchasing"
    ' Private helpers of this region: the header and the lines of one stock document of a doc_type.
    Private Function sDocInfo(ByVal psDocType As String, ByVal psDocID As String) As String
        Return "SELECT d.doc_id, d.doc_type, d.doc_dt, d.location_id, IFNULL(l.location_name, '') AS location_name, d.doc_supplier, d.doc_remark, " &
            "d.staff_id, IFNULL(st.staff_name_tc, '') AS staff_name_tc, IFNULL(st.staff_name_en, '') AS staff_name_en FROM stock_doc d " &
            "LEFT JOIN location l ON l.location_id = d.location_id LEFT JOIN staff st ON st.staff_id = d.staff_id " &
            "WHERE d.doc_type = " & sQuote(psDocType) & " AND d.doc_id = " & sQuote(psDocID)
    End Function
    Private Function sDocDetail(ByVal psDocType As String, ByVal psDocID As String, ByVal psItemEngName As String) As String
        Return "SELECT dd.doc_id, dd.herb_id, h.herb_name_tc, " & sItemEngName(psItemEngName) & " AS herb_name_en, h.herb_pres_unit_tc, h.herb_pres_unit_en, " &
            "dd.docDtl_qty, dd.docDtl_price, dd.docDtl_qty * dd.docDtl_price AS docDtl_amt, dd.docDtl_batch_no FROM stock_doc d " &
            "JOIN stock_doc_detail dd ON dd.doc_id = d.doc_id JOIN herb h ON h.herb_id = dd.herb_id " &
            "WHERE d.doc_type = " & sQuote(psDocType) & " AND d.doc_id = " & sQuote(psDocID) & " ORDER BY dd.herb_id"
    End Function
    ' The prescribed items of the registrations of a period (empty bound: open), each line's usage
    ' (a day's amount × days) as used_qty; "not at site" lines (no stock row of the item at the
    ' registration's location) only when pbShowNotAtSite.
    Private Function sUsage(ByVal psFrom As String, ByVal psTo As String, ByVal psLocationId As String, ByVal pbShowNotAtSite As Boolean) As String
        Return "FROM prescription_detail pd JOIN prescription p ON p.pres_id = pd.pres_id JOIN registration r ON r.reg_id = p.reg_id " &
            "JOIN herb h ON h.herb_id = pd.herb_id JOIN staff st ON st.staff_id = r.staff_id " &
            "WHERE " & sPeriod("DATE(r.reg_date)", psFrom, psTo) & " AND " &
            sLocation("r.location_id", psLocationId) & " AND (" & sFlag(pbShowNotAtSite) & " = 1 OR EXISTS (SELECT 1 FROM stock s WHERE s.herb_id = pd.herb_id AND s.location_id = r.location_id))"
    End Function
    ''' <summary>
    ''' Each stock row (item at a location). bShowMin: only rows whose stock_qty is below the item's
    ''' herb_min_qty; bShowDisable: items of herb_status 0 too; psItemEngName picks herb_name_en.
    ''' </summary>
    Public Function report_fetch_stockInfo(ByVal sBrand As String, ByVal sType As String, ByVal bShowMin As Boolean, ByVal psItemEngName As String, ByVal psLocationId As String, ByVal bShowDisable As Boolean, ByVal psItemId As String) As String
        Return "SELECT h.herb_id, h.herb_name_tc, " & sItemEngName(psItemEngName) & " AS herb_name_en, h.herb_brand, h.herb_type, h.herb_pres_unit_tc, h.herb_pres_unit_en, " &
            "h.herb_min_qty, h.herb_status, s.location_id, l.location_name, s.stock_qty FROM herb h JOIN stock s ON s.herb_id = h.herb_id " &
            "JOIN location l ON l.location_id = s.location_id WHERE " & sFilter("h.herb_brand", sBrand) & " AND " & sFilter("h.herb_type", sType) & " AND (" &
            sFlag(bShowMin) & " = 0 OR s.stock_qty < h.herb_min_qty) AND " & sLocation("s.location_id", psLocationId) & " AND (" & sFlag(bShowDisable) &
            " = 1 OR h.herb_status = 1) AND " & sFilter("h.herb_id", psItemId) & " ORDER BY h.herb_id, s.location_id"
    End Function
    ''' <summary>
    ''' Each item's usage (used_qty) in the registrations from psFrom to psTo (dates, inclusive) of the
    ''' practitioner whose staff_cmp_code is psCMPCode. iShowNotAtSite False leaves out the lines of an
    ''' item that has no stock row at the registration's location.
    ''' </summary>
    Public Function fetchHerbUsed(ByVal psCMPCode As String, ByVal psFrom As String, ByVal psTo As String, ByVal psBrand As String, ByVal psItemID As String, ByVal psItemEngName As String, ByVal psLocationId As String, ByVal iShowNotAtSite As Boolean) As String
        Return "SELECT h.herb_id, h.herb_name_tc, " & sItemEngName(psItemEngName) & " AS herb_name_en, h.herb_brand, h.herb_pres_unit_tc, h.herb_pres_unit_en, " &
            "SUM(pd.presDtl_qty * p.pres_day) AS used_qty " & sUsage(psFrom, psTo, psLocationId, iShowNotAtSite) & " AND " & sFilter("st.staff_cmp_code", psCMPCode) &
            " AND " & sFilter("h.herb_brand", psBrand) & " AND " & sFilter("h.herb_id", psItemID) & " GROUP BY h.herb_id ORDER BY h.herb_id"
    End Function
    ''' <summary>
    ''' Each item's usage in the month (used_qty) and its cost: used_qty × herb_cost (total_cost).
    ''' </summary>
    Public Function fetchHerbCost(ByVal psYear As String, ByVal psMonth As String, ByVal psLocationId As String, ByVal psItemId As String) As String
        Return "SELECT h.herb_id, h.herb_name_tc, h.herb_name_en_lt, h.herb_name_en_py, h.herb_pres_unit_tc, h.herb_pres_unit_en, h.herb_cost, " &
            "SUM(pd.presDtl_qty * p.pres_day) AS used_qty, SUM(pd.presDtl_qty * p.pres_day) * h.herb_cost AS total_cost " & sUsage("", "", psLocationId, True) &
            " AND " & sMonth("r.reg_date", psYear, psMonth) & " AND " & sFilter("h.herb_id", psItemId) &
            " GROUP BY h.herb_id ORDER BY h.herb_id"
    End Function
    ''' <summary>
    ''' Each practitioner's usage of each item from psFrom to psTo (dates, inclusive): used_qty and
    ''' total_cost (× herb_cost). iShowNotAtSite as in fetchHerbUsed.
    ''' </summary>
    Public Function fetchCMPUsageCost(ByVal psFrom As String, ByVal psTo As String, ByVal psItemEngName As String, ByVal psStaffID As String, ByVal psHerbID As String, ByVal psLocationId As String, ByVal iShowNotAtSite As Boolean) As String
        Return "SELECT st.staff_id, st.staff_name_tc, st.staff_name_en, h.herb_id, h.herb_name_tc, " & sItemEngName(psItemEngName) & " AS herb_name_en, h.herb_cost, " &
            "SUM(pd.presDtl_qty * p.pres_day) AS used_qty, SUM(pd.presDtl_qty * p.pres_day) * h.herb_cost AS total_cost " & sUsage(psFrom, psTo, psLocationId, iShowNotAtSite) &
            " AND " & sFilter("st.staff_id", psStaffID) & " AND " & sFilter("h.herb_id", psHerbID) & " GROUP BY st.staff_id, h.herb_id ORDER BY st.staff_id, h.herb_id"
    End Function
    Public Function report_fetchPOInfo(ByVal psPOID As String) As String
        Return sDocInfo("PO", psPOID)
    End Function
    Public Function report_fetchPODetail(ByVal psPOID As String, ByVal psItemEngName As String) As String
        Return sDocDetail("PO", psPOID, psItemEngName)
    End Function
    Public Function report_fetchSSInfo(ByVal psPOID As String) As String
        Return sDocInfo("SS", psPOID)
    End Function
    Public Function report_fetchSSDetail(ByVal psPOID As String, ByVal psItemEngName As String) As String
        Return sDocDetail("SS", psPOID, psItemEngName)
    End Function
    Public Function report_fetchSIInfo(ByVal psPOID As String) As String
        Return sDocInfo("SI", psPOID)
    End Function
    Public Function report_fetchSIDetail(ByVal psPOID As String, ByVal psItemEngName As String) As String
        Return sDocDetail("SI", psPOID, psItemEngName)
    End Function
    Public Function report_fetchSTInfo(ByVal psPOID As String) As String
        Return sDocInfo("ST", psPOID)
    End Function
    Public Function report_fetchSTDetail(ByVal psPOID As String, ByVal psItemEngName As String) As String
        Return sDocDetail("ST", psPOID, psItemEngName)
    End Function
    Public Function report_fetchSAInfo(ByVal psSAID As String) As String
        Return sDocInfo("SA", psSAID)
    End Function
    Public Function report_fetchSADetail(ByVal psSAID As String, ByVal psItemEngName As String) As String
        Return sDocDetail("SA", psSAID, psItemEngName)
    End Function
    ''' <summary>
    ''' The stock-take list: each item with its stock at all locations (stock_qty). psSortColName is
    ''' one of herb_id, herb_name_tc, herb_name_en, herb_brand, herb_type, stock_qty (anything else
    ''' sorts by herb_id), ascending when pbIsAsc; piHideDeactivated 1 hides herb_status 0 items;
    ''' pbShowNoStk False hides items whose stock_qty is 0 (or that have no stock row).
    ''' </summary>
    Public Function report_fetchSTListDetail(ByVal psItemEngName As String, ByVal psBrand As String, ByVal psSortColName As String, ByVal pbIsAsc As Boolean, ByVal piHideDeactivated As Integer, ByVal pbShowNoStk As Boolean) As String
        Dim sSort As String = If(Array.IndexOf({"herb_id", "herb_name_tc", "herb_name_en", "herb_brand", "herb_type", "stock_qty"}, psSortColName) >= 0, psSortColName, "herb_id")
        Return "SELECT * FROM (SELECT h.herb_id, h.herb_name_tc, " & sItemEngName(psItemEngName) & " AS herb_name_en, h.herb_brand, h.herb_type, h.herb_pres_unit_tc, " &
            "h.herb_pres_unit_en, h.herb_status, IFNULL(SUM(s.stock_qty), 0) AS stock_qty FROM herb h LEFT JOIN stock s ON s.herb_id = h.herb_id WHERE " &
            sFilter("h.herb_brand", psBrand) & " AND (" & sNum(piHideDeactivated) & " <> 1 OR h.herb_status <> 0) GROUP BY h.herb_id) t WHERE " &
            sFlag(pbShowNoStk) & " = 1 OR stock_qty <> 0 ORDER BY " & sSort & If(pbIsAsc, " ASC", " DESC") & ", herb_id"
    End Function
    ''' <summary>
    ''' The stock takes (doc_type ST) of a location in the year psStkTakeYear, latest first.
    ''' </summary>
    Public Function fetchStkTakeDate(ByVal psLocationId As String, ByVal psStkTakeYear As String) As String
        Return "SELECT doc_id AS stkTake_id, doc_dt AS stkTake_dt, YEAR(doc_dt) AS stkTake_year, location_id FROM stock_doc WHERE doc_type = 'ST' AND " &
            sLocation("location_id", psLocationId) & " AND " & sFilter("YEAR(doc_dt)", psStkTakeYear) & " ORDER BY doc_dt DESC"
    End Function
    Public Function fetchLongStkTakeDT(ByVal psStkTakeID As String) As String
        Return "SELECT doc_dt AS stkTake_dt FROM stock_doc WHERE doc_type = 'ST' AND doc_id = " & sQuote(psStkTakeID)
    End Function
    ''' <summary>
    ''' Each item's count at the last stock take (last_qty) and at this one (this_qty), the stock in
    ''' (SI), out (SS), adjusted (SA, signed) and used by prescriptions after psLastStkTakeDT up to
    ''' psThisStkTakeDT, and varience_qty = this_qty - (last_qty + in_qty - out_qty + adj_qty - used_qty).
    ''' Documents and registrations of the location psLocationId only.
    ''' </summary>
    Public Function fetchStkVarience(ByVal psThisStkTakeID As String, ByVal psLastStkTakeID As String, ByVal psThisStkTakeDT As String, ByVal psLastStkTakeDT As String, ByVal psItemEngName As String, ByVal psLocationId As String, ByVal psItemId As String) As String
        Return "SELECT h.herb_id, h.herb_name_tc, " & sItemEngName(psItemEngName) & " AS herb_name_en, h.herb_pres_unit_tc, h.herb_pres_unit_en, t.*, " &
            "t.this_qty - (t.last_qty + t.in_qty - t.out_qty + t.adj_qty - t.used_qty) AS varience_qty FROM (SELECT x.herb_id AS item_id, " &
            "SUM(x.last_qty) AS last_qty, SUM(x.in_qty) AS in_qty, SUM(x.out_qty) AS out_qty, SUM(x.adj_qty) AS adj_qty, SUM(x.used_qty) AS used_qty, " &
            "SUM(x.this_qty) AS this_qty FROM (SELECT dd.herb_id, IF(d.doc_id = " & sQuote(psLastStkTakeID) & ", dd.docDtl_qty, 0) AS last_qty, " &
            "IF(d.doc_type = 'SI', dd.docDtl_qty, 0) AS in_qty, IF(d.doc_type = 'SS', dd.docDtl_qty, 0) AS out_qty, IF(d.doc_type = 'SA', dd.docDtl_qty, 0) AS adj_qty, " &
            "0 AS used_qty, IF(d.doc_id = " & sQuote(psThisStkTakeID) & ", dd.docDtl_qty, 0) AS this_qty FROM stock_doc d JOIN stock_doc_detail dd ON dd.doc_id = d.doc_id " &
            "WHERE " & sLocation("d.location_id", psLocationId) & " AND (d.doc_type = 'ST' AND d.doc_id IN (" & sQuote(psLastStkTakeID) & ", " & sQuote(psThisStkTakeID) & ") OR " &
            "d.doc_type IN ('SI', 'SS', 'SA') AND d.doc_dt > " & sQuote(psLastStkTakeDT) & " AND d.doc_dt <= " & sQuote(psThisStkTakeDT) & ") UNION ALL SELECT pd.herb_id, 0, 0, 0, 0, pd.presDtl_qty * p.pres_day, 0 " &
            "FROM prescription_detail pd JOIN prescription p ON p.pres_id = pd.pres_id JOIN registration r ON r.reg_id = p.reg_id WHERE " &
            sLocation("r.location_id", psLocationId) & " AND r.reg_date > " & sQuote(psLastStkTakeDT) & " AND r.reg_date <= " & sQuote(psThisStkTakeDT) & ") x GROUP BY x.herb_id) t " &
            "JOIN herb h ON h.herb_id = t.item_id WHERE " & sFilter("h.herb_id", psItemId) & " ORDER BY h.herb_id"
    End Function
    ''' <summary>
    ''' The prescription lines that have a batch number (presDtl_batch_no): psBatchNo narrows to one batch,
    ''' psConsultNo to one consultation (registration.reg_no); psItemEngName picks herb_name_en.
    ''' </summary>
    Public Function fetchBatchHist(ByVal psConsultNo As String, ByVal psBatchNo As String, ByVal psItemEngName As String) As String
        Return "SELECT r.reg_no, r.reg_id, r.reg_date, r.pat_id, r.staff_id, r.location_id, pd.pres_id, pd.herb_id, h.herb_name_tc, " & sItemEngName(psItemEngName) &
            " AS herb_name_en, pd.presDtl_batch_no, pd.presDtl_qty * p.pres_day AS used_qty FROM prescription_detail pd JOIN prescription p ON p.pres_id = pd.pres_id " &
            "JOIN registration r ON r.reg_id = p.reg_id JOIN herb h ON h.herb_id = pd.herb_id WHERE pd.presDtl_batch_no <> '' AND " & sFilter("r.reg_no", psConsultNo) &
            " AND " & sFilter("pd.presDtl_batch_no", psBatchNo) & " ORDER BY r.reg_date, pd.pres_id, pd.presDtl_order"
    End Function
#End Region
#Region "Salary, discounts, vouchers and packages"
    ' Private helper of this region: the FROM part of fetchAmount and fetchDisctAmt.
    Private Function sMonthPayments(ByVal psYear As String, ByVal psMonth As String) As String
        Return "FROM payment pa JOIN registration r ON r.reg_id = pa.reg_id JOIN staff st ON st.staff_id = r.staff_id WHERE pa.pay_void = 0 AND " &
            sMonth("pa.pay_date", psYear, psMonth) & " GROUP BY st.staff_id ORDER BY st.staff_id"
    End Function
    Public Function fetchSalary() As String
        Return "SELECT staff_id, staff_name_tc, staff_name_sc, staff_name_en, staff_cmp_code, staff_basic_salary, staff_commission_rate FROM staff ORDER BY staff_id"
    End Function
    Public Function fetchBasicSalary() As String
        Return "SELECT staff_id, staff_basic_salary FROM staff ORDER BY staff_id"
    End Function
    ''' <summary>
    ''' Each practitioner's total pay_amount of the month's payments (voided ones left out).
    ''' </summary>
    Public Function fetchAmount(ByVal psYear As String, ByVal psMonth As String) As String
        Return "SELECT st.staff_id, st.staff_name_tc, st.staff_name_en, SUM(pa.pay_amount) AS pay_amount " & sMonthPayments(psYear, psMonth)
    End Function
    ''' <summary>
    ''' Each practitioner's total pay_discount of the month's payments (voided ones left out).
    ''' </summary>
    Public Function fetchDisctAmt(ByVal psYear As String, ByVal psMonth As String) As String
        Return "SELECT st.staff_id, st.staff_name_tc, st.staff_name_en, SUM(pa.pay_discount) AS pay_discount " & sMonthPayments(psYear, psMonth)
    End Function
    ''' <summary>
    ''' The vouchers of the registrations from psFrom to psTo (dates, inclusive; empty: open), of the
    ''' practitioner sStaffID, the patient psPatID and the location psLocationId.
    ''' </summary>
    Public Function fetchVoucher(ByVal psFrom As String, ByVal psTo As String, ByVal sStaffID As String, ByVal psPatID As String, ByVal psLocationId As String) As String
        Return "SELECT v.voucher_id, v.voucher_amt, r.reg_id, r.reg_no, r.reg_date, r.pat_id, r.staff_id, IFNULL(st.staff_name_tc, '') AS staff_name_tc, " &
            "IFNULL(st.staff_name_en, '') AS staff_name_en, r.location_id, IFNULL(l.location_name, '') AS location_name FROM voucher v JOIN registration r ON r.reg_id = v.reg_id " &
            "LEFT JOIN staff st ON st.staff_id = r.staff_id LEFT JOIN location l ON l.location_id = r.location_id WHERE " & sPeriod("DATE(r.reg_date)", psFrom, psTo) & " AND " & sFilter("r.staff_id", sStaffID) & " AND " &
            sFilter("r.pat_id", psPatID) & " AND " & sLocation("r.location_id", psLocationId) & " ORDER BY r.reg_date, v.voucher_id"
    End Function
    ''' <summary>
    ''' The patient packages bought in the month (patpack_dt) named psType, at psLocationId, of
    ''' psPat_id. pbMode True: one row a package; False: one row a package name with the count of
    ''' packages (pack_count) and the sums of patpack_amt, patpack_times and patpack_used.
    ''' </summary>
    Public Function fetchPackage(ByVal psYear As String, ByVal psMonth As String, ByVal psType As String, ByVal pbMode As Boolean, ByVal psLocationId As String, ByVal psPat_id As String) As String
        Dim sWhere As String = " FROM patient_package pp LEFT JOIN location l ON l.location_id = pp.location_id WHERE " & sMonth("pp.patpack_dt", psYear, psMonth) & " AND " & sFilter("pp.patpack_pack_name", psType) & " AND " & sLocation("pp.location_id", psLocationId) & " AND " & sFilter("pp.pat_id", psPat_id)
        If pbMode Then Return "SELECT pp.*, pp.patpack_times - pp.patpack_used AS patpack_left, IFNULL(l.location_name, '') AS location_name" & sWhere & " ORDER BY pp.patpack_dt, pp.patpack_id"
        Return "SELECT pp.patpack_pack_name, COUNT(*) AS pack_count, SUM(pp.patpack_amt) AS patpack_amt, SUM(pp.patpack_times) AS patpack_times, " &
            "SUM(pp.patpack_used) AS patpack_used" & sWhere & " GROUP BY pp.patpack_pack_name ORDER BY pp.patpack_pack_name"
    End Function
#End Region
End Class
