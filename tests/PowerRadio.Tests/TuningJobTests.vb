Imports Microsoft.Win32
Imports PowerRadio.mPowerRadio

''' <summary>
''' Tuning from the radio's own keys and boxes: the start, step and seek keys, volume and mode
''' keys, preset keys, the frequency entry and the number settings of the text box.
''' </summary>
Public Class TuningJobTests
    ''' <summary>
    ''' Two presets in the form Preset&lt;n&gt;=kHz | name | 0 | 0, one per line ended by vbLf;
    ''' tests append further keys after them.
    ''' </summary>
    Const Presets As String = "Preset1=88600 | WELLE 88 | 0 | 0" & vbLf & "Preset2=97400 | INFO 974 | 0 | 0" & vbLf
    ''' <summary>
    ''' Registry key where the radio stores the station name and mode values, read back with
    ''' Registry.GetValue.
    ''' </summary>
    Const RegKey As String = "HKEY_LOCAL_MACHINE\Software\PowerRadio"


    ''' <summary>
    ''' Reads the text of the control held in the named field, trimmed of padding, e.g. "97.40" for
    ''' _frequency.
    ''' </summary>
    Shared Function Txt(ByVal r As Radio, ByVal name As String) As String
        Return CType(r.Field(name), Control).Text.Trim
    End Function

    ''' <summary>
    ''' Clicks a menu item (its backing field's name), then types text into the box it opened and
    ''' presses Enter.
    ''' </summary>
    Shared Sub Enter(ByVal r As Radio, ByVal item As String, ByVal text As String)
        ' A Nothing item skips the click, for a box the caller has already opened.
        If item IsNot Nothing Then CType(r.Field(item), MenuItem).PerformClick()
        Dim box As TControls.MaskedBox = r.Field("_TextBox")
        ' SetText goes through the box's mask, so the text is one a user could have typed.
        box.SetText(text)
        ' OnKeyPress is protected, so it is found on Control with NonPublic and Instance flags;
        ' Chr(13) commits the entry as the Enter key would.
        GetType(Control).GetMethod("OnKeyPress", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(box, New Object() {New KeyPressEventArgs(Chr(13))})
    End Sub

    <Fact>
    Public Sub StartTakesTheIniAndTunesTheSavedFrequencyWithItsName()
        Using r As New Radio(Presets & "Frequency=97400" & vbLf & "MinSeekRSSI=30" & vbLf & "Mono=1" & vbLf)
            ' PSname shows the preset name of the saved frequency, so INFO 974 proves both the
            ' frequency and the presets were read.
            Assert.True(Radio.WaitFor(Function() Txt(r, "PSname") = "INFO 974"))
            Assert.Empty(Dialogs.Seen)
            Assert.Equal("97.40", Txt(r, "_frequency"))
            ' Every ini value reaches the tuner: frequency in kHz, minimum seek RSSI and mono.
            Assert.Equal({97400, 30, 1}, {r.Prop(FMPropID.FMPROP_FREQUENCY), r.Prop(FMPropID.FMPROP_MIN_SEEK_RSSI), r.Prop(FMPropID.FMPROP_MONO)})
            ' Mono=1 selects the third stereo image, matching the image rule in the mode key test.
            Assert.Same(r.Field("StereoImg")(2), CType(r.Ctl("Stereoi"), TControls.TPictureBox).IImage2)
            Assert.Equal("INFO 974", Registry.GetValue(RegKey, "StationName", Nothing))
        End Using

        ' With no presets it offers a scan; No seeks on from where the tuner was (97.4).
        Using r As New Radio(Nothing, "No")
            ' Without presets the first question offers a scan, answered by the No given to the
            ' constructor.
            Assert.Equal({"no presets found, would like to run a scan?"}, Dialogs.Seen)
            Assert.True(Radio.WaitFor(Function() Txt(r, "PSname") = "KLASSIK"))
            ' The tuner kept 97.4 from the run before, and the next station above it is 100.3.
            Assert.Equal("100.30", Txt(r, "_frequency"))
        End Using
    End Sub

    <Fact>
    Public Sub StepKeysTuneRepeatWhileHeldAndStopAtTheBandEdge()
        Using r As New Radio(Presets & "Frequency=87800" & vbLf)
            r.Tap("fUpi")
            ' One tap is one 100 kHz step: 87.80 to 87.90.
            Assert.True(Radio.WaitFor(Function() Txt(r, "_frequency") = "87.90"))
            ' Held down: the first step, then one per timer tick, until the tuner refuses 87.4.
            r.Tap("fDowni", 2000)
            Radio.Pump(300)
            ' From 87.9 the held key steps 87.8, 87.7, 87.6, 87.5; the refused 87.4 leaves the
            ' tuner at 87.5.
            Assert.Equal("87.50", Txt(r, "_frequency"))
            Assert.Equal(87500, r.Prop(FMPropID.FMPROP_FREQUENCY))
            r.Tap("fDowni")
            Radio.Pump(300)
            ' A further tap at the edge leaves the form's own frequency field at 87500 as well.
            Assert.Equal(87500, CInt(r.Field("g_frequency")))

            ' The release ends the repeat.
            r.Tap("fUpi", 1100)
            Radio.Pump(300)
            Dim f As Integer = r.Prop(FMPropID.FMPROP_FREQUENCY)
            ' Held for 1.1 s the key gives at least two steps from 87.5, so 87.7 or above.
            Assert.True(f >= 87700, f.ToString)
            Radio.Pump(800)
            ' 800 ms after the release no further step is taken.
            Assert.Equal(f, r.Prop(FMPropID.FMPROP_FREQUENCY))
            ' The display is kHz / 1000 with two decimals, e.g. 87700 shows "87.70".
            Assert.Equal(Format(f / 1000, "#00.00"), Txt(r, "_frequency"))
        End Using
    End Sub

    <Fact>
    Public Sub SeekKeysFindTheNextStationAndStayAtTheBandEnd()
        Using r As New Radio(Presets & "Frequency=100300" & vbLf)
            r.Tap("fSearchFwdi")
            ' The seek text appears at once, before the tuner finds anything.
            Assert.Equal("SEEK ->", Txt(r, "PSname"))
            ' 106.9 carries no station name, so PSname shows dashes.
            Assert.True(Radio.WaitFor(Function() Txt(r, "_frequency") = "106.90" And Txt(r, "PSname") = "--------"))

            ' Nothing above 106.9: the tuner stays.
            r.Tap("fSearchFwdi")
            Assert.True(Radio.WaitFor(Function() Txt(r, "PSname") = "--------"))
            Assert.Equal("106.90", Txt(r, "_frequency"))
            Assert.Equal(106900, r.Prop(FMPropID.FMPROP_FREQUENCY))

            r.Tap("fSearchBacki")
            Assert.Equal("<- SEEK", Txt(r, "PSname"))
            ' Backward from 106.9 the first station found is 100.3.
            Assert.True(Radio.WaitFor(Function() Txt(r, "PSname") = "KLASSIK"))
            Assert.Equal("100.30", Txt(r, "_frequency"))
        End Using
    End Sub

    <Fact>
    Public Sub VolumeKeysStepAndRepeatOnTheBarsAndRssiShowsBarsAndNumber()
        Using r As New Radio(Presets & "Frequency=97400" & vbLf & "MaxRSSI=70" & vbLf)
            Dim col As Color() = r.Field("coltable")
            ' RSSI 35 of the strongest 70 seen: 7 of 15 bars.
            Assert.True(Radio.WaitFor(Function() Txt(r, "RSSIlbl") = "7"))
            ' Bar 7 is the last lit RSSI bar with col(11), bar 8 the first unlit one with col(10).
            Assert.Equal({col(11), col(10)}, {r.Ctl("RSSI7").BackColor, r.Ctl("RSSI8").BackColor})

            ' From a known volume: the tuner keeps its own between starts.
            FMSetProp(r.Field("hFM"), FMPropID.FMPROP_VOLUME, 50)
            r.Tap("VolUpi")
            ' One tap raises 50 by 7 to 57.
            Assert.Equal(57, r.Prop(FMPropID.FMPROP_VOLUME))
            ' 57 / 6.67 rounds to 9 bars: VOL9 lit with col(9), VOL10 unlit with col(8).
            Assert.Equal({col(9), col(8)}, {r.Ctl("VOL9").BackColor, r.Ctl("VOL10").BackColor})

            r.Tap("VolDowni", 1500)
            Dim v As Integer = r.Prop(FMPropID.FMPROP_VOLUME)
            ' Held for 1.5 s the key takes at least three 7-point steps from 57: 50, 43, 36.
            Assert.True(v <= 36, v.ToString)
            Radio.Pump(600)
            Assert.Equal(v, r.Prop(FMPropID.FMPROP_VOLUME))
            ' Lit bar count, e.g. 36 / 6.67 = 5.4 rounds to 5, so VOL5 lit and VOL6 unlit.
            Dim bars As Integer = Math.Round(v / 6.67)
            Assert.Equal({col(9), col(8)}, {r.Ctl("VOL" & bars).BackColor, r.Ctl("VOL" & (bars + 1)).BackColor})
        End Using
    End Sub

    <Fact>
    Public Sub ModeKeysToggleTheTunerWithTheirIconAndRegistryValue()
        Using r As New Radio(Presets & "Frequency=88600" & vbLf)
            ' Each row: key base name, tuner property id as a number, registry value name, image
            ' array field.
            For Each k As String() In {New String() {"AudioPath", "1", "AudioPath", "AudioPathImg"}, New String() {"AudioMute", "7", "Mute", "AudioMuteImg"},
                                       New String() {"Blend", "9", "Blend", "BlendImg"}, New String() {"Stereo", "6", "Mono", "StereoImg"}}
                Dim before As Integer = r.Prop(CInt(k(1)))
                r.Tap(k(0) & "i")
                Dim after As Integer = r.Prop(CInt(k(1)))
                ' Each tap flips the 0/1 property, and the registry value is its new value as
                ' text.
                Assert.Equal(1 - before, after)
                Assert.Equal(CStr(after), Registry.GetValue(RegKey, k(2), Nothing))
                ' Stereo shows its first image for 0, the others their third.
                Dim img As Integer = If((after = 0) = (k(0) = "Stereo"), 0, 2)
                Assert.Same(r.Field(k(3))(img), CType(r.Ctl(k(0) & "i"), TControls.TPictureBox).IImage2)
            Next

            ' The audio path key turns from what the tuner has, not what the form last set.
            FMSetProp(r.Field("hFM"), FMPropID.FMPROP_AUDIOPATH, 1 - r.Prop(FMPropID.FMPROP_AUDIOPATH))
            Dim path As Integer = r.Prop(FMPropID.FMPROP_AUDIOPATH)
            r.Tap("AudioPathi")
            Assert.Equal(1 - path, r.Prop(FMPropID.FMPROP_AUDIOPATH))
        End Using
    End Sub

    <Fact>
    Public Sub PresetKeyTunesAndIsHighlightedAndTheBankLabelTurnsBanks()
        Using r As New Radio(Presets & "Preset26=100300 | KLASSIK | 0 | 0" & vbLf & "NumberOfBanks=2" & vbLf & "Frequency=88600" & vbLf)
            Dim active As Object = r.Field("imgPresetButtonActive")
            Dim key As Func(Of Integer, TControls.TPictureBox) = Function(i) r.Ctl("p" & i & "i")
            ' At start the key of the tuned preset, Preset1 at 88.6, carries the active image.
            Assert.Same(active, key(0).IImage)
            Assert.Equal("FM1/2", r.Ctl("presetbanklbl").Text)

            r.Tap("p1i")
            Assert.True(Radio.WaitFor(Function() key(1).IImage Is active))
            ' A single key is active at a time: the old one returns to the plain image.
            Assert.Same(r.Field("imgPresetButton"), key(0).IImage)
            Assert.Equal({"97.40", "INFO 974"}, {Txt(r, "_frequency"), key(1).Text2})

            r.Tap("presetbanklbl")
            ' Preset26 is the first key of bank 2, so key 0 now shows KLASSIK.
            Assert.Equal({"FM2/2", "KLASSIK"}, {r.Ctl("presetbanklbl").Text, key(0).Text2})
            r.Tap("p0i")
            Assert.True(Radio.WaitFor(Function() r.Prop(FMPropID.FMPROP_FREQUENCY) = 100300 AndAlso key(0).IImage Is active))

            ' An empty key does not tune; the label wraps to the first bank.
            r.Tap("p3i")
            Radio.Pump(300)
            Assert.Equal(100300, r.Prop(FMPropID.FMPROP_FREQUENCY))
            r.Tap("presetbanklbl")
            Assert.Equal("FM1/2", r.Ctl("presetbanklbl").Text)
        End Using
    End Sub

    <Fact>
    Public Sub EnteredFrequencyIsTunedAndOutOfBandIsRefused()
        Using r As New Radio(Presets & "Frequency=88600" & vbLf)
            Dim box As TextBox = r.Field("_TextBox")
            ' Opening the entry fills the box with the frequency as the form shows it.
            CType(r.Field("_CtxFrequency_Enter"), MenuItem).PerformClick()
            Assert.True(box.Visible)
            Assert.Equal("88.60", box.Text)
            Enter(r, Nothing, "100.3")
            Assert.True(Radio.WaitFor(Function() Txt(r, "PSname") = "KLASSIK"))
            Assert.Equal("100.30", Txt(r, "_frequency"))
            ' Enter hides the box after taking the value.
            Assert.False(box.Visible)

            Enter(r, "_CtxFrequency_Enter", "120")
            Radio.Pump(300)
            ' 120 is above the 108.0 band edge: a message, and tuner and display stay at 100.3.
            Assert.Equal({"Frequency out of range: 87.50 - 108.0"}, Dialogs.Seen)
            Assert.Equal(100300, r.Prop(FMPropID.FMPROP_FREQUENCY))
            Assert.Equal("100.30", Txt(r, "_frequency"))
        End Using
    End Sub

    <Fact>
    Public Sub NumberSettingsAreTakenFromTheTextBoxAndSaved()
        Using r As New Radio(Presets & "Frequency=88600" & vbLf)
            Enter(r, "_CtxMenu_SetRSSI", "30")
            Enter(r, "_CtxMenu_ScanWaitTimeout", "7")
            Enter(r, "_Ctxmenu_SquelchLevel", "-5")
            Enter(r, "_Ctxmenu_AutoScanAFLevel", "3")
            Enter(r, "_Ctxmenu_TAvolume", "40")
            Enter(r, "_CtxMenu_SetBankCount", "3")
            Enter(r, "_Ctxmenu_ExitOption", "2")
            Assert.Empty(Dialogs.Seen)
            ' Each menu item shows its newly taken value in brackets.
            Assert.Equal({"Set Sensitivity (30)", "Set Scan wait timeout (7)", "Squelch Level (-5)", "Autoscan AF Level (3)", "TA volume (40)",
                          "Number of preset banks (3)", "Set Exit Option (2)"},
                         {"_CtxMenu_SetRSSI", "_CtxMenu_ScanWaitTimeout", "_Ctxmenu_SquelchLevel", "_Ctxmenu_AutoScanAFLevel", "_Ctxmenu_TAvolume",
                          "_CtxMenu_SetBankCount", "_Ctxmenu_ExitOption"}.Select(Function(m) CType(r.Field(m), MenuItem).Text))
            Assert.Equal(30, r.Prop(FMPropID.FMPROP_MIN_SEEK_RSSI))
            ' The bank count of 3 shows at once on the bank label.
            Assert.Equal("FM1/3", r.Ctl("presetbanklbl").Text)
            Enter(r, "_Ctxmenu_TAvolume", "")
            ' An empty TA volume means off: the menu shows OFF and the ini stores -1.
            Assert.Equal("TA volume (OFF)", CType(r.Field("_Ctxmenu_TAvolume"), MenuItem).Text)

            ' The ini is read after Dispose, where the settings are expected to have been saved.
            r.Dispose()
            Dim ini As String() = IO.File.ReadAllLines(Radio.IniFile)
            For Each l As String In {"MinSeekRSSI=30", "ScanWaitTimeout=7", "SquelchLevel=-5", "AutoScanAFLevel=3", "TAvolume=-1", "NumberOfBanks=3", "ExitOption=2"}
                Assert.Contains(l, ini)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub WrongNumbersGetTheirMessageAndChangeNothing()
        Using r As New Radio(Presets & "Preset26=100300 | KLASSIK | 0 | 0" & vbLf & "NumberOfBanks=2" & vbLf & "Frequency=88600" & vbLf)
            Dialogs.Answer()
            Enter(r, "_CtxMenu_SetRSSI", "")
            Enter(r, "_Ctxmenu_TAvolume", "150")
            Enter(r, "_Ctxmenu_ExitOption", "5")
            Enter(r, "_CtxMenu_SetBankCount", "0")
            ' One message each: empty is not a number, 150 is above 100, 5 is not an exit option,
            ' 0 banks is below 1.
            Assert.Equal({"invalid number", "allowed values: 0-100 or empty=off", "Value not allowed.", "allowed values: 1-9"}, Dialogs.Seen)
            ' The refused entries leave the menu texts at their earlier values.
            Assert.Equal({"Set Sensitivity (22)", "TA volume (OFF)", "Set Exit Option (0)"},
                         {"_CtxMenu_SetRSSI", "_Ctxmenu_TAvolume", "_Ctxmenu_ExitOption"}.Select(Function(m) CType(r.Field(m), MenuItem).Text))

            ' Fewer banks would lose KLASSIK: No keeps both banks, Yes clears it.
            Dialogs.Answer("No")
            Enter(r, "_CtxMenu_SetBankCount", "1")
            ' One bank would drop Preset26 from bank 2, so the radio asks before changing.
            Assert.Equal({"some presets will be lost, are you sure?"}, Dialogs.Seen)
            Assert.Equal("FM1/2", r.Ctl("presetbanklbl").Text)
            Dialogs.Answer("Yes")
            Enter(r, "_CtxMenu_SetBankCount", "1")
            Assert.Equal(1, Dialogs.Seen.Count)
            ' pTable index 25 holds Preset26, cleared once Yes was given.
            Assert.Null(r.Field("pTable")(25))
            ' With a single bank the bank label is hidden.
            Assert.False(r.Ctl("presetbanklbl").Visible)
        End Using
    End Sub
End Class
