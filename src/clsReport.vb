' Data-access and formatting helpers for the herbal prescription and acupuncture reports. Most
' public methods pass a query string from clsSQL to a new clsDB and hand back its DataView, its
' DataTable or the clsDB itself, and most of them turn any exception into Nothing or an empty
' string. Encrypted patient-name columns are decrypted in place with clsOther.AES_Decrypt before
' they are displayed. The rest builds printable text: acupuncture summaries, age-group labels,
' unit conversions, and fill methods that copy prescription rows into a report DataSet and rewrite
' pres_day, pres_remark, pres_herb and pres_regCode. msLang picks the captions of fixed labels,
' while prescription output uses a print-language index from 0 to 3 that getSelectedLang derives.
Imports DLL_Connection
Imports DLL_SQL
Imports DLL_Others
Imports DLL_Report_Setting
Imports DLL_Error_Log
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Windows.Forms

Public Class clsReport
    ''' <summary>
    ''' Supplies the SQL text for almost every query in this class; each string it returns is run by
    ''' constructing a clsDB with it.
    ''' </summary>
    Dim clsSQL As New DLL_SQL.clsSQL
    ''' <summary>
    ''' Error logger used by only a few methods (daily overview, herb usage and cost, the
    ''' acupuncture formatting helpers and the ratio helper); the other methods discard their
    ''' exceptions silently.
    ''' </summary>
    Dim clsErr As New DLL_Error_Log.clsErrorLog
    ''' <summary>
    ''' Provides AES_Decrypt, which turns the stored encrypted patient names back into readable
    ''' text.
    ''' </summary>
    Dim clsOther As New DLL_Others.clsOther

    ''' <summary>
    ''' Controls the in-place name decryption in fetchPatInfo, which runs only when this value is 0.
    ''' </summary>
    Dim iDBType As Integer = 1

    ''' <summary>
    ''' Interface language code, compared against "tc", "sc" and "en" when fixed captions such as
    ''' the 'All' rows and warning messages are chosen; most branches fall back to the traditional
    ''' Chinese text for any other value.
    ''' </summary>
    Dim msLang As String = "tc"
    Dim miGuard As String = 0

    ''' <summary>
    ''' Stores the caller's language code and guard value for the later label and language
    ''' decisions.
    ''' </summary>
    Public Sub New(ByVal msLang As String, ByVal piGuard As Integer, Optional ByVal piDBType As Integer = 0)
        Me.msLang = msLang
        miGuard = piGuard
    End Sub
    ''' <summary>
    ''' Parses str using the current culture's number rules and rounds it with Math.Round's default
    ''' banker's rounding, so "2.5" with 0 digits gives 2 and "3.5" gives 4. No return type is
    ''' declared, so callers receive an Object. Blank or non-numeric text, or a digit count outside
    ''' Math.Round's allowed range, returns 0.
    ''' </summary>
    Public Function getRoundValue(ByVal str As String, ByVal digit As Integer)
        Try
            Dim ret_value As Double = CDbl(str)
            Return Math.Round(ret_value, digit)
        Catch ex As Exception
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Decrypts both name columns of every row in place and returns the same clsDB, so callers can
    ''' chain on the result. Blank names are skipped. When the Chinese name is blank after
    ''' decryption, it is filled from the English name. Any failure returns Nothing, but rows that
    ''' were processed before the failure stay decrypted.
    ''' </summary>
    Public Function decryptPatName(ByVal pdbPatInfo As clsDB, ByVal psEncrypt As String) As clsDB
        Try
            With pdbPatInfo.DataView
                For i = 0 To .Count - 1
                    If .Item(i)("pat_chi_name") <> "" Then .Item(i)("pat_chi_name") = clsOther.AES_Decrypt(.Item(i)("pat_chi_name"), psEncrypt)
                    If .Item(i)("pat_eng_name") <> "" Then .Item(i)("pat_eng_name") = clsOther.AES_Decrypt(.Item(i)("pat_eng_name"), psEncrypt)
                    ' This check runs after decryption, so a Chinese name that decrypts to spaces
                    ' also takes the English value.
                    If .Item(i)("pat_chi_name").ToString.Trim = "" Then
                        .Item(i)("pat_chi_name") = .Item(i)("pat_eng_name")
                    End If
                Next
            End With
            Return pdbPatInfo
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Brand list for a selection control. Returns Nothing if building the query, constructing
    ''' clsDB or reading its view throws.
    ''' </summary>
    Public Function fetchCMBBrand() As DataView
        Try
            Dim sSQL As String
            sSQL = clsSQL.report_fetch_cmbBrand

            Dim clsDB As New clsDB(sSQL)
            With clsDB.DataView
                Return clsDB.DataView
            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same pattern as fetchCMBBrand, with the query narrowed to the brand passed in.
    ''' </summary>
    Public Function fetchCMBType(ByVal psBrand As String) As DataView
        Try
            Dim sSQL As String
            sSQL = clsSQL.report_fetch_cmbType(psBrand)
            Dim clsDB As New clsDB(sSQL)
            With clsDB.DataView
                Return clsDB.DataView

            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the first row's min_dt column as trimmed text, or an empty string when the query
    ''' returns no rows. The clsDB is constructed outside the Try, so query errors reach the caller.
    ''' Errors while reading the row are swallowed, and the function then falls through and returns
    ''' Nothing.
    ''' </summary>
    Public Function fetchMaxDt() As String
        Dim clsDB As New clsDB(clsSQL.report_fetch_maxYear)
        With clsDB
            Try
                If .DataView.Count = 0 Then
                    Return ""
                End If
                Return .DataView(0)("min_dt").ToString.Trim
            Catch ex As Exception
            End Try

        End With
    End Function
    ''' <summary>
    ''' Mirror of fetchMaxDt over the minimum-year query, with the same empty-string and Nothing
    ''' outcomes.
    ''' </summary>
    Public Function fetchMinDt() As String
        Dim clsDB As New clsDB(clsSQL.report_fetch_minYear())
        With clsDB
            Try
                If .DataView.Count = 0 Then
                    Return ""
                End If
                Return .DataView(0)("min_dt").ToString.Trim
            Catch ex As Exception

            End Try

        End With
    End Function
    ''' <summary>
    ''' Payment-group list for selection controls; returns Nothing on any failure.
    ''' </summary>
    Public Function fetchPayGrp() As DataView
        Try
            Dim sSQL As String
            sSQL = clsSQL.report_fetch_paygrp

            Dim clsDB As New clsDB(sSQL)
            With clsDB.DataView
                Return clsDB.DataView

            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Unlike the neighbouring methods this one has no Try block, so a failing query propagates to
    ''' the caller instead of becoming Nothing.
    ''' </summary>
    Public Function fetchAllCMPSetting(ByVal psRegID As String) As DataTable
        Dim sSQL As String
        sSQL = clsSQL.report_fetchAllCMPSetting(psRegID)

        Dim clsDB As New clsDB(sSQL)
        With clsDB.DataTable
            Return clsDB.DataTable
        End With
    End Function

#Region "Report_MOH"
    ''' <summary>
    ''' Loads Report_Image\logo.jpg from the executable's folder and re-encodes it as JPEG bytes for
    ''' embedding in a report. The Using block disposes the image, which releases the file lock that
    ''' Image.FromFile holds. A missing or unreadable file returns Nothing, so report code must cope
    ''' with a report that has no logo.
    ''' </summary>
    Public Function readLogoImage() As Byte()
        Try
            Dim ms As MemoryStream = New System.IO.MemoryStream
            Using logo As Image = Bitmap.FromFile(Path.Combine(Application.StartupPath, "Report_Image", "logo.jpg"))
                logo.Save(ms, System.Drawing.Imaging.ImageFormat.Jpeg)
                Return ms.ToArray
            End Using

        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Wraps the report header query; a return of Nothing signals failure.
    ''' </summary>
    Public Function fetchReportHeader() As clsDB
        Try
            Return New clsDB(clsSQL.report_fetchReportHeader())
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
#End Region

    '----------------------------Read Pat Label info---------------------------------
    Public Function getPatLabelData(ByVal psPatID As String, ByVal psEncryptKey As String) As clsDB
        Try
            ' The encryption key is passed through to the SQL builder, so no decryption happens in
            ' this method.
            Return New clsDB(clsSQL.report_getPatLabelData(psPatID, psEncryptKey))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads the pres_item_partition setting with inline SQL rather than through clsSQL. When the
    ''' setting row is absent, the Integer 0 is returned and converted to the string "0". There is
    ''' no Try, so database errors propagate to the caller.
    ''' </summary>
    Public Function getItemPartition() As String
        Dim sSQL As String
        sSQL = "SELECT * FROM general_setting WHERE genSet_name = 'pres_item_partition'"

        Dim dt As DataTable
        dt = New clsDB(sSQL).DataTable

        If dt.Rows.Count > 0 Then
            Return dt.Rows(0)("genSet_val").ToString.Trim
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Renders the registration number as a barcode with its text footer, a fixed height of 300 and
    ''' AutoSize turned off, then returns the image encoded as BMP bytes. Returns Nothing if the
    ''' control or the encoding throws. The overload further down, used for dispensing labels, sizes
    ''' the barcode differently.
    ''' </summary>
    Public Function getBarCode(ByVal psRegNo As String) As Byte()
        Try

            Dim BarCode As DSBarCode.BarCodeCtrl = New DSBarCode.BarCodeCtrl
            Dim ms As MemoryStream = New MemoryStream
            BarCode.BarCode = psRegNo
            BarCode.ShowFooter = True
            BarCode.BarCodeHeight = 300
            BarCode.AutoSize = False
            BarCode.getimage().Save(ms, System.Drawing.Imaging.ImageFormat.Bmp)
            Return ms.ToArray

        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Fetches patient information for one registration; the print language is passed into the SQL
    ''' to choose its columns. When iDBType is 0, both name columns are decrypted in place. Unlike
    ''' decryptPatName, the values are trimmed before decryption and no English fallback is applied.
    ''' Returns Nothing on any failure.
    ''' </summary>
    Public Function fetchPatInfo(ByVal patID As String, ByVal regID As String, ByVal psEncrypt As String, ByVal piPrintLang As Integer) As clsDB
        Try
            Dim clsDB As New clsDB(clsSQL.report_fetchPatInfo(patID, regID, psEncrypt, piPrintLang))
            If iDBType = 0 Then
                With clsDB.DataView
                    For i = 0 To .Count - 1
                        If .Item(i)("pat_chi_name").ToString.Trim <> "" Then .Item(i)("pat_chi_name") = clsOther.AES_Decrypt(.Item(i)("pat_chi_name").ToString.Trim, psEncrypt)
                        If .Item(i)("pat_eng_name").ToString.Trim <> "" Then .Item(i)("pat_eng_name") = clsOther.AES_Decrypt(.Item(i)("pat_eng_name").ToString.Trim, psEncrypt)
                    Next
                End With
            End If
            Return clsDB
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    '----------------------------Get Allergy---------------------------------
    Public Function fetchAllergy(ByVal psPatID As String) As String
        ' Joins every patAllergy_herb value with semicolons, so rows "A" and "B" give "A;B". No
        ' rows, an all-blank join or any exception returns an empty string.
        Try
            Dim sSQL As String
            sSQL = clsSQL.report_fetchAllergy(psPatID)

            Dim clsDB As New clsDB(sSQL)

            Dim sResult As String
            sResult = ""
            With clsDB.DataView
                For iIndex = 0 To .Count - 1
                    If iIndex = 0 Then
                        sResult += .Item(iIndex)("patAllergy_herb")
                    Else
                        sResult += ";" & .Item(iIndex)("patAllergy_herb")
                    End If
                Next

                If sResult.Trim = "" Then
                    Return ""
                Else
                    Return sResult.Trim
                End If
            End With
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Builds a Chinese acupuncture summary grouped by the number after the first hyphen in
    ''' acup_id, with any "A" removed, so "X-A2" belongs to group 2. Each group starts with two line
    ''' breaks, a numbered heading and an indented line, followed by its grp-main pairs, each ending
    ''' in a full-width semicolon. Rows must arrive ordered by group, or a group is split. An
    ''' acup_id with no hyphen, or with a non-numeric part, throws and yields an empty string.
    ''' </summary>
    Public Function fetchAcupointHistFree(ByVal psRegID) As String
        Try
            Dim sSQL As String
            sSQL = clsSQL.report_fetchAcupoint(psRegID)

            Dim clsDB As New clsDB(sSQL)

            Dim sResult As String
            sResult = ""
            Dim iRecordIndex As Integer = 0
            With clsDB.DataView
                For iIndex = 0 To .Count - 1
                    ' A change in group number starts a new heading. A first group numbered 0
                    ' never gets a heading, because iRecordIndex also starts at 0.
                    If CInt(.Item(iIndex)("acup_id").ToString.Trim.Split("-")(1).Replace("A", "")) <> iRecordIndex Then
                        ' When an earlier group exists, its trailing semicolon is cut before the
                        ' next heading. Example: rows (1,g1,m1), (1,g2,m2), (2,g3,m3) give heading
                        ' 1 with "g1-m1；g2-m2", then heading 2 with "g3-m3；". That last semicolon
                        ' is removed at the end.
                        If iRecordIndex <> 0 Then
                            sResult = sResult.Substring(0, sResult.Length - 1) & vbCrLf & vbCrLf & "其它詳情 " & CInt(.Item(iIndex)("acup_id").ToString.Trim.Split("-")(1).Replace("A", "")) & ": " & vbCrLf & "    " & .Item(iIndex)("acupDtl_grp") & "-" & .Item(iIndex)("acupDtl_main") & "；"
                        Else
                            sResult += vbCrLf & vbCrLf & "其它詳情 " & CInt(.Item(iIndex)("acup_id").ToString.Trim.Split("-")(1).Replace("A", "")) & ": " & vbCrLf & "    " & .Item(iIndex)("acupDtl_grp") & "-" & .Item(iIndex)("acupDtl_main") & "；"
                        End If
                    Else
                        sResult += .Item(iIndex)("acupDtl_grp") & "-" & .Item(iIndex)("acupDtl_main") & "；"
                    End If
                    ' Remembers this row's group so the next row can tell whether it needs a new
                    ' heading.
                    iRecordIndex = CInt(.Item(iIndex)("acup_id").ToString.Trim.Split("-")(1).Replace("A", ""))
                Next

                ' An empty view leaves the string empty. Otherwise the final character, which is
                ' the last group's semicolon, is dropped.
                If sResult.Trim.Length = 0 Then Return ""

                Return sResult.Substring(0, sResult.Length - 1)
            End With
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Looks up an acupuncture method by name. "ENG" selects the English name and any other
    ''' language value the Chinese name. When no row matches, the input is returned unchanged, so
    ''' unknown names still print.
    ''' </summary>
    Public Function getMethodName(ByVal sLang As String, ByVal sName As String) As String
        Dim clsDB = New clsDB(clsSQL.RefreshAcupMethod(sName))
        If clsDB.DataTable.Rows.Count > 0 Then
            If sLang = "ENG" Then
                Return clsDB.DataTable.Rows(0)("acupMethod_eng_name").ToString
            Else
                Return clsDB.DataTable.Rows(0)("acupMethod_chi_name").ToString
            End If
        Else
            Return sName
        End If
    End Function

    ''' <summary>
    ''' Same lookup as getMethodName, run against the acupuncture position query, with the same
    ''' fallback to the input name.
    ''' </summary>
    Public Function getPositionName(ByVal sLang As String, ByVal sName As String) As String
        Dim clsDB = New clsDB(clsSQL.RefreshAcupPosition(sName))
        If clsDB.DataTable.Rows.Count > 0 Then
            If sLang = "ENG" Then
                Return clsDB.DataTable.Rows(0)("acupPos_eng_name").ToString
            Else
                Return clsDB.DataTable.Rows(0)("acupPos_chi_name").ToString
            End If
        Else
            Return sName
        End If
    End Function
    '--------------------------------------
    Public Function fetchAcupoint(ByVal psreg_id As String) As DataView
        ' Plain pass-through with no Try; query failures propagate to the caller.
        Dim sSQL As String
        sSQL = clsSQL.fetchAcupoint(psreg_id)
        Dim clsDB As New clsDB(sSQL)
        Return clsDB.DataView
    End Function
    Public Function fetchAcupointDetail(ByVal psreg_id As String) As DataView
        ' Detail rows for the same registration, also without error handling.
        Dim sSQL As String
        sSQL = clsSQL.fetchAcupointDetail(psreg_id)
        Dim clsDB As New clsDB(sSQL)

        Return clsDB.DataView
    End Function
    ''' <summary>
    ''' Returns the first massage row's remark, indented by two full-width spaces and one normal
    ''' space. String.Trim treats full-width spaces as white space, so a missing row or a blank
    ''' remark gives an empty string rather than a bare indent. Exceptions also give an empty
    ''' string.
    ''' </summary>
    Public Function fetchAcupointHist(ByVal psRegID) As String
        Try
            Dim clsDB As New clsDB(clsSQL.fetchMassage(psRegID))
            Dim sResult As String
            sResult = ""

            If clsDB.DataTable.Rows.Count > 0 Then

                sResult += "　　 " & clsDB.DataTable.Rows(0)("massage_remark").ToString

            End If


            If sResult.Trim.Length = 0 Then Return ""

            Return sResult

        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' English counterpart of fetchAcupointHistFree. It walks the remark rows and, for each one,
    ''' filters the detail view to the same acup_id and writes that group's items. Method and
    ''' position text comes from getAcupun, which looks up English names. Each group ends either
    ''' with its remark block or with a single line break.
    ''' </summary>
    Public Function fetchAcupointENHist(ByVal psRegID) As String
        Try
            Dim clsDB As New clsDB(clsSQL.report_fetchAcupoint(psRegID))
            Dim clsDBRemark As New clsDB(clsSQL.report_fetchAcupointRemark(psRegID))
            Dim sResult As String
            sResult = ""

            With clsDBRemark.DataView
                Dim sFilter As String
                For i = 0 To .Count - 1
                    ' This filter replaces the previous one on the shared detail view, so after
                    ' the loop the view is still filtered to the last group.
                    sFilter = "acup_id = '" & .Item(i)("acup_id").ToString & "'"
                    clsDB.DataView.RowFilter = sFilter

                    With clsDB.DataView
                        For iIndex = 0 To .Count - 1
                            ' The first item carries the "Other Details N" heading, middle items
                            ' end with a full-width semicolon, and the last item has none. A group
                            ' with exactly one item matches only this first branch, so it keeps
                            ' its trailing semicolon.
                            If iIndex = 0 Then
                                sResult += "Other Details " & CInt(.Item(iIndex)("acup_id").ToString.Trim.Split("-")(1).Replace("A", "")) & ": " & vbCrLf & "    " & .Item(iIndex)("acupDtl_eng_grp") & "-" & .Item(iIndex)("acupDtl_eng_main") & getAcupun(.Item(iIndex)("acupDtl_method").ToString, .Item(iIndex)("acupDtl_position").ToString) & "；"
                            ElseIf iIndex > 0 And iIndex < .Count - 1 Then
                                sResult += .Item(iIndex)("acupDtl_eng_grp") & "-" & .Item(iIndex)("acupDtl_eng_main") & getAcupun(.Item(iIndex)("acupDtl_method").ToString, .Item(iIndex)("acupDtl_position").ToString) & "；"
                            ElseIf iIndex = .Count - 1 Then
                                sResult += .Item(iIndex)("acupDtl_eng_grp") & "-" & .Item(iIndex)("acupDtl_eng_main") & getAcupun(.Item(iIndex)("acupDtl_method").ToString, .Item(iIndex)("acupDtl_position").ToString)
                            End If

                        Next
                        ' A non-blank remark adds a numbered Remark block ending in a line break;
                        ' otherwise a bare line break closes the group.
                        If clsDBRemark.DataView.Item(i)("acup_remark").ToString.Trim.Length > 0 Then
                            sResult += vbCrLf & "       Remark " & CInt(clsDBRemark.DataView.Item(i)("acup_id").ToString.Trim.Split("-")(1).Replace("A", "")) & ": " & vbCrLf & "    " & clsDBRemark.DataView.Item(i)("acup_remark").ToString & vbCrLf
                        Else
                            sResult += vbCrLf
                        End If

                    End With

                Next


            End With

            If sResult.Trim.Length = 0 Then Return ""

            ' Every group ends with CR LF, so cutting two characters removes only the final line
            ' break.
            Return sResult.Substring(0, sResult.Length - 2)

        Catch ex As Exception
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Returns acup_remark from the first row of the acupuncture query, or an empty string when
    ''' there are no rows or the query fails.
    ''' </summary>
    Public Function fetchAcupointRemark(ByVal psRegID) As String
        Try
            Dim sSQL As String
            sSQL = clsSQL.report_fetchAcupoint(psRegID)

            Dim clsDB As New clsDB(sSQL)

            With clsDB.DataView
                If .Count > 0 Then
                    Return .Item(0)("acup_remark").ToString
                Else
                    Return ""
                End If

            End With
        Catch ex As Exception
            Return ""
        End Try
    End Function


    '----------------------------Get Prescipton---------------------------------
    Public Function fetchPresList(ByVal patID As String, ByVal regID As String) As clsDB
        ' Prescription list for one patient and registration. pres_use is normalized in place to 1
        ' or 0; fillPresRemark later compares it with 1 to choose the external-use label. Returns
        ' Nothing on any error.
        Try
            Dim sSQL As String
            sSQL = clsSQL.report_fetchPres(patID, regID)

            Dim clsDB As New clsDB(sSQL)
            With clsDB.DataView
                For i = 0 To .Count - 1
                    If .Item(i)("pres_use") = True Then
                        .Item(i)("pres_use") = 1
                    Else
                        .Item(i)("pres_use") = 0
                    End If
                Next
            End With

            Return clsDB
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same 1/0 normalization as fetchPresList, applied to a single prescription id.
    ''' </summary>
    Public Function fetchPresListByPresID(ByVal presID As String) As clsDB
        Try
            Dim sSQL As String
            sSQL = clsSQL.report_fetchPresByID(presID)

            Dim clsDB As New clsDB(sSQL)
            With clsDB.DataView
                For i = 0 To .Count - 1
                    If .Item(i)("pres_use") = True Then
                        .Item(i)("pres_use") = 1
                    Else
                        .Item(i)("pres_use") = 0
                    End If
                Next
            End With

            Return clsDB
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Function fetchPresDetail(ByVal psPresID As String, ByVal piOrder As Integer) As clsDB
        Try
            ' piOrder is passed through unchanged to the SQL builder.
            Return New clsDB(clsSQL.report_fetchPresDetail(psPresID, piOrder))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Component rows of a combination herb. fillComboDetails iterates these rows to print each
    ''' component's scaled amount.
    ''' </summary>
    Public Function fetchPresComboDetail(ByVal psHerbID As String, ByVal psItemEngName As String, ByVal piPrintLang As Integer) As clsDB
        Try
            Return New clsDB(clsSQL.report_fetchPresComboDetail(psHerbID, psItemEngName, piPrintLang))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    '----------------------------Get CMP Info---------------------------------
    Public Function fetchCMPSetting(ByVal psStaffID As String) As DataView
        ' CMP settings for one staff id; returns Nothing on failure.
        Try
            Dim sSQL As String
            sSQL = clsSQL.report_fetchCMPSetting(psStaffID)

            Dim clsDB As New clsDB(sSQL)
            With clsDB.DataView
                Return clsDB.DataView

            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Function fetchCMPInfo(ByVal psStaffID As String) As DataView
        Try
            ' The staff id is passed by name to the SQL builder; returns Nothing on failure.
            Dim sSQL As String = clsSQL.fetchCMPInfo(psStaffID:=psStaffID)
            Dim clsDB As New clsDB(sSQL)
            With clsDB.DataView
                Return clsDB.DataView
            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function fetchHLConsultInfo(ByVal regId As String) As DataView
        Try
            ' Consultation information for one registration; returns Nothing on failure.
            Dim sSQL As String = clsSQL.reportHL_fetchConsultInfo(regId)
            Dim clsDB As New clsDB(sSQL)
            With clsDB.DataView
                Return clsDB.DataView
            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function fetchRptHeaderSetting() As DataView
        Try
            ' Report header settings with no parameters; returns Nothing on failure.
            Dim sSQL As String = clsSQL.reportHL_fetchRptHeaderSetting
            Dim clsDB As New clsDB(sSQL)
            With clsDB.DataView
                Return clsDB.DataView
            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function fetchHLTotalFee(ByVal reg_id As String) As DataView
        Try
            ' Total fee rows for one registration; returns Nothing on failure.
            Dim sSQL As String = clsSQL.reportHL_fetchTotalFee(reg_id)
            Dim clsDB As New clsDB(sSQL)
            With clsDB.DataView
                Return clsDB.DataView
            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    '-----------------------------Dispensing Label Report--------------------------------------
    Public Function getBarCode(ByVal psDispID As String, ByVal psDispNo As String) As Byte()
        Try

            Dim BarCode As DSBarCode.BarCodeCtrl = New DSBarCode.BarCodeCtrl
            Dim ms As MemoryStream = New MemoryStream
            BarCode.BarCode = psDispID & "-" & psDispNo
            BarCode.ShowFooter = True
            BarCode.BarCodeHeight = 100
            BarCode.AutoSize = True
            BarCode.getimage().Save(ms, System.Drawing.Imaging.ImageFormat.Bmp)
            Return ms.ToArray

        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Function fetchDispList(ByVal psRegID As String, ByVal psDispNo As String) As clsDB
        Try
            ' Dispensing list for a registration and dispensing number; returns Nothing on
            ' failure.
            Return New clsDB(clsSQL.report_fetchDispList(psRegID, psDispNo))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Function fetchDispDetail(ByVal psDispID As String, ByVal psDispNo As String) As clsDB
        Try
            ' Dispensing detail rows keyed by dispensing id and number; returns Nothing on
            ' failure.
            Return New clsDB(clsSQL.report_fetchDispDetail(psDispID, psDispNo))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    '-----------------------------Rec List Report----------------------------------------------------
    Public Function readRecPatInfo(ByVal psRegID As String, ByVal psPatID As String, ByVal psEncrypt As String, ByVal piPrintLang As Integer) As clsDB
        Try
            ' Receipt patient information. The key and print language go into the query, so no
            ' decryption happens here.
            Return New clsDB(clsSQL.report_fetchRecPatInfo(psRegID, psPatID, psEncrypt, piPrintLang))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Function readPayDetail(ByVal psPayID As String) As clsDB
        Try
            Return New clsDB(clsSQL.report_fetchPayDetail(psPayID))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Function readCombinePatInfo(ByVal psRegID As String, ByVal psPatID As String, ByVal piPrintLang As Integer, Optional ByVal psEncryptKey As String = "") As clsDB
        Try
            ' The key defaults to an empty string when the caller omits it; the patient and
            ' registration ids are passed in the order the SQL builder expects.
            Dim clsDB = New clsDB(clsSQL.report_fetchPGInfo(psPatID, psRegID, psEncryptKey, piPrintLang))

            Return clsDB
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Function decryptCombineRptpatInfo(ByVal psPatInfo As String, ByVal psEncrypt As String) As String
        Try
            ' Decrypts one value for the combined report, or returns an empty string if decryption
            ' throws.
            Return clsOther.AES_Decrypt(psPatInfo, psEncrypt)
        Catch ex As Exception
            Return ""
        End Try
    End Function
    Public Function readPackage(ByVal psDate As String) As DataView
        ' Inserts a "全部" ('All') row at index 0 of the package-name list so it appears first in a
        ' bound list. Unlike readPaymentMethod and dvType, the caption here ignores msLang.
        Try
            Dim dt As DataTable = New clsDB(clsSQL.report_fetchPackageName(psDate)).DataTable
            Dim dr As DataRow = dt.NewRow
            dr("patpack_pack_name") = "全部"
            dt.Rows.InsertAt(dr, 0)
            Return dt.DefaultView
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same approach as readPackage, but the caption follows msLang: "All" for "en" and the Chinese
    ''' caption otherwise. For unknown codes the caption is written into column 0 rather than into
    ''' pay_Method.
    ''' </summary>
    Public Function readPaymentMethod(ByVal psDate As String) As DataView
        Try
            Dim dt As DataTable = New clsDB(clsSQL.report_fetchPaymentMethod(psDate)).DataTable
            Dim dr As DataRow = dt.NewRow
            Select Case msLang
                Case "tc"
                    dr("pay_Method") = "全部"
                Case "sc"
                    dr("pay_Method") = "全部"
                Case "en"
                    dr("pay_Method") = "All"
                Case Else
                    dr(0) = "全部"
            End Select
            dt.Rows.InsertAt(dr, 0)
            Return dt.DefaultView
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Function readDialyIncomeDetail(ByVal psCMPCode As String, ByVal psDate As String, ByVal psEncrypt As String, ByVal psLocationId As String) As clsDB
        Try
            ' Passes an empty method filter and decrypts patient names through decryptPatName, so
            ' a decryption failure makes this method return Nothing.
            Return decryptPatName(New clsDB(clsSQL.report_fetchDialyIncomeDetailData(psCMPCode, psDate, psLocationId, "")), psEncrypt)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function readDialyIncomeDetailCount(ByVal psCMPCode As String, ByVal psDate As String, ByVal psEncrypt As String, ByVal psLocationId As String, Optional psMethod As String = "") As clsDB
        Try
            ' Same query as readDialyIncomeDetail with an optional payment-method filter, but the
            ' names are returned without decryption.
            Return New clsDB(clsSQL.report_fetchDialyIncomeDetailData(psCMPCode, psDate, psLocationId, psMethod))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Function readDialyIncomeDetailCrossTab(ByVal psCMPCode As String, ByVal psLocationID As String, ByVal pbShowVoid As Boolean, ByVal psDate As String, ByVal psEncryptKey As String, Optional ByVal psPayMethod As String = "", Optional ByVal psPayId As String = "", Optional ByVal psPatId As String = "", Optional ByVal psCustomize As String = "") As clsDB
        Try
            ' Cross-tab daily income. Every filter, including the optional payment, patient and
            ' customize values, passes straight to the SQL builder.
            Return New clsDB(clsSQL.report_fetchDialyIncomeDetailDataCrossTab(psCMPCode, psLocationID, pbShowVoid, psDate, psEncryptKey, psPayMethod, psPayId, psPatId, psCustomize))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function readPayMethodSummary(ByVal psCMPCode As String, ByVal psLocationID As String, ByVal pbShowVoid As Boolean, ByVal psDate As String, ByVal psEncryptKey As String, Optional ByVal psPayMethod As String = "") As clsDB
        Try
            ' Per-payment-method summary for one day, optionally limited to a single method;
            ' returns Nothing on failure.
            Return New clsDB(clsSQL.report_fetchDailyPaymentMethodSummary(psCMPCode, psLocationID, pbShowVoid, psDate, psEncryptKey, psPayMethod))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function readDailyRecord(ByVal psCMPCode As String, ByVal psFromDate As String, ByVal psToDate As String,
                                    ByVal psLocationId As String, ByVal psPayMethod As String, ByVal pbShowVoid As Boolean,
                                    ByVal psHerbFilter As String, ByVal psConsultFilter As String, ByVal psCureFilter As String, ByVal psInspectFilter As String) As clsDB
        Try
            ' Period record with separate filters for herb, consultation, cure and inspection
            ' lines, all passed through unchanged.
            Return New clsDB(clsSQL.report_fetchPeriodDialyRecord(psCMPCode, psFromDate, psToDate, psLocationId, psPayMethod, pbShowVoid, psHerbFilter, psConsultFilter, psCureFilter, psInspectFilter))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Function readMonthlyIncomeOverview(ByVal psCMPCode As String, ByVal psYear As String, ByVal psMonth As String, ByVal psLocationId As String) As clsDB
        Try
            ' Monthly overview for one practitioner code, year, month and location; returns
            ' Nothing on failure.
            Return New clsDB(clsSQL.report_fetchMonthlyIncomeOverviewlData(psCMPCode, psYear, psMonth, psLocationId))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function readMonthlyIncomeOverviewCrossTab(ByVal psCMPCode As String, ByVal psLocationID As String, ByVal pbShowVoid As Boolean, ByVal psYear As String, ByVal psMonth As String) As clsDB
        Try
            ' Cross-tab form of the monthly overview, with a switch for including void records.
            Return New clsDB(clsSQL.report_fetchMonthlyIncomeOverviewlDataCrossTab(psCMPCode, psLocationID, pbShowVoid, psYear, psMonth))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Function readDailyIncomeOverview(ByVal psDtFilter As String, ByVal pbShowVoid As Boolean, ByVal psLocationId As String) As clsDB
        ' Reads the schedule-use setting first and passes it as an integer to the overview query,
        ' so a missing or non-numeric setting fails before the main query runs. Errors are logged
        ' and Nothing is returned.
        Dim clsDB_GetScheduleUse As New clsDB
        Try
            Dim iScheduleUse As Integer = clsDB_GetScheduleUse.sExReader(clsSQL.GetScheduleUse, "genSet_val")
            Return New clsDB(clsSQL.fetch_dailyIncomeOverview(psDtFilter, pbShowVoid, iScheduleUse, psLocationId))
        Catch ex As Exception
            clsErr.errLog(ex, "")
            Return Nothing
        End Try
    End Function
    '----------------------------------------------------------------------------------
    Public Function fetchStockInfo(ByVal sBrand As String, ByVal sType As String, ByVal bShowMin As Boolean,
                                   ByVal psItemEngName As String, ByVal psLocationId As String, Optional ByVal bShowDisable As Boolean = False, Optional ByVal psItemId As String = "") As clsDB
        Try
            ' Stock listing filtered by brand, type, name and location; bShowMin, bShowDisable and
            ' psItemId pass straight through.
            Return New clsDB(clsSQL.report_fetch_stockInfo(sBrand, sType, bShowMin, psItemEngName, psLocationId, bShowDisable, psItemId))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    '-----------------------Stock Used Report-------------------------------------------------------
    Public Function fetchHerbUsed(ByVal psCMPCode As String, ByVal psFrom As String, ByVal psTo As String, ByVal psBrand As String, ByVal psItemID As String, ByVal psItemEngName As String, ByVal psLocationId As String, ByVal iShowNotAtSite As Boolean) As clsDB
        Try
            ' Herb usage over a period. Unlike most fetchers, failures are logged before Nothing
            ' is returned.
            Return New clsDB(clsSQL.fetchHerbUsed(psCMPCode, psFrom, psTo, psBrand, psItemID, psItemEngName, psLocationId, iShowNotAtSite))
        Catch ex As Exception
            clsErr.errLog(ex, "")
            Return Nothing
        End Try
    End Function
    Public Function fetchHerbCost(ByVal psYear As String, ByVal psMonth As String, ByVal psLocationId As String, Optional ByVal psItemId As String = "") As clsDB
        Try
            ' Herb cost for one month and location, optionally for a single item; errors are
            ' logged.
            Return New clsDB(clsSQL.fetchHerbCost(psYear, psMonth, psLocationId, psItemId))

        Catch ex As Exception
            clsErr.errLog(ex, "")
            Return Nothing
        End Try
    End Function
    Public Function fetchCMPUsageCost(ByVal psFrom As String, ByVal psTo As String, ByVal psItemEngName As String, ByVal psStaffID As String, ByVal psHerbID As String, ByVal psLocationId As String, ByVal iShowNotAtSite As Boolean) As clsDB
        Try
            ' Usage cost per practitioner and herb over a period; errors are logged.
            Return New clsDB(clsSQL.fetchCMPUsageCost(psFrom, psTo, psItemEngName, psStaffID, psHerbID, psLocationId, iShowNotAtSite))
        Catch ex As Exception
            clsErr.errLog(ex, "")
            Return Nothing
        End Try
    End Function
    '-----------------------Pat Report-------------------------------------------------------
    Public Function readPatData(Optional ByVal psPatID As String = "", Optional ByVal psEncryptKey As String = "tcma", Optional ByVal psFilter As String = "") As DataView
        Try
            ' The filter is set through the object decryptPatName returns, which is clsDB_Pat
            ' itself on success. A failed decryption returns Nothing, the property access then
            ' throws, and this method returns Nothing. psFilter uses DataView RowFilter syntax,
            ' where an empty string shows all rows.
            Dim clsDB_Pat As New clsDB(clsSQL.patInfo_getPatData(psPatID, False))
            decryptPatName(clsDB_Pat, psEncryptKey).DataView.RowFilter = psFilter
            Return clsDB_Pat.DataView
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    '-----------------------( 採購/入貨/出貨/盤點 )-------------------------------------------------------
    Public Function fetch_POInfo(ByVal psPOID As String) As clsDB
        Try
            ' Purchase-order header. The PO, SS, SI, ST and SA methods below follow one pattern:
            ' an Info query for the header and a Detail query narrowed by the item's English name,
            ' each returning Nothing on failure.
            Return New clsDB(clsSQL.report_fetchPOInfo(psPOID))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Function fetch_PODetail(ByVal psPOID As String, ByVal psItemEngName As String) As clsDB
        Try
            Return New clsDB(clsSQL.report_fetchPODetail(psPOID, psItemEngName))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Function fetch_SSInfo(ByVal psPOID As String) As clsDB
        Try
            Return New clsDB(clsSQL.report_fetchSSInfo(psPOID))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Function fetch_SSDetail(ByVal psPOID As String, ByVal psItemEngName As String) As clsDB
        Try
            Return New clsDB(clsSQL.report_fetchSSDetail(psPOID, psItemEngName))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Function fetch_SIInfo(ByVal psPOID As String) As clsDB
        Try
            Return New clsDB(clsSQL.report_fetchSIInfo(psPOID))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Function fetch_SIDetail(ByVal psPOID As String, ByVal psItemEngName As String) As clsDB
        Try
            Return New clsDB(clsSQL.report_fetchSIDetail(psPOID, psItemEngName))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Function fetch_STInfo(ByVal psPOID As String) As clsDB
        Try
            Return New clsDB(clsSQL.report_fetchSTInfo(psPOID))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Function fetch_STDetail(ByVal psPOID As String, ByVal psItemEngName As String) As clsDB
        Try
            Return New clsDB(clsSQL.report_fetchSTDetail(psPOID, psItemEngName))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Function fetch_STListDetail(ByVal psItemEngName As String, ByVal psBrand As String, ByVal psSortColName As String, ByVal pbIsAsc As Boolean,
                                        ByVal piHideDeactivated As Integer, ByVal pbShowNoStk As Boolean) As clsDB
        Try
            ' Stock-take list with a caller-chosen sort column and direction, plus the deactivated
            ' and no-stock switches, all passed to the SQL builder.
            Return New clsDB(clsSQL.report_fetchSTListDetail(psItemEngName, psBrand, psSortColName, pbIsAsc, piHideDeactivated, pbShowNoStk))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Function fetch_SAInfo(ByVal psSAID As String) As clsDB
        Try
            Return New clsDB(clsSQL.report_fetchSAInfo(psSAID))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Function fetch_SADetail(ByVal psSAID As String, ByVal psItemEngName As String) As clsDB
        Try
            Return New clsDB(clsSQL.report_fetchSADetail(psSAID, psItemEngName))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Formats method and position Chinese-style inside brackets, separated by a full-width comma.
    ''' ("M","P") gives "(M，P)", ("M","") gives "(M)", ("","P") gives "(P)", and both blank give an
    ''' empty string. Values print exactly as passed, with no name lookup. Errors are logged and
    ''' return an empty string.
    ''' </summary>
    Private Function getChiAcupun(ByVal psMethod As String, ByVal psPos As String) As String
        Try
            Dim sResult As String
            sResult = ""
            Dim bShowMethod As Boolean = False
            Dim bShowPos As Boolean = False

            If psMethod.Trim <> "" Then bShowMethod = True
            If psPos.Trim <> "" Then bShowPos = True

            If bShowMethod = False And bShowPos = False Then
                Return ""
            Else
                If bShowMethod = True Then
                    sResult = sResult & "(" & psMethod
                Else
                    sResult = sResult & "("
                End If
                If bShowPos = True Then
                    If bShowMethod = True Then
                        sResult = sResult & "，" & psPos & ")"
                    Else
                        sResult = sResult & psPos & ")"
                    End If
                Else
                    sResult = sResult & psPos & ")"
                End If
                Return sResult
            End If

        Catch ex As Exception
            clsErr.errLog(ex, "")
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' English variant. Method and position codes are replaced by their English names through
    ''' getMethodName and getPositionName, then joined by ", " inside brackets, for example "(Name1,
    ''' Name2)". When both arguments are empty the method returns an empty string at once. Each
    ''' non-blank part costs one database query.
    ''' </summary>
    Private Function getAcupun(ByVal psMethod As String, ByVal psPos As String) As String
        Try
            Dim sResult As String = ""
            Dim sResult_array() As String
            Dim bShowMethod As Boolean = False
            Dim bShowPos As Boolean = False
            If psMethod = "" And psPos = "" Then Return ""
            sResult += "("


            If psMethod.Trim = "" Then
                bShowMethod = False
            Else
                bShowMethod = True
                sResult += getMethodName("ENG", psMethod)
            End If
            If psPos.Trim = "" Then
                bShowPos = False
            Else
                bShowPos = True
                If bShowMethod = True Then
                    sResult += ", "
                End If
                sResult += getPositionName("ENG", psPos)
            End If
            sResult += ")"
            sResult_array = sResult.Split(",")
            If sResult_array(0).Trim.Replace("(", "") = "" And sResult_array(0).Trim.Replace(")", "") = "" Then
                Return ""
            End If
            Return sResult
        Catch ex As Exception
            clsErr.errLog(ex, "")
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Package-name list with a leading 'All' row captioned in the msLang language. For any other
    ''' language code the row is inserted with no name. There is no Try, so errors propagate to the
    ''' caller.
    ''' </summary>
    Public Function dvType(ByVal psDate) As DataView
        Dim clsDB As New clsDB(clsSQL.report_fetchPackageName(psDate))
        Dim dr As DataRow = clsDB.DataTable.NewRow
        With clsDB.DataTable
            Select Case msLang
                Case "tc"
                    dr("patpack_pack_name") = "全部"
                Case "sc"
                    dr("patpack_pack_name") = "全部"
                Case "en"
                    dr("patpack_pack_name") = "All"
            End Select
            .Rows.InsertAt(dr, 0)
        End With
        Return clsDB.DataView
    End Function
    ''' <summary>
    ''' Locations list with a leading row whose location_id is "0" and whose name is 'All' in the
    ''' interface language. Its status caption is identical in every branch.
    ''' </summary>
    Public Function dvLocation() As DataView
        Dim clsDB As New clsDB(clsSQL.fetchLocation())
        Dim dr As DataRow = clsDB.DataTable.NewRow
        With clsDB.DataTable
            dr("location_id") = "0"
            Select Case msLang
                Case "tc"
                    dr("location_name") = "全部"
                    dr("status") = "啟用"
                Case "sc"
                    dr("location_name") = "全部"
                    dr("status") = "啟用"
                Case "en"
                    dr("location_name") = "All"
                    dr("status") = "啟用"
                Case Else
                    dr("location_name") = "全部"
                    dr("status") = "啟用"
            End Select

            .Rows.InsertAt(dr, 0)
        End With
        Return clsDB.DataView
    End Function
    ''' <summary>
    ''' Practitioner list with a leading 'All' row. The row fills all three language name columns
    ''' and leaves staff_id and the code empty, so whichever name column is displayed shows a
    ''' caption.
    ''' </summary>
    Public Function dvCMP() As DataView
        Dim clsDB As New clsDB(clsSQL.fetchCMP(False, ""))
        Dim dr As DataRow = clsDB.DataTable.NewRow
        With clsDB.DataTable
            dr("staff_id") = ""
            dr("staff_name_tc") = "全部"
            dr("staff_name_sc") = "全部"
            dr("staff_name_en") = "All"
            dr("staff_cmp_code") = ""
            .Rows.InsertAt(dr, 0)
        End With
        Return clsDB.DataView
    End Function
    ''' <summary>
    ''' Payment groups with a leading row of id 0 and the Chinese 'all' caption, whatever msLang is.
    ''' </summary>
    Public Function dvPayGrp() As DataView
        Dim clsDB As New clsDB(clsSQL.patInfo_getPayGrp())
        Dim dr As DataRow = clsDB.DataTable.NewRow
        With clsDB.DataTable
            dr("payGrp_id") = 0
            dr("payGrp_item_name") = "全部"
            .Rows.InsertAt(dr, 0)
        End With
        Return clsDB.DataView
    End Function
    ''' <summary>
    ''' Returns its result through the ByRef parameter, replacing whatever view the caller passed
    ''' in. dvStkTakeYear runs the same query with an empty year.
    ''' </summary>
    Public Sub dvStkTakeDate(ByRef pdvStkTakeDate As DataView, ByVal psLocationId As String, Optional ByVal psStkTakeYear As String = "")
        Dim clsDB As New clsDB(clsSQL.fetchStkTakeDate(psLocationId, psStkTakeYear))
        pdvStkTakeDate = clsDB.DataView
    End Sub
    Public Function dvStkTakeYear(ByVal psLocationId As String) As DataView
        Dim clsDB As New clsDB(clsSQL.fetchStkTakeDate(psLocationId, ""))

        Return clsDB.DataView
    End Function
    ''' <summary>
    ''' Formats the first row's stkTake_dt as "yyyy/MM/dd HH:mm:ss". There is no Try, so an empty
    ''' result or an unparsable date throws to the caller.
    ''' </summary>
    Public Function dtLongStkTakeDT(ByVal psStkTakeID As String) As String
        Dim clsDB As New clsDB(clsSQL.fetchLongStkTakeDT(psStkTakeID))
        With clsDB.DataTable
            Return Format(CDate(.Rows(0)("stkTake_dt").ToString), "yyyy/MM/dd HH:mm:ss")
        End With
    End Function
    Public Function readStkVarience(ByVal psThisStkTakeID As String, ByVal psLastStkTakeID As String, ByVal psThisStkTakeDT As String, ByVal psLastStkTakeDT As String, ByVal psItemEngName As String, ByVal psLocationId As String, Optional ByVal psItemId As String = "") As clsDB
        Try
            ' Variance between two stock takes, identified by their ids and dates, optionally
            ' narrowed to one item.
            Return New clsDB(clsSQL.fetchStkVarience(psThisStkTakeID, psLastStkTakeID, psThisStkTakeDT, psLastStkTakeDT, psItemEngName, psLocationId, psItemId))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Converts the prescribed amount into the combination's unit and returns how many combination
    ''' units it equals: the amount divided by pComboAmt, to two decimals. Concentrated grams become
    ''' grams by multiplying by pdblPresRatio, and grams become qian by dividing by 3.75. Example: 2
    ''' concentrated grams at ratio 5 against a 20 g combination gives 2×5 = 10.0, then 10/20 =
    ''' 0.50. Identical units skip conversion; unknown units are only rounded to one decimal.
    ''' </summary>
    Public Function dblPresComboRatio(ByVal psPresUnit As String,
                                      ByVal psHerbComboUnit As String, ByVal pdblPresAmt As Double, ByVal pdblPresRatio As Double,
                                      ByVal pComboAmt As Double) As Double
        Try
            If psPresUnit <> psHerbComboUnit Then
                Select Case psPresUnit
                    Case "克(濃)", "克(浓)", "g(Conc.)"
                        Select Case psHerbComboUnit
                            Case "克", "g"
                                ' Each converted amount is formatted to one decimal before it is
                                ' assigned, so it is rounded to 0.1 before the final division.
                                pdblPresAmt = Format(pdblPresAmt * pdblPresRatio, "0.0")
                            Case "錢", "钱", "qian"
                                pdblPresAmt = Format((pdblPresAmt * pdblPresRatio) / 3.75, "0.0")
                            Case Else
                                pdblPresAmt = Format(pdblPresAmt, "0.0")
                        End Select
                    Case "克", "g"
                        Select Case psHerbComboUnit
                            Case "克(濃)", "克(浓)", "g(Conc.)"
                                pdblPresAmt = Format(pdblPresAmt / pdblPresRatio, "0.0")
                            Case "錢", "钱", "qian"
                                pdblPresAmt = Format((pdblPresAmt / 3.75), "0.0")
                            Case Else
                                pdblPresAmt = Format(pdblPresAmt, "0.0")
                        End Select
                    Case "錢", "钱", "qian"
                        Select Case psHerbComboUnit
                            Case "克(濃)", "克(浓)", "g(Conc.)"
                                ' Qian to concentrated grams: 2 qian at ratio 5 gives 2×3.75/5 =
                                ' 1.5.
                                pdblPresAmt = Format((pdblPresAmt * 3.75) / pdblPresRatio, "0.0")
                            Case "克", "g"
                                pdblPresAmt = Format((pdblPresAmt * 3.75), "0.0")
                            Case Else
                                pdblPresAmt = Format(pdblPresAmt, "0.0")
                        End Select
                    Case Else
                        pdblPresAmt = Format(pdblPresAmt, "0.0")
                End Select
            End If
            ' Two-decimal result; for example, 10 divided by 3 gives 3.33.
            Return Format(pdblPresAmt / pComboAmt, "0.00")
        Catch ex As Exception
            ' On failure the exception text is shown in a message box and logged, and 1 is
            ' returned, so fillComboDetails then prints component amounts unscaled.
            MsgBox(ex.ToString)
            clsErr.errLog(ex, "")
            Return 1
        End Try
    End Function
    ''' <summary>
    ''' Converts a quantity between grams, concentrated grams and qian, using 3 grams per qian and
    ''' pdRatio grams per concentrated gram. Examples: 6 g to qian gives 2; 2 concentrated grams at
    ''' ratio 5 to grams gives 10; 1 qian to concentrated grams at ratio 5 gives 0.6. Unrecognised
    ''' units return the quantity unchanged, no rounding is applied, and a zero ratio yields
    ''' infinity rather than an exception.
    ''' </summary>
    Public Function UnitConversion(ByVal pdQTY As Double, ByVal pdRatio As Double, ByVal psFrom As String, ByVal psTo As String) As Double
        Dim dblAmt As Double = 0
        Select Case psFrom
            Case "克", "g"
                Select Case psTo
                    Case "克(濃)", "克(浓)", "g(Conc.)"
                        dblAmt = pdQTY / pdRatio
                    Case "錢", "钱", "qian"
                        dblAmt = pdQTY / 3
                    Case Else
                        dblAmt = pdQTY
                End Select
            Case "克(濃)", "克(浓)", "g(Conc.)"
                Select Case psTo
                    Case "克", "g"
                        dblAmt = pdQTY * pdRatio
                    Case "錢", "钱", "qian"
                        ' The expression evaluates as (pdQTY / 3) × pdRatio; for example, 3
                        ' concentrated grams at ratio 2 gives 2 qian.
                        dblAmt = pdQTY / 3 * pdRatio
                    Case Else
                        dblAmt = pdQTY
                End Select
            Case "錢", "钱", "qian"
                Select Case psTo
                    Case "克(濃)", "克(浓)", "g(Conc.)"
                        dblAmt = pdQTY * 3 / pdRatio
                    Case "克", "g"
                        dblAmt = pdQTY * 3
                    Case Else
                        dblAmt = pdQTY
                End Select
            Case Else
                dblAmt = pdQTY
        End Select
        Return dblAmt
    End Function
    ''' <summary>
    ''' Maps an age to the Child, Youth, Adult or Elderly label using eight from/to settings, in the
    ''' print language: 0 traditional Chinese, 1 simplified Chinese, 2 or 3 English. A matching
    ''' range with any other language value leaves an empty string. An age outside every range shows
    ''' a warning in the msLang language and returns the age text itself.
    ''' </summary>
    Public Function fetchAgeSetting(ByVal psAge As String, ByVal piSelectedLang As Integer) As String
        Dim sAgeGrpDesc As String = ""

        '------------------------ Read Age Grp from system settings ------------------------
        Dim clsDB As New clsDB(clsSQL.fetchAgeSetting)

        ' The text is compared numerically, so "0" returns here and non-numeric text throws. The
        ' settings query has already run by this point.
        If psAge = 0 Then Return ""
        '====================================================================================


        With clsDB.DataTable
            ' Select Case tests the ranges in order, so when settings overlap the earlier group
            ' wins: an age inside both the A and B ranges gets group A. Each setting row must
            ' exist, or the (0) index throws to the caller.
            Select Case CInt(psAge)
                Case CInt(.Select("genSet_name = 'pres_age_grpA_frm'")(0)("genSet_val")) To _
                     CInt(.Select("genSet_name = 'pres_age_grpA_to'")(0)("genSet_val"))
                    Select Case piSelectedLang
                        Case 0
                            sAgeGrpDesc = "兒童"
                        Case 1
                            sAgeGrpDesc = "儿童"
                        Case 2, 3
                            sAgeGrpDesc = "Child"
                    End Select
                Case CInt(.Select("genSet_name = 'pres_age_grpB_frm'")(0)("genSet_val")) To _
                     CInt(.Select("genSet_name = 'pres_age_grpB_to'")(0)("genSet_val"))
                    Select Case piSelectedLang
                        Case 0
                            sAgeGrpDesc = "青年"
                        Case 1
                            sAgeGrpDesc = "青年"
                        Case 2, 3
                            sAgeGrpDesc = "Youth"
                    End Select
                Case CInt(.Select("genSet_name = 'pres_age_grpC_frm'")(0)("genSet_val")) To _
                     CInt(.Select("genSet_name = 'pres_age_grpC_to'")(0)("genSet_val"))
                    Select Case piSelectedLang
                        Case 0
                            sAgeGrpDesc = "成人"
                        Case 1
                            sAgeGrpDesc = "成人"
                        Case 2, 3
                            sAgeGrpDesc = "Adult"
                    End Select
                Case CInt(.Select("genSet_name = 'pres_age_grpD_frm'")(0)("genSet_val")) To _
                     CInt(.Select("genSet_name = 'pres_age_grpD_to'")(0)("genSet_val"))
                    Select Case piSelectedLang
                        Case 0
                            sAgeGrpDesc = "長者"
                        Case 1
                            sAgeGrpDesc = "长者"
                        Case 2, 3
                            sAgeGrpDesc = "Elderly"
                    End Select
                Case Else
                    Select Case msLang
                        Case "tc"
                            MsgBox("系統年齡組別沒有包含此病人年齡, 將會用真實年齡顯示", vbOKOnly Or vbExclamation, "提示")
                        Case "sc"
                            MsgBox("系统年龄组别没有包含此病人年龄, 将会用真实年龄显示", vbOKOnly Or vbExclamation, "提示")
                        Case "en"
                            MsgBox("The age does not fall within age groups in system setting, actual age will be shown", vbOKOnly Or vbInformation, "Information")
                        Case Else
                            MsgBox("系統年齡組別沒有包含此病人年齡, 將會用真實年齡顯示", vbOKOnly Or vbExclamation, "提示")
                    End Select
                    Return psAge
            End Select
        End With

        Return sAgeGrpDesc
    End Function
    Public Function fetchSalary() As clsDB
        Dim sSQL As String
        ' Salary rows; there is no Try, so errors propagate to the caller.
        sSQL = clsSQL.fetchSalary()

        Return New clsDB(sSQL)
    End Function
    '--------------------------Daily Summary----------------------------------------------------
    Public Function fetchAmount(ByVal psYear As String, ByVal psMonth As String) As clsDB
        Dim sSQL As String
        ' Amount rows for one year and month, without error handling.
        sSQL = clsSQL.fetchAmount(psYear, psMonth)

        Return New clsDB(sSQL)
    End Function
    Public Function fetchBasicSalary() As clsDB
        Dim sSQL As String
        ' Basic salary rows, without error handling.
        sSQL = clsSQL.fetchBasicSalary()

        Return New clsDB(sSQL)
    End Function
    Public Function fetchDisctAmt(ByVal psYear As String, ByVal psMonth As String) As clsDB
        Dim sSQL As String
        ' Discount amounts for one year and month.
        sSQL = clsSQL.fetchDisctAmt(psYear, psMonth)

        Return New clsDB(sSQL)
    End Function
    Public Function fetchVoucher(ByVal psFrom As String, ByVal psTo As String,
                                 ByVal sStaffID As String, ByVal psPatID As String, ByVal psLocationId As String) As clsDB
        Dim sSQL As String
        ' Voucher rows for a date range, optionally narrowed by staff, patient and location.
        sSQL = clsSQL.fetchVoucher(psFrom, psTo, sStaffID, psPatID, psLocationId)

        Return New clsDB(sSQL)
    End Function

    Public Function fetchPackage(ByVal psYear As String, ByVal psMonth As String,
                                 ByVal psType As String, ByVal pbMode As Boolean, ByVal psLocationId As String, Optional ByVal psPat_id As String = "") As clsDB
        Dim sSQL As String
        ' Package rows by period and type; pbMode and the optional patient id pass straight
        ' through.
        sSQL = clsSQL.fetchPackage(psYear, psMonth, psType, pbMode, psLocationId, psPat_id)
        Return New clsDB(sSQL)
    End Function

    Public Function fetchBatchConsult(ByVal psConsultNo As String, ByVal psBatchNo As String, ByVal psItemEngName As String) As clsDB
        Dim sSQL As String
        ' Batch history for a consultation and batch number, narrowed by the item's English name.
        sSQL = clsSQL.fetchBatchHist(psConsultNo, psBatchNo, psItemEngName)

        Return New clsDB(sSQL)
    End Function
    ''' <summary>
    ''' Copies img into a new Bitmap and clones the requested rectangle in the same pixel format.
    ''' cropArea must lie inside the image, or Bitmap.Clone throws.
    ''' </summary>
    Private Shared Function cropImage(img As Image, cropArea As Rectangle) As Image
        Dim bmpImage As New Bitmap(img)
        Dim bmpCrop As Bitmap = bmpImage.Clone(cropArea,
        bmpImage.PixelFormat)
        Return bmpCrop
    End Function
    Public Function fetchPatCN(ByVal regID As String) As clsDB
        ' Only the registration id varies; the other two arguments to the SQL builder are fixed.
        Return New clsDB(clsSQL.fetchPatCN(regID, "", -1))
    End Function
    Public Function fetchPresListCN(ByVal regID As String) As clsDB
        Dim sSQL As String
        ' Prescription list rows for one registration.
        sSQL = clsSQL.fetchPresListCN(regID)

        Return New clsDB(sSQL)
    End Function
    Public Function fetchPresDtlCN(ByVal regID As String) As clsDB
        Dim sSQL As String
        ' Prescription detail rows for one registration.
        sSQL = clsSQL.fetchPresDtlCN(regID)

        Return New clsDB(sSQL)
    End Function
    Public Function fetchPaymentGrp(ByVal regID As String) As clsDB
        Dim sSQL As String
        ' Payment-group rows for one registration.
        sSQL = clsSQL.fetchPaymentGrp(regID)

        Return New clsDB(sSQL)
    End Function
    ''' <summary>
    ''' Age in completed years. The year difference is reduced by one while this year's birthday is
    ''' still ahead, that is, when dob is later than today moved back by that many years. So someone
    ''' whose birthday is tomorrow gets one year less than the plain difference.
    ''' </summary>
    Function GetCurrentAge(ByVal dob As DateTime) As Integer
        GetCurrentAge = Today.Year - dob.Year
        If dob > Today.AddYears(-GetCurrentAge) Then
            GetCurrentAge -= 1
        End If
    End Function
    ''' <summary>
    ''' Copies one prescription's detail rows into the pdetail table of dspres, choosing the name,
    ''' unit and method columns by print language 0–3. English output, and Chinese output with
    ''' iDisplayMethod 0, puts one herb on each pdetail row in the o_ columns. Otherwise herbs are
    ''' paired: the 1st, 3rd and 5th herbs start a row in the o_ columns, and the 2nd and 4th fill
    ''' the e_ columns of that row before it is added. Example: three herbs produce rows (1,2) and
    ''' (3).
    ''' </summary>
    Public Sub fillPresDetails(ByVal dspres As DataSet, ByVal dtPresDetail As DataTable, ByVal dtGS As DataTable, ByVal dtItemList As DataTable, ByVal miGuard As Integer, ByVal gsSelectedLang As Integer, ByVal iPrintDetail As Integer, ByVal iShowComboName As Integer, ByVal iCMPPrintUnit As Integer, ByVal iDisplayMethod As Integer, Optional ByVal isPreview As Boolean = False)

        Dim dv_pd As DataView = dtPresDetail.DefaultView

        ' ToTable copies the rows in the default view's sort and filter order, and that order
        ' decides both the pairing and item_order.
        Dim dt_pd As DataTable = dv_pd.ToTable()

        Dim drPresDtl As DataRow

        If dt_pd.Rows.Count > 0 Then

            drPresDtl = Nothing

            For Each dr As DataRow In dt_pd.Rows

                Dim sPNameCol As String = ""
                Dim sPUnitCol As String = ""
                Dim sMethodCol As String = ""
                Dim aConvertedUnit() As String = Nothing
                Dim sDesc As String = ""
                Dim bLastRow As Boolean = False


                Select Case gsSelectedLang
                    Case 2, 3
                        sDesc = "o"
                        drPresDtl = dspres.Tables("pdetail").NewRow
                    Case Else
                        If iDisplayMethod = 0 Then
                            sDesc = "o"
                            drPresDtl = dspres.Tables("pdetail").NewRow
                        Else
                            ' Even 1-based positions reuse the row the previous odd item started,
                            ' which is why drPresDtl is declared outside the loop.
                            If (dt_pd.Rows.IndexOf(dr) + 1) Mod 2 = 0 Then
                                sDesc = "e"
                            Else
                                sDesc = "o"
                                drPresDtl = dspres.Tables("pdetail").NewRow
                            End If
                        End If
                End Select

                ' The last-row flag lets an odd final herb be added without a partner.
                If (dt_pd.Rows.IndexOf(dr) + 1) = dt_pd.Rows.Count Then
                    bLastRow = True
                End If
                Select Case gsSelectedLang
                    Case 1
                        sPNameCol = "presDtl_name_sc"
                        sPUnitCol = "presDtl_unit_sc"
                        sMethodCol = "presMethod_chi_name"
                    Case 2
                        sPNameCol = "presDtl_name_en_lt"
                        sPUnitCol = "presDtl_unit_en"
                        sMethodCol = "presMethod_eng_name"
                    Case 3
                        sPNameCol = "presDtl_name_en_py"
                        sPUnitCol = "presDtl_unit_en"
                        sMethodCol = "presMethod_eng_name"
                    Case Else
                        sPNameCol = "presDtl_name_tc"
                        sPUnitCol = "presDtl_unit_tc"
                        sMethodCol = "presMethod_chi_name"
                End Select
                ' iCMPPrintUnit 1–3 forces weight items into concentrated grams, grams or qian.
                ' The array holds one caption per language index 0–3, so gsSelectedLang must stay
                ' in that range. Any other value uses the herb's own prescription units from
                ' dtItemList, which then needs a row for this herb_id or the (0) index throws.
                Select Case iCMPPrintUnit
                    Case 1
                        aConvertedUnit = New String() {"克(濃)", "克(浓)", "g(Conc.)", "g(Conc.)"}
                    Case 2
                        aConvertedUnit = New String() {"克", "克", "g", "g"}
                    Case 3
                        aConvertedUnit = New String() {"錢", "钱", "qian", "qian"}
                    Case Else
                        aConvertedUnit = New String() {dtItemList.Select("herb_id = '" & dr("herb_id") & "'")(0)("herb_pres_unit_tc"), dtItemList.Select("herb_id = '" & dr("herb_id") & "'")(0)("herb_pres_unit_sc"), dtItemList.Select("herb_id = '" & dr("herb_id") & "'")(0)("herb_pres_unit_en"), dtItemList.Select("herb_id = '" & dr("herb_id") & "'")(0)("herb_pres_unit_en")}
                End Select
                Dim sHerbRegCode As String = ""
                ' Only preview uses this item-list regcode; final printing uses the detail row's
                ' own herb_regcode.
                If dtItemList.Select("herb_id = '" & dr("herb_id") & "'").Length > 0 Then sHerbRegCode = dtItemList.Select("herb_id = '" & dr("herb_id") & "'")(0)("herb_regcode").ToString
                ' pres_id keeps only its last two characters as a number, so "P0012" becomes 12,
                ' and an id shorter than two characters throws. On paired rows, item_order and
                ' pres_id are overwritten by the second herb.
                drPresDtl("pres_id") = CInt(dr("pres_id").ToString.Substring(dr("pres_id").ToString.Length - 2, 2))
                drPresDtl("item_order") = dt_pd.Rows.IndexOf(dr)
                drPresDtl(sDesc & "_item_no") = dr("herb_id")

                If isPreview = True Then
                    drPresDtl(sDesc & "_herb_regcode") = sHerbRegCode
                Else
                    drPresDtl(sDesc & "_herb_regcode") = dr("herb_regcode").ToString
                End If

                ' Combination herbs are marked by presDtl_combo text of "True", "1" or "單". The
                ' "*" marker needs iPrintDetail 1, and the name is blanked unless iShowComboName
                ' is non-zero.
                If iPrintDetail = 1 AndAlso (dr("presDtl_combo").ToString = "True" Or dr("presDtl_combo").ToString = "1" Or dr("presDtl_combo").ToString = "單") Then drPresDtl(sDesc & "_item_marker") = "*"
                If dr("presDtl_combo").ToString = "True" Or dr("presDtl_combo").ToString = "1" Or dr("presDtl_combo").ToString = "單" Then
                    drPresDtl(sDesc & "_item_name") = IIf(iShowComboName <> 0, dr(sPNameCol), "")
                Else
                    drPresDtl(sDesc & "_item_name") = dr(sPNameCol)
                End If

                ' Only the three weight units, tested on the traditional Chinese unit column, are
                ' converted. UnitConversion takes the language's unit column as its source, and
                ' the result is rounded to one decimal: 6 g printed in qian shows 2.0. Other units
                ' print the stored quantity.
                If dr("presDtl_unit_tc") = "克(濃)" Or dr("presDtl_unit_tc") = "克" Or dr("presDtl_unit_tc") = "錢" Then
                    drPresDtl(sDesc & "_item_qty") = Format(UnitConversion(dr("presDtl_qty"), dr("presDtl_ratio"), dr(sPUnitCol), aConvertedUnit(gsSelectedLang)), "0.0")
                    drPresDtl(sDesc & "_item_unit") = aConvertedUnit(gsSelectedLang)
                Else
                    drPresDtl(sDesc & "_item_qty") = Format(dr("presDtl_qty"), "0.0")
                    drPresDtl(sDesc & "_item_unit") = dr(sPUnitCol)
                End If

                ' Preview shows the free-text presDtl_remark; final printing shows the method name
                ' in the chosen language.
                If isPreview = True Then
                    drPresDtl(sDesc & "_item_method") = dr("presDtl_remark").ToString
                Else
                    drPresDtl(sDesc & "_item_method") = dr(sMethodCol).ToString
                End If
                ' Rows are added to match how they were created above: an e_ item completes a
                ' pair, and an o_ item waits unless it is the last herb.
                Select Case gsSelectedLang
                    Case 2, 3
                        dspres.Tables("pdetail").Rows.Add(drPresDtl)
                    Case Else
                        If iDisplayMethod = 0 Then
                            dspres.Tables("pdetail").Rows.Add(drPresDtl)
                        Else
                            If sDesc = "e" Then
                                dspres.Tables("pdetail").Rows.Add(drPresDtl)
                            Else
                                If bLastRow = True Then
                                    dspres.Tables("pdetail").Rows.Add(drPresDtl)
                                End If
                            End If
                        End If
                End Select

            Next

        End If


    End Sub
    ''' <summary>
    ''' Writes pres_regCode as "herb: code; " entries for each detail herb whose item-list row has a
    ''' non-blank herb_regcode, for example "H01: AB1; H02: CD2; ". Herbs without a code are
    ''' skipped, and when none match the field is set to an empty string. Each herb's filter runs
    ''' twice: once to test it and once to read the code.
    ''' </summary>
    Public Sub fillRegCode(ByVal drPresList As DataRow, ByVal dtPresDetail As DataTable, ByVal dtItemList As DataTable)
        Dim alPres As ArrayList = New ArrayList
        For Each drPresDetail As DataRow In dtPresDetail.Rows
            If dtItemList.Select("herb_id = '" & drPresDetail("herb_id") & "' and herb_regcode is not null and herb_regcode <> ''").Length > 0 Then
                alPres.Add(drPresDetail("herb_id") & ": " & dtItemList.Select("herb_id = '" & drPresDetail("herb_id") & "' and herb_regcode is not null and herb_regcode <> ''")(0)("herb_regcode").ToString.Trim & "; ")
            End If
        Next
        If alPres.Count > 0 Then
            drPresList("pres_regCode") = String.Join("", alPres.ToArray)
        Else
            drPresList("pres_regCode") = ""
        End If

    End Sub
    ''' <summary>
    ''' For each detail herb, fetches its combination components and writes pres_herb as one block
    ''' per combination. Component amounts are scaled by dblPresComboRatio. For example, 10 g
    ''' prescribed against a 20 g combination gives ratio 0.5, so a 3 g component prints as 1.5. The
    ''' prescribed unit comes from the presDtl_unit column for the print language, chosen through
    ''' sLangSuffix.
    ''' </summary>
    Public Sub fillComboDetails(ByVal drPresList As DataRow, ByVal dtPresDetail As DataTable, ByVal dtGS As DataTable, ByVal dtItemList As DataTable, ByVal msItemEngName As String, ByVal gsSelectedLang As Integer)
        Dim sLangSuffix() As String = New String() {"tc", "sc", "en", "en"}
        Dim alPres As ArrayList = New ArrayList

        For Each dr As DataRow In dtPresDetail.Rows
            Dim clsDBCombo As clsDB = fetchPresComboDetail(dr("herb_id"), msItemEngName, gsSelectedLang)
            ' Amount and ratio are rounded to one decimal before use, so 2.46 becomes 2.5.
            Dim dblPresAmt As Double = Format(CDbl(dr("presDtl_qty")), "0.0")
            Dim dblPresRatio As Double = Format(CDbl(dr("presDtl_ratio")), "0.0")
            Dim sPresUnit As String = dr("presDtl_unit_" & sLangSuffix(gsSelectedLang)).ToString.Trim
            Dim strPres As String = ""

            For Each drC As DataRow In clsDBCombo.DataTable.Rows
                Dim sHerbName As String = ""
                Dim sHerbUnit As String = ""
                Dim sComboUnit As String = ""
                Dim dblHerbAmt As Double = 0
                Dim dblComboAmt As Double = 0

                Select Case gsSelectedLang
                    Case 1
                        sHerbName = drC("herbComboDtl_herb_name")
                        sHerbUnit = drC("herbComboDtl_herb_unit")
                        sComboUnit = drC("herbComboDtl_combo_unit")

                    Case 2, 3
                        sHerbName = drC("herbComboDtl_herb_eng_name")
                        sHerbUnit = drC("herbComboDtl_herb_eng_unit")
                        sComboUnit = drC("herbComboDtl_combo_eng_unit")

                    Case Else
                        sHerbName = drC("herbComboDtl_herb_name")
                        sHerbUnit = drC("herbComboDtl_herb_unit")
                        sComboUnit = drC("herbComboDtl_combo_unit")
                End Select

                dblHerbAmt = Format(CDbl(drC("herbComboDtl_herb_amt")), "0.0")
                dblComboAmt = Format(CDbl(drC("herbComboDtl_combo_amt")), "0.0")

                Dim dblRatio As Double = dblPresComboRatio(sPresUnit, sComboUnit, dblPresAmt, dblPresRatio, dblComboAmt)
                ' The first component opens with the herb id and a colon, later components are
                ' separated by full-width commas, and the last one ends with two line breaks. A
                ' combination with a single component takes only the first branch, so its block
                ' ends in a comma with no line breaks.
                If clsDBCombo.DataTable.Rows.IndexOf(drC) = 0 Then
                    strPres += dr("herb_id").ToString & ": " & sHerbName & "(" & Format((dblHerbAmt * dblRatio), "0.0") & " " & sHerbUnit & ")，"
                ElseIf clsDBCombo.DataTable.Rows.IndexOf(drC) = clsDBCombo.DataView.Count - 1 Then
                    strPres += sHerbName & " (" & Format((dblHerbAmt * dblRatio), "0.0") & " " & sHerbUnit & ")" & vbCrLf & vbCrLf
                Else
                    strPres += sHerbName & " (" & Format((dblHerbAmt * dblRatio), "0.0") & " " & sHerbUnit & ")，"
                End If
            Next
            ' Herbs with no components add nothing to the list.
            If strPres <> "" Then
                alPres.Add(strPres)
            End If
        Next
        If alPres.Count > 0 Then
            drPresList("pres_herb") = String.Join("", alPres.ToArray)
        Else
            drPresList("pres_herb") = ""
        End If

    End Sub
    ''' <summary>
    ''' Rewrites pres_day as the full usage line: the internal or external label (when pres_show is
    ''' 1), days, times per day, amount per time, the total and the usage text. pres_day is first
    ''' read as a number and then replaced by text, so this must run only once per row. Preview rows
    ''' read the pack unit from pres_pack_unit_tc.
    ''' </summary>
    Public Sub fillPresRemark(ByVal drPresList As DataRow, ByVal dtGS As DataTable, ByVal miGuard As Integer, ByVal gsSelectedLang As Integer, Optional ByVal isPreview As Boolean = False)
        Dim dblPresDay As Double = drPresList("pres_day")
        Dim dblPresTime As Double = drPresList("pres_time")
        Dim dblPresPack As Double = drPresList("pres_pack")
        Dim sPackUnit As String = "pres_pack_unit"
        If isPreview = True Then
            sPackUnit = "pres_pack_unit_tc"
        End If
        Dim sPack As String = ""

        ' Amount per time: 0.5 prints as a half, and other fractions print the whole part plus a
        ' half marker. For 1.5, Ceiling gives 2 and minus one gives 1, so Chinese shows 1 then the
        ' half marker, and English shows 1.5. A blank pack unit leaves out both this part and the
        ' total.
        If drPresList(sPackUnit).ToString <> "" Then
            Select Case gsSelectedLang
                Case 1
                    If dblPresPack = 0.5 Then
                        sPack = ", 每次 半 " & packUnitLangTrans(drPresList(sPackUnit), gsSelectedLang)
                    ElseIf (dblPresPack - Math.Ceiling(dblPresPack)) < 0 Then
                        sPack = ", 每次 " & Math.Ceiling(dblPresPack) - 1 & " " & packUnitLangTrans(drPresList(sPackUnit), gsSelectedLang) & " 半"
                    Else
                        sPack = ", 每次 " & Math.Ceiling(dblPresPack) & " " & packUnitLangTrans(drPresList(sPackUnit), gsSelectedLang)
                    End If
                Case 2, 3
                    If dblPresPack = 0.5 Then
                        sPack = ", Each Time 0.5 " & packUnitLangTrans(drPresList(sPackUnit).ToString, gsSelectedLang)
                    ElseIf (dblPresPack - Math.Ceiling(dblPresPack)) < 0 Then
                        sPack = ", Each Time " & Math.Ceiling(dblPresPack) - 1 & ".5 " & packUnitLangTrans(drPresList(sPackUnit).ToString, gsSelectedLang)
                    Else
                        sPack = ", Each Time " & Math.Ceiling(dblPresPack) & " " & packUnitLangTrans(drPresList(sPackUnit).ToString, gsSelectedLang)
                    End If
                Case Else
                    If dblPresPack = 0.5 Then
                        sPack = ", 每次 半 " & packUnitLangTrans(drPresList(sPackUnit), gsSelectedLang)
                    ElseIf (dblPresPack - Math.Ceiling(dblPresPack)) < 0 Then
                        sPack = ", 每次 " & Math.Ceiling(dblPresPack) - 1 & " " & packUnitLangTrans(drPresList(sPackUnit), gsSelectedLang) & " 半"
                    Else
                        sPack = ", 每次 " & Math.Ceiling(dblPresPack) & " " & packUnitLangTrans(drPresList(sPackUnit), gsSelectedLang)
                    End If
            End Select
        End If
        ' The total is days × times × amount per time, for example 3 × 2 × 1.5 = 9, printed with
        ' the same half rules.
        Dim dblPresTotalQty As Double = dblPresDay * dblPresTime * dblPresPack
        Dim sTotal As String = ""
        If drPresList(sPackUnit).ToString <> "" Then
            Select Case gsSelectedLang
                Case 1
                    If dblPresTotalQty = 0.5 Then
                        sTotal = ", 共 半" & packUnitLangTrans(drPresList(sPackUnit), gsSelectedLang)
                    ElseIf (dblPresTotalQty - Math.Ceiling(dblPresTotalQty)) < 0 Then
                        sTotal = ", 共 " & Math.Ceiling(dblPresTotalQty) - 1 & " " & packUnitLangTrans(drPresList(sPackUnit), gsSelectedLang) & "半"
                    Else
                        sTotal = ", 共 " & Math.Ceiling(dblPresTotalQty) & " " & packUnitLangTrans(drPresList(sPackUnit), gsSelectedLang)
                    End If
                Case 2, 3
                    If dblPresTotalQty = 0.5 Then
                        sTotal = ", Total 0.5 " & packUnitLangTrans(drPresList(sPackUnit).ToString, gsSelectedLang)
                    ElseIf (dblPresTotalQty - Math.Ceiling(dblPresTotalQty)) < 0 Then
                        sTotal = ", Total " & Math.Ceiling(dblPresTotalQty) - 1 & ".5 " & packUnitLangTrans(drPresList(sPackUnit).ToString, gsSelectedLang)
                    Else
                        sTotal = ", Total " & Math.Ceiling(dblPresTotalQty) & " " & packUnitLangTrans(drPresList(sPackUnit).ToString, gsSelectedLang)
                    End If
                Case Else
                    If dblPresTotalQty = 0.5 Then
                        sTotal = ", 共 半" & packUnitLangTrans(drPresList(sPackUnit), gsSelectedLang)
                    ElseIf (dblPresTotalQty - Math.Ceiling(dblPresTotalQty)) < 0 Then
                        sTotal = ", 共 " & Math.Ceiling(dblPresTotalQty) - 1 & " " & packUnitLangTrans(drPresList(sPackUnit), gsSelectedLang) & "半"
                    Else
                        sTotal = ", 共 " & Math.Ceiling(dblPresTotalQty) & " " & packUnitLangTrans(drPresList(sPackUnit), gsSelectedLang)
                    End If
            End Select

        End If
        Dim sUsage As String = ""
        If drPresList("pres_usage").ToString.Trim = "" Then
            sUsage = ""
        Else
            sUsage = ", " & drPresList("pres_usage").ToString.Trim
        End If

        ' When pres_show is not 1, pres_day is replaced by the usage text alone and the computed
        ' parts are dropped. The label treats pres_use = 1 as external use, relying on the 1/0
        ' values that fetchPresList writes.
        If drPresList("pres_show") = 1 Then
            Dim sInOutDesc As String = ""
            If drPresList("pres_use") = 1 Then
                Select Case gsSelectedLang
                    Case 1
                        sInOutDesc = "外用"
                    Case 2, 3
                        sInOutDesc = "External Use"
                    Case Else
                        sInOutDesc = "外用"
                End Select
            Else
                Select Case gsSelectedLang
                    Case 1
                        sInOutDesc = "内服"
                    Case 2, 3
                        sInOutDesc = "Internal Use"
                    Case Else
                        sInOutDesc = "內服"
                End Select
            End If

            ' Example in traditional Chinese with 3 days, 2 times and 1.5 packs: the internal
            ' label, then "3 天, 每天 2 次", then the per-time part, the total and the usage text.
            Select Case gsSelectedLang
                Case 1
                    drPresList("pres_day") = sInOutDesc & " " & dblPresDay & " 天, 每天 " & dblPresTime & " 次" & sPack & sTotal & sUsage
                Case 2, 3
                    drPresList("pres_day") = sInOutDesc & " " & dblPresDay & " Day(s), " & dblPresTime & " Time(s) Per Day" & sPack & sTotal & sUsage
                Case Else
                    drPresList("pres_day") = sInOutDesc & " " & dblPresDay & " 天, 每天 " & dblPresTime & " 次" & sPack & sTotal & sUsage
            End Select
        Else
            drPresList("pres_day") = drPresList("pres_usage").ToString.Trim
        End If


    End Sub
    ''' <summary>
    ''' Appends re-dispensing information to pres_remark in the print language. A redispense flag of
    ''' "1" adds the re-dispensable caption, preceded by a carriage return only when the remark
    ''' already has text. An expiry date then adds 'to' and the date as yyyy/MM/dd, plus the total
    ''' number of doses if set. Without an expiry date, only the total is appended.
    ''' </summary>
    Public Sub fillPresRedispRemarks(ByVal drPresList As DataRow, ByVal dtGS As DataTable, ByVal miGuard As Integer, ByVal gsSelectedLang As Integer)
        If drPresList("pres_redispense").ToString = "1" Then

            Select Case gsSelectedLang
                Case 1
                    drPresList("pres_remark") += IIf(drPresList("pres_remark").ToString.Trim.Length > 0, Chr(13), "") & "可重配"
                Case 2, 3
                    drPresList("pres_remark") += IIf(drPresList("pres_remark").ToString.Trim.Length > 0, Chr(13), "") & "Re-dispensable"
                Case Else
                    drPresList("pres_remark") += IIf(drPresList("pres_remark").ToString.Trim.Length > 0, Chr(13), "") & "可重配"
            End Select
        End If
        ' The expiry text is appended right after what came before, with no separator, so it reads
        ' as a continuation of the re-dispensable caption.
        If drPresList("pres_redispense_expiry_date").ToString <> "" Then
            Select Case gsSelectedLang
                Case 1
                    drPresList("pres_remark") += "至" & Format(CDate(drPresList("pres_redispense_expiry_date")), "yyyy/MM/dd")
                    If drPresList("pres_redispense_total_times").ToString <> "" Then
                        drPresList("pres_remark") += ", 共" & drPresList("pres_redispense_total_times") & "剂"
                    End If
                Case 2, 3
                    drPresList("pres_remark") += " To " & Format(CDate(drPresList("pres_redispense_expiry_date")), "yyyy/MM/dd")
                    If drPresList("pres_redispense_total_times").ToString <> "" Then
                        drPresList("pres_remark") += ", Total " & drPresList("pres_redispense_total_times") & " Dosage"
                    End If
                Case Else
                    drPresList("pres_remark") += "至" & Format(CDate(drPresList("pres_redispense_expiry_date")), "yyyy/MM/dd")
                    If drPresList("pres_redispense_total_times").ToString <> "" Then
                        drPresList("pres_remark") += ", 共" & drPresList("pres_redispense_total_times") & "劑"
                    End If
            End Select

        Else
            If drPresList("pres_redispense_total_times").ToString <> "" Then
                Select Case gsSelectedLang
                    Case 1
                        drPresList("pres_remark") += "共" & drPresList("pres_redispense_total_times").ToString & "剂"
                    Case 2, 3
                        drPresList("pres_remark") += "Total " & drPresList("pres_redispense_total_times").ToString & " Dosage"
                    Case Else
                        drPresList("pres_remark") += "共" & drPresList("pres_redispense_total_times").ToString & "劑"
                End Select

            End If
        End If

    End Sub
    ''' <summary>
    ''' Translates the bowl and pack units between Chinese and English; any other unit is returned
    ''' as given. With piPrintLang −1 the interface language decides. Otherwise 1 gives Chinese and
    ''' 2 or 3 give English, while 0, any other value and unknown msLang codes keep the input, so
    ''' "Pack(s)" stays English under language 0.
    ''' </summary>
    Private Function packUnitLangTrans(ByVal psPackUnit As String, Optional ByVal piPrintLang As Integer = -1) As String
        packUnitLangTrans = psPackUnit

        Select Case psPackUnit
            Case "Bowl(s)", "碗"
                If piPrintLang = -1 Then
                    Select Case msLang
                        Case "tc"
                            packUnitLangTrans = "碗"
                        Case "sc"
                            packUnitLangTrans = "碗"
                        Case "en"
                            packUnitLangTrans = "Bowl(s)"
                    End Select
                Else
                    Select Case piPrintLang
                        Case 1
                            packUnitLangTrans = "碗"
                        Case 2, 3
                            packUnitLangTrans = "Bowl(s)"
                    End Select
                End If
            Case "Pack(s)", "包"
                If piPrintLang = -1 Then
                    Select Case msLang
                        Case "tc"
                            packUnitLangTrans = "包"
                        Case "sc"
                            packUnitLangTrans = "包"
                        Case "en"
                            packUnitLangTrans = "Pack(s)"
                    End Select
                Else
                    Select Case piPrintLang
                        Case 1
                            packUnitLangTrans = "包"
                        Case 2, 3
                            packUnitLangTrans = "Pack(s)"
                    End Select
                End If

        End Select


        Return packUnitLangTrans
    End Function
    ''' <summary>
    ''' Maps a selected language index to a print-language index. With piGuard 1 and no
    ''' default_language setting of 'sc', 1 maps to 2, 2 maps to 3 and 3 falls to 0, so the second
    ''' choice selects the first English layout. In every other case, 0–3 map to themselves and
    ''' anything else maps to 0.
    ''' </summary>
    Public Function getSelectedLang(ByVal dtGS As DataTable, ByVal piGuard As Integer, ByVal psSelectedLang As Integer) As Integer
        Dim iPrintLang As Integer = 0
        If piGuard = 1 AndAlso dtGS.Select("genSet_name = 'default_language' AND genSet_val = 'sc'").Length = 0 Then
            Select Case psSelectedLang
                Case 0
                    iPrintLang = 0
                Case 1
                    iPrintLang = 2
                Case 2
                    iPrintLang = 3
                Case Else
                    iPrintLang = 0
            End Select
        ElseIf piGuard = 1 AndAlso dtGS.Select("genSet_name = 'default_language' AND genSet_val = 'sc'").Length = 1 Then

            Select Case psSelectedLang
                Case 0
                    iPrintLang = 0
                Case 1
                    iPrintLang = 1
                Case 2
                    iPrintLang = 2
                Case 3
                    iPrintLang = 3
                Case Else
                    iPrintLang = 0
            End Select

        Else
            Select Case psSelectedLang
                Case 0
                    iPrintLang = 0
                Case 1
                    iPrintLang = 1
                Case 2
                    iPrintLang = 2
                Case 3
                    iPrintLang = 3
                Case Else
                    iPrintLang = 0
            End Select

        End If
        Return iPrintLang
    End Function

End Class
