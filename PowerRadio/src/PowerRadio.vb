' Declares the main window of the radio program as a borderless form of 480 by 748 pixels, placed
' manually at (0, 52), with a shared Main that runs the form's default instance.
' InitializeComponent sets only the form's own properties between SuspendLayout and ResumeLayout,
' and Dispose releases the components container before the base form. The Friend fields hold the
' display labels, picture boxes, masked box and gesture recognizer. The private fields keep the
' device handle, presets, RDS text, scan progress, timers, images and context menus that the
' form's members share.
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class PowerRadio
    Inherits TControls.TForm

#Region " Windows Form Designer generated code "

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend displaybackground As System.Windows.Forms.Label
    Friend controlsbackground As System.Windows.Forms.Label
    ''' <summary>
    ''' WithEvents lets a method in the class handle this label's events with a Handles clause; the
    ''' other TLabel fields are plain references and would need AddHandler instead.
    ''' </summary>
    Friend WithEvents frequency As TControls.TLabel
    Friend PSname As TControls.TLabel
    Friend RdsTxtP As TControls.TLabel
    Friend TP As TControls.TLabel
    Friend TA As TControls.TLabel
    Friend coverage As TControls.TLabel
    Friend DIstereo As TControls.TLabel
    Friend TMCavail As TControls.TLabel
    Friend EONavail As TControls.TLabel
    Friend PTY As TControls.TLabel
    Friend RdsTxt As TControls.TLabel
    Friend RDSind As TControls.TLabel
    Friend ProgRef As TControls.TLabel
    Friend country As TControls.TLabel
    Friend language As TControls.TLabel
    Friend DIart As TControls.TLabel
    Friend DIcompressed As TControls.TLabel
    Friend MS As TControls.TLabel
    Friend LOGIND As TControls.TLabel
    Friend line1 As TControls.TLabel
    Friend line2 As TControls.TLabel
    Friend DIdynPTY As TControls.TLabel
    Friend RdsCLK As TControls.TLabel
    Friend RdsDate As TControls.TLabel
    Friend RSSIlbl As TControls.TLabel
    Friend antenna As TControls.TPictureBox
    Friend volume As TControls.TPictureBox
    ''' <summary>
    ''' Because this field is named TextBox, that name inside the class means this MaskedBox, not
    ''' the System.Windows.Forms.TextBox type, which must be written fully qualified here.
    ''' </summary>
    Friend WithEvents TextBox As TControls.MaskedBox
    Friend presetbanklbl As TControls.TLabel
    Friend AF As TControls.TLabel
    Friend countdown As TControls.TLabel
    Friend BattStatus As TControls.TLabel
    ''' <summary>
    ''' The field shares its type's name, so the type is spelled out in full; WithEvents allows its
    ''' gesture events to be handled with Handles clauses.
    ''' </summary>
    Friend WithEvents GestureRecognizer As Microsoft.WindowsMobile.Gestures.GestureRecognizer

    ''' <summary>
    ''' The attribute makes the debugger step over this method as non-user code.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Managed members are released only on the explicit Dispose path; when disposing is False,
        ' other managed objects may already be finalized and must not be touched.
        If disposing Then
            ' InitializeComponent never assigns components, so it can still be Nothing here, and
            ' the check keeps Dispose from throwing.
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        ' Runs on both paths so the base form always releases its window handle and its own
        ' resources.
        MyBase.Dispose(disposing)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'PowerRadio
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.AutoValidate = System.Windows.Forms.AutoValidate.Disable
        Me.ClientSize = New System.Drawing.Size(480, 748)
        Me.Location = New System.Drawing.Point(0, 52)
        ' Placed where Location says and without a caption, as on the phone, not where and how the
        ' desktop puts a new window.
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "PowerRadio"
        Me.Text = "Power Radio"
        Me.ResumeLayout(False)

    End Sub

