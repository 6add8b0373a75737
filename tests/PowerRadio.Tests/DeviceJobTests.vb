Imports Microsoft.Win32
Imports PowerRadio.mPowerRadio

''' <summary>
''' The device-side jobs on a started radio: wake-up timer, extras, headset buttons, About box,
''' power off, the registry values and script for other programs, logging and the screen turning.
''' </summary>
Public Class DeviceJobTests
    Implements IDisposable

    Const Key As String = "HKEY_LOCAL_MACHINE\Software\PowerRadio"
    Const Welle As String = "Preset1=88600 | WELLE 88 | 0 | 0" & vbLf & "Frequency=88600" & vbLf
    ReadOnly state As String = IO.Path.Combine(IO.Path.GetTempPath(), "coredll-" & Guid.NewGuid.ToString("N"))

    Public Sub New()
        Environment.SetEnvironmentVariable("COREDLL_STATE", state)
        IO.Directory.CreateDirectory(state)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("COREDLL_STATE", Nothing)
        IO.Directory.Delete(state, True)
    End Sub


    ''' <summary>
    ''' Opens the wake-up timer's text box from its menu, types text (if any) and presses Enter.
    ''' </summary>
    Shared Sub Wakeup(ByVal r As Radio, ByVal text As String)
        CType(r.Field("_CtxMenu_SetWakeupTimer"), MenuItem).PerformClick()
        Dim box As TControls.MaskedBox = r.Field("_TextBox")
        Assert.True(box.Visible)
        If text IsNot Nothing Then box.SetText(text)
        r.Run("TextBox_KeyPress", box, New KeyPressEventArgs(Chr(13)))
    End Sub

    <Fact>
    Public Sub WakeupTimeTypedIsScheduledAndListed()
        Using r As New Radio(Welle)
            Wakeup(r, "03/03/29 03:03")
            Dim t As New Date(2029, 3, 3, 3, 3, 0)
            Assert.StartsWith("Wakeup scheduled for " & t, Dialogs.Seen(0))
            Assert.Equal(t, TControls.TNotifications.GetNotifications("PowerRadio")(0).DateTime)
            Dim menu As MenuItem = r.Field("_CtxMenu_ClearWakeupTimer")
            Assert.Equal("Clear Wakeup Timer (1)", menu.Text)
            Assert.False(CType(r.Field("_TextBox"), TextBox).Visible)

            ' The prefilled text, tomorrow at this minute, is taken as it stands.
            Wakeup(r, Nothing)
            Assert.StartsWith("Wakeup scheduled for ", Dialogs.Seen(1))
            Assert.InRange(TControls.TNotifications.GetNotifications("PowerRadio").Min(Function(n) n.DateTime), Now.AddDays(1).AddMinutes(-2), Now.AddDays(1))
        End Using
    End Sub

    <Fact>
    Public Sub WakeupRefusesPastAndInvalidTimes()
        Using r As New Radio(Welle)
            Wakeup(r, "01/01/01 00:00")
            Wakeup(r, "13/45/99 77:88")
            Radio.Pump(300)
            Assert.Equal({"cant wake you up in the past", "invalid date/time"}, Dialogs.Seen)
            Assert.Null(TControls.TNotifications.GetNotifications("PowerRadio"))
        End Using
    End Sub

    <Fact>
    Public Sub HelpScreenRestoredVolumeAndHeadsetActionMenus()
        Using r As New Radio(Welle & "RestoreVolume=1" & vbLf & "Volume=40" & vbLf & "HeadsetbuttonLongTap=13" & vbLf)
            Assert.Equal(40, r.Prop(FMPropID.FMPROP_VOLUME))
            Dim longMenu As MenuItem = r.Field("Ctxmenu_HeadsetbuttonLongAction")
            Assert.Equal({"Audio Path Toggle"}, From m As MenuItem In longMenu.MenuItems Where m.Checked Select m.Text)

            CType(r.Field("_Ctxmenu_Help"), MenuItem).PerformClick()
            Dim help As Control = r.Form.Controls("HelpScreen")
            Assert.True(help.Visible)
            r.Run("HelpScreen_Click", help, EventArgs.Empty)
            Assert.False(r.Form.Controls.Contains(help))

            ' Choosing an action checks only it; the radio keeps the choice and the volume option.
            Dim dbl As MenuItem = r.Field("Ctxmenu_HeadsetbuttonDoubleAction")
            dbl.MenuItems(4).PerformClick()
            Assert.Equal({"Mute Toggle"}, From m As MenuItem In dbl.MenuItems Where m.Checked Select m.Text)
            CType(r.Field("_Ctxmenu_RestoreVolume"), MenuItem).PerformClick()
            r.Dispose()
            Dim ini As String = IO.File.ReadAllText(Radio.IniFile)
            Assert.Contains("HeadsetbuttonDoubleTap=10", ini)
            Assert.Contains("RestoreVolume=0", ini)
        End Using
    End Sub

    <Fact>
    Public Sub HeadsetButtonsTunePresetsSeekAndSetModes()
        Using r As New Radio("Preset1=88600 | WELLE 88 | 0 | 0" & vbLf & "Preset2=97400 | INFO 974 | 0 | 0" & vbLf &
                             "Preset3=100300 | KLASSIK" & vbLf & "Frequency=97400" & vbLf)
            Dim press = Sub(code As Integer) r.Run("PowerNotify", CType(0, TControls.TPlatform.PowerEventType), CType(code, TControls.TPlatform.PowerState))
            Dim tuned = Function(f As Integer) Radio.WaitFor(Function() r.Field("g_frequency") = f And r.Prop(FMPropID.FMPROP_FREQUENCY) = f And Not r.Field("fmpending"))
            press(5)
            Assert.True(tuned(100300))
            press(4)
            Assert.True(tuned(97400))
            press(22) ' preset 1
            Assert.True(tuned(88600))
            press(6)
            Assert.True(tuned(95800))
            press(7)
            Assert.True(tuned(88600))

            For Each code As Integer In {8, 15, 18}
                press(code)
            Next
            Assert.Equal({1, 1, 1}, {r.Prop(FMPropID.FMPROP_MUTE), r.Prop(FMPropID.FMPROP_STEREOBLEND), r.Prop(FMPropID.FMPROP_MONO)})
            Assert.Equal({"1", "1", "1"}, {Registry.GetValue(Key, "Mute", ""), Registry.GetValue(Key, "Blend", ""), Registry.GetValue(Key, "Mono", "")})
            For Each code As Integer In {9, 16, 19}
                press(code)
            Next
            Assert.Equal({0, 0, 0}, {r.Prop(FMPropID.FMPROP_MUTE), r.Prop(FMPropID.FMPROP_STEREOBLEND), r.Prop(FMPropID.FMPROP_MONO)})
            Dim path As Integer = r.Prop(FMPropID.FMPROP_AUDIOPATH)
            press(13)
            Assert.Equal(1 - path, r.Prop(FMPropID.FMPROP_AUDIOPATH))
            Assert.Equal(CStr(1 - path), Registry.GetValue(Key, "AudioPath", ""))

            press(20) ' power off
            Assert.True(r.Form.IsDisposed)
        End Using
    End Sub

    <Fact>
    Public Sub AboutShowsVersionsAndGroupsReceived()
        Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Microsoft\.NETCompactFramework", "3.5.7283.00", 1)
        Using r As New Radio(Welle)
            Radio.Pump(1500)
            Dialogs.Answer()
            CType(r.Field("_CtxMenu_About"), MenuItem).PerformClick()
            Dim text As String = Dialogs.Seen.Single
            For Each line As String In {".NET version: 3.5.7283.00", "GFMAPI Version: 1.0", "FM Driver Version: 1.2",
                                        "RDS API Version: 2.0", "DevName: FM tuner stand-in", "RdsGroups: 0A 1A 2A 3A 4A 8A 14A "}
                Assert.Contains(line & vbCrLf, text)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub PowerButtonSavesIniClearsRegistryAndClosesTuner()
        Using r As New Radio("Preset1=97400 | INFO 974 | 0 | 0" & vbLf & "Frequency=97400" & vbLf)
            Assert.True(Radio.WaitFor(Function() "97.40".Equals(Registry.GetValue(Key, "Frequency", Nothing))))
            Dim hFM As Integer = r.Field("hFM")
            r.Tap("pwri")
            Assert.True(r.Form.IsDisposed)
            Assert.Contains("Frequency=97400", IO.File.ReadAllText(Radio.IniFile))
            Assert.Empty(Registry.LocalMachine.OpenSubKey("Software\PowerRadio").GetValueNames)
            Assert.Equal(1, FMGetProp(hFM, FMPropID.FMPROP_VOLUME, 0))
        End Using
    End Sub

    ''' <summary>
    ''' Closing the window (Close) runs PRexit and closes; exit option 1 leaves the tuner playing, 2 closes it.
    ''' </summary>
    <Fact>
    Public Sub ClosingTheWindowExitsAndTheExitOptionDecidesTheTuner()
        For Each opt As Integer In {1, 2}
            Using r As New Radio("Preset1=97400 | INFO 974 | 0 | 0" & vbLf & "ExitOption=" & opt & vbLf)
                Dim hFM As Integer = r.Field("hFM")
                r.Form.Close()
                Assert.True(r.Form.IsDisposed)
                Assert.Contains("ExitOption=" & opt, IO.File.ReadAllText(Radio.IniFile))
                Assert.Equal(If(opt = 1, 0, 1), FMGetProp(hFM, FMPropID.FMPROP_VOLUME, 0))
                If opt = 1 Then RdsExit()
            End Using
        Next
    End Sub

    <Fact>
    Public Sub RegistryValuesFollowTheStationAndStartTheScript()
        Dim script As String = IO.Path.Combine(state, "onrds.sh")
        IO.File.WriteAllText(script, "#!/bin/sh" & vbLf & "echo ""$1"" >> " & state & "/ran" & vbLf)
        Process.Start("chmod", "+x " & script).WaitForExit()
        Registry.SetValue(Key, "OnRdsDataChange", script & " changed")
        Try
            Using r As New Radio("Mono=1" & vbLf & Welle)
                Assert.True(Radio.WaitFor(Function() "WELLE 88".Equals(Registry.GetValue(Key, "StationName", Nothing)) AndAlso
                                                     Registry.GetValue(Key, "RdsTextMessage", "") <> ""))
                Assert.Equal("88.60", Registry.GetValue(Key, "Frequency", Nothing))
                Assert.Equal({"1", CStr(r.Prop(FMPropID.FMPROP_AUDIOPATH)), CStr(r.Prop(FMPropID.FMPROP_MUTE)), CStr(r.Prop(FMPropID.FMPROP_STEREOBLEND))},
                             From n In {"Mono", "AudioPath", "Mute", "Blend"} Select Registry.GetValue(Key, n, Nothing))
                Assert.IsType(Of Integer)(Registry.GetValue(Key, "hMsgQ", Nothing))
                ' frequency, name, text: the script ran for each.
                Dim ran As String = IO.Path.Combine(state, "ran")
                Assert.True(Radio.WaitFor(Function() IO.File.Exists(ran) AndAlso IO.File.ReadAllLines(ran).Length >= 3))
                Assert.Equal("changed", IO.File.ReadAllLines(ran)(0))
            End Using
        Finally
            Registry.LocalMachine.OpenSubKey("Software\PowerRadio", True).DeleteValue("OnRdsDataChange")
        End Try
    End Sub

    <Fact>
    Public Sub LogLevelWritesTheLogFileWithRdsAndBatteryLines()
        Dim log As String = IO.Path.Combine(state, "radio.log")
        Registry.SetValue(Key, "LogLevel", 16384 Or 2 Or 1, RegistryValueKind.DWord)
        Registry.SetValue(Key, "LogFile", log)
        Try
            Using r As New Radio(Welle)
                Assert.Equal("L", r.Field("LOGIND").Text)
                CType(r.Field("_tmrp"), Timer).Interval = 50
                Radio.Pump(1000)
                Dim lines As String = IO.File.ReadAllText(log)
                For Each part As String In {" New()", " FormLoader()", "PRcallback reason=89", "RDS 88600 kHz: event ", "ACLine=0 Batt%76 "}
                    Assert.Contains(part, lines)
                Next
                CType(r.Field("_tmrp"), Timer).Enabled = False
            End Using
            Assert.Contains(" Finalize", IO.File.ReadAllText(log))
        Finally
            Registry.LocalMachine.OpenSubKey("Software\PowerRadio", True).DeleteValue("LogLevel")
            Registry.LocalMachine.OpenSubKey("Software\PowerRadio", True).DeleteValue("LogFile")
        End Try
    End Sub

    ''' <summary>
    ''' Xvfb's screen can't turn, so the test turns the screen Mono reports (as the phone's does)
    ''' and resizes the window as the OS then does; Resize lays the form out for the new shape.
    ''' </summary>
    <Fact>
    Public Sub TurnedScreenIsLaidOutAgain()
        Dim bounds As Reflection.FieldInfo = GetType(Screen).GetField("bounds", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        Dim portrait As Rectangle = Screen.PrimaryScreen.Bounds
        Using r As New Radio(Welle)
            Try
                bounds.SetValue(Screen.PrimaryScreen, New Rectangle(0, 0, 800, 480))
                r.Form.Size = New Size(800, 428)
                Assert.True(r.Field("Landscape"))
                Assert.Equal(New Size(800, 480), r.Form.gBuf.Size)
                Assert.Equal(16, CInt(r.Field("PresetButtonCount")))
                Assert.Equal(New Point(3, 237), r.Ctl("p8i").Location)
                Assert.Equal(762, r.Ctl("RSSI15").Left)

                bounds.SetValue(Screen.PrimaryScreen, portrait)
                r.Form.Size = New Size(480, 748)
                Assert.False(r.Field("Landscape"))
                Assert.Equal(25, CInt(r.Field("PresetButtonCount")))
                Assert.Equal(New Point(291, 262), r.Ctl("p8i").Location)
                Assert.Equal(462, r.Ctl("RSSI15").Left)
            Finally
                bounds.SetValue(Screen.PrimaryScreen, portrait)
            End Try
        End Using
    End Sub
End Class
