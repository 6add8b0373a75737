' Handles the radio form's button presses, context-menu picks and screen setup. The press and
' release handlers find a control by dropping the last character of its name, so controls whose
' names differ only in that character share one case. MouseDown shows the pressed frame, and for
' fUp and fDown it also tunes one step and arms the repeat fields, which MouseUp clears. The
' toggles (path, mute, blend, mono) take effect on MouseUp: they write the radio through
' FMSetProp, read back or derive the new value, and save it to the registry. A nonzero fspending
' blocks seeking, tuning and AF changes, and tuning commands set fmpending before the driver call.
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

Imports System.Drawing.Color
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports Microsoft.Drawing

Imports TControls
Imports Microsoft.WindowsMobile.Gestures

Partial Public Class PowerRadio
    Inherits TControls.TForm


    ''' <summary>
    ''' Tunes to the frequency chosen from the AF menu, or asks ScanAF to pick the best one when the
    ''' item reads "choose best".
    ''' </summary>
    Private Sub CtxMenu_TuneAF_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim mi As MenuItem = sender
        Dim freq As Integer
        Dim txt As String

        If fspending > 0 Then
            Exit Sub ' if any pending search cmd then do not allow AF changes
        End If

        txt = mi.Text
        If txt = "choose best" Then
            ScanAF(1)
        Else
            ' Val reads only "." as a decimal point, so the regional separator is swapped first.
            ' With RegionalComma "," the text "98,5" becomes "98.5" and freq becomes 98500.
            txt = Replace(txt, RegionalComma, ".")
            freq = Val(txt) * 1000
            PresetUpdOnCallback = True
            ' Text that Val cannot read gives 0, which skips tuning, although PresetUpdOnCallback
            ' has already been set above.
            If freq > 0 Then
                fmpending = True
                ret = mPowerRadio.FMSetProp(hFM, mPowerRadio.FMPropID.FMPROP_FREQUENCY, freq)
            End If
        End If


    End Sub

    Private Sub CtxMenu_SortPresets_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CtxMenu_SortPresets.Click

        ' Sorting moves entries in pTable, so the highlight and lastPreset would point at the
        ' wrong preset afterwards. Both are cleared before the sort, and the buttons are repainted
        ' from the new order after it.
        PresetsUpdate(PresetsUpdateFunction.RemoveHighlight, -1)
        lastPreset = -1
        pTable.Sort()
        PresetsUpdate(PresetsUpdateFunction.ForceRepaint, -1)

    End Sub

    Private Sub omenupic_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs)

        ' Adds 2 to 24 when FullScreen is 1 and 1 otherwise. The call runs on every repaint, so
        ' the shell state is set again each time the menu picture is drawn.
        ret = TControls.TPlatform.SHFullScreen(Me.Handle, 24 + IIf(FullScreen = 1, 2, 1))

    End Sub

    ''' <summary>
    ''' Shows the pressed frame for the touched button. Each image array holds four frames: 0 and 1
    ''' are the up and down frames of one state, and 2 and 3 are those of the other. MouseDown uses
    ''' the down frame of the current state, and MouseUp uses the up frame of the state after the
    ''' toggle.
    ''' </summary>
    Private Sub CtlButton_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)

        Dim t As TPictureBox = sender
        Dim ctlName As String
        Dim band() As Integer

        ' For example, "AudioMute1" becomes "AudioMute".
        ctlName = Strings.Left(t.Name, t.Name.Length - 1)                                ' remove last character of name

        Select Case ctlName

            Case "dbgPanel1"
                ' The Tag of dbgPanel1 flips between "E" and "S" on release, so the frame here
                ' follows the value it has before the release.
                t.IImage2 = IIf(t.Tag = "E", dbgPanel1Img(1), dbgPanel1Img(3))

            Case "AudioPath"
                t.IImage2 = IIf(apath = 0, AudioPathImg(3), AudioPathImg(1))

            Case "AudioMute"
                t.IImage2 = IIf(amute = 0, AudioMuteImg(3), AudioMuteImg(1))

            Case "fSearchBack"
                ' Seeking starts on release; the press only shows the pressed frame, and only when
                ' no search is pending.
                If (fspending = 0) Then t.IImage2 = fSearchBackImg(1)

            Case "fSearchFwd"
                If (fspending = 0) Then t.IImage2 = fSearchFwdImg(1)

            Case "fUp"
                If (fspending = 0) Then
                    t.IImage2 = fUpImg(1)
                    band = FMbands(g_Band)
                    ' band(1) is the top of the band and the step never wraps. With band(1) =
                    ' 108000, step 100 and frequency 107950, the press does nothing.
                    If g_frequency + g_TuneStep <= band(1) Then

                        ' The step is applied at press time, so a short tap moves the frequency by
                        ' exactly one g_TuneStep, for example from 98000 to 98100 with a step of
                        ' 100.
                        g_frequency = g_frequency + g_TuneStep
                        fmpending = True
                        mPowerRadio.FMSetProp(hFM, mPowerRadio.FMPropID.FMPROP_FREQUENCY, g_frequency)
                        fcpending = 1
                        ' btnRepeatWait and btnRepeatAction record the step to repeat while the
                        ' button is held, and MouseUp resets both. Nothing is armed when the step
                        ' would leave the band.
                        btnRepeatWait = 3
                        btnRepeatAction = mPowerRadio.RepeatAction.REPfup
                    End If
                End If

            Case "fDown"
                If (fspending = 0) Then
                    t.IImage2 = fDownImg(1)
                    band = FMbands(g_Band)
                    ' band(0) is the bottom of the band; a step below it is ignored rather than
                    ' wrapped.
                    If g_frequency - g_TuneStep >= band(0) Then

                        g_frequency = g_frequency - g_TuneStep
                        fmpending = True
                        mPowerRadio.FMSetProp(hFM, mPowerRadio.FMPropID.FMPROP_FREQUENCY, g_frequency)
                        fcpending = 1
                        btnRepeatWait = 3
                        btnRepeatAction = mPowerRadio.RepeatAction.REPfdown
                    End If
                End If

            Case "Blend"
                t.IImage2 = IIf(ablend = 0, BlendImg(3), BlendImg(1))

            Case "Stereo"
                ' Stereo maps its state the other way round from the other toggles: amono = 0 uses
                ' frames 0 and 1.
                t.IImage2 = IIf(amono = 0, StereoImg(1), StereoImg(3))

        End Select

    End Sub

    ''' <summary>
    ''' Applies the toggles and starts seeks, then shows the released frame for the new state.
    ''' </summary>
    Private Sub CtlButton_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)

        Dim t As TPictureBox = sender
        Dim ctlName As String

        ctlName = Strings.Left(t.Name, t.Name.Length - 1)                                ' remove last character of name


        Select Case ctlName

            Case "dbgPanel1"
                ' The frame is chosen from the old Tag before the Tag flips. Swapping these two
                ' lines would show the frame of the wrong state.
                t.IImage2 = IIf(t.Tag = "E", dbgPanel1Img(2), dbgPanel1Img(0))
                t.Tag = IIf(t.Tag = "E", "S", "E")

            Case "AudioPath"
                ' AudioPath reads the value from the radio first and inverts that, not the cached
                ' apath. Any value other than 0 turns into 0. The value is then sent and saved as
                ' a string.
                ret = mPowerRadio.FMGetProp(hFM, mPowerRadio.FMPropID.FMPROP_AUDIOPATH, apath)
                apath = IIf(apath = 0, 1, 0)
                ret = mPowerRadio.FMSetProp(hFM, mPowerRadio.FMPropID.FMPROP_AUDIOPATH, apath)
                t.IImage2 = IIf(apath = 0, AudioPathImg(2), AudioPathImg(0))
                Registry.SetValue(PRregkey, "AudioPath", CStr(apath), RegistryValueKind.String)

            Case "AudioMute"
                ' Mute, Blend and Stereo send the inverse of the cached value and then read it
                ' back. The frame and the registry then follow what the radio reports, even if the
                ' set call failed.
                ret = mPowerRadio.FMSetProp(hFM, mPowerRadio.FMPropID.FMPROP_MUTE, IIf(amute = 0, 1, 0))
                ret = mPowerRadio.FMGetProp(hFM, mPowerRadio.FMPropID.FMPROP_MUTE, amute)
                t.IImage2 = IIf(amute = 0, AudioMuteImg(2), AudioMuteImg(0))
                Registry.SetValue(PRregkey, "Mute", CStr(amute), RegistryValueKind.String)

            Case "fSearchBack"

                If (fspending = 0) Then
                    ' The station name shows the seek direction in the highlight colour until
                    ' later radio data replaces it.
                    PSname.Text = "<- SEEK"
                    PSname.ForeColor = coltable(AppColors.DatapanelStationnameHighlightColor)
                    PresetUpdOnCallback = True
                    fmpending = True
                    ret = mPowerRadio.FMSeek(hFM, mPowerRadio.FMSeekCmd.FMSeek_Backward)
                    t.IImage2 = fSearchBackImg(0)
                End If

            Case "fSearchFwd"

                If (fspending = 0) Then
                    PSname.Text = "SEEK ->"
                    PSname.ForeColor = coltable(AppColors.DatapanelStationnameHighlightColor)
                    PresetUpdOnCallback = True
                    fmpending = True
                    ret = mPowerRadio.FMSeek(hFM, mPowerRadio.FMSeekCmd.FMSeek_Forward)
                    t.IImage2 = fSearchFwdImg(0)
                End If

            Case "fUp"
                If (fspending = 0) Then
                    ' Releasing fUp or fDown stops the repeat armed on MouseDown. The step itself
                    ' was already applied at press time.
                    btnRepeatAction = mPowerRadio.RepeatAction.REPnothing
                    btnRepeatWait = 0
                    t.IImage2 = fUpImg(0)
                End If

            Case "fDown"
                If (fspending = 0) Then
                    btnRepeatAction = mPowerRadio.RepeatAction.REPnothing
                    btnRepeatWait = 0
                    t.IImage2 = fDownImg(0)
                End If

            Case "Blend"
                ret = mPowerRadio.FMSetProp(hFM, mPowerRadio.FMPropID.FMPROP_STEREOBLEND, IIf(ablend = 0, 1, 0))
                ret = mPowerRadio.FMGetProp(hFM, mPowerRadio.FMPropID.FMPROP_STEREOBLEND, ablend)
                t.IImage2 = IIf(ablend = 0, BlendImg(2), BlendImg(0))
                Registry.SetValue(PRregkey, "Blend", CStr(ablend), RegistryValueKind.String)

            Case "Stereo"
                ret = mPowerRadio.FMSetProp(hFM, mPowerRadio.FMPropID.FMPROP_MONO, IIf(amono = 0, 1, 0))
                ret = mPowerRadio.FMGetProp(hFM, mPowerRadio.FMPropID.FMPROP_MONO, amono)
                t.IImage2 = IIf(amono = 0, StereoImg(0), StereoImg(2))
                Registry.SetValue(PRregkey, "Mono", CStr(amono), RegistryValueKind.String)

        End Select

    End Sub

    ''' <summary>
    ''' Launches the link picked from a preset button's context menu. The preset comes from the
    ''' menu's source control and the current bank.
    ''' </summary>
    Private Sub CtxPreset_Links_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim mi As MenuItem = sender
        Dim cm As ContextMenu = mi.Parent
        Dim idx2, i1 As Integer
        Dim CtlName As String
        Dim p As Preset
        Dim pc As Preset.PresetLink
        Dim myProcess As Process

        ' The control name loses its first character and any trailing "i", and the rest is read as
        ' the button number. For example, "p3i" becomes "3". With PresetBank 2 and
        ' PresetButtonCount 10, idx2 is 2*10+3 = 23.
        CtlName = Strings.Right(cm.SourceControl.Name, cm.SourceControl.Name.Length - 1)
        If Strings.Right(CtlName, 1) = "i" Then
            CtlName = Strings.Left(CtlName, CtlName.Length - 1)
        End If
        i1 = Val(CtlName)
        idx2 = (PresetBank * PresetButtonCount) + i1                            ' determine idx into pTable
        p = pTable(idx2)                                                   ' get preset obect passed to ctxmenu
        ' Every link whose displayname equals the menu text is started, so two links with the same
        ' name start two processes.
        For Each pc In p.Links
            If pc.displayname = mi.Text Then
                myProcess = New Process()
                myProcess.StartInfo.FileName = pc.app
                myProcess.StartInfo.Arguments = pc.url
                ' The shell resolves pc.app, and pc.url is passed as its argument string.
                myProcess.StartInfo.UseShellExecute = True
                myProcess.Start()
            End If
        Next

    End Sub

    ''' <summary>
    ''' Makes the headset-action submenu act like a radio group. The clicked item's Tag is copied to
    ''' the parent, and the loop then ticks each item whose Tag equals the parent's Tag. Items that
    ''' share a Tag are therefore ticked together.
    ''' </summary>
    Private Sub Ctxmenu_HeadsetButtonAction_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim mi As TControls.TMenuItem = sender
        Dim mym As TControls.TMenuItem
        Dim mi2 As TControls.TMenuItem


        mym = mi.Parent
        mym.Tag = mi.Tag

        For Each mi2 In mym.MenuItems
            If mi2.Tag = CType(mi2.Parent, TControls.TMenuItem).Tag Then
                mi2.Checked = True
            Else
                mi2.Checked = False
            End If
        Next

    End Sub

    ''' <summary>
    ''' Sets the preset grid, the scale and the form position from the exact screen resolution,
    ''' listing both orientations for each size. Screens 480 pixels wide use ScaleFactor 1, and
    ''' screens 240 pixels wide use 0.5. Full screen puts the form at Top 0 and maximises it;
    ''' otherwise the form starts below the task bar.
    ''' </summary>
    Private Sub SetScreenVars()

        Dim screenSize As String
        Dim h, w As Integer

        w = Screen.PrimaryScreen.Bounds.Width
        h = Screen.PrimaryScreen.Bounds.Height
        ' For example, a 480 by 800 portrait screen gives "480x800", which matches the first case.
        screenSize = w.ToString + "x" + h.ToString

        Select Case screenSize

            Case "480x800", "800x480"
                ScaleFactor = 1

                If (h > w) Then                                                           ' portrait
                    Landscape = False
                    ' Portrait full screen gains one preset row over windowed mode (6 against 5
                    ' here). Landscape keeps the same grid in both modes.
                    If FullScreen Then
                        PresetButtonRows = 6
                        PresetButtonCols = 5
                        Me.Top = 0                                                              ' start of task bar
                        Me.WindowState = FormWindowState.Maximized
                    Else
                        PresetButtonRows = 5
                        PresetButtonCols = 5
                        Me.Top = 52                                   ' start of task bar
                        Me.WindowState = FormWindowState.Normal
                    End If
                Else                                                                      ' landscape
                    Landscape = True
                    If FullScreen Then
                        PresetButtonRows = 2
                        PresetButtonCols = 8
                        Me.Top = 0                                                              ' start of task bar
                        Me.WindowState = FormWindowState.Maximized
                    Else
                        PresetButtonRows = 2
                        PresetButtonCols = 8
                        Me.Top = 52                                   ' start of task bar
                        Me.WindowState = FormWindowState.Normal
                    End If
                End If
                ' The form fills the screen below its Top. For example, 800 - 52 = 748 on a
                ' windowed 480x800 portrait screen.
                Me.Height = h - Me.Top

            Case "480x640", "640x480"
                ScaleFactor = 1

                If (h > w) Then                                                           ' portrait
                    Landscape = False
                    If FullScreen Then
                        PresetButtonRows = 4
                        PresetButtonCols = 5
                        Me.Top = 0                                                              ' start of task bar
                        Me.WindowState = FormWindowState.Maximized
                    Else
                        PresetButtonRows = 3
                        PresetButtonCols = 5
                        Me.Top = 52                                         ' start of task bar
                        Me.WindowState = FormWindowState.Normal
                    End If
                Else
                    Landscape = True
                    If FullScreen Then
                        PresetButtonRows = 2
                        PresetButtonCols = 6
                        Me.Top = 0                                                              ' start of task bar
                        Me.WindowState = FormWindowState.Maximized
                    Else
                        PresetButtonRows = 2
                        PresetButtonCols = 6
                        Me.Top = 52                                   ' start of task bar
                        Me.WindowState = FormWindowState.Normal
                    End If
                End If
                Me.Height = h - Me.Top

            Case "240x400", "400x240"
                ScaleFactor = 0.5

                If (h > w) Then                                                           ' portrait
                    Landscape = False
                    If FullScreen Then
                        PresetButtonRows = 6
                        PresetButtonCols = 5
                        Me.Top = 0                                                              ' start of task bar
                        Me.WindowState = FormWindowState.Maximized
                    Else
                        PresetButtonRows = 5
                        PresetButtonCols = 5
                        Me.Top = 52                                   ' start of task bar
                        Me.WindowState = FormWindowState.Normal
                    End If
                Else
                    Landscape = True
                    If FullScreen Then
                        PresetButtonRows = 2
                        PresetButtonCols = 8
                        Me.Top = 0                                                              ' start of task bar
                        Me.WindowState = FormWindowState.Maximized
                    Else
                        PresetButtonRows = 2
                        PresetButtonCols = 8
                        ' The 240x400 screens keep the 52-pixel offset of the larger screens,
                        ' while 240x320 uses 26.
                        Me.Top = 52                                   ' start of task bar
                        Me.WindowState = FormWindowState.Normal
                    End If
                End If
                Me.Height = h - Me.Top

            Case "240x320", "320x240"
                ScaleFactor = 0.5

                If (h > w) Then                                                           ' portrait
                    Landscape = False
                    If FullScreen Then
                        PresetButtonRows = 4
                        PresetButtonCols = 5
                        Me.Top = 0                                                              ' start of task bar
                        Me.WindowState = FormWindowState.Maximized
                    Else
                        PresetButtonRows = 3
                        PresetButtonCols = 5
                        ' On 240x320 the task-bar offset is 26 pixels instead of 52.
                        Me.Top = 26                                   ' start of task bar
                        Me.WindowState = FormWindowState.Normal
                    End If
                Else
                    Landscape = True
                    If FullScreen Then
                        PresetButtonRows = 2
                        PresetButtonCols = 6
                        Me.Top = 0                                                              ' start of task bar
                        Me.WindowState = FormWindowState.Maximized
                    Else
                        PresetButtonRows = 2
                        PresetButtonCols = 6
                        Me.Top = 26                                   ' start of task bar
                        Me.WindowState = FormWindowState.Normal
                    End If
                End If
                Me.Height = h - Me.Top

            ' Any other resolution is refused: a message is shown and the application is asked to
            ' exit.
            Case Else
                MsgBox("sorry ... screen resolution " & screenSize & " not supported.", MsgBoxStyle.Critical)
                Application.Exit()

        End Select
        ' The phone's shell gives the form the screen's width; a desktop keeps the designer's.
        Me.ClientSize = New Size(w, Me.ClientSize.Height)

    End Sub

End Class