#End Region

    ''' <summary>
    ''' Entry point: My.Forms.PowerRadio creates the default instance on first access, and
    ''' Application.Run shows it and pumps messages, so Main returns only after that form closes.
    ''' </summary>
    Shared Sub Main()
        Application.Run(My.Forms.PowerRadio)
    End Sub

    ' Global vars
    Public Shared RdsCBptr As mPowerRadio.RdsCallbackDelegate
    ''' <summary>
    ''' Logging state: the writer, a level and the target file name.
    ''' </summary>
    Private logstream As IO.TextWriter
    Private loglevel As Integer
    Private logfilename As String
    Private PRbackground As TControls.TPictureBox
    Private hFM As Integer 'handle to FM radio device
    Private g_frequency As Integer
    Private PresetButtonCount As Integer
    Private PresetButtonRows As Integer
    Private PresetButtonCols As Integer
    Private PresetBanksCount As Integer
    Private pTable As Presets
    Private coltable() As System.Drawing.Color
    Private fontTable() As System.Drawing.Font
    Private AFtableRaw() As Integer
    Private AFtable() As Integer
    Private AFtblLast As Integer
    Private RdsPI As Integer
    Private ret As Integer
    Private msgtxt As String
    Private fcpending As Integer
    Private fcwait As Integer
    Private fspending As Integer
    Private fnpending As Integer
    Private fipending As Boolean
    Private fmpending As Boolean
    Private OnScanWaitName As Boolean
    ''' <summary>
    ''' Full path whose text starts with the root hive name, rather than a subkey path under an
    ''' already opened root.
    ''' </summary>
    Private Const PRregkey As String = "HKEY_LOCAL_MACHINE\Software\PowerRadio"
    ''' <summary>
    ''' Timer period; the update constants below count ticks of this period, not seconds.
    ''' </summary>
    Private Const TMRINTERVAL As Integer = 200
    ''' <summary>
    ''' Counted in ticks: 5 ticks × 200 = 1000, which matches the one second stated only when
    ''' TMRINTERVAL is read as milliseconds.
    ''' </summary>
    Private Const CTLUPDATEINTERVAL As Double = 5 'update controls with RDS info every 1 sec
    ''' <summary>
    ''' Derived rather than literal, so it follows CTLUPDATEINTERVAL: 5 × 10 = 50 ticks, or 10000 at
    ''' 200 per tick.
    ''' </summary>
    Private Const TMRUPDATEINTERVAL10sec As Double = CTLUPDATEINTERVAL * 10 'update controls with RDS info every 10 sec
    ''' <summary>
    ''' 5 × 3 = 15 ticks, three seconds at 200 per tick; like the two above it is a Double, so
    ''' comparing an Integer counter with it converts the counter to Double.
    ''' </summary>
    Private Const RDSTXTSCROLLSTOPINTERVAL As Double = CTLUPDATEINTERVAL * 3
    Private Landscape As Boolean
    Private GestureKind As Microsoft.WindowsMobile.Gestures.GestureKind
    Private GesturePointBeg As Point
    Private GesturePointEnd As Point
    Private BgImgName As String
    Private CtlUpdateCtr As Integer
    Private tmr10sctr As Integer
    Private TApreviousVolume As Integer
    Private TApreviousMuteState As Integer
    Private TAsetVolume As Integer
    Private SleepTimerStart As Integer
    Private SleepTimer As Integer
    Private btnRepeatWait As Integer
    Private btnRepeatAction As mPowerRadio.RepeatAction
    Private imgPresetButton As Microsoft.Drawing.IImage
    Private imgPresetButtonPressed As Microsoft.Drawing.IImage
    Private imgPresetButtonActive As Microsoft.Drawing.IImage
    Private imgControlButton As Microsoft.Drawing.IImage
    Private imgControlButtonPressed As Microsoft.Drawing.IImage
    Private imgAntenna As Microsoft.Drawing.IImage
    Private imgAntennaRed As Microsoft.Drawing.IImage
    Private imgLocked As Microsoft.Drawing.IImage
    Private imgSpeaker As Microsoft.Drawing.IImage
    Private chash As Hashtable
    Private ctls As Control()
    Private app_path As String
    Private pf_path As String
    Private IsCooked As Boolean
    Private imgpath As String
    Private apath As Integer
    Private amute As Integer
    Private ablend As Integer
    Private amono As Integer
    Private PresetBank As Integer
    Private PresetUpdOnCallback As Boolean
    Private g_MinSeekRSSI As Integer
    Private g_Band As Integer
    Private g_TuneStep As Integer
    Private g_FreqFormatMask As String
    Private MaxRSSI As Integer
    Private RegionalComma As String
    Private SelectedSkin As String
    Private SyncRdsDateTime As Integer
    Private ShowStationIcons As Integer
    Private ShowBattInfo As Integer
    Private ScanAFcount As Integer
    ' AF scan (ScanAF): the AF list copy, its index, the call kind (0 auto, 1 menu), the tuned
    ' frequency, RSSI and mute to come back to, and {frequency, RSSI} per tuned alternative.
    Private AFtmp() As Integer
    Private AFtempidx As Integer
    Private AFscanKind As Integer
    Private AForigprop As Integer
    Private AForigpropRSSI As Integer
    Private AForigpropMute As Integer
    Private AFdata As ArrayList
    ' Band scan (ScanBand): the preset slot the next station found goes to.
    Private ScanPresetIndex As Integer
    Private arrVolBars() As Integer
    Private arrRssiBars() As Integer
    Private lastPreset As Integer
    Private m_evtQuit As Integer    ' handle of quit event
    Private m_th As System.Threading.Thread  ' thread object
    Private m_hQueue As Integer     ' handle for callback queue
    Private PowerThreadRunning As Boolean
    ''' <summary>
    ''' Each element is itself an untyped System.Array, so reading from it returns Object and needs
    ''' a cast or late binding.
    ''' </summary>
    Private FMbands() As Array
    Private ScaleFactor As Double
    Private ScaleImages As Boolean
    Private EarPlugIn As Boolean
    Private PRversion As String
    Private ScanWaitTimeout As Integer
    Private SquelchLevel As Integer
    Private SquelchMute As Boolean
    Private PreviousMute As Integer
    Private AutoScanAFLevel As Integer
    Private ExitOption As Integer
    Private FullScreen As Integer
    Private RdsScriptName As String
    Private RdsScriptPar As String
    Private RdsRegUpdFreq As Boolean
    Private RdsCountryCode As Integer
    Private RdsTP As Integer
    ''' <summary>
    ''' Typed Object: any member call on it needs a cast first or late binding.
    ''' </summary>
    Private PRclip As Object
    Private PRclipfunc As String
    ''' <summary>
    ''' An array of notifications, so more than one wakeup can be held at a time.
    ''' </summary>
    Private WakeupTimers() As TControls.TNotifications.Notification
    Private pwrstatus As TControls.TPlatform.SYSTEM_POWER_STATUS_EX
    Private pwrstatus2 As TControls.TPlatform.SYSTEM_POWER_STATUS_EX2
    Private BGbmpP As System.Drawing.Image
    Private BGbmpL As System.Drawing.Image
    Private dbgPanel1Img() As Microsoft.Drawing.IImage
    Private AudioPathImg() As Microsoft.Drawing.IImage
    Private AudioMuteImg() As Microsoft.Drawing.IImage
    Private fSearchBackImg() As Microsoft.Drawing.IImage
    Private fSearchFwdImg() As Microsoft.Drawing.IImage
    Private fDownImg() As Microsoft.Drawing.IImage
    Private fUpImg() As Microsoft.Drawing.IImage
    Private BlendImg() As Microsoft.Drawing.IImage
    Private StereoImg() As Microsoft.Drawing.IImage
    Private omenuImg() As Microsoft.Drawing.IImage
    Private VolUpImg() As Microsoft.Drawing.IImage
    Private VolDownImg() As Microsoft.Drawing.IImage
    Private PwrImg() As Microsoft.Drawing.IImage

    Private Const CTXSETRSSITEXT As String = "Set Sensitivity"
    Private Const CTXSETBANKCOUNTTEXT As String = "Number of preset banks"
    Private Const CTXSETSCANWAITTIMEOUTTEXT As String = "Set Scan wait timeout"
    Private Const CTXSETSQUELCHLEVEL As String = "Squelch Level"
    Private Const CTXSETAUTOSCANAFLEVEL As String = "Autoscan AF Level"
    Private Const CTXWAKEUPTIMERCLEAR As String = "Clear Wakeup Timer"
    Private Const CTXSETEXITOPTION As String = "Set Exit Option"
    Private Const CTXTAVOLUME As String = "TA volume"

    Private CtxMenu As System.Windows.Forms.ContextMenu
    Private CtxMenu_Tuner As System.Windows.Forms.MenuItem
    Private CtxMenu_SetBand As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' WithEvents marks the menu entries whose Click can be bound with Handles; CtxMenu_Tuner,
    ''' CtxMenu_SetBand, CtxMenu_TuningStep and the other plain MenuItem fields cannot be bound that
    ''' way and need AddHandler.
    ''' </summary>
    Private WithEvents CtxMenu_SetBandCCIR As System.Windows.Forms.MenuItem
    Private WithEvents CtxMenu_SetBandJPN As System.Windows.Forms.MenuItem
    Private WithEvents CtxMenu_SetBandWIDEJPN As System.Windows.Forms.MenuItem
    Private CtxMenu_TuningStep As System.Windows.Forms.MenuItem
    Private WithEvents CtxMenu_TuningStep50 As System.Windows.Forms.MenuItem
    Private WithEvents CtxMenu_TuningStep100 As System.Windows.Forms.MenuItem
    Private WithEvents CtxMenu_SetRSSI As System.Windows.Forms.MenuItem
    Private WithEvents CtxMenu_ScanWaitTimeout As System.Windows.Forms.MenuItem
    Private WithEvents CtxMenu_SyncRdsDateTime As System.Windows.Forms.MenuItem
    Private WithEvents CtxMenu_ScanBand As System.Windows.Forms.MenuItem
    Private Ctxmenu_Layout As System.Windows.Forms.MenuItem
    Private CtxMenu_SkinLoad As System.Windows.Forms.MenuItem
    Private WithEvents CtxMenu_ShowStationIcons As System.Windows.Forms.MenuItem
    Private WithEvents CtxMenu_ShowBattInfo As System.Windows.Forms.MenuItem
    Private WithEvents CtxMenu_FullScreen As System.Windows.Forms.MenuItem
    Private WithEvents CtxMenu_SetBankCount As System.Windows.Forms.MenuItem
    Private WithEvents CtxMenu_SortPresets As System.Windows.Forms.MenuItem
    Private WithEvents CtxMenu_TuneAF As System.Windows.Forms.MenuItem
    Private WithEvents CtxMenu_About As System.Windows.Forms.MenuItem
    Private Ctxmenu_Timer As System.Windows.Forms.MenuItem
    Private WithEvents CtxMenu_SetSleepTimer As System.Windows.Forms.MenuItem
    Private Ctxmenu_Extras As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' TControls.TMenuItem rather than the forms MenuItem, and not WithEvents, so any handler must
    ''' be attached with AddHandler.
    ''' </summary>
    Private Ctxmenu_HeadsetbuttonDoubleAction As TControls.TMenuItem
    Private Ctxmenu_HeadsetbuttonLongAction As TControls.TMenuItem
    Private CtxFrequency As System.Windows.Forms.ContextMenu
    Private omenu As TControls.TPictureBox

    Private RDSCoverageAreas() As String
    Private RDSProgramTypesLong() As String
    Private RDSProgramTypesShort() As String
    Private RdsWeekDay() As String
    ''' <summary>
    ''' The only two-dimensional table here, so each lookup takes two indices, unlike the
    ''' one-dimensional RDS tables beside it.
    ''' </summary>
    Private RDScountries(,) As String
    Private RdsLanguages() As String

End Class
