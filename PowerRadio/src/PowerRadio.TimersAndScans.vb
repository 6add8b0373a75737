' Runs the radio's periodic work and its two scan procedures. The tmr handler does the
' press-and-hold repeat for tuning and volume, checks the headset, and scrolls two RDS text
' labels. Every fifth tick it also updates the volume and signal bars, applies squelch muting,
' starts an automatic AF scan and shows battery data. tmr2 is shared between several jobs, and the
' job is picked by the string in Me.Tag. ScanBand and ScanAF are first called to start a scan and
' later called again with callback reasons; a nonzero fspending tells the other handlers that a
' scan is running. The volume buttons set btnRepeatWait and btnRepeatAction, and tmr acts on them.
#Region "Imports"

Imports System
Imports System.Collections
Imports System.Runtime.InteropServices
Imports System.Threading
Imports Microsoft.WindowsMobile.Gestures
Imports Microsoft.VisualBasic.DateAndTime
Imports Microsoft.Win32
Imports TControls
Imports TControls.TPlatform


#End Region

Partial Public Class PowerRadio
    Inherits TControls.TForm

#Region "Methods"

    '############################################################################################################
    '#### timer handler ####
    '############################################################################################################
    Private Sub tmr_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmr.Tick
        Dim rssi As Integer
        Dim vloldwn, vlolup As Integer

        ' tmr is stopped while the handler runs and started again at its end, so the next interval
        ' is counted from the end of this work.
        tmr.Enabled = False
        Dim muteButton As TPictureBox

        'update volume bars
        If (CtlUpdateCtr > 0) Then
            ' The counter only counts down while it is positive, so a zero counter switches the
            ' whole block off until something else sets it. The block reloads the counter itself.
            CtlUpdateCtr -= 1
            If (CtlUpdateCtr = 0) Then
                UpdateVolumeBars()
                UpdateRSSIbars()
                ' Sets the SIP icon to visible again while the text box is shown.
                If TextBox.Visible Then SetSipIcon(TPlatform.SIPINFO_STATE.SIPSTATE_VISIBLE)

                ' Reloading CTLUPDATEINTERVAL (5) runs the volume, RSSI, squelch, AF and battery
                ' checks on every fifth tick.
                CtlUpdateCtr = CTLUPDATEINTERVAL
                FMGetProp(hFM, FMPropID.FMPROP_RSSI, rssi)
                ' Scales the raw RSSI to a 0 to 15 range so it can be compared with SquelchLevel
                ' and AutoScanAFLevel. For example, a raw value of 40 with MaxRSSI 60 gives Int(15
                ' * 40 / 60) = 10.
                rssi = Int(15 * rssi / MaxRSSI)     'normalisieren
                ' A SquelchLevel of zero turns squelch off, and squelch is also skipped during a
                ' scan. A positive level mutes when the signal falls below it: with level 8, rssi
                ' 5 mutes and rssi 9 unmutes. The radio is only unmuted when SquelchMute shows
                ' that squelch muted it, so a mute the user set is left alone.
                If (SquelchLevel <> 0) And fspending = 0 Then
                    muteButton = FindControl("AudioMutei")
                    If (SquelchLevel > 0) Then
                        If rssi < SquelchLevel Then
                            If amute = 0 Then
                                ' amute is 0 at this point, so the value later restored from
                                ' PreviousMute is 0.
                                PreviousMute = amute
                                SquelchMute = True
                                FMSetProp(hFM, FMPropID.FMPROP_MUTE, 1)
                                amute = 1
                                muteButton.IImage2 = AudioMuteImg(0)
                            End If
                        Else
                            If amute = 1 And SquelchMute Then
                                SquelchMute = False
                                FMSetProp(hFM, FMPropID.FMPROP_MUTE, 0)
                                amute = PreviousMute
                                muteButton.IImage2 = AudioMuteImg(2)
                            End If
                        End If
                    Else
                        ' A negative level reverses the test and mutes on a strong signal. With
                        ' level -8, rssi 9 mutes and rssi 8 or lower unmutes.
                        If rssi > Math.Abs(SquelchLevel) Then
                            If amute = 0 Then
                                PreviousMute = amute
                                SquelchMute = True
                                FMSetProp(hFM, FMPropID.FMPROP_MUTE, 1)
                                amute = 1
                                muteButton.IImage2 = AudioMuteImg(0)
                            End If
                        Else
                            If amute = 1 And SquelchMute Then
                                SquelchMute = False
                                FMSetProp(hFM, FMPropID.FMPROP_MUTE, 0)
                                amute = PreviousMute
                                muteButton.IImage2 = AudioMuteImg(2)
                            End If
                        End If
                    End If
                End If

                ' Starts an AF scan when the signal drops below AutoScanAFLevel, but only when no
                ' tune is pending and no scan is running. ScanAF(0) increments ScanAFcount, so
                ' another automatic scan starts here only once ScanAFcount is zero again.
                If rssi < AutoScanAFLevel And AutoScanAFLevel > 0 And Not fmpending And fspending = 0 Then
                    If ScanAFcount = 0 Then
                        If Not AFtable Is Nothing Then ScanAF(0)
                    End If
                End If

                'update battery info
                If ShowBattInfo Then
                    ' The power status reports voltage in millivolts and temperature in tenths of
                    ' a degree. For example, 3870 mV is shown as "3.9V" and 285 is shown as
                    ' "28.5°".
                    ret = -(GetSystemPowerStatusEx2(pwrstatus2, Marshal.SizeOf(pwrstatus2), True))
                    With BattStatus
                        .Text = "Batt: " & Format(pwrstatus2.BatteryVoltage / 1000, "0.0") & "V  " & _
                                Format(pwrstatus2.BatteryCurrent, "##0") & "mA  " & _
                                Format(pwrstatus2.BatteryTemperature / 10, "#0.0") & "°"
                    End With
                End If
            End If
        End If

        ' MouseDown sets btnRepeatWait to 3, so repeating starts after three ticks. After that the
        ' wait is 1, so one step is taken each tick. A frequency step sets fcpending, and no
        ' further step is taken until fcpending is back at 0. Volume steps do not set it.
        If btnRepeatWait > 0 And btnRepeatAction <> RepeatAction.REPnothing And fcpending = 0 Then
            btnRepeatWait -= 1
            If btnRepeatWait = 0 Then
                Select Case btnRepeatAction
                    Case RepeatAction.REPfdown
                        ' The frequency moves by one tune step per repeat. No band limit is
                        ' checked here.
                        g_frequency -= g_TuneStep
                        ' fmpending is set before every frequency write or seek in this code. The
                        ' AF trigger above will not start while it is set.
                        fmpending = True
                        FMSetProp(hFM, FMPropID.FMPROP_FREQUENCY, g_frequency)
                        btnRepeatWait = 1
                        fcpending = 1
                    Case RepeatAction.REPfup
                        g_frequency += g_TuneStep
                        fmpending = True
                        FMSetProp(hFM, FMPropID.FMPROP_FREQUENCY, g_frequency)
                        btnRepeatWait = 1
                        fcpending = 1
                    Case RepeatAction.REPvoldown
                        FMGetProp(hFM, FMPropID.FMPROP_VOLUME, vloldwn)
                        'in manchen Geräten ist die Lautstaerke von 0 bis 150 einstellbar, deshalb normalisieren von 0 bis 100
                        vloldwn = CInt(vloldwn - 6.67)
                        If vloldwn < 0 Then
                            vloldwn = 0
                        End If
                        FMSetProp(hFM, FMPropID.FMPROP_VOLUME, vloldwn)
                        UpdateVolumeBars()
                        btnRepeatWait = 1
                    Case RepeatAction.REPvolup
                        FMGetProp(hFM, FMPropID.FMPROP_VOLUME, vlolup)
                        'in manchen Geräten ist die Lautstaerke von 0 bis 150 einstellbar, deshalb normalisieren von 0 bis 100
                        vlolup = CInt(vlolup + 6.67)
                        If vlolup > 100 Then
                            vlolup = 100
                        End If
                        FMSetProp(hFM, FMPropID.FMPROP_VOLUME, vlolup)
                        UpdateVolumeBars()
                        btnRepeatWait = 1
                End Select
            End If
        End If

        'check if Earplugin is intact
        Dim EarPlug As Boolean =
             Registry.GetValue("HKEY_LOCAL_MACHINE\System\State\Hardware", "Headset", 1)
        ' GetValue returns an Object, and a missing value falls back to 1, which converts to True.
        ' The antenna image is only changed when the state changes. ScanBand reads EarPlugIn to
        ' warn before a scan.
        If EarPlug <> EarPlugIn Then
            EarPlugIn = EarPlug
            If EarPlugIn Then
                antenna.IImage = imgAntenna
            Else
                antenna.IImage = imgAntennaRed
            End If
        End If

        'update RdsText
        Select Case RdsTxt.Tag
            ' Tag holds a small state machine. "" moves to "C", the check state. In "C", long text
            ' loads a pause count. Case Else counts the pause down to "0". In "0" the text moves
            ' 10 pixels left on each tick until half of it has scrolled out, then returns to "C".
            Case ""
                RdsTxt.Left = 0
                RdsTxt.Tag = "C"
            Case "0"
                RdsTxt.Left -= 10
                ' For a label 400 wide, scrolling stops once Left is below -200. That takes 21
                ' ticks, since 21 × 10 = 210.
                If RdsTxt.Left < (-RdsTxt.Width / 2) Then
                    RdsTxt.Left = 0
                    RdsTxt.Tag = "C"
                End If
            Case "C"
                ' Text counts as long above 80 characters in landscape and above 50 in portrait.
                If RdsTxt.Text.Length > IIf(Landscape, 80, 50) Then
                    RdsTxt.Tag = CStr(RDSTXTSCROLLSTOPINTERVAL)   'short pause before scrolling
                    ' When RdsTxt starts its pause, RdsTxtP is reset too, so both labels start
                    ' again from the left together.
                    RdsTxtP.Left = 0
                    RdsTxtP.Tag = "C"
                End If
            Case Else
                ' The string Tag is converted to a number, decremented and stored back as a
                ' string. For example, "3" becomes "2", then "1", then "0", and scrolling starts
                ' on the tick after that.
                RdsTxt.Tag = CStr(RdsTxt.Tag - 1)
        End Select
        'update RdsTextP as well
        Select Case RdsTxtP.Tag
            Case ""
                RdsTxtP.Left = 0
                RdsTxtP.Tag = "C"
            Case "0"
                RdsTxtP.Left -= 10
                If RdsTxtP.Left < (-RdsTxtP.Width / 2) Then
                    RdsTxtP.Left = 0
                    RdsTxtP.Tag = "C"
                End If
            Case "C"
                ' Unlike RdsTxt, this label does not reset the other label when it starts its
                ' pause.
                If RdsTxtP.Text.Length > IIf(Landscape, 80, 50) Then
                    RdsTxtP.Tag = CStr(RDSTXTSCROLLSTOPINTERVAL)   'short pause before scrolling
                End If
            Case Else
                RdsTxtP.Tag = CStr(RdsTxtP.Tag - 1)
        End Select

        tmr.Enabled = True
    End Sub

    '############################################################################################################
    '#### timer2 handler ####
    '############################################################################################################
    Private Sub tmr2_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmr2.Tick
        Dim powerButton As Control

        ' Me.Tag picks what tmr2 does on this tick. FORMLOAD stops tmr2 and calls FormLoader once.
        Select Case Me.Tag
            Case "FORMLOAD"
                tmr2.Enabled = False
                FormLoader()
            Case "SLEEPTIMER"
                ' The sleep timer runs for SleepTimer minutes, at 60000 ms each, counted from
                ' SleepTimerStart. When the time is up, the same handler as the power button
                ' closes the form.
                If SleepTimer > 0 Then
                    'HIER ist eine GetTickCount-Falle
                    If Environment.TickCount > SleepTimerStart + (SleepTimer * 60000) Then
                        tmr2.Enabled = False
                        powerButton = FindControl("pwri")
                        pwr_Click(powerButton, Nothing)
                    ElseIf ((SleepTimerStart + (SleepTimer * 60000)) - Environment.TickCount) > 60000 Then
                        ' Shows whole minutes rounded up. For example, 90500 ms left gives
                        ' Fix(1.5) + 1 = "2m".
                        countdown.Text = Fix(((SleepTimerStart + (SleepTimer * 60000)) - Environment.TickCount) / 1000 / 60) + 1 & "m"
                    Else
                        ' In the last minute seconds are shown, rounded up. For example, 45200 ms
                        ' left gives "46s". The tick interval is set to one second so the count
                        ' stays current.
                        countdown.Text = Fix(((SleepTimerStart + (SleepTimer * 60000)) - Environment.TickCount) / 1000) + 1 & "s"
                        tmr2.Interval = 1000
                    End If
                End If
            Case "SCANWAITRDS"
                ' Continues the band scan, passing fnpending as the reason.
                ScanBand(fnpending)
            Case "SCANWAITPSNAME"
                ' ScanBand sets frequency.Tag to ScanWaitTimeout and the interval to one second,
                ' so this counts down in seconds. At zero the scan continues, and ScanBand stops
                ' tmr2 again when it starts.
                RdsTxt.Text = "waiting for RDS station name (" & frequency.Tag & ")"
                frequency.Tag -= 1
                If frequency.Tag = 0 Then
                    ScanBand(fnpending)
                End If

            Case "MSGBOXASYNC"
                ' tmr2 is stopped before the modal message box so it cannot fire again while the
                ' box is open.
                tmr2.Enabled = False
                MsgBox(msgtxt)
                ' A running sleep timer gets tmr2 back.
                If SleepTimer > 0 Then Me.Tag = "SLEEPTIMER" : tmr2.Enabled = True

        End Select
    End Sub

    '############################################################################################################
    '#### timerp handler ####
    '############################################################################################################
    Private Sub tmrp_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrp.Tick
        'check battery info for debugging
        ret = -(GetSystemPowerStatusEx2(pwrstatus2, Marshal.SizeOf(pwrstatus2), True))
        ' Writes the raw battery fields to the log for debugging. Only the voltage is scaled;
        ' ACLineStatus is turned into a number by CByte.
        logWrite("ACLine=" & CByte(pwrstatus2.ACLineStatus) & " Batt%" & pwrstatus2.BatteryLifePercent & _
                 " VBatt=" & pwrstatus2.BatteryVoltage / 1000 & " IBatt=" & pwrstatus2.BatteryCurrent & _
                 " BattTemp=" & pwrstatus2.BatteryTemperature)

    End Sub

    ''' <summary>
    ''' Runs a full band scan into the presets. When fspending is 0, the call starts a scan. It
    ''' warns if no headset is detected, backs up the ini file, clears all presets, mutes, tunes to
    ''' band(1) and seeks forward. While fspending is nonzero, each call handles one callback
    ''' reason. FreqChanged stores a found station and seeks on. ProgRefAvail waits for the station
    ''' name using tmr2. FreqChangedWithFail restarts the seek or ends the scan, which sorts and
    ''' saves the presets, tunes the first one and unmutes.
    ''' </summary>
    Private Sub ScanBand(ByVal reason As Object)
        Dim band() As Integer
        Dim freq As Integer

        ' tmr2 is stopped first so the two SCANWAIT modes cannot call in again while a seek is
        ' running. Only the ProgRefAvail branch starts tmr2 again.
        tmr2.Enabled = False

        If fspending > 0 Then
            band = FMbands(g_Band)
            ' fspending starts at 2. Each FreqChangedWithFail lowers it by 1, or by 2 when the tune
            ' step is 100, so with that step the first one ends the scan. Otherwise the seek restarts
            ' once just above band(0).
            If reason = PRCallbackReason.FreqChangedWithFail Then
                fspending -= 1
                If g_TuneStep = 100 Then
                    fspending -= 1
                End If
                If fspending > 0 Then
                    band = FMbands(g_Band)
                    fmpending = True
                    ' The seek restarts one tune step above band(0). fmpending is set before both
                    ' the tune and the seek.
                    ret = FMSetProp(hFM, FMPropID.FMPROP_FREQUENCY, band(0) + g_TuneStep)
                    fmpending = True
                    ret = FMSeek(hFM, FMSeekCmd.FMSeek_Forward)
                Else
                    fspending = 0
                    ' The found stations are sorted before the banks are counted and the first
                    ' entry is tuned.
                    pTable.Sort()
                    fnpending = 0
                    ' ScanPresetIndex is the next empty preset, so it equals the number of stations
                    ' found. With 6 buttons per bank, 13 gives 12 \ 6 + 1 = 3 banks; 0 gives (-1) \ 6
                    ' + 1 = 1 bank.
                    PresetBanksCount = ((ScanPresetIndex - 1) \ PresetButtonCount) + 1
                    PresetBank = 0
                    CtxMenu_SetBankCount.Text = "Number of preset banks (" & PresetBanksCount & ")"

                    'Preset buttons finally initialized, also showing presets after last resort
                    PresetsUpdate(PresetsUpdateFunction.RemoveHighlight, -1)
                    PresetsShow()           'forced

                    'set DataTrack to first frequency found
                    If pTable(0) IsNot Nothing Then
                        ' If preset 0 holds a station, it is tuned and its button is highlighted.
                        fmpending = True
                        FMSetProp(hFM, FMPropID.FMPROP_FREQUENCY, pTable.GetFrequency(0))
                        PresetsUpdate(PresetsUpdateFunction.SetHighlight, 0)
                    End If

                    ' Removes the mute that was set when the scan started.
                    ret = FMSetProp(hFM, FMPropID.FMPROP_MUTE, 0)

                    ' save presets and user settings
                    PresetsSave()

                    Dim omenuLedctl As TPictureBox
                    omenuLedctl = FindControl("omenui")
                    omenuLedctl.IImage2 = omenuImg(0)

                    ' The context menu was removed while the scan ran and is restored here. The
                    ' options button image is set back as well.
                    omenu.ContextMenu = CtxMenu
                    ' tmr was stopped for the scan so that squelch, AF and repeat actions could
                    ' not get in the way. It runs again from here.
                    tmr.Enabled = True
                    ' The scan used tmr2; a running sleep timer gets it back.
                    If SleepTimer > 0 Then Me.Tag = "SLEEPTIMER" : tmr2.Enabled = True
                End If
            ElseIf reason = PRCallbackReason.FreqChanged Then
                ' The station just found is stored in the next empty preset. For example, index 14
                ' with 6 buttons per bank gives bank 2, button 2.
                pTable.SetFrequency(ScanPresetIndex, g_frequency)
                Dim block As Integer = ScanPresetIndex \ PresetButtonCount          'button bank 0..
                Dim button As Integer = ScanPresetIndex Mod PresetButtonCount       'button 0..

                'create preset buttons for stations found only
                If block <> PresetBank Then
                    ' When the index moves into a new bank, the display switches to that bank so
                    ' the new button can be seen.
                    PresetBank = block
                    PresetsShow()
                End If
                CreatePresetButton(button, True, "")

                Dim bi As TPictureBox = FindControl("p" & button & "i")
                ' The frequency is divided by 1000 before it is formatted. For example, 101300
                ' becomes 101.3.
                bi.Text = Format(CInt(g_frequency) / 1000, g_FreqFormatMask)
                bi.Text2 = Nothing  'remove station name
                ' A station name is stored only if fnpending was set and PSname.Tag is true.
                ' fnpending is cleared so the next station starts without a name.
                If fnpending > 0 Then
                    fnpending = 0
                    If PSname.Tag Then
                        pTable.SetStationName(ScanPresetIndex, Trim(PSname.Text))
                        bi.Text2 = Trim(PSname.Text)
                    End If
                End If
                ' Finds the next empty slot, then seeks on from the current frequency.
                ScanPresetIndex = pTable.GetEmptyPreset
                fmpending = True
                ret = FMSeek(hFM, FMSeekCmd.FMSeek_Forward)
            ElseIf reason = PRCallbackReason.FreqTuned Then

            ElseIf reason = PRCallbackReason.ProgRefAvail Then
                ' ProgRefAvail waits for the station name: frequency.Tag counts down
                ' ScanWaitTimeout seconds in tmr2 before the scan goes on.
                Me.Tag = "SCANWAITPSNAME"
                frequency.Tag = ScanWaitTimeout
                tmr2.Interval = 1000
                tmr2.Enabled = True

            Else
                ' An unknown reason shows a critical message. The scan does not continue, because
                ' tmr2 is stopped and no seek is issued.
                MsgBox("POWER RADIO PANIC: ScanBand unknown reason=" & reason, vbCritical)
            End If


        Else
            ' If the user answers No, the method returns before any scan state has changed.
            If EarPlugIn = False Then
                ret = MsgBox("Earplug not connected. As it works as antenna, you wont get much. Continue anyway?", vbYesNo Or vbCritical)
                If ret = MsgBoxResult.No Then Exit Sub
            End If
            tmr.Enabled = False

            ' backup PowerRadio.ini, if present, to have it start with defaults same as 0 stations memory after scan
            If IO.File.Exists(app_path & "\PowerRadio.ini") Then
                ' The timestamp in the name gives each scan's backup a separate file, and the
                ' original ini stays in place.
                IO.File.Copy(app_path & "\PowerRadio.ini", app_path & "\PowerRadio_" & Format([Now], "yyyyMMdd_HHmmss") & ".ini")
            End If

            RdsTxt.Left = 0

            'Create all preset buttons
            PresetBank = 0
            ' This bank count is only used while the scan runs. The end of the scan works it out
            ' from the number of stations found.
            PresetBanksCount = 9
            Dim I As Integer
            ' Creates empty buttons for bank 0 only. Buttons in later banks are created as
            ' stations are found.
            For I = 0 To PresetButtonCount - 1
                CreatePresetButton(I, False, "")       'load empty preset
            Next
            omenu.ContextMenu = Nothing

            Dim omenuLbl As Label
            Dim omenuLedctl As TPictureBox

            ' Without an image, the options control is a label that shows "STOP". Otherwise its
            ' LED image is changed.
            If omenuImg(0) Is Nothing Then
                omenuLbl = FindControl("omenuLbl1")
                omenuLbl.Text = "STOP"
            Else
                omenuLedctl = FindControl("omenui")
                omenuLedctl.IImage2 = omenuImg(2)
            End If


            'Preset buttons are off, don't show any station just initialy release
            PresetsUpdate(PresetsUpdateFunction.RemoveHighlight, -1)
            pTable.ClearAllPresets()
            PresetsShow()           'forced

            'Set Band & seek to the very bottom frequency on this band
            ret = FMSetProp(hFM, FMPropID.FMPROP_BAND, g_Band)
            ' The minimum seek RSSI sets how strong a signal must be to stop the seek.
            ret = FMSetProp(hFM, FMPropID.FMPROP_MIN_SEEK_RSSI, g_MinSeekRSSI)
            ' Strategie: sauberer scan beginnen: mute!!
            ret = FMSetProp(hFM, FMPropID.FMPROP_MUTE, 1)
            ret = FMGetProp(hFM, FMPropID.FMPROP_FREQUENCY, freq)

            'Set proper start on bottom
            band = FMbands(g_Band)
            fmpending = True
            ret = FMSetProp(hFM, FMPropID.FMPROP_FREQUENCY, band(1))
            ' Allows two passes before the scan ends (see FreqChangedWithFail). Nonzero fspending also marks
            ' a scan in progress for the timers and preset buttons.
            fspending = 2
            ' Gets the first empty preset after the clear. This is where the first station found
            ' will be stored.
            ScanPresetIndex = pTable.GetEmptyPreset
            fmpending = True
            ret = FMSeek(hFM, FMSeekCmd.FMSeek_Forward)

        End If
    End Sub

    ''' <summary>
    ''' Checks the alternative frequencies in AFtable and moves to the strongest one. A why value of
    ''' 0 (from tmr, counted in ScanAFcount) or 1 starts the scan. It saves the current frequency,
    ''' RSSI and mute state, mutes, and tunes the first nonzero entry. Each FreqTuned call records
    ''' the tuned frequency and its RSSI, then tunes the next entry. When the list runs out, the
    ''' original frequency is added, the entry with the highest RSSI is tuned and the saved mute
    ''' state is restored.
    ''' </summary>
    Private Sub ScanAF(ByVal why As Object)
        Dim dobreak As Boolean = False
        Dim I As Integer
        Dim menuButton As TPictureBox

        Select Case why
            Case 0, 1
                PSname.Text = "AF SCAN"
                PSname.ForeColor = coltable(AppColors.DatapanelStationnameHighlightColor)
                AFtmp = AFtable.Clone
                If AFtmp Is Nothing Then
                    Exit Sub
                End If
                If why = 0 Then
                    ScanAFcount += 1
                End If
                AFscanKind = CInt(why)
                AFtempidx = 0
                ' A value of 10 marks an AF scan in progress. It blocks squelch, the AF trigger
                ' and the preset buttons until it is set to 255 at the end.
                fspending = 10
                ret = FMGetProp(hFM, FMPropID.FMPROP_FREQUENCY, AForigprop)
                ret = FMGetProp(hFM, FMPropID.FMPROP_RSSI, AForigpropRSSI)
                ret = FMGetProp(hFM, FMPropID.FMPROP_MUTE, AForigpropMute)
                ' in Euro manchmal tuning noise again, so mute, tune an get data, unmute
                ret = FMSetProp(hFM, FMPropID.FMPROP_MUTE, 1)
                ' prepare data array
                AFdata = New ArrayList
                ' Tunes the first nonzero entry and returns, and the next FreqTuned call continues
                ' from AFtempidx. If every entry is zero, the scan ends at once with only the
                ' original frequency to pick from.
                While AFtempidx < AFtmp.Length
                    If AFtmp(AFtempidx) > 0 Then
                        ' start tuning it
                        fmpending = True
                        ret = FMSetProp(hFM, FMPropID.FMPROP_FREQUENCY, AFtmp(AFtempidx))
                        Exit Sub
                    End If
                    AFtempidx += 1
                End While
                dobreak = True
            ' FreqTuned follows each tuned alternative. Its RSSI is recorded, then the next
            ' nonzero entry is tuned; zero entries are skipped.
            Case PRCallbackReason.FreqTuned
                FMGetProp(hFM, FMPropID.FMPROP_RSSI, I)
                If loglevel And 1 Then logWrite("SCANAF: f=" & g_frequency & " rssihw=" & I)
                ' Each record is a pair of {frequency, RSSI}.
                AFdata.Add(New Integer() {g_frequency, I})
                AFtempidx += 1
                While AFtempidx < AFtmp.Length
                    If AFtmp(AFtempidx) > 0 Then
                        ' start tuning it
                        fmpending = True
                        ret = FMSetProp(hFM, FMPropID.FMPROP_FREQUENCY, AFtmp(AFtempidx))
                        Exit Sub
                    End If
                    AFtempidx += 1
                End While
                dobreak = True
            Case Else
                dobreak = True
                ' Any other reason breaks into the debugger and then ends the scan.
                Debugger.Break()
        End Select

        If dobreak Then
            PSname.Text = "--------"
            PSname.ForeColor = coltable(AppColors.DatapanelStationnameColor)
            menuButton = FindControl("omenui")
            menuButton.IImage2 = omenuImg(0)

            If loglevel And 1 Then logWrite("SCANAF done.")
            If AFdata IsNot Nothing Then
                fspending = 255        'AF scan done
                AFdata.Add(New Integer() {AForigprop, AForigpropRSSI})
                ' The test uses a strict less-than, so among equal RSSI values the first one
                ' recorded is kept. The original frequency is added last, so it only wins when it
                ' is strictly stronger. For example, {B,35} beats the original {O,35}.
                Dim best = New Integer() {0, 0}
                For Each afEntry As Integer() In AFdata
                    If best(1) < afEntry(1) Then
                        best = afEntry
                    End If
                Next
                fmpending = True
                ' auf best Freq + origmute
                ret = FMSetProp(hFM, FMPropID.FMPROP_FREQUENCY, best(0))
                ret = FMSetProp(hFM, FMPropID.FMPROP_MUTE, AForigpropMute)
                ' The message is shown only when the scan was started with why 1 and no better
                ' frequency was found. It goes through tmr2's MSGBOXASYNC mode and opens 500 ms
                ' later.
                If best(0) = AForigprop AndAlso AFscanKind = 1 Then
                    Me.Tag = "MSGBOXASYNC"
                    msgtxt = "already on best frequency."
                    tmr2.Interval = 500
                    tmr2.Enabled = True
                End If
            End If

        End If
    End Sub

    '################################################################
    ' Volume up
    '################################################################
    Private Sub volUp_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        ' Volume goes up by 6 from 0, 20, 40, 60 and 80, and by 7 from other values. So 0 goes to
        ' 6, 13, then 20: three presses for every 20 units. The result is capped at 100, so 95
        ' becomes 100. btnRepeatWait 3 makes tmr start repeating after three ticks while the
        ' button is held.
        Dim volicon As TPictureBox
        Dim vlolup As Integer
        Dim vl As Integer

        volicon = CType(sender, TPictureBox)
        volicon.IImage2 = VolUpImg(1)
        FMGetProp(hFM, FMPropID.FMPROP_VOLUME, vlolup)

        Select Case vlolup
            Case 0, 20, 40, 60, 80
                vl = vlolup + 6
            Case Else
                vl = vlolup + 7
        End Select

        'in manchen Geräten ist die Lautstaerke von 0 bis 150 einstellbar, deshalb normalisieren von 0 bis 100
        If vl > 100 Then
            vl = 100
        End If

        FMSetProp(hFM, FMPropID.FMPROP_VOLUME, vl)
        UpdateVolumeBars()
        btnRepeatWait = 3
        btnRepeatAction = RepeatAction.REPvolup
    End Sub

    '################################################################
    ' Volume up
    '################################################################
    Private Sub volUp_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim volicon As TPictureBox
        volicon = CType(sender, TPictureBox)
        volicon.IImage2 = VolUpImg(0)
        ' Releasing the button clears the repeat state, so tmr takes no more steps.
        btnRepeatWait = 0
        btnRepeatAction = RepeatAction.REPnothing
    End Sub

    '################################################################
    ' Volume down
    '################################################################
    Private Sub volDown_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim volicon As TPictureBox
        volicon = CType(sender, TPictureBox)
        volicon.IImage2 = VolDownImg(1)
        Dim vloldwn As Integer
        ' This mirrors volume up. Volume goes down by 6 from 6, 26, 46, 66 and 86, and by 7 from
        ' other values, so 20 goes to 13, 6, then 0. The result cannot go below 0, so 3 becomes 0.
        FMGetProp(hFM, FMPropID.FMPROP_VOLUME, vloldwn)
        Select Case vloldwn
            Case 6, 26, 46, 66, 86
                vloldwn -= 6
            Case Else
                vloldwn -= 7
        End Select
        'in manchen Geräten ist die Lautstaerke von 0 bis 150 einstellbar, deshalb normalisieren von 0 bis 100

        If vloldwn < 0 Then
            vloldwn = 0
        End If
        FMSetProp(hFM, FMPropID.FMPROP_VOLUME, vloldwn)
        UpdateVolumeBars()
        btnRepeatWait = 3
        btnRepeatAction = RepeatAction.REPvoldown
    End Sub

    '################################################################
    ' Volume down
    '################################################################
    Private Sub volDown_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim volicon As TPictureBox
        volicon = CType(sender, TPictureBox)
        volicon.IImage2 = VolDownImg(0)
        btnRepeatWait = 0
        btnRepeatAction = RepeatAction.REPnothing
    End Sub

    '################################################################
    ' Preset buttons click events
    '################################################################
    Private Sub preset_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)

        ' switch off buttons when scan is active
        If fspending > 0 Then Exit Sub

        ' set button to pressed (toggling not implemented in FW)
        Dim button As TPictureBox = CType(sender, TPictureBox)
        button.IImage = imgPresetButtonPressed
        ' Refresh repaints the pressed image straight away.
        button.Refresh()
    End Sub

    Private Sub preset_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)

        ' switch off buttons when scan is active
        If fspending > 0 Then Exit Sub

        Dim button As TPictureBox = CType(sender, TPictureBox)

        ' prüfen ob Gestik aktiv
        If GestureKind > 0 Then

            ' If the touch was part of a gesture, the button image is reset and the gesture state
            ' cleared, and nothing is tuned.
            button.IImage = imgPresetButton
            GesturePointBeg = New Point(0, 0)
            GesturePointEnd = New Point(0, 0)
            GestureKind = 0

        Else
            Dim fid As String = Strings.Right(button.Name, button.Name.Length - 1)   ' e.g. 9i
            fid = Strings.Left(fid, fid.Length - 1)                                  ' e.g. 9
            Dim fnr As Integer = CInt(Val(fid))
            ' The preset number comes from the button name and the current bank. For example,
            ' "p3i" in bank 2 with 6 buttons gives 2 × 6 + 3 = 15.
            Dim fnum As Integer = (PresetBank * PresetButtonCount) + fnr

            ' A zero frequency means the preset is empty, so the button goes back to its normal
            ' image. When a station is tuned, the pressed image is left in place here.
            If pTable.GetFrequency(fnum) > 0 Then         'make shure there is a frequency stored in Presets for this button
                fmpending = True
                FMSetProp(hFM, FMPropID.FMPROP_FREQUENCY, pTable.GetFrequency(fnum))
                RdsRegUpdFreq = True        'lets force a RDS update
            Else
                button.IImage = imgPresetButton
                Exit Sub
            End If

        End If

    End Sub

    '############################################################################################################
    '#### power on/off (button) ####
    '############################################################################################################
    Private Sub pwr_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        ' Closing the form is the power-off action. The sleep timer also calls this handler when
        ' it runs out.
        Me.Close()

    End Sub

#End Region

End Class
