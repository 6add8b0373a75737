' Sets up the radio form at startup and scales bitmaps for skins. FormLoader works in a fixed
' order. It loads presets and the skin, builds the background, display controls, bars, preset and
' mode buttons, fills every context menu, and reads an optional RDS script command from the
' registry. It then starts the wait thread and the power-notification queue before it opens and
' powers the FM hardware. Only after the device handle is valid does it register the native RDS
' callback, set the menu check marks, start the UI timer and push the current power state through
' PowerNotify. ImageScale resizes a bitmap to an explicit size or by the shared ScaleFactor.
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.IO
Imports Microsoft.Win32
Imports System.Text
Imports TControls
Imports System.Globalization
Imports System.Reflection


Partial Public Class PowerRadio
    Inherits TControls.TForm

#Region "Startup/Shutdown"

    ''' <summary>
    ''' Runs once when the form starts. Each step depends on the state the earlier steps leave
    ''' behind: the skin needs the background control, the bars and buttons need the skin and the
    ''' screen variables, and the hardware calls need the thread and the queue. If the radio device
    ''' cannot be opened, the form closes and everything after that point is skipped.
    ''' </summary>
    Private Sub FormLoader()
        ' Deletes any CurrentStation.png left from an earlier run, so a stale station image is not
        ' picked up before a new one is written.
        If IO.File.Exists(app_path & "\CurrentStation.png") Then IO.File.Delete(app_path & "\CurrentStation.png")
        ' Logging here happens only when the lowest bit of loglevel is set. The same bit test is
        ' used again further down.
        If (loglevel And 1) > 0 Then logWrite("FormLoader()")
        ' Keeps the culture's decimal separator, for example "," on many European locales, so that
        ' later number text can be built or parsed to match.
        RegionalComma = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator

        ' The first of two preset loads. This one runs before any controls exist, and the second
        ' runs with False after the radio is powered on.
        PresetsLoad(True)
        SetSipIcon(TPlatform.SIPINFO_STATE.SIPF_OFF)

        SetScreenVars()
        ' The background picture box covers the whole form. It is created before SkinLoad so the
        ' skin has a control to draw into.
        PRbackground = New TControls.TPictureBox
        PRbackground.Name = "PRbackground"
        With PRbackground
            .Size = New Size(Me.Width, Me.Height)
        End With

        HashControl(PRbackground)

        Me.Controls.Add(PRbackground)
        With PRbackground
            .Location = New Point(0, 0)
        End With
        ' Sends the background behind every other control so the labels and buttons added later
        ' draw on top of it.
        PRbackground.SendToBack()

        SkinLoad(SelectedSkin)

        CreateFormControls()

        ' The RSSI and VOL bars get different position arguments for landscape and portrait. If
        ' they are moved, the values in both branches must be kept in step.
        If Me.Landscape Then
            CreateBarControl("RSSI", 762, 29)
            CreateBarControl("VOL", 782, 29)
        Else
            CreateBarControl("RSSI", 462, 29)
            CreateBarControl("VOL", 462, 107)
        End If

        SetFormControlFormat()
        SetFormPL()
        Me.Refresh()

        ' The button count comes from the skin's row and column settings. For example, 3 rows by 4
        ' columns gives 12.
        PresetButtonCount = PresetButtonRows * PresetButtonCols
        ' Always creates 30 preset buttons, whatever the current layout. Only the first
        ' PresetButtonCount of them are positioned by the next loop.
        For PresetButtonOrd As Integer = 0 To 29
            CreatePresetButton(PresetButtonOrd, False, "")
        Next
        For PresetButtonOrd As Integer = 0 To PresetButtonCount - 1
            SetPresetButtonPL(PresetButtonOrd)
        Next
        Me.Refresh()

        CreateModeButtons()
        Me.Refresh()

        Dim objParentDirectory As New DirectoryInfo(app_path)
        Dim cMenu As PRMenuItem
        ' Lists every Skin_*.ini beside the executable as a menu entry. The display name removes
        ' the 5-character prefix and the 4-character extension. For example, "Skin_Blue.ini" (13
        ' chars) becomes "Blue.ini" after Right(8), and then "Blue" after Left(4).
        For Each f As FileInfo In objParentDirectory.GetFiles("Skin_*.ini")
            Dim s As String = Strings.Right(f.Name, f.Name.Length - 5)
            s = Strings.Left(s, s.Length - 4)
            cMenu = New PRMenuItem
            cMenu.SkinPath = objParentDirectory.FullName & "\" & f.Name
            cMenu.Text = s
            ' The comparison is case-insensitive, so the entry for the skin in use is checked even
            ' if the stored path differs only in case.
            If UCase(app_path & "\" & f.Name) = UCase(SelectedSkin) Then cMenu.Checked = True
            CtxMenu_SkinLoad.MenuItems.Add(cMenu)
            AddHandler cMenu.Click, AddressOf CtxMenu_SelectSkin_Click
        Next

        ' On a cooked install, skins are also listed from the program-files folder. A name already
        ' added from app_path is skipped, so the app_path copy wins when both folders hold the
        ' same skin.
        If IsCooked Then
            objParentDirectory = New DirectoryInfo(pf_path + "\PowerRadio")
            For Each f As FileInfo In objParentDirectory.GetFiles("Skin_*.ini")
                Dim add As Boolean = True
                Dim s As String = Strings.Right(f.Name, f.Name.Length - 5)
                s = Strings.Left(s, s.Length - 4)
                For Each skinItem As PRMenuItem In CtxMenu_SkinLoad.MenuItems
                    If skinItem.Text = s Then
                        add = False
                        Exit For
                    End If
                Next
                If add Then
                    Dim cMenuCooked As New PRMenuItem
                    cMenuCooked.SkinPath = objParentDirectory.FullName & "\" & f.Name
                    cMenuCooked.Text = s
                    ' Here the whole SkinPath is compared with SelectedSkin, so a cooked skin is
                    ' only checked when SelectedSkin points into the program-files folder.
                    If UCase(cMenuCooked.SkinPath) = UCase(SelectedSkin) Then cMenuCooked.Checked = True
                    CtxMenu_SkinLoad.MenuItems.Add(cMenuCooked)
                    AddHandler cMenuCooked.Click, AddressOf CtxMenu_SelectSkin_Click
                End If
            Next
        End If

        ' Placeholder texts stay on screen until the first tuning and RDS data replace them.
        frequency.Text = "WAIT"
        PSname.Text = "LOADING"
        RdsTxt.Text = ""
        RdsTxtP.Text = ""
        coverage.Text = "AREA"
        PTY.Text = "PTY"
        RdsDate.Text = ""
        countdown.Visible = False

        CtxMenu_SetBand.Text = "Select Band"
        CtxMenu_Tuner.MenuItems.Add(CtxMenu_SetBand)
        CtxMenu_SetBandCCIR.Text = "CCIR (87.5-108.0 MHz)"
        CtxMenu_SetBand.MenuItems.Add(CtxMenu_SetBandCCIR)
        CtxMenu_SetBandJPN.Text = "Japan (76.0-91.0 MHz)"
        CtxMenu_SetBand.MenuItems.Add(CtxMenu_SetBandJPN)
        CtxMenu_SetBandWIDEJPN.Text = "World (76.0-108.0 MHz)"
        CtxMenu_SetBand.MenuItems.Add(CtxMenu_SetBandWIDEJPN)

        CtxMenu_TuningStep.Text = "Select tuning step (kHz)"
        CtxMenu_TuningStep50.Text = "50 kHz"
        CtxMenu_TuningStep100.Text = "100 kHz"
        CtxMenu_TuningStep.MenuItems.Add(CtxMenu_TuningStep50)
        CtxMenu_TuningStep.MenuItems.Add(CtxMenu_TuningStep100)
        CtxMenu_Tuner.MenuItems.Add(CtxMenu_TuningStep)

        CtxMenu_SetRSSI.Text = CTXSETRSSITEXT
        CtxMenu_Tuner.MenuItems.Add(CtxMenu_SetRSSI)
        CtxMenu_ScanWaitTimeout.Text = "Set Scan wait timeout (" & ScanWaitTimeout & ")"
        CtxMenu_Tuner.MenuItems.Add(CtxMenu_ScanWaitTimeout)
        CtxMenu_ScanBand.Text = "Scan Band"
        CtxMenu_Tuner.MenuItems.Add(CtxMenu_ScanBand)

        CtxMenu_SkinLoad.Text = "Select Skin"
        Ctxmenu_Layout.MenuItems.Add(CtxMenu_SkinLoad)

        CtxMenu_ShowStationIcons.Text = "Show Station Icons"
        Ctxmenu_Layout.MenuItems.Add(CtxMenu_ShowStationIcons)

        CtxMenu_ShowBattInfo.Text = "Show Battery Info"
        Ctxmenu_Layout.MenuItems.Add(CtxMenu_ShowBattInfo)

        CtxMenu_FullScreen.Text = "Full Screen"
        Ctxmenu_Layout.MenuItems.Add(CtxMenu_FullScreen)

        CtxMenu_SetBankCount.Text = CTXSETBANKCOUNTTEXT
        Ctxmenu_Layout.MenuItems.Add(CtxMenu_SetBankCount)

        CtxMenu_SortPresets.Text = "Sort Presets"
        Ctxmenu_Layout.MenuItems.Add(CtxMenu_SortPresets)

        CtxMenu_SetSleepTimer.Text = "Set Sleep Timer"
        Ctxmenu_Timer.MenuItems.Add(CtxMenu_SetSleepTimer)
        CtxMenu_ClearSleepTimer.Text = "Clear Sleep Timer"
        Ctxmenu_Timer.MenuItems.Add(CtxMenu_ClearSleepTimer)
        CtxMenu_SetWakeupTimer.Text = "Set Wakeup Timer"
        Ctxmenu_Timer.MenuItems.Add(CtxMenu_SetWakeupTimer)
        CtxMenu_ClearWakeupTimer.Text = CTXWAKEUPTIMERCLEAR
        Ctxmenu_Timer.MenuItems.Add(CtxMenu_ClearWakeupTimer)
        ' With no wakeup timers stored, the clear entry is disabled, so it cannot be chosen on an
        ' empty list.
        If WakeupTimers Is Nothing Then CtxMenu_ClearWakeupTimer.Enabled = False

        Ctxmenu_Help.Text = "Help"
        Ctxmenu_Extras.MenuItems.Add(Ctxmenu_Help)
        CtxMenu_SyncRdsDateTime.Text = "Sync RDS Date/Time"
        Ctxmenu_Extras.MenuItems.Add(CtxMenu_SyncRdsDateTime)
        Ctxmenu_RestoreVolume.Text = "Restore last Volume"
        Ctxmenu_Extras.MenuItems.Add(Ctxmenu_RestoreVolume)
        ' A squelch level of 0 is shown as OFF, and any other value is shown as the number.
        Ctxmenu_SquelchLevel.Text = "Squelch Level (" & IIf(SquelchLevel = 0, "OFF", SquelchLevel) & ")"
        Ctxmenu_Extras.MenuItems.Add(Ctxmenu_SquelchLevel)
        Ctxmenu_AutoScanAFLevel.Text = "Autoscan AF Level (" & IIf(AutoScanAFLevel = 0, "OFF", AutoScanAFLevel) & ")"
        Ctxmenu_Extras.MenuItems.Add(Ctxmenu_AutoScanAFLevel)
        ' Any negative TA volume means the feature is off. Zero is a real volume here, unlike the
        ' two settings above.
        Ctxmenu_TAvolume.Text = "TA volume (" & IIf(TAsetVolume < 0, "OFF", TAsetVolume) & ")"
        Ctxmenu_Extras.MenuItems.Add(Ctxmenu_TAvolume)
        Ctxmenu_Extras.MenuItems.Add(Ctxmenu_ExitOption)

        'enable configuration of headset button presses
        Ctxmenu_HeadsetbuttonDoubleAction.Text = "Headsetbutton double tap"
        Ctxmenu_Extras.MenuItems.Add(Ctxmenu_HeadsetbuttonDoubleAction)
        Ctxmenu_HeadsetbuttonLongAction.Text = "Headsetbutton long tap"
        Ctxmenu_Extras.MenuItems.Add(Ctxmenu_HeadsetbuttonLongAction)
        'double tap
        Ctxmenu_HeadsetAction = New TMenuItem
        Ctxmenu_HeadsetAction.Text = "Preset Next"
        Ctxmenu_HeadsetAction.Tag = PRcontrol.PresetNext
        AddHandler Ctxmenu_HeadsetAction.Click, AddressOf Ctxmenu_HeadsetButtonAction_Click
        Ctxmenu_HeadsetbuttonDoubleAction.MenuItems.Add(Ctxmenu_HeadsetAction)
        Ctxmenu_HeadsetAction = New TMenuItem
        Ctxmenu_HeadsetAction.Text = "Preset Next"
        Ctxmenu_HeadsetAction.Tag = PRcontrol.PresetNext
        AddHandler Ctxmenu_HeadsetAction.Click, AddressOf Ctxmenu_HeadsetButtonAction_Click
        Ctxmenu_HeadsetbuttonLongAction.MenuItems.Add(Ctxmenu_HeadsetAction)
        Ctxmenu_HeadsetAction = New TMenuItem
        Ctxmenu_HeadsetAction.Text = "Preset Prev"
        Ctxmenu_HeadsetAction.Tag = PRcontrol.PresetPrev
        AddHandler Ctxmenu_HeadsetAction.Click, AddressOf Ctxmenu_HeadsetButtonAction_Click
        Ctxmenu_HeadsetbuttonDoubleAction.MenuItems.Add(Ctxmenu_HeadsetAction)
        Ctxmenu_HeadsetAction = New TMenuItem
        Ctxmenu_HeadsetAction.Text = "Preset Prev"
        Ctxmenu_HeadsetAction.Tag = PRcontrol.PresetPrev
        AddHandler Ctxmenu_HeadsetAction.Click, AddressOf Ctxmenu_HeadsetButtonAction_Click
        Ctxmenu_HeadsetbuttonLongAction.MenuItems.Add(Ctxmenu_HeadsetAction)
        Ctxmenu_HeadsetAction = New TMenuItem
        Ctxmenu_HeadsetAction.Text = "Seek Fwd"
        Ctxmenu_HeadsetAction.Tag = PRcontrol.SeekFwd
        AddHandler Ctxmenu_HeadsetAction.Click, AddressOf Ctxmenu_HeadsetButtonAction_Click
        Ctxmenu_HeadsetbuttonDoubleAction.MenuItems.Add(Ctxmenu_HeadsetAction)
        Ctxmenu_HeadsetAction = New TMenuItem
        Ctxmenu_HeadsetAction.Text = "Seek Fwd"
        Ctxmenu_HeadsetAction.Tag = PRcontrol.SeekFwd
        AddHandler Ctxmenu_HeadsetAction.Click, AddressOf Ctxmenu_HeadsetButtonAction_Click
        Ctxmenu_HeadsetbuttonLongAction.MenuItems.Add(Ctxmenu_HeadsetAction)
        Ctxmenu_HeadsetAction = New TMenuItem
        Ctxmenu_HeadsetAction.Text = "Seek Rev"
        Ctxmenu_HeadsetAction.Tag = PRcontrol.SeekRev
        AddHandler Ctxmenu_HeadsetAction.Click, AddressOf Ctxmenu_HeadsetButtonAction_Click
        Ctxmenu_HeadsetbuttonDoubleAction.MenuItems.Add(Ctxmenu_HeadsetAction)
        Ctxmenu_HeadsetAction = New TMenuItem
        Ctxmenu_HeadsetAction.Text = "Seek Rev"
        Ctxmenu_HeadsetAction.Tag = PRcontrol.SeekRev
        AddHandler Ctxmenu_HeadsetAction.Click, AddressOf Ctxmenu_HeadsetButtonAction_Click
        Ctxmenu_HeadsetbuttonLongAction.MenuItems.Add(Ctxmenu_HeadsetAction)
        Ctxmenu_HeadsetAction = New TMenuItem
        Ctxmenu_HeadsetAction.Text = "Mute Toggle"
        Ctxmenu_HeadsetAction.Tag = PRcontrol.MuteToggle
        AddHandler Ctxmenu_HeadsetAction.Click, AddressOf Ctxmenu_HeadsetButtonAction_Click
        Ctxmenu_HeadsetbuttonDoubleAction.MenuItems.Add(Ctxmenu_HeadsetAction)
        Ctxmenu_HeadsetAction = New TMenuItem
        Ctxmenu_HeadsetAction.Text = "Mute Toggle"
        Ctxmenu_HeadsetAction.Tag = PRcontrol.MuteToggle
        AddHandler Ctxmenu_HeadsetAction.Click, AddressOf Ctxmenu_HeadsetButtonAction_Click
        Ctxmenu_HeadsetbuttonLongAction.MenuItems.Add(Ctxmenu_HeadsetAction)
        Ctxmenu_HeadsetAction = New TMenuItem
        Ctxmenu_HeadsetAction.Text = "Audio Path Toggle"
        Ctxmenu_HeadsetAction.Tag = PRcontrol.AudioPathToggle
        AddHandler Ctxmenu_HeadsetAction.Click, AddressOf Ctxmenu_HeadsetButtonAction_Click
        Ctxmenu_HeadsetbuttonDoubleAction.MenuItems.Add(Ctxmenu_HeadsetAction)
        Ctxmenu_HeadsetAction = New TMenuItem
        Ctxmenu_HeadsetAction.Text = "Audio Path Toggle"
        Ctxmenu_HeadsetAction.Tag = PRcontrol.AudioPathToggle
        AddHandler Ctxmenu_HeadsetAction.Click, AddressOf Ctxmenu_HeadsetButtonAction_Click
        Ctxmenu_HeadsetbuttonLongAction.MenuItems.Add(Ctxmenu_HeadsetAction)
        Ctxmenu_HeadsetAction = New TMenuItem
        Ctxmenu_HeadsetAction.Text = "Power Off"
        Ctxmenu_HeadsetAction.Tag = PRcontrol.PowerOff
        AddHandler Ctxmenu_HeadsetAction.Click, AddressOf Ctxmenu_HeadsetButtonAction_Click
        Ctxmenu_HeadsetbuttonDoubleAction.MenuItems.Add(Ctxmenu_HeadsetAction)
        Ctxmenu_HeadsetAction = New TMenuItem
        Ctxmenu_HeadsetAction.Text = "Power Off"
        Ctxmenu_HeadsetAction.Tag = PRcontrol.PowerOff
        AddHandler Ctxmenu_HeadsetAction.Click, AddressOf Ctxmenu_HeadsetButtonAction_Click
        Ctxmenu_HeadsetbuttonLongAction.MenuItems.Add(Ctxmenu_HeadsetAction)


        ' The top-level menu is put together only after its submenus are filled. It is then
        ' attached to omenu, and the frequency display gets its own one-item menu.
        CtxMenu_Tuner.Text = "Tuner"
        CtxMenu.MenuItems.Add(CtxMenu_Tuner)
        Ctxmenu_Layout.Text = "Layout"
        CtxMenu.MenuItems.Add(Ctxmenu_Layout)
        Ctxmenu_Timer.Text = "Timer"
        CtxMenu.MenuItems.Add(Ctxmenu_Timer)
        Ctxmenu_Extras.Text = "Extras"
        CtxMenu.MenuItems.Add(Ctxmenu_Extras)
        CtxMenu_TuneAF.Text = "Tune alternate frequency"
        CtxMenu.MenuItems.Add(CtxMenu_TuneAF)
        CtxMenu_About.Text = "About"
        CtxMenu.MenuItems.Add(CtxMenu_About)
        omenu.ContextMenu = CtxMenu

        CtxFrequency.MenuItems.Add(CtxFrequency_Enter)
        CtxFrequency_Enter.Text = "enter frequency"
        frequency.ContextMenu = CtxFrequency

        CreateCtxWakeuptimerClear()

        'eval any RDS script in registry
        Dim tmps As String = Registry.GetValue(PRregkey, "OnRdsDataChange", "")
        ' Splits the registry command into a program name and parameters at the first space
        ' outside double quotes, so a quoted path with spaces stays whole. For example, "run.exe
        ' -x" (length 10) finds the space at i=8, giving name "run.exe" and parameters Right(2) =
        ' "-x".
        If tmps IsNot Nothing AndAlso tmps.Length > 0 Then
            Dim quote As Boolean = False
            Dim f As Integer = 0
            For i As Integer = 1 To tmps.Length
                Select Case Mid(tmps, i, 1)
                    Case """"
                        quote = Not quote
                    Case " "
                        If Not quote Then
                            f = i
                            Exit For
                        End If
                End Select
            Next
            ' If there is no unquoted space, f becomes length+1, so the whole string is the name
            ' and RdsScriptPar is left as it was. The same happens when the only space is the last
            ' character, because f equals the length.
            If f = 0 Then f = tmps.Length + 1
            RdsScriptName = Strings.Left(tmps, f - 1)
            If f < tmps.Length Then RdsScriptPar = Strings.Right(tmps, tmps.Length - f)
        End If

        ' The assembly's display name has the form "Name, Version=a.b.c.d, Culture=..., ...". The
        ' second comma field is split at "=" to keep just the version number.
        Dim PRfullname As String = Reflection.Assembly.GetExecutingAssembly.GetName.ToString
        Dim PRbaselist() As String = Split(PRfullname, ",")
        Dim PRversionlist() As String = Split(PRbaselist(1), "=")
        PRversion = PRversionlist(1)

        'create event
        m_evtQuit = TPlatform.CreateEvent(0, True, False, Nothing)

        'start RDS support using separate thread
        m_th = New Thread(AddressOf WaitThreadProc)

        'setup power monitor queue
        Dim qi As New TPlatform.MSGQUEUEOPTIONS
        qi.Initialize()
        m_hQueue = TPlatform.CreateMsgQueue("PowerRadioQueue", qi)
        ' The queue is created and registered for power notifications before m_th starts, so
        ' m_hQueue and m_evtQuit already exist when WaitThreadProc runs.
        TPlatform.RequestPowerNotifications(m_hQueue, 1)

        'start thread now
        m_th.Start()

        'create the callback for RDS stuff
        RdsCBptr = AddressOf RdsCallback

        ' RdsCBptr is held outside this method, so the delegate stays reachable while native code
        ' calls back through it after RdsRegisterCallback.
        GC.KeepAlive(RdsCBptr)

        ' A zero handle means the device could not be opened. In that case the form closes here,
        ' after the wait thread has already been started, and no hardware call is made.
        hFM = RdsInit() 'opens FM radio device
        If hFM = 0 Then
            MsgBox("Failed to open FM radio hardware." & vbCrLf & vbCrLf & "Usually, this means that your device is not supported by Power Radio / GFMAPI." & vbCrLf & vbCrLf & "Please see the support threads on xda-developers.com for ongoing developments.", MsgBoxStyle.Critical)
            Me.Close()
            Exit Sub
        End If


        ' Powers the tuner on in the band that was loaded earlier. The return code is stored but
        ' not checked.
        ret = FMPowerOn(hFM, -1, g_Band)

        'load and/or select our presets
        PresetsLoad(False)

        UpdateModeButtons()

        'route RDS info through callback (this is native VB callback to GFMAPI in MCT.dll that triggers our thread above.)
        RdsRegisterCallback(RdsCBptr)

        'set current RDS log level to C/API code so it can start filtering
        RdsSetLogLevel(loglevel)

        'set the mark on the appropriate seek RSSI level
        Dim mft As MenuItem
        ' Checks only the RSSI entry whose text equals g_MinSeekRSSI and unchecks all the others.
        ' This is a VB comparison between the stored value and the menu text.
        For Each mft In CtxMenu_SetRSSI.MenuItems
            If g_MinSeekRSSI = mft.Text Then mft.Checked = True Else mft.Checked = False
        Next

        'set the mark on the appropriate BAND
        Select Case g_Band
            Case mPowerRadio.FMRadioBand.FMBAND_CCIR
                CtxMenu_SetBandCCIR.Checked = True
                CtxMenu_SetBandJPN.Checked = False
                CtxMenu_SetBandWIDEJPN.Checked = False
            Case mPowerRadio.FMRadioBand.FMBAND_JAPAN
                CtxMenu_SetBandJPN.Checked = True
                CtxMenu_SetBandCCIR.Checked = False
                CtxMenu_SetBandWIDEJPN.Checked = False
            Case mPowerRadio.FMRadioBand.FMBAND_WIDEJPN
                CtxMenu_SetBandWIDEJPN.Checked = True
                CtxMenu_SetBandJPN.Checked = False
                CtxMenu_SetBandCCIR.Checked = False
        End Select

        'set the mark on the RDS date/time sync
        If SyncRdsDateTime = 1 Then CtxMenu_SyncRdsDateTime.Checked = True Else CtxMenu_SyncRdsDateTime.Checked = False
        'set the mark on the showstationicons menuItem
        If ShowStationIcons = 1 Then CtxMenu_ShowStationIcons.Checked = True Else CtxMenu_ShowStationIcons.Checked = False
        'set the mark on the showbattinfo menuItem and toggle the batt controls.
        If ShowBattInfo = 1 Then CtxMenu_ShowBattInfo.Checked = True : BattStatus.Visible = True Else CtxMenu_ShowBattInfo.Checked = False : BattStatus.Visible = False
        'set the mark on the fullscreen Menuitem
        If FullScreen = 1 Then CtxMenu_FullScreen.Checked = True Else CtxMenu_FullScreen.Checked = False

        'enable timer
        tmr.Interval = TMRINTERVAL
        ' The UI timer starts only on the successful path, after the hardware and callback setup.
        tmr.Enabled = True

        'get powerstate
        Dim sBuilder As New StringBuilder(260)
        Dim pState As New TPlatform.PowerState
        ' Reads the current system power state and passes it to PowerNotify as a transition event,
        ' so the form starts from the same state that later queue notifications would report.
        ret = TPlatform.GetSystemPowerState(sBuilder, sBuilder.Capacity, pState)
        PowerNotify(TPlatform.PowerEventType.PBT_TRANSITION, pState)
        If (loglevel And 1) > 0 Then logWrite("--GetSystemPowerState=0x" & Hex(pState))

        ' If loading leaves no presets, the user can scan the whole band. Declining starts a
        ' forward seek instead, with fmpending set so the result is expected.
        If pTable.Length = 0 Then
            Dim answer As Integer = MsgBox("no presets found, would like to run a scan?", MsgBoxStyle.Information + MsgBoxStyle.YesNo)
            If answer = vbYes Then
                ScanBand(0)
            Else
                fmpending = True
                ret = FMSeek(hFM, mPowerRadio.FMSeekCmd.FMSeek_Forward)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the input bitmap itself when no size is given and scaling is off or ScaleFactor is
    ''' 1. Otherwise it returns a new bitmap, and the caller owns it.
    ''' </summary>
    Public Function ImageScale(ByVal bmp As Bitmap, Optional ByVal width As Integer = 0, Optional ByVal height As Integer = 0) As Object
        Dim bmpn As Bitmap

        If width = 0 And height = 0 Then
            'no width/height provided, use the scalefactor if value and if settings allow it
            If ScaleFactor = 1 Or Not ScaleImages Then Return bmp
            ' The size comes from ScaleFactor. For example, a 100x50 image with a factor of 1.5
            ' becomes 150x75, and CInt rounds any fractional pixels.
            bmpn = New Bitmap(CInt(bmp.Width * ScaleFactor), CInt(bmp.Height * ScaleFactor))
        Else
            'create an empty bmp with given width/height
            bmpn = New Bitmap(width, height)
        End If
        Dim gr As Graphics = Graphics.FromImage(bmpn)
        ' Stretches the whole source rectangle onto the whole target, so a given width and height
        ' can change the aspect ratio.
        gr.DrawImage(bmp, New Rectangle(0, 0, bmpn.Width, bmpn.Height), New Rectangle(0, 0, bmp.Width, bmp.Height), GraphicsUnit.Pixel)
        gr.Dispose()

        Return bmpn
    End Function
#End Region

End Class
