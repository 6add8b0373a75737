''' <summary>
''' Starts the radio form as the program does (Show runs PowerRadio_Load and FormLoader) from the
''' test folder, where the build put the program, its data and the stand-ins, and reaches the
''' form's private members for the tests.
''' </summary>
Public Class Radio
    Implements IDisposable

    Public Shared ReadOnly Folder As String = IO.Path.GetDirectoryName(GetType(PowerRadio.PowerRadio).Assembly.Location)
    Public Shared ReadOnly IniFile As String = IO.Path.Combine(Folder, "PowerRadio.ini")
    Const Flags As Reflection.BindingFlags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public
    Public ReadOnly Form As PowerRadio.PowerRadio

    ''' <summary>
    ''' ini: the PowerRadio.ini to start with (Nothing: none, as at the first start); answers: the
    ''' buttons that close the message boxes the start shows.
    ''' </summary>
    Public Sub New(ByVal ini As String, ByVal ParamArray answers() As String)
        For Each old As String In IO.Directory.GetFiles(Folder, "PowerRadio*.ini")
            IO.File.Delete(old)
        Next
        If ini IsNot Nothing Then IO.File.WriteAllText(IniFile, ini)
        Dialogs.Answer(answers)
        ' The tuner is found closed, as after the last power off, whatever the test before left.
        PowerRadio.mPowerRadio.RdsExit()
        ' And the device is on, as when the radio is started by hand.
        TControls.TPlatform.SetSystemPowerState(Nothing, &H10000, 0)
        ' And no power or button message left for the radio of the test before waits in its queue.
        Dim opts As New TControls.TPlatform.MSGQUEUEOPTIONS
        opts.Initialize()
        opts.bReadAccess = True
        Dim q As Integer = TControls.TPlatform.CreateMsgQueue("PowerRadioQueue", opts)
        Dim buf(1023) As Byte, n As Integer, flags As Integer
        Do While TControls.TPlatform.ReadMsgQueue(q, buf, buf.Length, n, 0, flags)
        Loop
        Form = New PowerRadio.PowerRadio
        Form.Show()
        Pump(1500)
    End Sub

    Public Function Field(ByVal name As String) As Object
        Return GetType(PowerRadio.PowerRadio).GetField(name, Flags).GetValue(Form)
    End Function

    Public Sub SetField(ByVal name As String, ByVal value As Object)
        GetType(PowerRadio.PowerRadio).GetField(name, Flags).SetValue(Form, value)
    End Sub

    Public Function Run(ByVal name As String, ByVal ParamArray args() As Object) As Object
        Return GetType(PowerRadio.PowerRadio).GetMethod(name, Flags).Invoke(Form, args)
    End Function

    ''' <summary>
    ''' A property of the tuner the radio opened, as FMGetProp answers it.
    ''' </summary>
    Public Function Prop(ByVal id As PowerRadio.mPowerRadio.FMPropID) As Integer
        Dim v As Integer
        PowerRadio.mPowerRadio.FMGetProp(Field("hFM"), id, v)
        Return v
    End Function

    Public Function Ctl(ByVal name As String) As Control
        Return Run("FindControl", name)
    End Function

    ''' <summary>
    ''' Presses and releases a control as a tap does (the handlers the program wired to it).
    ''' </summary>
    Public Sub Tap(ByVal name As String, Optional ByVal holdms As Integer = 0)
        Dim c As Control = Ctl(name)
        Dim e As New MouseEventArgs(MouseButtons.Left, 1, 2, 2, 0)
        GetType(Control).GetMethod("OnMouseDown", Flags).Invoke(c, New Object() {e})
        Pump(holdms)
        GetType(Control).GetMethod("OnMouseUp", Flags).Invoke(c, New Object() {e})
        GetType(Control).GetMethod("OnClick", Flags).Invoke(c, New Object() {EventArgs.Empty})
    End Sub

    ''' <summary>
    ''' Lets the form's timers and the callbacks of the tuner's thread run for ms milliseconds.
    ''' </summary>
    Public Shared Sub Pump(ByVal ms As Integer)
        Dim until As Date = Now.AddMilliseconds(ms)
        Do
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop While Now < until
    End Sub

    ''' <summary>
    ''' Pumps until test holds, for at most ms milliseconds; gives its last value.
    ''' </summary>
    Public Shared Function WaitFor(ByVal test As Func(Of Boolean), Optional ByVal ms As Integer = 5000) As Boolean
        Dim until As Date = Now.AddMilliseconds(ms)
        Do
            If test() Then Return True
            Pump(20)
        Loop While Now < until
        Return test()
    End Function

    ''' <summary>
    ''' Powers the radio off as the power button does (PRexit), which saves PowerRadio.ini.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Form.IsDisposed Then
            ' PRexit does nothing while a scan is pending; the test may have left one.
            SetField("fspending", 0)
            Run("PRexit")
            Pump(200)
        End If
        ' Here the process goes on after a power off: its timers are stopped as its end would
        ' (a suspend the form had still to send would reach the next test's radio).
        For Each t As String In {"_tmr", "_tmr2", "_tmrp"}
            If Field(t) IsNot Nothing Then CType(Field(t), Timer).Dispose()
        Next
        Form.Dispose()
    End Sub
End Class
