Imports PowerRadio

''' <summary>
''' Scan, RDS, AF, sleep timer, band and step, skins and layout through the menus and callbacks.
''' </summary>
Public Class StationJobTests
    ''' <summary>
    ''' Preset lines hold, separated by " | ": frequency in kHz, name, locked flag (1 keeps the key
    ''' through a scan) and PI.
    ''' </summary>
    Const P1 As String = "Preset1=100300 | KLASSIK | 0 | 0" & vbLf


    Shared Sub Click(ByVal r As Radio, ByVal menu As String)
        ' Late-bound: the field is read as Object, and PerformClick is resolved at run time.
        r.Field(menu).PerformClick()
    End Sub

    Shared Function SubItem(ByVal m As MenuItem, ByVal text As String) As MenuItem
        ' First throws when no sub-item has exactly that text.
        Return m.MenuItems.Cast(Of MenuItem).First(Function(i) i.Text = text)
    End Function

    Shared Sub Enter(ByVal r As Radio, ByVal text As String)
        r.Field("_TextBox").Text = text
        ' Types into the form's shared text box and sends Enter (Chr(13)), the way the sleep-timer
        ' and rename prompts take their input.
        r.Run("TextBox_KeyPress", r.Field("_TextBox"), New KeyPressEventArgs(Chr(13)))
    End Sub

    Shared Function Names(ByVal r As Radio, ByVal n As Integer) As String()
        Dim t As Object = r.Field("pTable")
        ' Empty keys come out as "-"; filled ones as "frequency name".
        Return Enumerable.Range(0, n).Select(Function(i) CStr(If(t(i) Is Nothing, "-", t(i).Frequency & " " & t(i).StationName))).ToArray()
    End Function

    ''' <summary>
    ''' Runs body on a station table (FM_STATIONS) and an OS state folder (COREDLL_STATE) of its own.
    ''' </summary>
    Shared Sub WithStations(ByVal table As String, ByVal body As Action)
        ' A fresh Guid folder keeps each call's station file and OS state apart from those of
        ' other calls.
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid.ToString("N"))
        ' The outer COREDLL_STATE is saved so it can be put back in the Finally block.
        Dim old As String = Environment.GetEnvironmentVariable("COREDLL_STATE")
        IO.Directory.CreateDirectory(dir)
        IO.File.WriteAllText(IO.Path.Combine(dir, "st.txt"), table)
        Environment.SetEnvironmentVariable("FM_STATIONS", IO.Path.Combine(dir, "st.txt"))
        Environment.SetEnvironmentVariable("COREDLL_STATE", dir)
        Try
            body()
        Finally
            ' FM_STATIONS is cleared afterwards, so the tests that run without WithStations get
            ' the default stations again.
            Environment.SetEnvironmentVariable("FM_STATIONS", Nothing)
            Environment.SetEnvironmentVariable("COREDLL_STATE", old)
            IO.Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub FirstStartScanFillsPresetsSortedWithNamesAndSavesThem()
        ' With the 50 kHz step a second pass finds 99.95 last.
        WithStations("88600|42|D3A1|WELLE 88|10|1|0|M|0000|E0|08|3|-|-|0|0|2" & vbLf & "99950|40|D2C5|ZWEI|10|0|0|M|0000|E0|08|3|-|-|0|0|2" & vbLf &
                     "101000|30|0|-|0|0|0|S|0000|0|0|0|-|-|0|0|0" & vbLf,
            Sub()
                ' Without presets, the start asks to scan; the "Yes" answer starts the scan at
                ' once.
                Using r As New Radio("TuningStep=50" & vbLf, "Yes")
                    Assert.Equal("no presets found, would like to run a scan?", Dialogs.Seen(0))
                    ' fspending drops to 0 when the scan ends; a whole band pass can take well
                    ' over the default 5 s.
                    Assert.True(Radio.WaitFor(Function() r.Field("fspending") = 0, 20000))
                    ' The presets fill in frequency order. The station whose name is "-" gets an
                    ' empty name, and the fourth key stays empty.
                    Assert.Equal({"88600 WELLE 88", "99950 ZWEI", "101000 ", "-"}, Names(r, 4))
                    Assert.Equal("ZWEI", CObj(r.Ctl("p1i")).Text2)
                    ' After the scan, the tuner is on the first preset and unmuted.
                    Assert.True(Radio.WaitFor(Function() r.Prop(FMPropID.FMPROP_FREQUENCY) = 88600))
                    Assert.Equal(0, r.Prop(FMPropID.FMPROP_MUTE))
                    ' The scan removes omenu's context menu while it runs; this checks that the
                    ' menu is back.
                    Assert.Same(r.Field("CtxMenu"), r.Field("omenu").ContextMenu)
                    Dim ini As String() = IO.File.ReadAllLines(Radio.IniFile)
                    ' Power off has written the three presets first, then AudioPath, and a single
                    ' bank.
                    Assert.Equal({"Preset1=88600 | WELLE 88 | 0 | 0", "Preset2=99950 | ZWEI | 0 | 0", "Preset3=101000 |  | 0 | 0", "AudioPath=1"}, ini.Take(4))
                    Assert.Contains("NumberOfBanks=1", ini)
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub MenuScanAsksWithoutEarplugKeepsLockedPresetsAndBacksUpTheIni()
        Const Ini As String = "Preset1=90000 | OLD | 0 | 0" & vbLf & "Preset2=99000 | MINE | 1 | 0" & vbLf & "Preset26=91300 | KEY26 | 1 | 0" & vbLf & "Frequency=90000" & vbLf
        Const Hw As String = "HKEY_LOCAL_MACHINE\System\State\Hardware"
        Using r As New Radio(Ini)
            ' With the registry reporting no headset, the scan asks first; the "No" answer leaves
            ' the presets alone and writes no backup.
            Microsoft.Win32.Registry.SetValue(Hw, "Headset", 0)
            Radio.Pump(400)
            Dialogs.Answer("No")
            Click(r, "_CtxMenu_ScanBand")
            ' The headset value is restored straight after the refused scan, so the second scan
            ' and later tests run with it present.
            Microsoft.Win32.Registry.SetValue(Hw, "Headset", 1)
            Assert.StartsWith("Earplug not connected", Dialogs.Seen.Single())
            Assert.Equal({"90000 OLD", "99000 MINE"}, Names(r, 2))
            Assert.Empty(IO.Directory.GetFiles(Radio.Folder, "PowerRadio_*.ini"))

            Radio.Pump(400)
            ' A sleep timer is started before the scan to show that the scan leaves it running.
            Click(r, "_CtxMenu_SetSleepTimer")
            Enter(r, "5")
            Click(r, "_CtxMenu_ScanBand")
            Assert.Null(r.Field("omenu").ContextMenu)
            Assert.True(Radio.WaitFor(Function() r.Field("fspending") = 0, 20000))
            ' Locked key 2 keeps MINE. The unlocked keys are refilled with the found stations
            ' around it, and OLD is gone.
            Assert.Equal({"88600 WELLE 88", "99000 MINE", "95800 WELLE 88", "97400 INFO 974", "100300 KLASSIK", "106900 "}, Names(r, 6))
            ' The backup file holds the ini exactly as it was written before the scan.
            Assert.Equal(Ini, IO.File.ReadAllText(IO.Directory.GetFiles(Radio.Folder, "PowerRadio_*.ini").Single()))
            Assert.True(r.Field("_tmr2").Enabled)
            ' The scan leaves one bank; the next start raises it to show the locked preset on key 26.
            r.Dispose()
            Using r2 As New Radio(IO.File.ReadAllText(Radio.IniFile))
                ' The label reads "FM" followed by bank/number of banks; here it shows bank 1 of
                ' 2.
                Assert.Equal("FM1/2", r2.Field("presetbanklbl").Text)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub RdsDataIsShownAndTheClockSyncsTheDevice()
        Dim longText As String = "Sommerhits aus drei Jahrzehnten, heute mit Wunschmusik am Tag"
        WithStations("88600|42|D3A1|WELLE 88|10|1|1|M|1001|E0|08|3|Guten Morgen|" & longText & "|Kurz|95800|D311|1|2" & vbLf &
                     "97400|35|D311|INFO|1|1|0|S|0000|E0|08|3|-|-|0|0|2" & vbLf,
            Sub()
                ' The device clock is set to a fixed date first, so the RDS clock sync shows as a
                ' change.
                LocalDateTime.SetDateTime(New Date(2001, 1, 1))
                Using r As New Radio(P1 & "Frequency=88600" & vbLf & "TAvolume=30" & vbLf & "Mute=1" & vbLf)
                    Dim col As Color() = r.Field("coltable")
                    Dim c As Func(Of String, Color) = Function(n) r.Field(n).ForeColor
                    ' The EON indicator turning to col(19) is the sign that the station's RDS data
                    ' has been decoded.
                    Assert.True(Radio.WaitFor(Function() c("EONavail") = col(19)))
                    Assert.Equal({"WELLE 88", "D3A1", "Pop M", "SREG", "DE", "German"},
                        {"PSname", "ProgRef", "PTY", "coverage", "country", "language"}.Select(Function(n) r.Field(n).Text))
                    ' TP, TA (and its volume), music, DI stereo and dynamic PTY, TMC, AF; EON with TP.
                    Assert.Equal({col(2), col(3), col(2), col(2), col(1), col(1), col(2), col(2), col(2)},
                        {"TP", "TA", "MS", "DIstereo", "DIart", "DIcompressed", "DIdynPTY", "TMCavail", "AF"}.Select(c))
                    ' The saved Mute=1 does not hold while the station carries an announcement:
                    ' the volume is TAvolume and the tuner is unmuted.
                    Assert.Equal({30, 0}, {r.Prop(FMPropID.FMPROP_VOLUME), r.Prop(FMPropID.FMPROP_MUTE)})

                    Click(r, "_CtxMenu_SyncRdsDateTime")
                    Assert.True(r.Field("_CtxMenu_SyncRdsDateTime").Checked)
                    ' The clock callback is invoked directly once syncing is enabled.
                    r.Run("PRCallback", CInt(PRCallbackReason.ClkTimeAvail))
                    Dim u As Date = Date.UtcNow, f = Globalization.CultureInfo.CurrentCulture.DateTimeFormat
                    Assert.StartsWith(f.AbbreviatedDayNames(u.DayOfWeek) & ". " & Format(u.AddHours(1), f.ShortDatePattern) & "    " &
                                      Format(u.AddHours(1), f.ShortTimePattern) & "    UTC+1    W ", r.Field("RdsDate").Text)
                    ' The device clock must have moved from the fixed date to about UtcNow,
                    ' lagging by at most 70 s or running ahead by at most 5 s.
                    Assert.InRange((LocalDateTime.GetDateTime() - u).TotalSeconds, -70, 5)

                    ' A new line keeps the last one above it; a long one scrolls.
                    Dim txt As Control = r.Field("RdsTxt")
                    Assert.True(Radio.WaitFor(Function() txt.Text = longText, 6000))
                    Assert.Equal("Guten Morgen", r.Field("RdsTxtP").Text)
                    Assert.True(Radio.WaitFor(Function() txt.Left < 0, 6000))
                    ' A short line moved up after a long one that scrolled there starts from the left.
                    Dim txtP As Control = r.Field("RdsTxtP")
                    Assert.True(Radio.WaitFor(Function() txtP.Text = longText AndAlso txtP.Left < 0, 12000))
                    Assert.True(Radio.WaitFor(Function() txtP.Text = "Kurz", 6000))
                    Assert.True(Radio.WaitFor(Function() txtP.Left = 0, 1000))

                    ' A station without the announcement mutes the radio again.
                    r.Tap("fSearchFwdi")
                    ' Seeking forward reaches the table's next station, 97400, and the mute from
                    ' the ini comes back.
                    Assert.True(Radio.WaitFor(Function() r.Field("g_frequency") = 97400 AndAlso r.Prop(FMPropID.FMPROP_MUTE) = 1))
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub AlternativeFrequenciesAreListedScannedAndTuned()
        ' Without WithStations, the default stations supply the AF list checked below.
        Using r As New Radio(P1 & "Frequency=88600" & vbLf & "MaxRSSI=60" & vbLf & "AutoScanAFLevel=8" & vbLf)
            Dim af As MenuItem = r.Field("_CtxMenu_TuneAF")
            Assert.True(Radio.WaitFor(Function() af.Enabled))
            ' AFs are listed in MHz with two decimals, followed by "choose best".
            Assert.Equal({"91.30", "95.80", "102.10", "choose best"}, af.MenuItems.Cast(Of MenuItem).Select(Function(i) i.Text))
            SubItem(af, "choose best").PerformClick()
            ' Choosing the best one runs a scan (fspending) and ends on 95800, unmuted.
            Assert.True(Radio.WaitFor(Function() r.Field("fspending") = 0 AndAlso r.Field("g_frequency") = 95800))
            Assert.Equal(95800, r.Prop(FMPropID.FMPROP_FREQUENCY))
            Assert.Equal(0, r.Prop(FMPropID.FMPROP_MUTE))

            ' A listed one is tuned; below the autoscan level the AF scan starts itself.
            Assert.True(Radio.WaitFor(Function() af.Enabled))
            SubItem(af, "91.30").PerformClick()
            Assert.True(Radio.WaitFor(Function() r.Field("g_frequency") = 91300))
            ' After 91.30 is tuned, the AF scan starts by itself and returns to 95800.
            Assert.True(Radio.WaitFor(Function() r.Field("g_frequency") = 95800 AndAlso r.Field("fspending") = 0))

            ' The message on the best frequency leaves a sleep timer running.
            Click(r, "_CtxMenu_SetSleepTimer")
            Enter(r, "1")
            Assert.True(Radio.WaitFor(Function() af.Enabled))
            ' With no answers queued, the message is closed with its first button.
            Dialogs.Answer()
            SubItem(af, "choose best").PerformClick()
            Assert.True(Radio.WaitFor(Function() Dialogs.Seen.Contains("already on best frequency.")))
            ' Moving the start back 60 s makes the 1-minute timer expire, and its power off
            ' disposes the form.
            r.SetField("SleepTimerStart", Environment.TickCount - 60000)
            Assert.True(Radio.WaitFor(Function() r.Form.IsDisposed))
        End Using
    End Sub

    <Fact>
    Public Sub SleepTimerCountsDownClearsAndPowersOff()
        Using r As New Radio(P1 & "Frequency=88600" & vbLf)
            Dim cd As Control = r.Field("countdown")
            Click(r, "_CtxMenu_SetSleepTimer")
            Dialogs.Answer()
            ' Non-numeric input shows the message and starts no timer.
            Enter(r, "abc")
            Assert.Equal("invalid number", Dialogs.Seen.Single())
            Click(r, "_CtxMenu_SetSleepTimer")
            Enter(r, "5")
            ' Whole minutes left are shown as "5m".
            Assert.True(Radio.WaitFor(Function() cd.Text = "5m"))
            Assert.True(cd.Visible)
            Click(r, "_CtxMenu_ClearSleepTimer")
            Assert.False(cd.Visible)
            Assert.False(r.Field("_tmr2").Enabled)

            Click(r, "_CtxMenu_SetSleepTimer")
            Enter(r, "1")
            ' A start 58 s back on a 1-minute timer leaves 2 s, shown in seconds; 1s is also
            ' accepted in case a tick has passed.
            r.SetField("SleepTimerStart", Environment.TickCount - 58000)
            Assert.True(Radio.WaitFor(Function() cd.Text = "2s" OrElse cd.Text = "1s"))
            Assert.True(Radio.WaitFor(Function() r.Form.IsDisposed, 4000))
        End Using
    End Sub

    <Fact>
    Public Sub BandAndTuningStepMenusSetTheTuner()
        Using r As New Radio(P1 & "Frequency=95800" & vbLf)
            Click(r, "_CtxMenu_SetBandJPN")
            ' The Japanese band is band 1 on the tuner.
            Assert.Equal(1, r.Prop(FMPropID.FMPROP_BAND))
            Assert.True(r.Field("_CtxMenu_SetBandJPN").Checked And Not r.Field("_CtxMenu_SetBandCCIR").Checked)
            ' 95.8 is above the Japanese band: the tuner moves to its bottom.
            Assert.True(Radio.WaitFor(Function() r.Ctl("frequency").Text = "76.00"))

            Click(r, "_CtxMenu_TuningStep50")
            Assert.True(r.Field("_CtxMenu_TuningStep50").Checked And Not r.Field("_CtxMenu_TuningStep100").Checked)
            r.Tap("fUpi")
            ' One up tap with the 50 kHz step goes from 76000 to 76050.
            Assert.True(Radio.WaitFor(Function() r.Prop(FMPropID.FMPROP_FREQUENCY) = 76050))

            Click(r, "_CtxMenu_SetBandWIDEJPN")
            Assert.Equal(2, r.Prop(FMPropID.FMPROP_BAND))
            Click(r, "_CtxMenu_SetBandCCIR")
            ' Switching back to CCIR moves the tuner to 87.50, the bottom shown.
            Assert.True(Radio.WaitFor(Function() r.Ctl("frequency").Text = "87.50"))
            r.Dispose()
            ' The tuning step chosen from the menu is saved on power off.
            Assert.Contains("TuningStep=50", IO.File.ReadAllLines(Radio.IniFile))
        End Using
        ' The saved band is the tuner's before the saved frequency is tuned.
        Using r As New Radio(P1 & "FMBand=2" & vbLf & "Frequency=80000" & vbLf)
            ' Set after tuning, 80.00 would lie below the 87.50 CCIR bottom; it stays because band
            ' 2 is applied first.
            Assert.True(Radio.WaitFor(Function() r.Ctl("frequency").Text = "80.00"))
            Assert.True(r.Field("_CtxMenu_SetBandWIDEJPN").Checked)
        End Using
    End Sub

    <Fact>
    Public Sub EverySkinIsListedAndChoosingOneReloadsIt()
        Dim skin As String = IO.Path.Combine(Radio.Folder, "Skin_Test.ini")
        ' The test skin reuses the default images and sets only the frequency's color and font, so
        ' those two show whether it was loaded.
        IO.File.WriteAllText(skin, "ImagePath=Skin_default" & vbLf & "WallPaper=Menu.png" & vbLf &
            "DatapanelFrequencyHighlightColor=FFFF0000" & vbLf & "DatapanelFrequencyFont=DejaVu Sans,20,Bold" & vbLf)
        Try
            Using r As New Radio(P1 & "Frequency=88600" & vbLf)
                Dim m As MenuItem = r.Field("CtxMenu_SkinLoad")
                ' Skins are listed by the part of the file name after "Skin_"; the list is sorted
                ' because its order is not what is checked.
                Assert.Equal({"default", "Test"}, m.MenuItems.Cast(Of MenuItem).Select(Function(i) i.Text).OrderBy(Function(s) s))
                ' One background pixel is sampled before the switch to show that the skin's
                ' wallpaper replaced it.
                Dim bg As Color = r.Field("PRbackground").Image.GetPixel(240, 400)
                SubItem(m, "Test").PerformClick()
                Assert.True(SubItem(m, "Test").Checked And Not SubItem(m, "default").Checked)
                Dim fq As Control = r.Ctl("frequency")
                Assert.Equal(Color.FromArgb(&HFFFF0000), fq.ForeColor)
                Assert.Equal(20, fq.Font.Size)
                Assert.NotEqual(bg, r.Field("PRbackground").Image.GetPixel(240, 400))
                r.Dispose()
                ' The ini keeps the full path of the chosen skin file.
                Assert.Contains("Skin=" & Radio.Folder & "\Skin_Test.ini", IO.File.ReadAllLines(Radio.IniFile))
            End Using
        Finally
            ' Deleted in Finally so that the other tests list only the default skin.
            IO.File.Delete(skin)
        End Try
    End Sub

    <Fact>
    Public Sub LayoutShowsIconsBatteryAndFullScreenNextStart()
        ' The icon file is named after preset 1's station, ONE, in the Icons folder.
        Dim icon As String = IO.Path.Combine(Radio.Folder, "Icons", "ONE.png")
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(icon))
        IO.File.Copy(IO.Path.Combine(Radio.Folder, "Skin_default", "Speaker.png"), icon, True)
        Try
            Dim saved As String
            Using r As New Radio("Preset1=88000 | ONE | 0 | 0" & vbLf & "Frequency=88600" & vbLf & "ShowStationIcons=0" & vbLf & "ShowBattInfo=0" & vbLf)
                Dim p As Object = r.Ctl("p0i")
                ' Tag "T" means the key shows text; after the menu click it shows "I" with an
                ' image.
                Assert.Equal("T", p.Tag)
                Click(r, "_CtxMenu_ShowStationIcons")
                Assert.Equal("I", p.Tag)
                Assert.NotNull(p.IImage2)

                Dim batt As Control = r.Field("BattStatus")
                Assert.False(batt.Visible)
                Click(r, "_CtxMenu_ShowBattInfo")
                Assert.True(batt.Visible)
                ' The battery line comes from the OS state and is refreshed on a timer, hence the
                ' wait.
                Assert.True(Radio.WaitFor(Function() batt.Text = "Batt: 3.9V  -182mA  28.7°"))

                Dialogs.Answer()
                Click(r, "_CtxMenu_FullScreen")
                Assert.Equal("Restart Power Radio for this option to be effective.", Dialogs.Seen.Single())
                ' Full screen takes effect only at the next start: 5 preset rows now, 6 after
                ' restarting with the saved ini.
                Assert.Equal(5, r.Field("PresetButtonRows"))
                r.Dispose()
                saved = IO.File.ReadAllText(Radio.IniFile)
            End Using
            Using r As New Radio(saved)
                Assert.Equal(6, r.Field("PresetButtonRows"))
                Assert.True(r.Field("_CtxMenu_FullScreen").Checked)
                Assert.Equal("I", r.Ctl("p0i").Tag)
            End Using
        Finally
            ' Removed in Finally so that other tests start without the icon.
            IO.File.Delete(icon)
        End Try
    End Sub
End Class
