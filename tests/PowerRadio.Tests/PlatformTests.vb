Imports TControls

''' <summary>
''' The device OS side: headset buttons and power notices reaching PowerNotify through the queue
''' reader, and the wake-up schedules listed back and cleared. The OS keeps its state in a
''' temporary folder (COREDLL_STATE) for each test.
''' </summary>
Public Class PlatformTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own folder under the temp path, named with a fresh Guid. Post
    ''' creates its queue folder inside it, and Dispose removes whatever exists there by then.
    ''' </summary>
    ReadOnly state As String = IO.Path.Combine(IO.Path.GetTempPath(), "coredll-" & Guid.NewGuid.ToString("N"))

    Public Sub New()
        ' xUnit builds a new instance for each test, so this runs before every test. It must
        ' happen before any Radio is created so that the OS layer keeps its state in this folder.
        Environment.SetEnvironmentVariable("COREDLL_STATE", state)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The variable is cleared before the folder goes, so nothing after this test points at a
        ' deleted folder.
        Environment.SetEnvironmentVariable("COREDLL_STATE", Nothing)
        If IO.Directory.Exists(state) Then IO.Directory.Delete(state, True)
    End Sub

    Private Shared Sub Notify(ByVal r As Radio, ByVal msg As Integer, ByVal flags As Integer)
        ' Calls the form's private PowerNotify directly, skipping the queue, and casts the raw
        ' integers to the TPlatform enum types its parameters take.
        r.Run("PowerNotify", CType(msg, TPlatform.PowerEventType), CType(flags, TPlatform.PowerState))
    End Sub

    ''' <summary>
    ''' Posts a POWER_BROADCAST into PowerRadioQueue from outside, as another program does.
    ''' </summary>
    Private Sub Post(ByVal msg As Integer, ByVal flags As Integer)
        ' A message is 12 bytes: the message in bytes 0–3, the flags in bytes 4–7, and the last
        ' four left zero.
        Dim dir As String = IO.Path.Combine(state, "queues", "PowerRadioQueue")
        Dim data(11) As Byte
        BitConverter.GetBytes(msg).CopyTo(data, 0)
        BitConverter.GetBytes(flags).CopyTo(data, 4)
        IO.Directory.CreateDirectory(dir)
        ' The bytes go to a fixed temporary name first. The move then gives them a Now.Ticks name,
        ' so the message shows under its final name only once it is complete, and later posts get
        ' larger names.
        IO.File.WriteAllBytes(IO.Path.Combine(dir, ".new"), data)
        IO.File.Move(IO.Path.Combine(dir, ".new"), IO.Path.Combine(dir, Now.Ticks.ToString))
    End Sub

    Private Shared Function PowerFlags() As Integer
        Dim flags As TPlatform.PowerState
        ' The call needs a 260-character name buffer, but only the flags it returns are used here.
        TPlatform.GetSystemPowerState(New Text.StringBuilder(260), 260, flags)
        Return flags
    End Function

    <Fact>
    Public Sub HeadsetPressesRunTheirActionsExceptWhileScanning()
        Using r As New Radio(Nothing, "No")
            ' The tags choose the actions that the later notices run, as the trailing comments
            ' say.
            r.Field("Ctxmenu_HeadsetbuttonDoubleAction").Tag = 10 ' mute toggle
            r.Field("Ctxmenu_HeadsetbuttonLongAction").Tag = 11 ' headset
            Dim mute As Integer = r.Field("amute")

            ' This notice must flip amute away from the value read just before it.
            Notify(r, 0, 2)
            Assert.NotEqual(mute, r.Field("amute"))
            Notify(r, 0, 12) ' speaker
            Assert.Equal(0, r.Field("apath"))
            Notify(r, 0, 3)
            Assert.Equal(1, r.Field("apath"))

            ' With fspending set, as during a scan, the same notice that switched apath to 0 above
            ' now leaves it at 1.
            r.SetField("fspending", 1)
            Notify(r, 0, 12)
            Assert.Equal(1, r.Field("apath"))
            r.SetField("fspending", 0)
        End Using
    End Sub

    <Fact>
    Public Sub QueueReaderPassesPowerNoticesAndPostedButtonsUntilQuit()
        Using r As New Radio(Nothing, "No")
            ' Whether _tmr is enabled is the sign these checks use for whether the form has
            ' reacted to a power change.
            Dim tmr As Timer = r.Field("_tmr")
            Assert.True(tmr.Enabled)

            ' The OS broadcasts a power change to the queue the form asked it for.
            TPlatform.SetSystemPowerState(Nothing, &H200000, 0)
            Assert.True(Radio.WaitFor(Function() Not tmr.Enabled))
            ' Posting the state that Radio's constructor sets must start the timer again. This
            ' shows that the reader thread passes queued notices to the form.
            Post(1, &H10000)
            Assert.True(Radio.WaitFor(Function() tmr.Enabled))

            ' A button within 5 s of waking acts, then sends the device back to suspend.
            Post(0, 11)
            Assert.True(Radio.WaitFor(Function() r.Field("apath") = 1 AndAlso Not tmr.Enabled))
            Assert.Equal(&H200000, PowerFlags())

            ' Setting the quit event must end the reader thread, which clears PowerThreadRunning.
            TPlatform.EventModify(r.Field("m_evtQuit"), TPlatform.EVENT_SET)
            Assert.True(Radio.WaitFor(Function() Not r.Field("PowerThreadRunning")))
        End Using
    End Sub

    <Fact>
    Public Sub WakeupTimersAreListedAndClearedForThisProgramOnly()
        Dim other As New TPlatform.SYSTEM_TIME With {.wYear = 2031, .wMonth = 5, .wDay = 6, .wHour = 7}
        Dim st As New TPlatform.SYSTEM_TIME With {.wYear = 2030, .wMonth = 1, .wDay = 2, .wHour = 3, .wMinute = 4, .wSecond = 5}
        ' One schedule belongs to another program and one to this assembly's CodeBase path. Only
        ' the second should count in the menu, and only it should be cleared.
        Assert.True(TPlatform.CeRunAppAtTime("\Program Files\Other\Other.exe", other))
        Assert.True(TPlatform.CeRunAppAtTime(GetType(PowerRadio.PowerRadio).Assembly.GetName.CodeBase, st))

        Using r As New Radio(Nothing, "No")
            Dim menu As MenuItem = r.Field("_CtxMenu_ClearWakeupTimer")
            Assert.Equal("Clear Wakeup Timer (1)", menu.Text)
            ' Each sub-item's text is CStr of the scheduled time.
            Assert.Equal(CStr(New Date(2030, 1, 2, 3, 4, 5)), menu.MenuItems(0).Text)

            ' After the only entry is cleared, the menu turns disabled, and the other program's
            ' schedule is left as it was.
            r.Run("CtxMenu_ClearWakeupTimer_Click", menu.MenuItems(0), EventArgs.Empty)
            Assert.False(menu.Enabled)
            Assert.Null(TNotifications.GetNotifications("PowerRadio"))
            Assert.Equal(New Date(2031, 5, 6, 7, 0, 0), TNotifications.GetNotifications("Other")(0).DateTime)
        End Using
    End Sub
End Class
