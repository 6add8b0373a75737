' Handles notifications from the RDS/FM layer for the radio form. Each notification carries a
' reason code. PRCallback first moves onto the UI thread, then reads the matching data through the
' Rds* functions and updates labels, colors, registry values, preset data and the AF context menu.
' A frequency change resets every RDS display and then either feeds an active scan (ScanBand,
' ScanAF) or records the new frequency in the registry; later reasons fill the fields in again as
' the station's data arrives. Shared form state steers the flow: fspending marks a running scan,
' fnpending a scan waiting for a station name, fcwait drops early text after a retune, and
' lastPreset selects the preset that receives PI and AF data. Registry writes are followed by
' RunRdsScript so an external program can react to the new values.
Imports TControls
Imports Microsoft.Win32
Imports Microsoft.Win32.Registry
Imports Microsoft.WindowsMobile.Gestures
Imports System.Runtime.InteropServices

Partial Public Class PowerRadio : Inherits TForm

    ''' <summary>
    ''' Entry point for every notification reason. When called off the UI thread it re-enters itself
    ''' through Control.Invoke, which blocks until the UI thread has run the call; if the form is
    ''' already disposed, the notification is dropped.
    ''' </summary>
    Public Sub PRCallback(ByVal why As Integer)
        If InvokeRequired Then
            Dim cb As New PRCallbackDelegate(AddressOf PRCallback)
            If Not Me.IsDisposed Then Me.Invoke(cb, New Object() {why})
            Return
        End If
        ' Reasons are logged when bit 0 of loglevel is set, except LogLineReady, which is left
        ' out.
        If loglevel And 1 And why <> PRCallbackReason.LogLineReady Then logWrite("PRcallback reason=" & why)

        Dim sf As String
        Dim scname As String
        Dim lang As String

        Dim country_code As Integer
        Dim lng_code As Integer
        Dim i As Integer

        Dim year_utc As Integer
        Dim month_utc As Integer
        Dim day_utc As Integer
        Dim hour_utc As Integer
        Dim minute_utc As Integer
        Dim offs_utc As Integer
        Dim dt_utc As DateTime
        Dim dt_utc_h1 As DateTime
        Dim dt_l As DateTime
        Dim dt_lm As DateTime

        Dim hour_l As Integer
        Dim minute_l As Integer
        Dim dow As Integer
        Dim tstr As String

        Dim oda_agtc As Integer
        Dim oda_msgbits As Integer
        Dim oda_aid As Integer
        Dim TMC_avail As Integer
        Dim EON_avail As Integer

        Dim acode As Integer
        Dim CC_code As Integer
        Dim rev As Integer
        Dim PTY_code As Integer
        Dim tpstate As Integer
        Dim ms_state As Integer

        Dim pst As System.Text.StringBuilder

        Dim tmp_int() As Integer
        Dim nx, cnt As Integer
        Dim nx2 As Integer
        Dim f1, f2 As Integer

        Dim txt As System.Text.StringBuilder
        Dim txts As String
        Dim dotxt, donxtxt As Boolean
        Dim di_stereo, di_compressed, di_artificial, di_dynpty As Integer

        Dim eonpst As System.Text.StringBuilder
        Dim eonaflnloop As Integer
        Dim eonpitn, eonptytn, eontptn, eonpion, eonptyon, eontpon, eontaon As Integer

        Dim eextaftable As System.Text.StringBuilder

        Select Case why

            Case PRCallbackReason.FreqTuned To PRCallbackReason.FreqChangedAF, PRCallbackReason.FreqRefresh

                ' frequency changed - service return values and reset all displays
                fcpending = 0
                ' For FreqChangedWithFail the tuner is not queried, and the last known g_frequency
                ' is displayed instead of a fresh reading.
                If why <> PRCallbackReason.FreqChangedWithFail Then g_frequency = RdsGetFrequency()
                sf = Format(g_frequency / 1000, g_FreqFormatMask)
                frequency.Text = sf
                ' While a scan is running (fspending nonzero), the frequency change drives the
                ' scan instead of the normal station reset: 1 or 2 continue the band scan, 10 the
                ' AF scan, and 255 cancels.
                If fspending > 0 Then
                    Select Case fspending
                        Case 1, 2
                            PSname.Text = "scanning"
                            PSname.ForeColor = coltable(PowerRadioColorTableIndex.Scanning)
                            ' Without OnScanWaitName the scanning label is shown, but the scan is
                            ' not advanced from here.
                            If Not OnScanWaitName Then Exit Select
                            PSname.Tag = False
                            ' On a plain FreqChanged the scan pauses. tmr2 is armed for 2000 ms
                            ' with the form Tag SCANWAITRDS, PSname.Tag is False until a name
                            ' arrives, and the reason is kept in fnpending so a PS name or PI
                            ' arriving meanwhile can resume ScanBand. Any other reason goes
                            ' straight to the next scan step.
                            If why = PRCallbackReason.FreqChanged Then
                                tmr2.Interval = 2000
                                Me.Tag = "SCANWAITRDS"
                                tmr2.Enabled = True
                                fnpending = why
                            Else
                                ScanBand(why)
                            End If
                        Case 10
                            ScanAF(why)
                        Case 255
                            ' cancel requested scan for PS 
                            fspending = 0
                        Case Else
                            ' An fspending value other than 1, 2, 10 or 255 stops in an attached
                            ' debugger.
                            Diagnostics.Debugger.Break()
                    End Select

                Else
                    ' registry update need if switch to no RDS mode !!!
                    If why = PRCallbackReason.FreqTuned Or why = PRCallbackReason.FreqChanged Or why = PRCallbackReason.FreqChangedAF Or why = PRCallbackReason.FreqRefresh Or RdsRegUpdFreq Then
                        RdsRegUpdFreq = False
                        SetValue(PRregkey, "Frequency", sf, RegistryValueKind.String)
                        SetValue(PRregkey, "RdsTextMessage", "", RegistryValueKind.String)
                        SetValue(PRregkey, "StationName", "", RegistryValueKind.String)
                        SetValue(PRregkey, "AudioPath", CStr(apath), RegistryValueKind.String)
                        SetValue(PRregkey, "Mono", CStr(amono), RegistryValueKind.String)
                        SetValue(PRregkey, "Mute", CStr(amute), RegistryValueKind.String)
                        SetValue(PRregkey, "Blend", CStr(ablend), RegistryValueKind.String)
                        RunRdsScript()
                    End If


                    ' fcwait = 2 makes the RdsTXTready handler ignore the next two text
                    ' notifications, so text from the old station is not shown. AFtable and the AF
                    ' menu stay empty until a new list arrives.
                    PSname.Text = "--------"
                    PSname.ForeColor = coltable(AppColors.DatapanelStationnameColor)
                    fcwait = 2
                    RdsTxt.Text = ""
                    RdsTxt.Tag = ""
                    AFtable = Nothing
                    ScanAFcount = 0
                    CtxMenu_TuneAF.Enabled = False
                    CtxMenu_TuneAF.MenuItems.Clear()
                    PresetsUpdate(PresetsUpdateFunction.SetHighlight, -1)
                End If

                ' Clearing RdsPI and returning every RDS indicator to the normal color happens in
                ' both the scan path and the normal path.
                RdsPI = 0

                frequency.ForeColor = coltable(AppColors.DatapanelFrequencyHighlightColor)
                TP.ForeColor = coltable(PowerRadioColorTableIndex.RDSnormal)
                TA.ForeColor = coltable(PowerRadioColorTableIndex.RDSnormal)
                RdsTxt.Text = ""
                RdsTxtP.Text = ""
                RdsTxt.Tag = ""
                RdsTxtP.Tag = ""
                RdsDate.Text = ""
                coverage.Text = "AREA"
                coverage.ForeColor = coltable(PowerRadioColorTableIndex.RDSnormal)
                PTY.Text = "PTY"
                PTY.ForeColor = coltable(PowerRadioColorTableIndex.RDSnormal)
                MS.ForeColor = coltable(PowerRadioColorTableIndex.RDSnormal)
                DIstereo.ForeColor = coltable(PowerRadioColorTableIndex.RDSnormal)
                DIart.ForeColor = coltable(PowerRadioColorTableIndex.RDSnormal)
                Me.DIcompressed.ForeColor = coltable(PowerRadioColorTableIndex.RDSnormal)
                Me.DIdynPTY.ForeColor = coltable(PowerRadioColorTableIndex.RDSnormal)
                RdsCLK.ForeColor = coltable(PowerRadioColorTableIndex.RDSnormal)
                TMCavail.ForeColor = coltable(PowerRadioColorTableIndex.RDSnormal)
                EONavail.ForeColor = coltable(PowerRadioColorTableIndex.RDSnormal)
                AF.ForeColor = coltable(PowerRadioColorTableIndex.RDSnormal)

                If fipending Then
                    fipending = False
                    TextboxShow(False)
                End If

                RdsDate.Text = ""

                RDSind.ForeColor = coltable(PowerRadioColorTableIndex.RDSnormal)

                ProgRef.Text = ""
                ProgRef.ForeColor = coltable(PowerRadioColorTableIndex.RDSnormal)
                country.Text = ""
                country.ForeColor = coltable(PowerRadioColorTableIndex.RDSnormal)
                language.Text = ""
                language.ForeColor = coltable(PowerRadioColorTableIndex.RDSnormal)

                fmpending = False

            Case PRCallbackReason.ECCavail
                ' UPDATE ECC and LANG
                ' Get the extended country and language code and display the country and language strings
                If fnpending = 0 Then

                    ret = RdsGetECClang(country_code, lng_code)

                    ' The ECC is matched against column 0 of RDScountries, and the name is taken
                    ' from the column chosen by RdsCountryCode, which the ProgRefAvail handler
                    ' sets. A zero ECC falls back to row 0 with "?" appended.
                    If country_code > 0 Then
                        For i = 0 To RDScountries.GetUpperBound(0)
                            If RDScountries(i, 0) = country_code Then
                                scname = CountryEntry(i, RdsCountryCode)
                                Exit For
                            End If
                        Next i
                    Else
                        scname = CountryEntry(0, RdsCountryCode) & "?"
                    End If

                    ' TableEntry gives an empty string for a language code outside RdsLanguages.
                    lang = TableEntry(RdsLanguages, lng_code)
                    country.Text = scname
                    country.ForeColor = coltable(PowerRadioColorTableIndex.RDSowner)
                    language.Text = lang
                    language.ForeColor = coltable(PowerRadioColorTableIndex.RDSowner)
                End If

            Case PRCallbackReason.ODAappIDavail
                If fnpending = 0 Then
                    ret = RdsGet3A(oda_agtc, oda_msgbits, oda_aid)
                End If

            Case PRCallbackReason.ClkTimeAvail
                ' Clock time is ignored while a scan is running.
                If fspending = 0 Then

                    RdsCLK.ForeColor = coltable(PowerRadioColorTableIndex.RDSowner)

                    ret = RdsGetDateTimeUTC(offs_utc, hour_utc, minute_utc, year_utc, month_utc, day_utc, dow, hour_l, minute_l)

                    ' Day 7 is mapped to index 0, the first (Sunday) entry of AbbreviatedDayNames,
                    ' so the value can index the table directly.
                    If dow = 7 Then dow = 0
                    ' The UTC fields are joined as text and parsed with the en-US culture, so the
                    ' month/day/year order does not depend on the device culture.
                    dt_utc_h1 = DateTime.Parse(CStr(month_utc) & "/" & CStr(day_utc) & "/" & CStr(year_utc) & " " & CStr(hour_utc) & ":" & CStr(minute_utc), New System.Globalization.CultureInfo("en-US"))
                    dt_utc = LocalDateTime.GetDateTime()
                    dt_l = Now()

                    ' offs_utc counts half hours. offs_utc = 3 adds 90 minutes and is shown as
                    ' UTC+1.5. offs_utc = -2 subtracts 60 minutes and prints UTC-1, where the
                    ' minus sign comes from Format and the plus sign only from the IIf.
                    dt_lm = dt_utc_h1.AddMinutes(offs_utc * 30)
                    ' With SyncRdsDateTime = 1 the device clock is set from the parsed UTC value.
                    If SyncRdsDateTime = 1 Then LocalDateTime.SetDateTime(dt_utc_h1)

                    ' RDS clock update
                    tstr = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.AbbreviatedDayNames(dow) & ". "
                    tstr = tstr & Format(dt_lm, Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern) & "    "
                    tstr = tstr & Format(dt_lm, Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern) & "    "
                    tstr = tstr & IIf(offs_utc > 0, "UTC+", "UTC") & Format(offs_utc / 2, "#0.#") & "    "
                    tstr = tstr & "W " & Format(hour_l, "00") & "/" & Format(minute_l, "0000")
                    RdsDate.Text = tstr

                End If

            Case PRCallbackReason.TMCavail
                If fnpending = 0 Then
                    ret = RdsGetTMC(TMC_avail)
                    TMCavail.ForeColor = IIf(TMC_avail <> 0, coltable(PowerRadioColorTableIndex.RDSowner), coltable(PowerRadioColorTableIndex.RDSnormal))
                End If

            Case PRCallbackReason.EONavail
                If fnpending = 0 Then
                    ret = RdsGetEON(EON_avail)
                    ' EONavail is switched to the owner color only from the normal color, so the
                    ' separate EON color set by the EONpsListAvail handler is not overwritten.
                    If EON_avail <> 0 Then
                        If EONavail.ForeColor = coltable(PowerRadioColorTableIndex.RDSnormal) Then EONavail.ForeColor = coltable(PowerRadioColorTableIndex.RDSowner)
                    Else
                        EONavail.ForeColor = coltable(PowerRadioColorTableIndex.RDSnormal)
                    End If
                End If

            Case PRCallbackReason.ProgRefAvail
                If fnpending = 0 Then
                    ' RdsGet20 fills the PI code, RdsCountryCode, coverage, PTY and the form-level
                    ' RdsTP flag, which the TA handler relies on. The country shows row 0 with "?"
                    ' until an ECC notification supplies the real entry, and the PI is stored into
                    ' the active preset.
                    ret = RdsGet20(acode, RdsCountryCode, CC_code, rev, PTY_code, RdsTP)
                    RDSind.ForeColor = coltable(PowerRadioColorTableIndex.RDSowner)
                    coverage.Text = TableEntry(RDSCoverageAreas, CC_code)
                    coverage.ForeColor = coltable(PowerRadioColorTableIndex.RDSowner)
                    ProgRef.Text = Hex(acode)
                    ProgRef.ForeColor = coltable(PowerRadioColorTableIndex.RDSowner)
                    PTY.Text = TableEntry(RDSProgramTypesShort, PTY_code)
                    PTY.ForeColor = coltable(PowerRadioColorTableIndex.RDSowner)
                    TP.ForeColor = IIf(RdsTP = 1, coltable(PowerRadioColorTableIndex.RDSowner), coltable(PowerRadioColorTableIndex.RDSnormal))
                    country.Text = CountryEntry(0, RdsCountryCode) & "?"
                    RdsPI = acode
                    If lastPreset >= 0 Then pTable.SetPI(lastPreset, acode)
                Else
                    ' While a scan waits for a name, a PI arrival also advances the band scan.
                    ScanBand(PRCallbackReason.ProgRefAvail)
                End If


            Case PRCallbackReason.TAavail
                If fnpending = 0 Then
                    ret = RdsGetTA(tpstate)
                    ' A traffic announcement counts only when the station also flags TP. If
                    ' TAsetVolume is 0 or more, the current volume and mute state are saved, audio
                    ' is unmuted and the TA volume is applied.
                    If tpstate = 1 And RdsTP = 1 Then

                        ' traffic announcement present
                        TA.ForeColor = coltable(PowerRadioColorTableIndex.RDStraffic)
                        If TAsetVolume >= 0 Then
                            ' TA actions requested
                            FMGetProp(hFM, FMPropID.FMPROP_VOLUME, TApreviousVolume)
                            FMGetProp(hFM, FMPropID.FMPROP_MUTE, TApreviousMuteState)
                            If TApreviousMuteState = 1 Then
                                FMSetProp(hFM, FMPropID.FMPROP_MUTE, 0)
                            End If
                            FMSetProp(hFM, FMPropID.FMPROP_VOLUME, TAsetVolume)
                        End If
                    Else
                        ' When the announcement ends, the volume is restored only if one was saved
                        ' (0 or more), and mute is re-applied only if it was on before. Both saved
                        ' values return to -1, so each restore happens once.
                        TA.ForeColor = coltable(PowerRadioColorTableIndex.RDSnormal)
                        If TApreviousVolume >= 0 Then FMSetProp(hFM, FMPropID.FMPROP_VOLUME, TApreviousVolume)
                        TApreviousVolume = -1
                        If TApreviousMuteState = 1 Then FMSetProp(hFM, FMPropID.FMPROP_MUTE, TApreviousMuteState)
                        TApreviousMuteState = -1
                    End If
                End If

            Case PRCallbackReason.MSavail
                If fnpending = 0 Then
                    ret = RdsGetMS(ms_state)
                    MS.ForeColor = IIf(ms_state <> 0, coltable(PowerRadioColorTableIndex.RDSowner), coltable(PowerRadioColorTableIndex.RDSnormal))
                End If


            Case PRCallbackReason.RdsPSready
                ' The PS name is read through a 20-character buffer. The registry and script are
                ' updated only when the name differs from the label and no scan is waiting, so a
                ' repeated PS does not rerun the script.
                pst = New System.Text.StringBuilder(20)
                RdsGetPSname(pst)
                If PSname.Text <> pst.ToString And fnpending = 0 Then
                    SetValue(PRregkey, "StationName", Trim(pst.ToString), RegistryValueKind.String)
                    RunRdsScript()
                End If
                PSname.Text = pst.ToString
                PSname.ForeColor = coltable(PowerRadioColorTableIndex.RDSownerPS)

                ' During a scan that waits for a name, PSname.Tag = True records that the name
                ' arrived, and the scan resumes with the reason saved in fnpending.
                If fnpending > 0 Then
                    PSname.Tag = True
                    ScanBand(fnpending)
                End If

            Case PRCallbackReason.RdsAFlistAvail
                ' Requested RDS AF table, for display only, AF button
                If fspending <> 0 Then Exit Sub

                ' Get frequencies
                For i = 0 To AFtableRaw.Length - 1 : AFtableRaw(i) = 0 : Next
                ret = RdsGetAFlist(AFtableRaw(0))
                acode = 0
                ' acode ends as the index of the last nonzero entry. It is -1 when element 0 is
                ' zero and stays 0 if no zero entry exists.
                For i = 0 To AFtableRaw.Length - 1
                    If AFtableRaw(i) = 0 Then
                        acode = i - 1
                        Exit For
                    End If

                Next

                If acode > 0 Then AF.ForeColor = coltable(PowerRadioColorTableIndex.RDSowner)

                ' Use A/B method

                f1 = 0
                txts = ""
                For nx = 0 To acode
                    If (AFtableRaw(nx) = g_frequency) Then f1 += 1
                Next

                If f1 > 1 Then
                    txts = "B"
                Else
                    txts = "A"
                End If

                ReDim tmp_int(AFtableRaw.Length - 1)

                Select Case txts

                    Case "A" ' same programm version - only store current (used) frequency

                        ' Method A copies entries 1 to acode and drops element 0.
                        For nx = 1 To acode
                            tmp_int(nx - 1) = AFtableRaw(nx)
                        Next


                    Case "B"

                        ' remove CURRENT frequency AND replace AF freq with other versions (B) 
                        ' of SAME program with current one

                        For nx = 1 To acode - 1 Step 2
                            f1 = AFtableRaw(nx)
                            f2 = AFtableRaw(nx + 1)
                            If f2 > f1 Then
                                tmp_int(cnt) = IIf(f1 = g_frequency, f2, f1)
                                cnt += 1
                            ElseIf f2 <> f1 Then
                                tmp_int(cnt) = IIf(f1 = g_frequency, f2, f1)
                                cnt += 1
                            End If
                        Next

                End Select

                ' concetrate tmp_int to AF table
                AFtable = Nothing
                ' Zero slots left in tmp_int are skipped while AFtable grows one element at a
                ' time, so AFtable stays Nothing when no frequency remains.
                For nx2 = 0 To tmp_int.Length - 1
                    If tmp_int(nx2) > 0 Then
                        If AFtable Is Nothing Then
                            ReDim AFtable(0)
                        Else
                            ReDim Preserve AFtable(AFtable.GetUpperBound(0) + 1)
                        End If
                        AFtable(AFtable.Length - 1) = tmp_int(nx2)
                    End If
                Next

                If AFtable Is Nothing = False Then

                    If loglevel And 1 Then logWrite("AF table updated freq=" & AFtableRaw(0) & " cnt=" & AFtable.Length)

                    ' srot table
                    Array.Sort(AFtable)

                    'update data
                    If lastPreset >= 0 Then
                        ' The sorted list is stored with the active preset. When element 0 of the
                        ' raw list differs from the preset's frequency, the preset moves to that
                        ' frequency and its button is redrawn.
                        pTable.SetAFlist(lastPreset, AFtable)
                        If AFtableRaw(0) <> pTable.GetFrequency(lastPreset) Then
                            pTable.SetFrequency(lastPreset, AFtableRaw(0))
                            PresetsShowButton(lastPreset)
                        End If
                    End If

                    ' update CTX menu
                    CtxAFmenu_update()
                End If

            Case PRCallbackReason.RdsTXTready
                ' process text message and display

                If fspending <> 0 Then Exit Sub

                ' This counter, set to 2 on retune, swallows the first two text notifications
                ' after a frequency change.
                If fcwait > 0 Then
                    fcwait = fcwait - 1
                    Exit Sub
                End If

                txt = New System.Text.StringBuilder(128)
                RdsGetTxt(txt)
                txts = txt.ToString.Trim()
                dotxt = False
                ' New text is ignored when it equals the shown text or is a prefix of it, so a
                ' partial repeat of the same message does not replace it.
                If txts.Length <= RdsTxt.Text.Length Then
                    If Strings.Left(RdsTxt.Text, txts.Length) = txts Then
                        dotxt = False
                    Else
                        dotxt = True
                    End If
                Else
                    dotxt = True
                End If

                If dotxt Then
                    ' When the shown text is a prefix of the new text, the message is only growing
                    ' and RdsTxtP keeps its value; otherwise the old text moves to RdsTxtP.
                    ' Example: shown HELLO and new HELLO WORLD updates only RdsTxt, while shown
                    ' HELLO and new NEWS moves HELLO into RdsTxtP.
                    donxtxt = True
                    If txts.Length > RdsTxt.Text.Length Then
                        If Strings.Left(txts, RdsTxt.Text.Length) = RdsTxt.Text Then donxtxt = False
                    End If
                    If donxtxt Then
                        RdsTxtP.Text = RdsTxt.Text
                        RdsTxtP.Tag = ""
                    End If

                    If RdsTxt.Text <> txts.ToString Then
                        RdsTxt.Text = txts.ToString
                        RdsTxt.Tag = ""
                        RdsTxt.Left = 0 ' kad saliec no scrolla
                        ' The registry and script are skipped while a scan waits for a station
                        ' name.
                        If fnpending = 0 Then
                            SetValue(PRregkey, "RdsTextMessage", txts.ToString, RegistryValueKind.String)
                            RunRdsScript()
                        End If

                    End If

                End If


            Case PRCallbackReason.RdsDAavail
                If fspending <> 0 Then Exit Sub
                ' Each decoder-identification flag maps to the owner color when nonzero and to the
                ' normal color otherwise.
                ret = RdsGetDI(di_stereo, di_artificial, di_compressed, di_dynpty)
                DIstereo.ForeColor = IIf(di_stereo <> 0, coltable(PowerRadioColorTableIndex.RDSowner), coltable(PowerRadioColorTableIndex.RDSnormal))
                DIart.ForeColor = IIf(di_artificial <> 0, coltable(PowerRadioColorTableIndex.RDSowner), coltable(PowerRadioColorTableIndex.RDSnormal))
                Me.DIcompressed.ForeColor = IIf(di_compressed <> 0, coltable(PowerRadioColorTableIndex.RDSowner), coltable(PowerRadioColorTableIndex.RDSnormal))
                Me.DIdynPTY.ForeColor = IIf(di_dynpty <> 0, coltable(PowerRadioColorTableIndex.RDSowner), coltable(PowerRadioColorTableIndex.RDSnormal))


            Case PRCallbackReason.EONpsListAvail
                If fspending <> 0 Then Exit Sub

                ' =====  EON ps populate
                eonpst = New System.Text.StringBuilder(20)
                ' This uses the same zero-terminated reading as the AF list: eonaflnloop becomes
                ' the index of the last nonzero entry. The EON indicator gets its own color when
                ' eontpon is above zero.
                For i = 0 To AFtableRaw.Length - 1 : AFtableRaw(i) = 0 : Next
                ret = RdsGetEONAFlist(eonpst, AFtableRaw(0), eonpitn, eonptytn, eontptn, eonpion, eonptyon, eontpon, eontaon)
                eonaflnloop = 0
                For i = 0 To AFtableRaw.Length - 1
                    If AFtableRaw(i) = 0 Then
                        eonaflnloop = i - 1
                        Exit For
                    End If
                Next

                If eontpon > 0 Then EONavail.ForeColor = coltable(PowerRadioColorTableIndex.EONavail)

            Case PRCallbackReason.EONafListAvail
                If fspending <> 0 Then Exit Sub

            Case PRCallbackReason.EONprogListAvail

                If fspending <> 0 Then Exit Sub

                eextaftable = New System.Text.StringBuilder(20)
                ret = RdsGetEONAFlist(eextaftable, AFtableRaw(0), eonpitn, eonptytn, eontptn, eonpion, eonptyon, eontpon, eontaon)

            Case PRCallbackReason.DbgMsgReady

                ' debug messsages 
                Dim txtmsg As New System.Text.StringBuilder(256)
                Dim txtstr As String
                ' One trailing CRLF or LF is removed so the logged text does not end in a line
                ' break.
                ret = RdsGetDbgMsg(txtmsg)
                txtstr = txtmsg.ToString
                If Strings.Right(txtstr, 2) = vbCrLf Then txtstr = Strings.Left(txtstr, txtstr.Length - 2)
                If Strings.Right(txtstr, 1) = vbLf Then txtstr = Strings.Left(txtstr, txtstr.Length - 1)

                logWrite(txtstr)
        End Select

    End Sub

    ''' <summary>
    ''' Rebuilds the AF tuning menu from AFtable and disables it during the rebuild. The menu is
    ''' re-enabled only when a list exists.
    ''' </summary>
    Public Sub CtxAFmenu_update()
        CtxMenu_TuneAF.Enabled = False
        Dim mi As System.Windows.Forms.MenuItem
        CtxMenu_TuneAF.MenuItems.Clear()
        ' This works on a local reference to AFtable; when the list is Nothing, the menu stays
        ' cleared and disabled.
        Dim aftab() As Integer = AFtable
        If aftab Is Nothing Then Exit Sub
        For i As Integer = 0 To aftab.Length - 1
            mi = New System.Windows.Forms.MenuItem
            mi.Text = Format(aftab(i) / 1000, g_FreqFormatMask)
            CtxMenu_TuneAF.MenuItems.Add(mi)
            AddHandler mi.Click, AddressOf CtxMenu_TuneAF_Click
        Next
        ' All items share the CtxMenu_TuneAF_Click handler, and one extra item labeled choose best
        ' is appended after the frequencies.
        mi = New System.Windows.Forms.MenuItem
        mi.Text = "choose best"
        CtxMenu_TuneAF.MenuItems.Add(mi)
        AddHandler mi.Click, AddressOf CtxMenu_TuneAF_Click
        CtxMenu_TuneAF.Enabled = True
    End Sub

    ''' <summary>
    ''' Launches the configured script through the shell with optional arguments, without waiting
    ''' for it. A Nothing RdsScriptName disables it. Disposing the Process right after Start
    ''' releases only the handle; the started program keeps running.
    ''' </summary>
    Public Sub RunRdsScript()
        If RdsScriptName Is Nothing Then Exit Sub
        Dim prs As New Process
        prs.StartInfo.FileName = RdsScriptName
        If RdsScriptPar IsNot Nothing Then prs.StartInfo.Arguments = RdsScriptPar
        prs.StartInfo.UseShellExecute = True
        prs.Start()
        prs.Dispose()
    End Sub


    ''' <summary>
    ''' Forwards to PRCallback, which performs the switch to the UI thread itself.
    ''' </summary>
    Public Sub RdsCallback(ByVal why As Integer)
        PRCallback(why)
    End Sub

    ''' <summary>
    ''' Returns an empty string instead of throwing for a missing table or an index outside 0 to
    ''' Length-1, so unknown codes from RDS data show as blank.
    ''' </summary>
    Private Shared Function TableEntry(ByVal table() As String, ByVal index As Integer) As String
        If table Is Nothing OrElse index < 0 OrElse index >= table.Length Then Return ""
        Return table(index)
    End Function

    ''' <summary>
    ''' This is the two-dimensional form of TableEntry: a missing table or a row or column out of
    ''' range gives an empty string.
    ''' </summary>
    Private Function CountryEntry(ByVal row As Integer, ByVal col As Integer) As String
        If RDScountries Is Nothing Then Return ""
        If row < 0 OrElse row > RDScountries.GetUpperBound(0) Then Return ""
        If col < 0 OrElse col > RDScountries.GetUpperBound(1) Then Return ""
        Return RDScountries(row, col)
    End Function

    ''' <summary>
    ''' Controls are found by the hash code of their name in chash, and the stored value is used as
    ''' the index into ctls; an unknown name gives Nothing.
    ''' </summary>
    Private Function FindControl(ByVal ctlname As String) As Control
        Dim r As Object = chash.Item(ctlname.GetHashCode)
        If r Is Nothing Then
            Return Nothing
        End If
        Return ctls(r)
    End Function

    ''' <summary>
    ''' cbSize is set before SipGetInfo, as the Win32 structure convention requires. The retrieved
    ''' info is then written back with only fdwFlags replaced by state.
    ''' </summary>
    Private Sub SetSipIcon(ByVal state As TControls.TPlatform.SIPINFO_STATE)
        Dim si As TControls.TPlatform.SIPINFO
        si.cbSize = Marshal.SizeOf(GetType(TControls.TPlatform.SIPINFO))
        ret = TControls.TPlatform.SipGetInfo(si)
        si.fdwFlags = state
        TControls.TPlatform.SipSetInfo(si)
        If state = 0 Then
            ' hide toolbar completelly
            ret = TControls.TPlatform.SHFullScreen(Me.Handle, &H8)
        End If

    End Sub

End Class
