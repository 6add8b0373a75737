' Handles the preset keys' context menu, bank switching, the shared in-place TextBox editor and
' several option menus of the radio form, along with construction, logging and the volume and
' signal bars. Preset handlers turn the clicked key's control name and the current PresetBank into
' a slot in pTable, change that slot, and redraw with PresetsShow. Option menus store a context
' string or a key number in TextBox.Tag and show the box. On Enter, TextBox_KeyPress reads that
' Tag to decide how the typed text is applied, and TextboxShow(False) or LostFocus brings the RDS
' labels back. Tuner settings are sent through mPowerRadio.FMSetProp on hFM.
Partial Public Class PowerRadio
    Inherits TControls.TForm

    ''' <summary>
    ''' Adjusts the preset key's menu just before it opens, so the lock entry and the clip-dependent
    ''' entries match the slot and the clipboard at that moment.
    ''' </summary>
    Private Sub CtxPreset_Popup(ByVal sender As Object, ByVal e As System.EventArgs)
        ' While fspending is above zero, the menu is left as it is.
        If fspending > 0 Then Exit Sub
        Dim menu As ContextMenu = sender
        Dim c As Control = menu.SourceControl

        ' The key number comes from the control name: drop the first character, then drop a
        ' trailing "i". For example, "B12i" gives "12i", then "12", and Val turns that into 12.
        Dim n As String = Strings.Right(c.Name, c.Name.Length - 1)
        If Strings.Right(n, 1) = "i" Then
            n = Strings.Left(n, n.Length - 1)
        End If
        Dim btn As Int32 = Val(n)

        ' Slots are numbered across banks. For example, if PresetButtonCount were 6, bank 2 and
        ' key 3 would give slot 15.
        Dim pt As Int32 = PresetBank * PresetButtonCount + btn
        Dim p As Preset = pTable(pt)
        ' An empty slot leaves item 3 with whatever text it had the last time the menu opened.
        If p IsNot Nothing Then
            If p.Locked = True Then
                c.ContextMenu.MenuItems(3).Text = "unlock preset"
            Else
                c.ContextMenu.MenuItems(3).Text = "lock preset"
            End If
        End If
        ' Items 7 and 8 are enabled only while PRclip holds something. The Paste/Insert branch of
        ' CtxPreset_Click depends on this, because it clones PRclip without checking it.
        If PRclip Is Nothing Then
            c.ContextMenu.MenuItems(7).Enabled = False
            c.ContextMenu.MenuItems(8).Enabled = False
        Else
            c.ContextMenu.MenuItems(7).Enabled = True
            c.ContextMenu.MenuItems(8).Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' One handler for the preset key's menu; the item is told by its text (CtxPreset_Popup turns
    ''' "Lock Preset" into "lock/unlock preset"). A cut is pasted once, a copy any number of times.
    ''' The presets reach PowerRadio.ini at power off (PresetsSave).
    ''' </summary>
    Private Sub CtxPreset_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Like the popup handler, this does nothing while fspending is above zero.
        If fspending > 0 Then Exit Sub
        Dim mi As MenuItem = sender
        Dim c As Control = CType(mi.Parent, ContextMenu).SourceControl
        ' The slot is found as in CtxPreset_Popup.
        Dim n As String = Strings.Right(c.Name, c.Name.Length - 1)
        If Strings.Right(n, 1) = "i" Then
            n = Strings.Left(n, n.Length - 1)
        End If
        Dim btn As Int32 = Val(n)
        Dim pt As Int32 = PresetBank * PresetButtonCount + btn

        Select Case UCase(mi.Text)
            Case "STORE STATION"
                ' The slot is filled from what is currently tuned: frequency, trimmed PS name, RDS
                ' PI code and the AF table.
                pTable.SetFrequency(pt, g_frequency)
                pTable.SetStationName(pt, Trim(PSname.Text))
                pTable.SetPI(pt, RdsPI)
                pTable.SetAFlist(pt, AFtable)
            Case "CLEAR PRESET"
                pTable.ClearPreset(pt)
            Case "RENAME"
                ' Enter ends in TextBox_KeyPress, which takes a numeric Tag as the key number.
                TextBox.Mask = Nothing
                ' Exit Sub skips PresetsShow; the name is stored and its key redrawn later, when
                ' Enter is pressed in the text box.
                TextBox.SetText(pTable.GetStationName(pt))
                TextBox.Tag = btn
                TextboxShow(True)
                Exit Sub
            Case "LOCK PRESET", "UNLOCK PRESET"
                ' Toggles the flag. The menu text only chooses this branch; the new value comes
                ' from the slot's current state.
                pTable.SetLockedState(pt, Not pTable.GetLockedState(pt))
            Case "CUT", "COPY"
                ' An empty key leaves an empty clip.
                PRclip = pTable(pt)
                ' The clip is a clone, so later edits to the slot do not change what will be
                ' pasted.
                If PRclip IsNot Nothing Then PRclip = PRclip.Clone()
                PRclipfunc = UCase(mi.Text)
                ' A cut empties the source slot right away; the clip keeps the cloned preset.
                If PRclipfunc = "CUT" Then pTable.ClearPreset(pt)
            Case "PASTE", "INSERT"
                ' Past the end of the table there is nothing to move aside.
                If UCase(mi.Text) = "INSERT" And pt < pTable.Length Then
                    ' Each paste stores its own clone, so two pasted slots never share one Preset
                    ' object.
                    pTable.Insert(pt, PRclip.Clone())
                Else
                    pTable(pt) = PRclip.Clone()
                End If
                ' After a cut has been pasted once the clip is dropped, and the next popup
                ' disables items 7 and 8 again.
                If PRclipfunc = "CUT" Then PRclip = Nothing
            Case "DELETE"
                ' Delete shrinks the table, so a slot past its end is left alone.
                If pt < pTable.Length Then pTable.Delete(pt)
        End Select
        ' Every branch that reaches here redraws the preset keys so they show the changed table.
        PresetsShow()
    End Sub

    ''' <summary>
    ''' Moves to the next bank and wraps around. For example, with PresetBanksCount 3 the banks go
    ''' 0, 1, 2, 0.
    ''' </summary>
    Private Sub presetbanklbl_click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If fspending > 0 Then Exit Sub
        PresetBank += 1
        If PresetBank >= PresetBanksCount Then
            PresetBank = 0
        End If
        PresetsShow()
    End Sub

    ' START: TextBox event handlers ' 
    Private Sub TextboxShow(ByVal visible As Boolean)
        ' Showing the box overlays it across the form's full width on line1 and hides both RDS
        ' labels underneath. Hiding it makes those labels visible again.
        If visible Then
            RdsTxtP.Visible = False
            RdsTxt.Visible = False
            TextBox.BorderStyle = BorderStyle.Fixed3D
            TextBox.Font = New Font("Tahoma", 10, FontStyle.Regular)
            TextBox.BackColor = coltable(AppColors.ControlpanelButtonBackColor)
            TextBox.ForeColor = coltable(AppColors.ControlpanelButtonHighlightColor)
            TextBox.TextAlign = HorizontalAlignment.Center
            TextBox.Left = 0
            TextBox.Top = line1.Top + 2
            TextBox.Width = Me.Width

            ' The existing text is selected so that typing replaces it. The input panel is then
            ' raised with SipShowIM(1).
            TextBox.SelectAll()
            TextBox.Visible = True
            TextBox.Focus()
            TextBox.BringToFront()
            TControls.TPlatform.SipShowIM(1)

        Else
            TextBox.Visible = False
            RdsTxtP.Visible = True
            RdsTxt.Visible = True

        End If
    End Sub

    ''' <summary>
    ''' Opens the editor over the frequency display, copying its font, colours and alignment,
    ''' without using TextboxShow. The RDS labels therefore stay visible, and the "SETFREQUENCY" Tag
    ''' sends Enter to the frequency branch of TextBox_KeyPress.
    ''' </summary>
    Private Sub CtxMenu_EnterFrequency(ByVal sender As Object, _
    ByVal e As System.EventArgs) Handles CtxFrequency_Enter.Click
        TextBox.Mask = Nothing
        TextBox.SetText(frequency.Text)
        TextBox.Tag = "SETFREQUENCY"
        TextBox.Font = frequency.Font
        TextBox.BackColor = frequency.BackColor
        TextBox.ForeColor = frequency.ForeColor
        TextBox.TextAlign = frequency.TextAlign
        TextBox.BorderStyle = BorderStyle.None
        TextBox.Left = frequency.Left + 20
        TextBox.Top = frequency.Top
        TextBox.Width = frequency.Width
        TextBox.Height = frequency.Height

        TextBox.SelectAll()
        TextBox.Visible = True
        TextBox.Focus()
        TextBox.BringToFront()
        TControls.TPlatform.SipShowIM(1)
    End Sub

    Private Sub CtxMenu_TuningStep_Click(ByVal sender As Object, _
    ByVal e As System.EventArgs) Handles CtxMenu_TuningStep50.Click, CtxMenu_TuningStep100.Click
        Dim itm As MenuItem = sender
        ' "50" is checked first; "100" does not contain "50", so each item matches only its own
        ' branch.
        If InStr(itm.Text, "50") > 0 Then
            CtxMenu_TuningStep50.Checked = True
            CtxMenu_TuningStep100.Checked = False
            g_TuneStep = 50
        ElseIf InStr(itm.Text, "100") > 0 Then
            CtxMenu_TuningStep50.Checked = False
            CtxMenu_TuningStep100.Checked = True
            g_TuneStep = 100
        End If
    End Sub

    Public Sub New()
        MyBase.New()

        ' app_path is the folder of the running assembly. It is used for the default log file and
        ' the font file.
        app_path = System.IO.Path.GetDirectoryName( _
        System.Reflection.Assembly.GetExecutingAssembly().Location)
        ' IsCooked is True only when that folder is "\WINDOWS", compared without regard to case.
        If UCase(app_path) = "\WINDOWS" Then IsCooked = True Else IsCooked = False
        Trace.WriteLine(Environment.GetFolderPath(Environment.SpecialFolder.Programs))
        Dim pp As New Text.StringBuilder(255)
        TControls.TPlatform.SHGetSpecialFolderPath(IntPtr.Zero, pp, &H26, 0)
        pf_path = pp.ToString

        ' If reading the registry fails, the exception is ignored and loglevel and logfilename
        ' keep whatever values they had.
        Try
            loglevel = Microsoft.Win32.Registry.GetValue(PRregkey, "LogLevel", "")
            logfilename = Microsoft.Win32.Registry.GetValue(PRregkey, "LogFile", "")
        Catch
        End Try

        ' When logging is on and no LogFile value is set, or it is empty, the log goes to
        ' PowerRadio.log beside the executable.
        If loglevel > 0 Then
            If logfilename Is Nothing Then logfilename = app_path + "\PowerRadio.log"
            If logfilename.Length = 0 Then logfilename = app_path + "\PowerRadio.log"
        End If
        ret = 0
        If loglevel > 0 Then logWrite("New()")


        ' get system PowerState flags
        ' http://msdn.microsoft.com/library/en-us/coredevice/html/wce50lrfsystempowerstateflags.asp
        Dim cePowerState As TControls.TPlatform.PowerState

        Dim sDevName As New System.Text.StringBuilder(260)
        cePowerState = Nothing

        ' sDevName and cePowerState are filled by the call; bit 1 of loglevel logs the raw flags
        ' in hex.
        ret = TControls.TPlatform.GetSystemPowerState(sDevName, sDevName.Capacity, cePowerState)
        If loglevel And 1 Then logWrite("--GetSystemPowerState=0x" + Hex(cePowerState))

        ' checking if we were started by a wakeup event, and
        ' try to set the state to POWER_STATE_UNATTENDED

        If Not ((cePowerState And TControls.TPlatform.PowerState.On) = TControls.TPlatform.PowerState.On) Then
            ' ref: http://msdn.microsoft.com/library/en-us/coredevice/html/wce50lrfsetsystempowerstate.asp
            ret = TControls.TPlatform.SetSystemPowerState(Nothing, &H400000, 0)
            If loglevel And 1 Then
                logWrite("--started from wakeup event (POWER_STATE_UNATTENDED)")
                logWrite("--SetSystemPowerState returned " & ret)
            End If
        End If

        ' The font file is registered before InitializeComponent creates the controls.
        ret = TControls.TPlatform.AddFontResource(app_path + "\digital-7.ttf")
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' loglevel is a set of bits: 32768 sends lines to Trace, 16384 appends them to logfilename,
    ''' and bit 1 enables the power-state messages in New. For example, 49153 turns on both outputs
    ''' and the power-state messages.
    ''' </summary>
    Public Sub logWrite(ByVal txt As String)
        If loglevel = 0 Then Exit Sub
        Dim msg As String
        If (loglevel And 32768) Then
            msg = Format(Now(), "dd.MM.yyyy HH:mm:ss") + " " + txt
            System.Diagnostics.Trace.WriteLine(msg)
        End If
        If (loglevel And 16384) Then
            ' The file is opened in append mode and closed for every line, so each line is on disk
            ' once the call returns.
            logstream = New System.IO.StreamWriter(logfilename, True)
            logstream.WriteLine(Format(Now(), "dd.MM.yyyy HH:mm:ss") + " " + txt)
            logstream.Close()
        End If
    End Sub

    ''' <summary>
    ''' Only Enter does anything here. The upper-cased Tag chooses the setting that receives the
    ''' text; any other Tag is treated as a preset key number.
    ''' </summary>
    Private Sub TextBox_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox.KeyPress
        If e.KeyChar = Chr(13) Then
            Dim context As String = UCase(TextBox.Tag.ToString)
            If context = "SETSCANRSSI" Then
                Try
                    ' Underscores are removed before parsing. Assigning the text converts it
                    ' implicitly, so non-numeric input throws and ends in the "invalid number"
                    ' box.
                    g_MinSeekRSSI = Replace(TextBox.Text, "_", "")
                    CtxMenu_SetRSSI.Text = "Set Sensitivity (" & g_MinSeekRSSI & ")"
                    ret = mPowerRadio.FMSetProp(hFM, mPowerRadio.FMPropID.FMPROP_MIN_SEEK_RSSI, g_MinSeekRSSI)
                Catch ex As Exception
                    MsgBox("invalid number", MsgBoxStyle.Critical)
                End Try
                TextboxShow(False)
            ElseIf context = "SETSQUELCHLEVEL" Then
                Try
                    Dim t As String = Replace(TextBox.Text, "_", "")
                    ' Val does not throw: text it cannot read gives 0, which is shown as OFF.
                    SquelchLevel = Val(t)
                    Ctxmenu_SquelchLevel.Text = "Squelch Level (" & IIf(SquelchLevel = 0, "OFF", SquelchLevel) & ")"
                Catch ex As Exception
                    MsgBox("invalid number", MsgBoxStyle.Critical)
                End Try
                TextboxShow(False)
            ElseIf context = "SETAUTOSCANAFLEVEL" Then
                Try
                    Dim t As String = Replace(TextBox.Text, "_", "")
                    AutoScanAFLevel = Val(t)
                    Ctxmenu_AutoScanAFLevel.Text = "Autoscan AF Level (" & IIf(AutoScanAFLevel = 0, "OFF", AutoScanAFLevel) & ")"
                Catch ex As Exception
                    MsgBox("invalid number", MsgBoxStyle.Critical)
                End Try
                TextboxShow(False)
            ElseIf context = "SETTAVOLUME" Then
                Try
                    Dim t As String = Replace(TextBox.Text, "_", "")
                    ' Empty text stores -1, which means off. A value outside 0–100 only shows a
                    ' message, and the old TAsetVolume stays.
                    If t = "" Then
                        TAsetVolume = -1
                    ElseIf Val(t) >= 0 And Val(t) <= 100 Then
                        TAsetVolume = Val(t)
                    Else
                        MsgBox("allowed values: 0-100 or empty=off", MsgBoxStyle.Critical)
                    End If
                    Ctxmenu_TAvolume.Text = "TA volume (" & IIf(TAsetVolume < 0, "OFF", TAsetVolume) & ")"
                Catch ex As Exception
                    MsgBox("allowed values: 0-100 or empty/off/-1", MsgBoxStyle.Critical)
                End Try
                TextboxShow(False)
            ElseIf context = "SETBANKCOUNT" Then
                ' Anything outside 1–9, including text Val reads as 0, shows a message and leaves
                ' the box open.
                Dim bankCount As Int32 = Val(TextBox.Text)
                If bankCount < 1 Or bankCount > 9 Then
                    MsgBox("allowed values: 1-9", MsgBoxStyle.Critical)
                    Exit Sub
                End If
                Dim c As Boolean = False
                Dim cont As Boolean = True
                ' check for clear
                For i = bankCount * PresetButtonCount To pTable.Length - 1
                    Dim p As Preset = pTable(i)
                    If p IsNot Nothing Then
                        c = True
                    End If
                Next
                If c Then
                    Dim r As Int32 = MsgBox("some presets will be lost, are you sure?", MsgBoxStyle.YesNo Or MsgBoxStyle.Critical)
                    If r = MsgBoxResult.No Then
                        cont = False
                    Else
                        For i = bankCount * PresetButtonCount To pTable.Length - 1
                            pTable.ClearPreset(i)
                        Next
                    End If
                End If
                ' If the user answers No, nothing changes and the text box stays shown.
                If cont Then
                    PresetBanksCount = bankCount
                    ' Falls back to bank 0 when the current bank no longer exists.
                    If PresetBank >= PresetBanksCount Then PresetBank = 0
                    PresetsShow()
                    CtxMenu_SetBankCount.Text = "Number of preset banks (" & PresetBanksCount & ")"
                    TextboxShow(False)
                End If
            ElseIf context = "SETFREQUENCY" Then
                Dim Sfreq As String = TextBox.Text
                ' The regional decimal separator is turned into "." so that Val can read it. The
                ' result is scaled by 1000; for example, "98.5" becomes 98500.
                Sfreq = Replace(Sfreq, RegionalComma, ".")
                Dim f As Int32 = Val(Sfreq) * 1000
                PresetUpdOnCallback = True
                ' FMbands(g_Band) holds the lower and upper limits of the selected band, in the
                ' same units as f.
                Dim bc As Int32() = CType(FMbands(g_Band), Int32())
                If f >= bc(0) And f <= bc(1) Then
                    g_frequency = f
                    ' fipending and fmpending are set before the tuner call, together with
                    ' g_frequency.
                    fipending = True
                    fmpending = True
                    mPowerRadio.FMSetProp(hFM, mPowerRadio.FMPropID.FMPROP_FREQUENCY, f)
                Else
                    MsgBox("Frequency out of range: " + Format(bc(0) / 1000, g_FreqFormatMask) + " - " + Format(bc(1) / 1000, "#00.0"), MsgBoxStyle.Critical)
                End If
                line1.SuspendRender = False
            ElseIf context = "SETSLEEPTIMER" Then
                Try
                    ' Implicit conversion throws on non-numeric text. A value above 0 starts the
                    ' countdown on tmr2 from the current tick count; 0 or less clears the timer.
                    SleepTimer = TextBox.Text
                    If SleepTimer > 0 Then
                        Me.Tag = "SLEEPTIMER"
                        countdown.Visible = True
                        SleepTimerStart = Environment.TickCount
                        tmr2.Interval = 1
                        tmr2.Enabled = True
                    Else
                        CtxMenu_ClearSleepTimer_Click(Nothing, Nothing)
                    End If
                Catch ex As Exception
                    MsgBox("invalid number", MsgBoxStyle.Critical)

                End Try
                TextboxShow(False)
            ElseIf context = "SETSCANWAIT" Then
                Try
                    ScanWaitTimeout = TextBox.Text
                    CtxMenu_ScanWaitTimeout.Text = "Set Scan wait timeout (" & ScanWaitTimeout & ")"
                Catch ex As Exception
                    MsgBox("invalid number", MsgBoxStyle.Critical)

                End Try
                TextboxShow(False)
            ElseIf context = "EXITOPTION" Then
                Try
                    Dim t As Int32 = TextBox.Text
                    ' Only 0, 1 and 2 are stored; any other value keeps the previous option, and
                    ' the menu text shows it.
                    If t < 0 Or t > 2 Then
                        MsgBox("Value not allowed.", MsgBoxStyle.Critical)
                    Else
                        ExitOption = t
                    End If
                    Ctxmenu_ExitOption.Text = "Set Exit Option (" & ExitOption & ")"
                Catch ex As Exception
                    MsgBox("invalid number", MsgBoxStyle.Critical)
                End Try
                TextboxShow(False)
            ElseIf context = "WAKEUPTIMER" Then
                Dim ok As Boolean = True
                Dim t As Date
                Try
                    t = CDate(TextBox.Text)
                Catch ex As Exception
                    ok = False
                    MsgBox("invalid date/time", MsgBoxStyle.Critical)
                End Try
                ' A time that has already passed is rejected, like text that CDate cannot parse.
                If ok AndAlso t < Now Then
                    ok = False
                    MsgBox("cant wake you up in the past", MsgBoxStyle.Critical)
                End If
                If ok Then
                    ' The running assembly's CodeBase is scheduled, and the SYSTEM_TIME is filled
                    ' field by field from the local Date.
                    Dim app As String = System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase
                    Dim st As TControls.TPlatform.SYSTEM_TIME
                    st.wDay = t.Day
                    st.wDayOfWeek = t.DayOfWeek
                    st.wHour = t.Hour
                    st.wMilliseconds = t.Millisecond
                    st.wMinute = t.Minute
                    st.wMonth = t.Month
                    st.wSecond = t.Second
                    st.wYear = t.Year
                    If TControls.TPlatform.CeRunAppAtTime(app, st) Then
                        MsgBox("Wakeup scheduled for " & t & vbCrLf & "DONT forget to plug your earpiece!", MsgBoxStyle.Information)
                    Else
                        MsgBox("failed to add schedule", MsgBoxStyle.Critical)
                    End If
                    ' Runs whether or not scheduling succeeded.
                    CreateCtxWakeuptimerClear()
                End If
                TextboxShow(False)
            Else
                ' The name goes to the key in the bank that is current when Enter is pressed,
                ' using the key number the Rename branch put in Tag.
                pTable.SetStationName(PresetBank * PresetButtonCount + TextBox.Tag, TextBox.Text)
                PresetsShowButton(TextBox.Tag)
                TextboxShow(False)
            End If
        End If
    End Sub

    Private Sub TextBox_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox.LostFocus
        ' The input panel is hidden and pending messages are processed before the editor is
        ' closed.
        TControls.TPlatform.SipShowIM(0) ' hide
        Application.DoEvents()
        TextboxShow(False)
    End Sub

    ' END: TextBox event handlers '

    Private Sub CtxMenu_SetBand_Click(ByVal sender As Object, _
           ByVal e As System.EventArgs) Handles CtxMenu_SetBandCCIR.Click, CtxMenu_SetBandJPN.Click, CtxMenu_SetBandWIDEJPN.Click
        ' The item text chooses the band index: CCIR is 0, Japan is 1, World is 2. That index
        ' selects the FMbands limits used by the frequency entry.
        Dim itm As MenuItem = sender
        If InStr(UCase(itm.Text), "CCIR") > 0 Then
            g_Band = 0
            CtxMenu_SetBandCCIR.Checked = True
            CtxMenu_SetBandJPN.Checked = False
            CtxMenu_SetBandWIDEJPN.Checked = False
        ElseIf InStr(UCase(itm.Text), "JAPAN") > 0 Then
            g_Band = 1
            CtxMenu_SetBandJPN.Checked = True
            CtxMenu_SetBandCCIR.Checked = False
            CtxMenu_SetBandWIDEJPN.Checked = False
        ElseIf InStr(UCase(itm.Text), "WORLD") > 0 Then
            g_Band = 2
            CtxMenu_SetBandWIDEJPN.Checked = True
            CtxMenu_SetBandJPN.Checked = False
            CtxMenu_SetBandCCIR.Checked = False
        End If
        ' Sent even when no text matched, in which case g_Band keeps its earlier value.
        ret = mPowerRadio.FMSetProp(hFM, mPowerRadio.FMPropID.FMPROP_BAND, g_Band)

    End Sub

    Private Sub CtxMenu_ScanBand_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CtxMenu_ScanBand.Click
        ScanBand(0)
    End Sub

    Private Sub CtxMenu_SelectSkin_Click( _
      ByVal sender As Object, ByVal e As System.EventArgs)
        Dim itm As PRMenuItem = sender, mic As PRMenuItem
        ' SelectedSkin first holds the display text so the matching item can be checked, then is
        ' replaced by the skin's path for loading.
        SelectedSkin = itm.Text
        For Each mic In CtxMenu_SkinLoad.MenuItems
            If SelectedSkin = mic.Text Then
                mic.Checked = True
            Else
                mic.Checked = False
            End If
        Next mic
        SelectedSkin = itm.SkinPath
        ' After loading, control formats, preset keys and mode buttons are rebuilt so they take
        ' the new skin's look.
        SkinLoad(SelectedSkin)
        SetFormControlFormat()
        PresetsUpdate(PresetsUpdateFunction.ForceRepaint, -1)
        CreateModeButtons()
        UpdateModeButtons()

    End Sub

    Private Sub UpdateVolumeBars()
        Dim lbl As Control
        Dim curVol As Int32
        mPowerRadio.FMGetProp(hFM, mPowerRadio.FMPropID.FMPROP_VOLUME, curVol)
        ' Maps the volume onto 15 bars. For example, 50 / 6.67 ≈ 7.5, which rounds to 7, and 100
        ' gives 14.99, which rounds to 15.
        Dim volLevel As Int32 = Math.Round(CDbl(curVol / 6.67))
        For i = 1 To 15
            lbl = FindControl("VOL" & i)
            If i <= volLevel Then
                ' arrVolBars holds each bar's state, so BackColor is only set when a bar changes
                ' between on and off.
                If arrVolBars(i) = 0 Then
                    arrVolBars(i) = 1
                    lbl.BackColor = coltable(AppColors.DatapanelVolumebarsHighlightColor)
                End If
            Else
                If arrVolBars(i) = 1 Then
                    arrVolBars(i) = 0
                    lbl.BackColor = coltable(AppColors.DatapanelVolumebarsColor)
                End If
            End If
        Next i
    End Sub

    Private Sub UpdateRSSIbars()
        Dim lbl As Control
        Dim currssi As Int32
        mPowerRadio.FMGetProp(hFM, mPowerRadio.FMPropID.FMPROP_RSSI, currssi)
        ' MaxRSSI is the highest value seen so far, and the bars are scaled to it. For example,
        ' with MaxRSSI 60 a reading of 30 lights 7 bars, and a new peak lights all 15.
        If currssi > MaxRSSI Then MaxRSSI = currssi
        Dim rssiLevel As Int32 = Int(15 * currssi / MaxRSSI)
        For i = 1 To 15
            lbl = FindControl("RSSI" & i)
            If i <= rssiLevel Then
                If arrRssiBars(i) = 0 Then
                    arrRssiBars(i) = 1
                    lbl.BackColor = coltable(AppColors.DatapanelRSSIbarsHighlightColor)
                End If
            Else
                If arrRssiBars(i) = 1 Then
                    arrRssiBars(i) = 0
                    lbl.BackColor = coltable(AppColors.DatapanelRSSIbarsColor)
                End If
            End If

        Next i
        ' The label shows the bar count, not the raw RSSI value.
        RSSIlbl.Text = rssiLevel
    End Sub

End Class
