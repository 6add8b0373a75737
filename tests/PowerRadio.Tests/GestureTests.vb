Imports Microsoft.WindowsMobile.Gestures

''' <summary>
''' Gestures over the radio form. The program makes its recognizer only on the phone's OS version,
''' so the test gives the form one (its WithEvents GestureRecognizer) as PowerRadio_Load does.
''' </summary>
Public Class GestureTests
    Const Flags As Reflection.BindingFlags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic

    Shared Sub Mouse(ByVal c As Control, ByVal what As String, ByVal x As Integer, ByVal y As Integer)
        GetType(Control).GetMethod("OnMouse" & what, Flags).Invoke(c, New Object() {New MouseEventArgs(MouseButtons.Left, 1, x, y, 0)})
    End Sub

    ''' <summary>
    ''' Presses c, drags it dx sideways and releases it, then lets the gesture end.
    ''' </summary>
    Shared Sub Swipe(ByVal c As Control, ByVal dx As Integer)
        Mouse(c, "Down", 45, 20)
        Mouse(c, "Move", 45 + dx \ 2, 22)
        Mouse(c, "Move", 45 + dx, 24)
        Mouse(c, "Up", 45 + dx, 24)
        Radio.Pump(300)
    End Sub

    <Fact>
    Public Sub SwipeChangesBankWithoutTuningAndTapStillTunes()
        Using r As New Radio("Preset1=88000 | ONE | 0 | 0" & vbLf & "Preset2=90000 | TWO | 0 | 0" & vbLf &
                             "Frequency=95000" & vbLf & "NumberOfBanks=3" & vbLf)
            Dim rec As New GestureRecognizer
            r.Form.GetType().GetProperty("GestureRecognizer", Flags).SetValue(r.Form, rec)
            rec.TargetControl = r.Form
            ' The first key of bank 2 holds a station, so a release that tuned would be seen.
            r.Field("pTable").SetFrequency(r.Field("PresetButtonCount"), 100000)
            Assert.True(Radio.WaitFor(Function() r.Field("g_frequency") = 95000))

            ' Leftwards on a key: the next bank, and its key's release does not tune.
            Swipe(r.Ctl("p0i"), -200)
            Assert.Equal(1, CInt(r.Field("PresetBank")))
            Assert.Equal("FM2/3", r.Ctl("presetbanklbl").Text)
            Radio.Pump(500)
            Assert.Equal(95000, CInt(r.Field("g_frequency")))

            ' Rightwards over the background: back to bank 1; the gesture ends there.
            Swipe(r.Ctl("PRbackground"), 200)
            Assert.Equal(0, CInt(r.Field("PresetBank")))

            ' A plain tap on a key tunes its preset.
            r.Tap("p1i")
            Assert.True(Radio.WaitFor(Function() r.Field("g_frequency") = 90000))
        End Using
    End Sub
End Class
