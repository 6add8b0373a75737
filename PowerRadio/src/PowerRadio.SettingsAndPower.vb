' Part of the radio's main form that handles settings menus, power and headset-button
' notifications, mode-button images and the About and Help screens. Most settings menus only
' prepare the shared TextBox with a mask, a starting value and a Tag string naming the setting,
' then show it. WaitThreadProc runs on a worker thread and polls a platform message queue until
' m_evtQuit is signaled. It hands each message to PowerNotify on the form's thread through Invoke.
' PowerNotify either starts or stops background work on power changes, or runs a headset-button
' action that changes the driver, the shared fields apath, amute, ablend and amono, the registry
' and the button images.
Imports System.Threading
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal
Imports System.Globalization
Imports Microsoft.Win32
Imports TControls

Partial Public Class PowerRadio
    Inherits TControls.TForm

    ''' <summary>
    ''' One handler serves eight menu items and tells them apart only by keywords in the upper-cased
    ''' caption. Changing a caption can therefore send it to a different branch, or to the error
    ''' branch.
    ''' </summary>
    Private Sub CtxMenu_Textbox(ByVal sender As Object, ByVal e As System.EventArgs) Handles _
        Ctxmenu_TAvolume.Click, Ctxmenu_AutoScanAFLevel.Click, CtxMenu_SetSleepTimer.Click, CtxMenu_SetBankCount.Click, _
        Ctxmenu_SquelchLevel.Click, CtxMenu_SetRSSI.Click, Ctxmenu_ExitOption.Click, CtxMenu_ScanWaitTimeout.Click

        Dim Mnu As Windows.Forms.MenuItem = CType(sender, Windows.Forms.MenuItem)
        Dim MnuText As String = UCase(Mnu.Text)
        ' Branches are tested in order and the first InStr match wins. "TA" is tested last so that
        ' a caption that also contains one of the earlier keywords takes that earlier branch.
        If InStr(MnuText, "SCAN WAIT") > 0 Then
            TextBox.Mask = "#"
            TextBox.SetText(ScanWaitTimeout)
            TextBox.Tag = "SETSCANWAIT"

        ElseIf InStr(MnuText, "SENSITIVITY") > 0 Then
            TextBox.Mask = "##"
            TextBox.SetText(g_MinSeekRSSI)
            TextBox.Tag = "SETSCANRSSI"

        ElseIf InStr(MnuText, "BANK") > 0 Then
            TextBox.Mask = "#"
            TextBox.SetText(PresetBanksCount)
            TextBox.Tag = "SETBANKCOUNT"

        ElseIf InStr(MnuText, "SLEEP") > 0 Then
            ' The sleep timer entry is the only one here that clears the mask, so its text is not
            ' restricted by a pattern.
            TextBox.Mask = Nothing
            TextBox.SetText(SleepTimer)
            TextBox.Tag = "SETSLEEPTIMER"

        ElseIf InStr(MnuText, "EXIT OPTION") > 0 Then
            TextBox.Mask = "#"
            TextBox.SetText(ExitOption)
            TextBox.Tag = "EXITOPTION"

        ElseIf InStr(MnuText, "SQUELCH") > 0 Then
            TextBox.Mask = "&##"
            TextBox.SetText(SquelchLevel)
            TextBox.Tag = "SETSQUELCHLEVEL"

        ElseIf InStr(MnuText, "AUTOSCAN") > 0 Then
            TextBox.Mask = "##"
            TextBox.SetText(AutoScanAFLevel)
            TextBox.Tag = "SETAUTOSCANAFLEVEL"

        ElseIf InStr(MnuText, "TA") > 0 Then
            TextBox.Mask = "###"

            ' A negative TAsetVolume is shown as an empty field rather than as the number.
            If TAsetVolume < 0 Then
                TextBox.SetText("")
            Else
                TextBox.SetText(TAsetVolume)
            End If

            TextBox.Tag = "SETTAVOLUME"

        Else
            MsgBox("Houston ... unknown textbox event: " & Mnu.Text, MsgBoxStyle.Critical)
            ' Returning here skips TextboxShow, so an unrecognised caption never opens the entry
            ' box.
            Exit Sub
        End If
        ' Reached only after a branch has set the mask, the starting text and the Tag together.
        TextboxShow(True)
    End Sub

    ''' <summary>
    ''' Prefills tomorrow at the current time, in the current culture's date order and separators
    ''' with two digits for each part ("M/d/yyyy" is written as "MM/dd/yy"), so the prefilled text
    ''' lines up with the mask; with "/" and ":" the mask is "##/##/## ##:##".
    ''' </summary>
    Private Sub Ctxmenu_WakeupTimer_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CtxMenu_SetWakeupTimer.Click
        ' grab component parts of date/time strings
        Dim stime As DateTime = Now()
        Dim DateSeparator As String = CultureInfo.CurrentCulture.DateTimeFormat.DateSeparator
        Dim TimeSeparator As String = CultureInfo.CurrentCulture.DateTimeFormat.TimeSeparator

        ' add one day to current time
        stime = DateAdd(DateInterval.Day, 1, stime)
        ' The regex turns every run of d, M or y into exactly two letters, for example
        ' "dd.MM.yyyy" becomes "dd.MM.yy". The time is appended as 24-hour " HH:mm", which matches
        ' the two-digit time groups in the mask.
        Dim stimestr As String = Format(stime, RegularExpressions.Regex.Replace(CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern, "([dMy])\1*", "$1$1") & " HH:mm")

        TextBox.Tag = "WAKEUPTIMER"
        ' The mask is built from the culture's own separators, so the prefilled text and the mask
        ' keep the same character positions.
        TextBox.Mask = "##" + DateSeparator + "##" + DateSeparator + "## ##" + TimeSeparator + "##"
        TextBox.SetText(stimestr)
        TextboxShow(True)
    End Sub

    ''' <summary>
    ''' Keeps the RGB bits, inverts each of them, then forces alpha to fully opaque. For example,
    ''' opaque red gives RGB 0x00FFFF, which is cyan with alpha 0xFF. The literal &amp;HFF000000 is
    ''' a negative Integer in VB, so Or sets only the top byte.
    ''' </summary>
    Public Function ComplementaryColor(ByVal c As Color) As Color
        Dim argb As Integer = c.ToArgb()
        argb = argb And &HFFFFFF
        argb = argb Xor &HFFFFFF
        argb = &HFF000000 Or argb

        Return Color.FromArgb(argb)
    End Function

    ''' <summary>
    ''' Reads four properties from the driver into the shared fields, then picks image index 2 or 0
    ''' for each button. The stereo button is reversed: a mono value of 0 shows StereoImg(0), while
    ''' the other buttons show index 2 for a value of 0.
    ''' </summary>
    Private Sub UpdateModeButtons()
        mPowerRadio.FMGetProp(hFM, FMPropID.FMPROP_AUDIOPATH, apath)
        CType(Me.FindControl("AudioPathi"), TControls.TPictureBox).IImage2 = _
            CType(IIf(apath = 0, AudioPathImg(2), AudioPathImg(0)), Microsoft.Drawing.IImage)
        mPowerRadio.FMGetProp(hFM, FMPropID.FMPROP_MUTE, amute)
        CType(Me.FindControl("AudioMutei"), TControls.TPictureBox).IImage2 = _
            CType(IIf(amute = 0, AudioMuteImg(2), AudioMuteImg(0)), Microsoft.Drawing.IImage)
        mPowerRadio.FMGetProp(hFM, FMPropID.FMPROP_STEREOBLEND, ablend)
        CType(Me.FindControl("Blendi"), TControls.TPictureBox).IImage2 = _
            CType(IIf(ablend = 0, BlendImg(2), BlendImg(0)), Microsoft.Drawing.IImage)
        mPowerRadio.FMGetProp(hFM, FMPropID.FMPROP_MONO, amono)
        CType(Me.FindControl("Stereoi"), TControls.TPictureBox).IImage2 = _
            CType(IIf(amono = 0, StereoImg(0), StereoImg(2)), Microsoft.Drawing.IImage)
    End Sub

    ''' <summary>
    ''' Runs on the form's thread because WaitThreadProc calls it through Invoke. msg selects
    ''' between a power-state change and a headset-button code carried in flgs.
    ''' </summary>
    Private Sub PowerNotify(ByVal msg As TControls.TPlatform.PowerEventType, ByVal flgs As TControls.TPlatform.PowerState)
        ' check the flag bits we're interested in
        If loglevel And 1 Then LogWrite("PowerNotify msg=" & msg & " flags=0x" & Hex(flgs))

        ' While fspending is nonzero, every notification is dropped, including button presses.
        If fspending <> 0 Then Exit Sub

        Select Case msg
            ' Any nonzero msg is treated as a power-state change; msg 0 falls to the
            ' headset-button branch.
            Case Is <> 0
                ' POWER_STATE_ON
                Dim IsOn As Boolean = (flgs And TControls.TPlatform.PowerState.On) > 0

                ' Acts only on a change of state. Powering on while the timer is off restarts the
                ' background work. Powering off while the timer is on stops it and requests
                ' suspend. Repeated notifications of the same state do nothing.
                If (IsOn And tmr.Enabled = False) Then
                    If loglevel And 1 Then LogWrite("enable background proc")
                    tmr.Enabled = True
                    mPowerRadio.RdsEnableEvents(1)
                    PRCallback(PRCallbackReason.FreqRefresh)
                    ' Records when the device came on; the headset branch compares this against
                    ' 5000 ms below.
                    i = System.Environment.TickCount
                ElseIf (IsOn = False And tmr.Enabled = True) Then
                    If loglevel And 1 Then LogWrite("disable background proc")
                    mPowerRadio.RdsEnableEvents(0)
                    tmr.Enabled = False
                    ' POWER_STATE_SUSPEND
                    ret = TControls.TPlatform.SetSystemPowerState(Nothing, TControls.TPlatform.PowerState.Suspend, 0)
                End If

            Case Else
                ' map headset buttons to their configured actions
                Select Case flgs
                    ' Codes 2 and 3 are replaced by the action number stored in the matching menu
                    ' item's Tag. Those Tags must hold codes that the next Select handles.
                    Case 2 ' double press
                        flgs = CType(Ctxmenu_HeadsetbuttonDoubleAction.Tag, Integer)
                    Case 3 ' long press
                        flgs = CType(Ctxmenu_HeadsetbuttonLongAction.Tag, Integer)
                End Select

                ' process headset buttons here because they WONT WORK on PowerStateChange() ...
                Select Case flgs
                    Case 5
                        ' display next preset
                        Dim pNext As Preset = pTable.GetNext(lastPreset)
                        ' When the table has no next preset, nothing is tuned.
                        If pNext IsNot Nothing Then
                            PresetUpdOnCallback = True
                            g_frequency = pNext.Frequency
                            ' The callback flags are set before the frequency is sent to the
                            ' driver.
                            fmpending = True
                            mPowerRadio.FMSetProp(hFM, FMPropID.FMPROP_FREQUENCY, g_frequency)
                        End If

                    Case 4
                        ' display previous preset
                        Dim pPrev As Preset = pTable.GetPrevious(lastPreset)
                        ' When the table has no previous preset, nothing is tuned.
                        If pPrev IsNot Nothing Then
                            PresetUpdOnCallback = True
                            g_frequency = pPrev.Frequency
                            fmpending = True
                            mPowerRadio.FMSetProp(hFM, FMPropID.FMPROP_FREQUENCY, g_frequency)
                        End If

                    Case 6
                        ' seek up
                        Dim pb As TControls.TPictureBox = CType(Me.FindControl("fSearchFwdi"), TControls.TPictureBox)
                        ' The seek is run by calling the button's own down and up handlers in turn
                        ' with no event arguments, so it follows the same path as a tap on the
                        ' screen.
                        CtlButton_MouseDown(pb, Nothing)
                        CtlButton_MouseUp(pb, Nothing)

                    Case 7
                        ' seek down
                        Dim pb As TControls.TPictureBox = CType(Me.FindControl("fSearchBacki"), TControls.TPictureBox)
                        CtlButton_MouseDown(pb, Nothing)
                        CtlButton_MouseUp(pb, Nothing)

                    Case 8
                        ' mute on
                        Dim pb As TControls.TPictureBox = CType(Me.FindControl("AudioMutei"), TControls.TPictureBox)
                        ' Mute is written, then read back into amute. The read-back value, not the
                        ' requested one, is saved to the registry and drives the image.
                        ret = mPowerRadio.FMSetProp(hFM, FMPropID.FMPROP_MUTE, 1)
                        ret = mPowerRadio.FMGetProp(hFM, FMPropID.FMPROP_MUTE, amute)
                        Registry.SetValue(PRregkey, "Mute", CStr(amute), RegistryValueKind.String)
                        pb.IImage2 = CType(IIf(amute = 0, AudioMuteImg(2), AudioMuteImg(0)), Microsoft.Drawing.IImage)

                    Case 9
                        ' mute off
                        Dim pb As TControls.TPictureBox = CType(Me.FindControl("AudioMutei"), TControls.TPictureBox)
                        ret = mPowerRadio.FMSetProp(hFM, FMPropID.FMPROP_MUTE, 0)
                        ret = mPowerRadio.FMGetProp(hFM, FMPropID.FMPROP_MUTE, amute)
                        Registry.SetValue(PRregkey, "Mute", CStr(amute), RegistryValueKind.String)
                        pb.IImage2 = CType(IIf(amute = 0, AudioMuteImg(2), AudioMuteImg(0)), Microsoft.Drawing.IImage)

                    Case 10
                        ' toggle mute
                        Dim pb As TControls.TPictureBox = CType(Me.FindControl("AudioMutei"), TControls.TPictureBox)
                        ' This toggle works from the cached amute rather than reading the driver
                        ' first: any nonzero value becomes 0 and 0 becomes 1. The result is then
                        ' read back.
                        ret = mPowerRadio.FMSetProp(hFM, FMPropID.FMPROP_MUTE, CInt(IIf(amute, 0, 1)))
                        ret = mPowerRadio.FMGetProp(hFM, FMPropID.FMPROP_MUTE, amute)
                        Registry.SetValue(PRregkey, "Mute", CStr(amute), RegistryValueKind.String)
                        pb.IImage2 = CType(IIf(amute = 0, AudioMuteImg(2), AudioMuteImg(0)), Microsoft.Drawing.IImage)

                    Case 11
                        Dim pb As TControls.TPictureBox = CType(Me.FindControl("AudioPathi"), TControls.TPictureBox)
                        ' Unlike the mute cases, the path is saved and drawn from the value set
                        ' here without reading it back from the driver.
                        apath = 1
                        ret = mPowerRadio.FMSetProp(hFM, FMPropID.FMPROP_AUDIOPATH, apath)
                        Registry.SetValue(PRregkey, "AudioPath", CStr(apath), RegistryValueKind.String)
                        pb.IImage2 = CType(IIf(apath = 0, AudioPathImg(2), AudioPathImg(0)), Microsoft.Drawing.IImage)

                    Case 12
                        Dim pb As TControls.TPictureBox = CType(Me.FindControl("AudioPathi"), TControls.TPictureBox)
                        apath = 0
                        ret = mPowerRadio.FMSetProp(hFM, FMPropID.FMPROP_AUDIOPATH, apath)
                        Registry.SetValue(PRregkey, "AudioPath", CStr(apath), RegistryValueKind.String)
                        pb.IImage2 = CType(IIf(apath = 0, AudioPathImg(2), AudioPathImg(0)), Microsoft.Drawing.IImage)

                    Case 13
                        Dim pb As TControls.TPictureBox = CType(Me.FindControl("AudioPathi"), TControls.TPictureBox)
                        ' toggle (can't use !apath due to complement)
                        ret = mPowerRadio.FMGetProp(hFM, FMPropID.FMPROP_AUDIOPATH, apath)
                        ' The fresh read-back decides the toggle: 0 becomes 1 and any nonzero
                        ' value becomes 0.
                        apath = CInt(IIf(apath = 0, 1, 0))
                        ret = mPowerRadio.FMSetProp(hFM, FMPropID.FMPROP_AUDIOPATH, apath)
                        Registry.SetValue(PRregkey, "AudioPath", CStr(apath), RegistryValueKind.String)
                        pb.IImage2 = CType(IIf(apath = 0, AudioPathImg(2), AudioPathImg(0)), Microsoft.Drawing.IImage)

                    Case 14
                        Dim pb As TControls.TPictureBox = CType(Me.FindControl("Blendi"), TControls.TPictureBox)
                        ' Blend off, blend on and blend toggle each read the driver value back
                        ' into ablend before saving and drawing it.
                        ret = mPowerRadio.FMSetProp(hFM, FMPropID.FMPROP_STEREOBLEND, 0)
                        ret = mPowerRadio.FMGetProp(hFM, FMPropID.FMPROP_STEREOBLEND, ablend)
                        Registry.SetValue(PRregkey, "Blend", CStr(ablend), RegistryValueKind.String)
                        pb.IImage2 = CType(IIf(ablend = 0, BlendImg(2), BlendImg(0)), Microsoft.Drawing.IImage)

                    Case 15
                        Dim pb As TControls.TPictureBox = CType(Me.FindControl("Blendi"), TControls.TPictureBox)
                        ret = mPowerRadio.FMSetProp(hFM, FMPropID.FMPROP_STEREOBLEND, 1)
                        ret = mPowerRadio.FMGetProp(hFM, FMPropID.FMPROP_STEREOBLEND, ablend)
                        Registry.SetValue(PRregkey, "Blend", CStr(ablend), RegistryValueKind.String)
                        pb.IImage2 = CType(IIf(ablend = 0, BlendImg(2), BlendImg(0)), Microsoft.Drawing.IImage)

                    Case 16
                        Dim pb As TControls.TPictureBox = CType(Me.FindControl("Blendi"), TControls.TPictureBox)
                        ' The toggle works from the cached ablend; the read-back then corrects the
                        ' field.
                        ret = mPowerRadio.FMSetProp(hFM, FMPropID.FMPROP_STEREOBLEND, CInt(IIf(ablend = 0, 1, 0)))
                        ret = mPowerRadio.FMGetProp(hFM, FMPropID.FMPROP_STEREOBLEND, ablend)
                        Registry.SetValue(PRregkey, "Blend", CStr(ablend), RegistryValueKind.String)
                        pb.IImage2 = CType(IIf(ablend = 0, BlendImg(2), BlendImg(0)), Microsoft.Drawing.IImage)

                    Case 17
                        Dim pb As TControls.TPictureBox = CType(Me.FindControl("Stereoi"), TControls.TPictureBox)
                        ' Stereo forced, mono forced and mono toggle follow the same set, read
                        ' back, save and draw sequence, using the reversed stereo images.
                        ret = mPowerRadio.FMSetProp(hFM, FMPropID.FMPROP_MONO, 0)
                        ret = mPowerRadio.FMGetProp(hFM, FMPropID.FMPROP_MONO, amono)
                        Registry.SetValue(PRregkey, "Mono", CStr(amono), RegistryValueKind.String)
                        pb.IImage2 = CType(IIf(amono = 0, StereoImg(0), StereoImg(2)), Microsoft.Drawing.IImage)

                    Case 18
                        Dim pb As TControls.TPictureBox = CType(Me.FindControl("Stereoi"), TControls.TPictureBox)
                        ret = mPowerRadio.FMSetProp(hFM, FMPropID.FMPROP_MONO, 1)
                        ret = mPowerRadio.FMGetProp(hFM, FMPropID.FMPROP_MONO, amono)
                        Registry.SetValue(PRregkey, "Mono", CStr(amono), RegistryValueKind.String)
                        pb.IImage2 = CType(IIf(amono = 0, StereoImg(0), StereoImg(2)), Microsoft.Drawing.IImage)

                    Case 19
                        Dim pb As TControls.TPictureBox = CType(Me.FindControl("Stereoi"), TControls.TPictureBox)
                        ret = mPowerRadio.FMSetProp(hFM, FMPropID.FMPROP_MONO, CInt(IIf(amono = 0, 1, 0)))
                        ret = mPowerRadio.FMGetProp(hFM, FMPropID.FMPROP_MONO, amono)
                        Registry.SetValue(PRregkey, "Mono", CStr(amono), RegistryValueKind.String)
                        pb.IImage2 = CType(IIf(amono = 0, StereoImg(0), StereoImg(2)), Microsoft.Drawing.IImage)

                    Case 20
                        ' power button
                        Dim pb As TControls.TPictureBox = CType(Me.FindControl("pwri"), TControls.TPictureBox)
                        ' Runs the power button's click handler with no event arguments, exactly
                        ' as a tap would.
                        pwr_Click(pb, Nothing)

                    Case Else
                        ' select preset
                        Dim i_preset As Integer = CType(flgs, Integer) - 21 - 1
                        Dim pPreset As Preset = pTable(i_preset)
                        If pPreset IsNot Nothing Then
                            PresetUpdOnCallback = True
                            g_frequency = pPreset.Frequency
                            fmpending = True
                            mPowerRadio.FMSetProp(hFM, FMPropID.FMPROP_FREQUENCY, g_frequency)
                        End If
                End Select

                ' This line is logged whatever loglevel is, unlike the other log lines here.
                LogWrite("PowerNotify last wakeup diff=" & System.Environment.TickCount - i)

                ' A button handled within 5000 ms of the last power-on recorded in i stops the
                ' background work and requests suspend again after the action has run.
                If (System.Environment.TickCount - i < 5000) Then 'CUSTOM KEY HAS BEEN PRESSED BY USER
                    If loglevel And 1 Then LogWrite("disable background proc after headsetbutton")
                    mPowerRadio.RdsEnableEvents(0)
                    tmr.Enabled = False
                    ' POWER_STATE_SUSPEND
                    ret = TControls.TPlatform.SetSystemPowerState(Nothing, TControls.TPlatform.PowerState.Suspend, 0)
                End If

        End Select
    End Sub

    ''' <summary>
    ''' Loops until m_evtQuit is signaled, since WaitForSingleObject returns 0 for a signaled
    ''' handle. Each pass waits up to 100 ms on the queue, so a quit request is noticed within about
    ''' that time.
    ''' </summary>
    Private Sub WaitThreadProc()
        Dim hReceive As Integer
        Dim msgqo As TControls.TPlatform.MSGQUEUEOPTIONS = New TControls.TPlatform.MSGQUEUEOPTIONS
        Dim dwFlags As Integer
        Dim dwNumRead As Integer

        ' Set on entry and cleared on exit, so it reports whether this loop is still running.
        PowerThreadRunning = True 'volatile bool

        msgqo.Initialize()
        ' The queue is opened for reading only; this thread consumes messages and does not post
        ' them.
        msgqo.bReadAccess = 1

        ' Create the message queue to receive notifications.
        hReceive = TControls.TPlatform.CreateMsgQueue("PowerRadioQueue", msgqo)

        dwFlags = 0

        ' The queue handle is stored as a DWORD under "hMsgQ" in the program's registry key.
        Registry.SetValue(PRregkey, "hMsgQ", hReceive, RegistryValueKind.DWord)

        While TControls.TPlatform.WaitForSingleObject(m_evtQuit, 0) <> 0
            If TControls.TPlatform.WaitForSingleObject(hReceive, 100) = 0 Then
                ' A fresh 1024-byte buffer is made for each message. The Message and Flags values
                ' are decoded from it after ReadMsgQueue fills it.
                Dim p_msg As New POWER_BROADCAST(1024)

                ' Read the message from the queue.
                TControls.TPlatform.ReadMsgQueue( _
                    hReceive, p_msg.Data, p_msg.Data.Length, dwNumRead, 0, dwFlags)

                ' Decode the message.
                Dim PowerNotifyD As PowerNotifyDelegate = New PowerNotifyDelegate(AddressOf PowerNotify)

                Try
                    ' Invoke blocks this thread until PowerNotify returns on the form's thread, so
                    ' messages are handled one at a time and in order.
                    Invoke(PowerNotifyD, New Object() {p_msg.Message, p_msg.Flags})
                Catch e As Exception
                    'This will happen at Windows Shutdown ...
                End Try
            End If
        End While

        PowerThreadRunning = False
    End Sub

    ''' <summary>
    ''' Builds a single text block from the RDS driver's version and device queries, the runtime
    ''' versions and the registry, then shows it in one message box.
    ''' </summary>
    Private Sub CtxMenu_About_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CtxMenu_About.Click
        Dim DevCap As Integer
        Dim DevName As StringBuilder
        Dim FmDrvVersion As Integer
        Dim GfmApiVersion As Integer = 0
        FmDrvVersion = 0
        DevCap = 0
        ' Capacity 20 is the buffer the device-name query may fill.
        DevName = New StringBuilder(20)
        Dim regKey As RegistryKey
        Dim valueNames() As String
        Dim RdsApiVersion As Integer
        Dim RdsGroups As New StringBuilder(64)

        RdsApiVersion = mPowerRadio.RdsGetApiVersion()
        ' res from the device-info call is overwritten by the group query and is not checked.
        Dim res As Integer = mPowerRadio.RdsGetDevInfo(GfmApiVersion, FmDrvVersion, DevCap, DevName)
        res = mPowerRadio.RdsGetGroupIndicator(RdsGroups)

        Dim info As String = ""
        info = info & "Power Radio v" & PRversion & vbCrLf
        info &= "written by melriNo" & vbCrLf
        info &= "@ xda-developers.com" & vbCrLf & vbCrLf
        info = info & "OS: " & System.Environment.OSVersion.Version.ToString() & vbCrLf
        info = info & ".NET CLR: " & System.Environment.Version.ToString() & vbCrLf

        regKey = Registry.LocalMachine.OpenSubKey("Software\Microsoft\.NETCompactFramework")
        ' Each value name under the Compact Framework key is listed as one installed version.
        valueNames = regKey.GetValueNames()
        For x As Integer = 0 To valueNames.Length - 1
            info = info & ".NET version: " & valueNames(x) & vbCrLf
        Next
        regKey.Close()
        info &= vbCrLf

        ' Each version packs two 16-bit parts, with the low part printed first. For example,
        ' 131073 (0x00020001) prints as "1.2".
        info = info & "GFMAPI Version: " & GfmApiVersion Mod 65536 & "." & GfmApiVersion \ 65536 & vbCrLf
        info = info & "FM Driver Version: " & FmDrvVersion Mod 65536 & "." & FmDrvVersion \ 65536 & vbCrLf
        info = info & "RDS API Version: " & RdsApiVersion Mod 65536 & "." & RdsApiVersion \ 65536 & vbCrLf
        info = info & "DevCap: " & Hex(DevCap) & vbCrLf
        info = info & "DevName: " & DevName.ToString() & vbCrLf
        info &= vbCrLf

        info &= "RdsGroups: "
        ' Mid is 1-based. A '*' at position y is listed as group (y - 1) \ 2, A at odd and B at
        ' even positions, so position 5 gives 2A and position 6 gives 2B.
        For y As Integer = 1 To RdsGroups.Length
            If Mid(RdsGroups.ToString(), y, 1) = "*" Then
                info &= CStr((y - 1) \ 2)
                If y Mod 2 = 1 Then
                    info &= "A"
                Else
                    info &= "B"
                End If
                info &= " "
            End If
        Next
        info &= vbCrLf

        MsgBox(info, MsgBoxStyle.MsgBoxSetForeground, "Power Radio v" & PRversion)
    End Sub

    Private Sub CtxMenu_DEBUG_Click(ByVal Sender As Object, ByVal e As EventArgs) Handles CtxMenu_DEBUG_RdsExit.Click
        Dim mnu As Windows.Forms.MenuItem = CType(Sender, Windows.Forms.MenuItem)
        ' Only the caption "RDSEXIT" is handled. Any other caption routed here shows an error.
        Select Case UCase(mnu.Text)
            Case Is = "RDSEXIT"
                ' The wait cursor stays up while RdsExit runs on the form's thread.
                Windows.Forms.Cursor.Current = Cursors.WaitCursor
                mPowerRadio.RdsExit()
                Windows.Forms.Cursor.Current = Cursors.Default
                MsgBox("RdsExit() finished. You may PowerOff now.")
            Case Else
                MsgBox("unknown DEBUG option", MsgBoxStyle.Critical)
        End Select
    End Sub

    Private Sub CtxMenu_SyncRdsDateTime_Click(ByVal Sender As Object, ByVal e As EventArgs) Handles CtxMenu_SyncRdsDateTime.Click
        ' Any nonzero value turns into 0 and 0 turns into 1; the checkmark then follows the stored
        ' value.
        SyncRdsDateTime = CInt(IIf(SyncRdsDateTime = 0, 1, 0))
        If SyncRdsDateTime = 1 Then
            CtxMenu_SyncRdsDateTime.Checked = True
        Else
            CtxMenu_SyncRdsDateTime.Checked = False
        End If
    End Sub

    Private Sub CtxMenu_RestoreVolume_Click(ByVal Sender As Object, ByVal e As EventArgs) Handles Ctxmenu_RestoreVolume.Click
        ' The menu checkmark itself holds this setting; no separate field is kept here.
        Ctxmenu_RestoreVolume.Checked = Not Ctxmenu_RestoreVolume.Checked
    End Sub

    Private Sub CtxMenu_ShowStationIcons_Click(ByVal Sender As Object, ByVal e As EventArgs) Handles CtxMenu_ShowStationIcons.Click
        ' Any value other than 1 becomes 1, so an unexpected stored value turns the icons on. The
        ' presets are then repainted, with -1 passed to PresetsUpdate.
        ShowStationIcons = CInt(IIf(ShowStationIcons = 1, 0, 1))
        If ShowStationIcons = 1 Then
            CtxMenu_ShowStationIcons.Checked = True
        Else
            CtxMenu_ShowStationIcons.Checked = False
        End If
        PresetsUpdate(PresetsUpdateFunction.ForceRepaint, -1)
    End Sub

    Private Sub CtxMenu_ShowBattInfo_Click(ByVal Sender As Object, ByVal e As EventArgs) Handles CtxMenu_ShowBattInfo.Click
        ' Toggles the same way as the icons, and also shows or hides BattStatus before the forced
        ' repaint.
        ShowBattInfo = CInt(IIf(ShowBattInfo = 1, 0, 1))
        If ShowBattInfo = 1 Then
            CtxMenu_ShowBattInfo.Checked = True
            BattStatus.Visible = True
        Else
            CtxMenu_ShowBattInfo.Checked = False
            BattStatus.Visible = False
        End If
        PresetsUpdate(PresetsUpdateFunction.ForceRepaint, -1)
    End Sub

    Private Sub CtxMenu_FullScreen_Click(ByVal Sender As Object, ByVal e As EventArgs) Handles CtxMenu_FullScreen.Click
        ' The new value is only stored here; the layout changes after a restart.
        FullScreen = CInt(IIf(FullScreen = 1, 0, 1))
        If FullScreen = 1 Then
            CtxMenu_FullScreen.Checked = True
        Else
            CtxMenu_FullScreen.Checked = False
        End If
        MsgBox("Restart Power Radio for this option to be effective.", MsgBoxStyle.Information)
    End Sub

    Private Sub CtxMenu_Help_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Ctxmenu_Help.Click
        Dim imgHelp As New TPictureBox
        ' Rendering stays suspended while the image, size, position and scale are set, and is
        ' turned back on once the overlay is fully built.
        imgHelp.SuspendRender = True
        Me.Controls.Add(imgHelp)
        imgHelp.Name = "HelpScreen"
        imgHelp.BlitBackground = True
        imgHelp.IImage = GetIImage(app_path & "\help.png")
        imgHelp.IImageScale = ScaleFactor
        imgHelp.Location = New Point(0, 5)
        ' The fixed 480 by 501 box at (0, 5) is then scaled by ScaleFactor, and the image uses the
        ' same factor.
        imgHelp.Size = New Size(480, 501)
        imgHelp.BringToFront()
        imgHelp.Scale(New SizeF(ScaleFactor, ScaleFactor))
        ' The click handler is the only place that removes the overlay, so each Help click adds a
        ' new one until it is tapped.
        AddHandler imgHelp.Click, AddressOf HelpScreen_Click
        imgHelp.SuspendRender = False
    End Sub

    Private Sub HelpScreen_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Any click on the help overlay removes it from the form and frees it.
        Me.Controls.Remove(DirectCast(sender, Control))
        DirectCast(sender, Control).Dispose()
    End Sub
End Class
