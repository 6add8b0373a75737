' Handles the radio form's shutdown, its options-menu button and its preset buttons. It loads
' settings and presets from PowerRadio.ini, draws the current bank of preset buttons and
' highlights the button whose frequency is tuned. PresetsLoad runs in two passes. With init True
' it seeds defaults and reads only presets, skin and fullscreen. Without init it reads tuner
' settings, applies them to the FM device and paints the presets. A preset is addressed by a flat
' index, bank * PresetButtonCount + button, and lastPreset holds the highlighted flat index or -1
' for PresetsShowButton and PresetsUpdate.
Option Strict Off
Option Explicit On 

Imports System.Runtime.InteropServices
Imports TControls
Imports Microsoft.Win32

Imports Microsoft.WindowsMobile.Gestures

Partial Public Class PowerRadio
    Inherits TControls.TForm

    ''' <summary>
    ''' Does nothing while fspending is nonzero, so exit is refused and nothing is saved. The timer
    ''' is stopped first so its ticks cannot redraw the panel while it is being reset.
    ''' </summary>
    Private Sub PRexit()
        Dim iPwr As TPictureBox = FindControl("pwri")

        If (fspending > 0) Then Return

        tmr.Enabled = False

        Cursor.Current = Cursors.WaitCursor

        ' The quit event is set before the slow save and cleanup, so whatever waits on m_evtQuit
        ' can start stopping meanwhile.
        EventModify(m_evtQuit, EVENT_SET)

        iPwr.IImage2 = PwrImg(1) 'update PWRI control
        frequency.Text = "WAIT"
        frequency.ForeColor = coltable(AppColors.DatapanelFrequencyHighlightColor)
        PSname.Text = "PWR off"
        PSname.ForeColor = coltable(AppColors.DatapanelStationnameHighlightColor)
        ' Forces the WAIT / PWR off text to paint now, because the steps below block the UI
        ' thread.
        Refresh()

        'save Presets
        PresetsSave()

        'clean-up registry
        RegistryClear()

        'delete current station icon
        If (IO.File.Exists(app_path & "\CurrentStation.png")) Then
            ' The current-station icon is a copy made by PresetsUpdate, so deleting it loses
            ' nothing.
            IO.File.Delete(app_path & "\CurrentStation.png")
        End If

        'Clear RDS, PTY, TMC, EON
        RdsTxt.Text = ""
        RdsTxtP.Text = ""
        TP.ForeColor = coltable(PowerRadioColorTableIndex.RDSnormal)
        TA.ForeColor = coltable(PowerRadioColorTableIndex.RDSnormal)

        RdsTxt.Text = ""
        RdsTxtP.Text = ""
        coverage.Text = "AREA"
        coverage.ForeColor = coltable(PowerRadioColorTableIndex.RDSnormal)
        PTY.Text = "PTY"
        PTY.ForeColor = coltable(PowerRadioColorTableIndex.RDSnormal)
        MS.ForeColor = coltable(PowerRadioColorTableIndex.RDSnormal)
        DIstereo.ForeColor = coltable(PowerRadioColorTableIndex.RDSnormal)
        DIart.ForeColor = coltable(PowerRadioColorTableIndex.RDSnormal)
        DIcompressed.ForeColor = coltable(PowerRadioColorTableIndex.RDSnormal)
        DIdynPTY.ForeColor = coltable(PowerRadioColorTableIndex.RDSnormal)
        RdsCLK.ForeColor = coltable(PowerRadioColorTableIndex.RDSnormal)
        TMCavail.ForeColor = coltable(PowerRadioColorTableIndex.RDSnormal)
        EONavail.ForeColor = coltable(PowerRadioColorTableIndex.RDSnormal)

        RdsDate.Text = ""


        'unload ALL skin fonts
        ret = RemoveFontResource(app_path & "\digital-7.ttf")

        ' Any nonzero loglevel logs this step, not only bit 1.
        If (loglevel > 0) Then logWrite("Finalize")


        ' RdsExit runs only for ExitOption 0. Its exception is traced and swallowed so the exit
        ' still completes.
        If (ExitOption = 0) Then
            Try
                mPowerRadio.RdsExit()
            Catch ex As Exception
                Trace.WriteLine("wow, got an exception on RdsExit ... what a surprise :)")
            End Try
        End If

        ' Lets PowerRadio_Closing close the form instead of calling PRexit again.
        Me.Tag = "close"
        ' Not Me.Close(): Mono raises no Closing for a Close made inside Closing (ExitOption 2's
        ' RdsExit was skipped); Application.Exit closes the form through PowerRadio_Closing.
        Application.Exit()
    End Sub

    ''' <summary>
    ''' Shows the pressed look. If the skin supplies no omenu images (slot 0 is Nothing), the
    ''' generic control button images are used; slot 1 is pressed and slot 0 is normal.
    ''' </summary>
    Private Sub omenu_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        If (fspending > 0) Then Exit Sub

        Dim ctl As TPictureBox = FindControl("omenui")

        If (omenuImg(0) Is Nothing) Then
            ctl.IImage2 = imgControlButtonPressed
        Else
            ctl.IImage2 = omenuImg(1)
        End If

        ctl.Refresh()
    End Sub

    ''' <summary>
    ''' Restores the unpressed image, using the same fallback rule as MouseDown.
    ''' </summary>
    Private Sub omenu_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        If (fspending > 0) Then Exit Sub

        Dim ctl As TPictureBox = FindControl("omenui")

        If (omenuImg(0) Is Nothing) Then
            ctl.IImage2 = imgControlButton
        Else
            ctl.IImage2 = omenuImg(0)
        End If

        ctl.Refresh()
    End Sub

    ''' <summary>
    ''' If fspending is 1 or 2, a click sets fspending to 1 and calls ScanBand with
    ''' FreqChangedWithFail instead of opening the menu. If it is 10, the click is ignored.
    ''' Otherwise the context menu opens at the button's top-left corner.
    ''' </summary>
    Private Sub omenu_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Select Case fspending
            Case 1, 2
                fspending = 1
                ScanBand(PRCallbackReason.FreqChangedWithFail)
                Exit Select
            Case 10
            Case Else
                omenu.ContextMenu.Show(omenu, New Point(0, 0))
                Exit Select
        End Select
    End Sub

    ''' <summary>
    ''' PresetBank is zero-based, so bank 1 of 3 reads "FM2/3". With a single bank the label is
    ''' hidden. Every button of the current bank is then redrawn.
    ''' </summary>
    Private Sub PresetsShow()
        If PresetBanksCount > 1 Then
            Me.presetbanklbl.Visible = True
            Me.presetbanklbl.Text = "FM" & (PresetBank + 1) & "/" & PresetBanksCount
        Else
            Me.presetbanklbl.Text = ""
            Me.presetbanklbl.Visible = False
        End If

        Dim index As Int32
        For index = 0 To PresetButtonCount - 1
            PresetsShowButton(index)
        Next

        Refresh()
    End Sub


    ''' <summary>
    ''' index is the button position within the visible bank. With 6 buttons per bank, bank 2 and
    ''' button 3 read pTable(15).
    ''' </summary>
    Private Sub PresetsShowButton(ByVal index As Int32)
        Dim v As Preset
        Dim pi As Int32 = PresetBank * PresetButtonCount + index
        Dim iname As String

        v = pTable(pi)

        ' An empty slot gets a blank button, and the method returns before fonts, frequency text,
        ' lock image or menu links are set.
        If (v Is Nothing) Then
            CreatePresetButton(index, False, "")
            Return
        End If

        iname = FormatIconName(v.StationName)

        Dim ctlbutton As TPictureBox = FindControl("p" & index & "i")
        Dim ctllbutton As TPictureBox = FindControl("p" & index & "l")


        ' SuspendRender batches all the property changes below into one repaint, which happens
        ' when it is reset at the end.
        ctlbutton.SuspendRender = True

        CreatePresetButton(index, True, iname)

        ' The button stays highlighted on repaint only if its flat index equals lastPreset.
        If (pi = lastPreset) Then
            ctlbutton.TextFont = fontTable(AppFonts.DatapanelPresetbuttonFrequencyHighlightFont)
            ctlbutton.TextForeColor = coltable(AppColors.DatapanelPresetButtonFrequencyHighlightColor)
            ctlbutton.Text2Font = fontTable(AppFonts.DatapanelPresetbuttonStationnameHighlightFont)
            ctlbutton.Text2ForeColor = coltable(AppColors.DatapanelPresetButtonStationnameHighlightColor)
        Else
            ctlbutton.TextFont = fontTable(AppFonts.DatapanelPresetbuttonFrequencyFont)
            ctlbutton.TextForeColor = coltable(AppColors.DatapanelPresetButtonFrequencyColor)
            ctlbutton.Text2Font = fontTable(AppFonts.DatapanelPresetbuttonStationnameFont)
            ctlbutton.Text2ForeColor = coltable(AppColors.DatapanelPresetButtonStationnameColor)
        End If

        ' The frequency is divided by 1000 for display: 98500 becomes 98.5 under g_FreqFormatMask.
        ' Values below 76000 show no frequency text.
        If (v.Frequency >= 76000) Then
            ctlbutton.Text = Format(v.Frequency / 1000, g_FreqFormatMask)
        Else
            ctlbutton.Text = ""
        End If

        ctlbutton.Text2 = v.StationName

        If (v.Locked) Then
            ctlbutton.IImage3 = imgLocked
        Else
            ctlbutton.IImage3 = Nothing
        End If

        ' The first ten context menu items are fixed. Later items are link entries from an earlier
        ' draw, and they are removed so links do not pile up on each repaint.
        Do While ctlbutton.ContextMenu.MenuItems.Count > 10
            ctlbutton.ContextMenu.MenuItems.RemoveAt(10)
        Loop

        ' Adds one menu item per preset link, labelled with its display name. All of them share
        ' the CtxPreset_Links_Click handler.
        If Not (v.Links Is Nothing) Then
            Dim index1 As Int32
            For index1 = 0 To v.Links.Length - 1
                Dim item As New MenuItem
                Dim vl As Preset.PresetLink = v.Links(index1)

                item.Text = vl.displayname
                AddHandler item.Click, AddressOf CtxPreset_Links_Click

                ctlbutton.ContextMenu.MenuItems.Add(item)
            Next
        End If

        ctlbutton.SuspendRender = False
    End Sub

    ''' <summary>
    ''' Turns a station name into an icon path. Characters that cannot appear in a file name are
    ''' removed, and the name is trimmed and given a .png extension. "Radio*One" becomes
    ''' "...\Icons\RadioOne.png". A Nothing name is returned as Nothing.
    ''' </summary>
    Private Function FormatIconName(ByVal stationname As String) As String
        Dim iname As String = stationname

        If Not (iname Is Nothing) Then
            Dim index1 As Integer
            ' Mid is 1-based. Each "*" (character code 42) becomes ":", and the colon is then
            ' removed with the other characters below.
            For index1 = 1 To iname.Length
                If Asc(Mid(iname, index1, 1)) = 42 Then
                    Mid(iname, index1, 1) = ":"
                End If
            Next

            iname = Replace(iname, "<", "")
            iname = Replace(iname, ">", "")
            iname = Replace(iname, ":", "")
            iname = Replace(iname, ControlChars.Quote, "")
            iname = Replace(iname, "/", "")
            iname = Replace(iname, "\", "")
            iname = Replace(iname, "?", "")

            ' IsCooked chooses the Icons folder under pf_path\PowerRadio; otherwise the folder
            ' under app_path is used.
            If (IsCooked) Then
                iname = pf_path & "\PowerRadio\Icons\" & Trim(iname) & ".png"
            Else
                iname = app_path & "\Icons\" & Trim(iname) & ".png"
            End If
        End If

        Return iname
    End Function

    ''' <summary>
    ''' Always clears the old highlight first. The button is restyled only if its bank is the
    ''' visible one, but lastPreset is reset to -1 in every case. ForceRepaint redraws the bank and
    ''' then continues as SetHighlight. A PI of -1 means "find a preset matching g_frequency"; any
    ''' other PI is highlighted without checking.
    ''' </summary>
    Private Sub PresetsUpdate(ByVal what As PresetsUpdateFunction, Optional ByVal PI As Int32 = -1)
        Dim pb, pl As Int32

        If (lastPreset >= 0) Then
            'unhighlight old button
            pb = lastPreset \ PresetButtonCount
            pl = lastPreset Mod PresetButtonCount

            If (pb = PresetBank) Then
                Dim ctl As TPictureBox = FindControl("p" & pl & "i")

                ctl.SuspendRender = True
                ctl.TextFont = fontTable(AppFonts.DatapanelPresetbuttonFrequencyFont)
                ctl.TextForeColor = coltable(AppColors.DatapanelPresetButtonFrequencyColor)
                ctl.Text2Font = fontTable(AppFonts.DatapanelPresetbuttonStationnameFont)
                ctl.Text2ForeColor = coltable(AppColors.DatapanelPresetButtonStationnameColor)
                ctl.IImage = imgPresetButton
                ctl.SuspendRender = False
            End If

            lastPreset = -1
        End If

        If (what = PresetsUpdateFunction.ForceRepaint) Then
            PresetsShow()
            what = PresetsUpdateFunction.SetHighlight
        End If

        If (what = PresetsUpdateFunction.SetHighlight) Then
            Dim hl As Boolean = False

            If (PI = -1) Then
                Dim pp As Preset

                ' Searches every slot of every bank, and the first frequency match wins. With no
                ' match the loop leaves PI at the slot count and hl False, so nothing is
                ' highlighted. The g_frequency > 0 test stops an untuned frequency of 0 from
                ' matching.
                For PI = 0 To (PresetButtonCount * PresetBanksCount) - 1
                    pp = pTable(PI)
                    If (Not pp Is Nothing) Then
                        If (pp.Frequency = Me.g_frequency And (Me.g_frequency > 0)) Then
                            hl = True
                            Exit For
                        End If
                    End If
                Next
            Else
                hl = True
            End If

            If (PI >= 0 And hl = True) Then
                pb = (PI \ PresetButtonCount)
                pl = (PI Mod PresetButtonCount)


                ' If the preset lies on another bank, that bank becomes current and is redrawn
                ' before the button is highlighted.
                If (pb <> PresetBank) Then
                    'switch to new bank
                    PresetBank = pb
                    PresetsShow()
                End If

                'highlight new button
                Dim ctl As TPictureBox = FindControl("p" & pl & "i")

                ctl.SuspendRender = False

                ctl.TextFont = fontTable(AppFonts.DatapanelPresetbuttonFrequencyHighlightFont)
                ctl.TextForeColor = coltable(AppColors.DatapanelPresetButtonFrequencyHighlightColor)
                ctl.Text2Font = fontTable(AppFonts.DatapanelPresetbuttonStationnameHighlightFont)
                ctl.Text2ForeColor = coltable(AppColors.DatapanelPresetButtonStationnameHighlightColor)
                ctl.IImage = imgPresetButtonActive

                ctl.SuspendRender = False

                ' The AF table of the highlighted preset is loaded here, and CtxAFmenu_update uses
                ' it at the end.
                lastPreset = PI
                AFtable = pTable.GetAFs(lastPreset)

                Dim iname As String

                iname = FormatIconName(pTable.GetStationName(lastPreset))

                'copy icon of the currently selected station icon
                If (IO.File.Exists(app_path & "\CurrentStation.png")) Then
                    IO.File.Delete(app_path & "\CurrentStation.png")
                End If

                If (IO.File.Exists(iname)) Then
                    IO.File.Copy(iname, app_path & "\CurrentStation.png")
                End If


                ' "NONE" is used only in the trace line below.
                If (Not (IO.File.Exists(iname))) Then
                    iname = "NONE"
                End If

                Trace.WriteLine("ICONname=" & iname)
            End If
        End If

        ' Logs only when bit 1 of loglevel is set.
        If ((loglevel And 1) <> 0) Then
            logWrite("PresetUpdate lastPI=" & lastPreset)
        End If

        CtxAFmenu_update()
    End Sub

    ''' <summary>
    ''' Must be called first with init True and later with init False. Preset and skin lines are
    ''' read only in the init pass, and tuner settings only in the other pass.
    ''' </summary>
    Private Sub PresetsLoad(Optional ByVal init As Boolean = False)
        Dim iniVolume As Int32 = 0
        Dim presetFound As Boolean = False

        ' Defaults are set before the file is read, so any key missing from the ini keeps these
        ' values.
        If (init) Then
            apath = 1
            amute = 0
            ablend = 0
            amono = 0
            g_MinSeekRSSI = 22
            ' The RSSI bars divide by MaxRSSI before a saved value is read.
            MaxRSSI = 1
            g_TuneStep = 100
            PresetBanksCount = 1
            ScanWaitTimeout = 5
            SquelchLevel = 0
            TAsetVolume = -1
            g_TuneStep = 100
            SelectedSkin = app_path & "\Skin_default.ini"
            Ctxmenu_HeadsetbuttonDoubleAction.Tag = PRcontrol.PresetNext
            Ctxmenu_HeadsetbuttonLongAction.Tag = PRcontrol.SeekFwd
        End If

        ' Each line is split on "=" and the key is uppercased; the value is used untrimmed. With
        ' Option Strict Off, the values are converted implicitly wherever they are compared or
        ' assigned.
        If (IO.File.Exists(app_path & "\PowerRadio.ini")) Then
            Using strCur As IO.StreamReader = New IO.StreamReader(app_path & "\PowerRadio.ini")
            Dim aline As String

            While strCur.EndOfStream = False
                aline = strCur.ReadLine()
                Dim xx(1) As String

                xx = Split(aline, "=")
                xx(0) = UCase(xx(0))

                If (init) Then
                    ' Keys are PRESET1, PRESET2 and so on, 1-based in the file and 0-based in the
                    ' table, so PRESET3 fills slot 2. The value fields are separated by "|" in the
                    ' order frequency, name, locked, PI and a comma-separated AF list.
                    If (Strings.Left(xx(0), 6) = "PRESET") Then
                        Dim params(1) As String
                        Dim pindex As Int32
                        Dim af As Int32

                        presetFound = True

                        params = Split(xx(1), "|")

                        pindex = Strings.Right(xx(0), xx(0).Length - 6) - 1

                        ' The name is stored only with a frequency of 76000 or more. The locked
                        ' state, PI and AF list are applied to the slot either way, and a locked
                        ' field of 0 or missing unlocks the slot.
                        If (Val(params(0)) >= 76000) Then
                            pTable.SetFrequency(pindex, Val(params(0)))

                            If (params.Length > 1) Then
                                pTable.SetStationName(pindex, Trim(params(1)))
                            End If
                        End If

                        If (params.Length > 2 AndAlso Val(params(2)) > 0) Then
                            pTable.SetLockedState(pindex, True)
                        Else
                            pTable.SetLockedState(pindex, False)
                        End If

                        If (params.Length > 3) Then pTable.SetPI(pindex, params(3))

                        If (params.Length > 4) Then
                            Dim afentries() As String
                            Dim aflist() As Int32

                            afentries = Split(params(4), ",")
                            ReDim aflist(afentries.Length - 1)

                            ' Each AF entry is converted to Int32 implicitly, for example
                            ' "98500,101200" gives {98500, 101200}.
                            For af = 0 To afentries.Length - 1
                                aflist(af) = afentries(af)
                            Next

                            pTable.SetAFlist(pindex, aflist)
                        End If
                    End If

                    ' A skin is taken only if the file exists. A name without a backslash is then
                    ' placed under app_path.
                    If (xx(0) = "SKIN") Then
                        If (IO.File.Exists(xx(1))) Then
                            SelectedSkin = xx(1)

                            If (InStr(SelectedSkin, "\") = 0) Then
                                SelectedSkin = app_path & "\" & SelectedSkin
                            End If
                        End If
                    ElseIf (xx(0) = "FULLSCREEN") Then
                        FullScreen = xx(1)
                    End If

                Else
                    Select Case xx(0)
                        ' The saved frequency is kept only if it lies within the current band's
                        ' limits sbp(0) to sbp(1). Otherwise the first preset's frequency is used,
                        ' or the band's lower edge if slot 0 is empty. g_Band is whatever was set
                        ' when this line was read, so an FMBAND line later in the file does not
                        ' affect this check.
                        Case "FREQUENCY"
                            Dim sbp() As Int32

                            sbp = Me.FMbands(Me.g_Band)

                            If ((xx(1) >= sbp(0)) And (xx(1) <= sbp(1))) Then
                                g_frequency = xx(1)
                            Else
                                Dim pp As Preset

                                pp = pTable(0)
                                If Not (pp Is Nothing) Then
                                    g_frequency = pp.Frequency
                                Else
                                    g_frequency = sbp(0)
                                End If
                            End If

                            ' fmpending is set before the device is retuned. PRCallback then
                            ' refreshes the frequency display.
                            fmpending = True
                            mPowerRadio.FMSetProp(hFM, mPowerRadio.FMPropID.FMPROP_FREQUENCY, g_frequency)
                            Me.PRCallback(PRCallbackReason.FreqRefresh)

                        Case "AUDIOPATH"
                            If (xx(1) >= 0 And (xx(1) <= 1)) Then
                                apath = xx(1)
                            End If

                        Case "MUTE"
                            If (xx(1) >= 0 And (xx(1) <= 1)) Then
                                amute = xx(1)
                            End If

                        Case "BLEND"
                            If (xx(1) >= 0 And (xx(1) <= 1)) Then
                                ablend = xx(1)
                            End If

                        Case "MONO"
                            If (xx(1) >= 0 And (xx(1) <= 1)) Then
                                amono = xx(1)
                            End If

                        Case "FMBAND"
                            ' Accepts band values 0 to 2 only and sends the band to the device at
                            ' once.
                            If (xx(1) >= 0 And (xx(1) <= 2)) Then
                                g_Band = xx(1)
                                mPowerRadio.FMSetProp(hFM, mPowerRadio.FMPropID.FMPROP_BAND, g_Band)
                            End If

                        Case "MINSEEKRSSI"
                            If (xx(1) >= 0 And (xx(1) <= 255)) Then
                                g_MinSeekRSSI = xx(1)
                            End If

                        Case "NUMBEROFBANKS"
                            PresetBanksCount = xx(1)

                        Case "SYNCRDSDATETIME"
                            SyncRdsDateTime = xx(1)

                        Case "SHOWSTATIONICONS"
                            ShowStationIcons = xx(1)

                        Case "SHOWBATTINFO"
                            ShowBattInfo = xx(1)

                        Case "TUNINGSTEP"
                            ' Only steps of 50 and 100 are accepted; any other value keeps the
                            ' default of 100.
                            If (Val(xx(1)) = 50) Or (Val(xx(1)) = 100) Then
                                g_TuneStep = Val(xx(1))
                            End If

                        Case "SCANWAITTIMEOUT"
                            ScanWaitTimeout = xx(1)

                        Case "EXITOPTION"
                            ExitOption = xx(1)

                        Case "VOLUME"
                            iniVolume = xx(1)

                        Case "RESTOREVOLUME"
                            ' RESTOREVOLUME=1 checks the menu item, and any other value unchecks
                            ' it.
                            Ctxmenu_RestoreVolume.Checked = IIf(xx(1) = 1, True, False)

                        Case "SQUELCHLEVEL"
                            SquelchLevel = xx(1)

                        Case "AUTOSCANAFLEVEL"
                            AutoScanAFLevel = xx(1)

                        Case "TAVOLUME"
                            TAsetVolume = xx(1)

                        Case "HEADSETBUTTONDOUBLETAP"
                            Ctxmenu_HeadsetbuttonDoubleAction.Tag = xx(1)

                        Case "HEADSETBUTTONLONGTAP"
                            Ctxmenu_HeadsetbuttonLongAction.Tag = xx(1)

                        Case "MAXRSSI"
                            MaxRSSI = xx(1)
                    End Select
                End If
            End While

            End Using

            ' The init pass stops here when the ini exists. If the file is missing, even the init
            ' pass continues to the menu and device steps below.
            If (init) Then Return

            ' Rounds the bank count up. A table of 14 slots with 6 buttons needs (14+5)\6 = 3
            ' banks. PresetBanksCount is raised to this value but never lowered.
            Dim cnt As Int32 = (pTable.Length + PresetButtonCount - 1) \ PresetButtonCount
            Dim bank As Int32

            If (cnt > PresetBanksCount) Then PresetBanksCount = cnt

            Dim i As Int32
            ' Finds the first preset on the tuned frequency before painting, so the right bank is
            ' shown. PresetsUpdate then clears and searches again, and it also loads the AF table
            ' and the station icon.
            For i = 0 To pTable.Length - 1
                If (pTable.GetFrequency(i) = g_frequency And (g_frequency > 0)) Then
                    bank = i \ PresetButtonCount

                    lastPreset = i
                    PresetBank = bank
                    Exit For
                End If
            Next

            'paint presets now after lastPreset was identified
            PresetsShow()
            PresetsUpdate(PresetsUpdateFunction.SetHighlight)
        End If

        'process after skin load
        Dim menu As TMenuItem

        ' Checks the first action item whose Tag equals the parent's Tag. The parent's Tag holds
        ' the default action or the one read from the ini.
        For Each menu In Ctxmenu_HeadsetbuttonDoubleAction.MenuItems
            If (menu.Tag = CType(menu.Parent, TMenuItem).Tag) Then
                menu.Checked = True
                Exit For
            End If
        Next

        For Each menu In Ctxmenu_HeadsetbuttonLongAction.MenuItems
            If (menu.Tag = CType(menu.Parent, TMenuItem).Tag) Then
                menu.Checked = True
                Exit For
            End If
        Next


        Dim vol As Int32 = 0

        ' With RestoreVolume checked, the ini volume (0 if absent) is used. Otherwise the device's
        ' current volume is kept.
        If (Ctxmenu_RestoreVolume.Checked) Then
            vol = iniVolume
        Else
            ret = mPowerRadio.FMGetProp(hFM, mPowerRadio.FMPropID.FMPROP_VOLUME, vol)
        End If


        CtxMenu_SetRSSI.Text = "Set Sensitivity (" & g_MinSeekRSSI & ")"
        Me.CtxMenu_SetBankCount.Text = "Number of preset banks (" & PresetBanksCount & ")"
        Me.CtxMenu_ScanWaitTimeout.Text = "Set Scan wait timeout (" & ScanWaitTimeout & ")"
        ' A squelch or autoscan level of 0 is shown as OFF. A negative TA volume, the -1 default,
        ' is also shown as OFF.
        Me.Ctxmenu_SquelchLevel.Text = "Squelch Level (" & IIf(SquelchLevel = 0, "OFF", SquelchLevel) & ")"
        Me.Ctxmenu_AutoScanAFLevel.Text = "Autoscan AF Level (" & IIf(AutoScanAFLevel = 0, "OFF", AutoScanAFLevel) & ")"
        Me.Ctxmenu_TAvolume.Text = "TA volume (" & IIf(TAsetVolume < 0, "OFF", TAsetVolume) & ")"
        Me.Ctxmenu_ExitOption.Text = CTXSETEXITOPTION & " (" & ExitOption & ")"

        If (g_TuneStep = 50) Then
            CtxMenu_TuningStep50.Checked = True
        ElseIf (g_TuneStep = 100) Then
            CtxMenu_TuningStep100.Checked = True
        End If

        mPowerRadio.FMSetProp(hFM, mPowerRadio.FMPropID.FMPROP_STEREOBLEND, ablend)
        mPowerRadio.FMSetProp(hFM, mPowerRadio.FMPropID.FMPROP_MONO, amono)
        mPowerRadio.FMSetProp(hFM, mPowerRadio.FMPropID.FMPROP_MIN_SEEK_RSSI, g_MinSeekRSSI)
        ' Volume is set to 0 and audio muted before the audio path switch. After a 100 ms pause
        ' the saved mute state and chosen volume are restored, so the path changes while silent.
        mPowerRadio.FMSetProp(hFM, mPowerRadio.FMPropID.FMPROP_VOLUME, 0)

        mPowerRadio.FMSetProp(hFM, mPowerRadio.FMPropID.FMPROP_MUTE, 1)
        mPowerRadio.FMSetProp(hFM, mPowerRadio.FMPropID.FMPROP_AUDIOPATH, apath)

        System.Threading.Thread.Sleep(100)

        mPowerRadio.FMSetProp(hFM, mPowerRadio.FMPropID.FMPROP_MUTE, amute)
        mPowerRadio.FMSetProp(hFM, mPowerRadio.FMPropID.FMPROP_VOLUME, vol)
    End Sub

End Class
