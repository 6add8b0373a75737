' Sets up the radio form when it loads and decides what happens when it closes. Load resets
' counters, pending flags and settings to defaults, sizes the lookup and image arrays, creates the
' context menu items and timers, and fills the RDS text tables. It then clears stored registry
' values, sets Tag to "FORMLOAD" and starts tmr2 at 100 ms. Closing reads Tag and ExitOption: any
' Tag other than "close" cancels the close and calls PRexit instead.
Imports System.Threading
Imports TControls.TPlatform
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices
Imports System.Drawing.Imaging
Imports System.math
Imports Microsoft.Win32
Imports Microsoft.WindowsMobile.Gestures
Imports Microsoft.Drawing

Partial Public Class PowerRadio
    Inherits TControls.TForm

#Region "Form Variables"

    'Context menu items
    Dim WithEvents CtxMenu_ClearSleepTimer As MenuItem
    Dim WithEvents CtxMenu_SetWakeupTimer As MenuItem
    Dim WithEvents CtxMenu_ClearWakeupTimer As MenuItem
    Dim WithEvents Ctxmenu_Help As MenuItem
    Dim WithEvents Ctxmenu_ExitOption As MenuItem
    Dim WithEvents Ctxmenu_RestoreVolume As MenuItem
    Dim WithEvents Ctxmenu_SquelchLevel As MenuItem
    Dim WithEvents Ctxmenu_AutoScanAFLevel As MenuItem
    Dim WithEvents Ctxmenu_TAvolume As MenuItem
    Dim WithEvents Ctxmenu_HeadsetAction As TControls.TMenuItem
    Dim WithEvents CtxMenu_DEBUG As MenuItem
    Dim WithEvents CtxMenu_DEBUG_RdsExit As MenuItem
    Dim WithEvents CtxFrequency_Enter As MenuItem

    'Timers
    Dim WithEvents tmr As System.Windows.Forms.Timer
    ''' <summary>
    ''' tmrp is created only when logging bit 2 is set, so it can stay Nothing and its WithEvents
    ''' handlers never fire.
    ''' </summary>
    Dim WithEvents tmr2 As System.Windows.Forms.Timer
    Dim WithEvents tmrp As System.Windows.Forms.Timer
#End Region
    Private Sub PowerRadio_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated

        ' Activated runs each time the form comes to the foreground, so the inactive SIP state is
        ' requested again on every return to the form.
        SetSipIcon(SIPINFO_STATE.SIP_STATE_INACTIVE)
    End Sub
    Private Sub PowerRadio_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' The "FORMLOAD" Tag set at the end of Load also fails this test, so a close request is
        ' turned into a PRexit call until Tag reads exactly "close".
        If Me.Tag <> "close" Then
            ' Cancelling keeps the form alive, and making it visible first means PRexit runs with
            ' the form on screen.
            e.Cancel = True
            Me.Visible = True
            Me.Show()
            PRexit()
        Else
            ' Load sets ExitOption to 0, so RdsExit runs only after ExitOption is later set to 2
            ' and a real close happens.
            If ExitOption = 2 Then
                RdsExit()
            End If
        End If
    End Sub
    Private Sub PowerRadio_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        'Initialize Gesture Recognizer
        If Environment.OSVersion.Version.Major = 5 And Environment.OSVersion.Version.Minor = 2 And Environment.OSVersion.Version.Build >= 21234 Then
            GestureRecognizer = New GestureRecognizer
            GestureRecognizer.TargetControl = Me
        End If

        PresetButtonCount = 15
        PresetBanksCount = 3
        pTable = New Presets
        AFtblLast = -1
        fcpending = 0
        fcwait = 0
        fspending = 0
        fnpending = 0
        fipending = False
        fmpending = False
        GestureKind = 0
        OnScanWaitName = True
        ' Both counters start at their full interval values rather than at zero.
        CtlUpdateCtr = CTLUPDATEINTERVAL
        tmr10sctr = TMRUPDATEINTERVAL10sec
        TApreviousVolume = -1
        TApreviousMuteState = -1
        ' ReDim takes the upper bound, so this gives one slot per AppColors and AppFonts member.
        ' The same holds for every ReDim below.
        ReDim coltable(AppColors.count - 1)
        ReDim fontTable(AppFonts.count - 1)
        ReDim AFtableRaw(100)
        SleepTimerStart = 0
        SleepTimer = 0
        btnRepeatWait = 0
        btnRepeatAction = mPowerRadio.RepeatAction.REPnothing
        chash = New Hashtable
        PresetBank = 0
        g_Band = 0
        ' With this mask a value of 87.5 formats as "87.50" and 108 as "108.00".
        g_FreqFormatMask = "#00.00"
        g_MinSeekRSSI = 25
        SelectedSkin = ""
        SyncRdsDateTime = 0
        ShowStationIcons = 1
        ShowBattInfo = 1
        ReDim arrVolBars(15)
        ReDim arrRssiBars(15)
        PowerThreadRunning = False
        ' Each entry is a {low, high} pair. Entry 2 runs from 76000 to 108000, so it spans the
        ' ranges of entries 0 and 1 together.
        ReDim FMbands(2)
        FMbands(0) = New Integer() {87500, 108000}
        FMbands(1) = New Integer() {76000, 91000}
        FMbands(2) = New Integer() {76000, 108000}
        EarPlugIn = True
        ScanWaitTimeout = 9
        SquelchLevel = 0
        AutoScanAFLevel = 0
        ExitOption = 0
        FullScreen = 0
        RdsRegUpdFreq = False
        ReDim ctls(0)
        SquelchMute = False

        ReDim dbgPanel1Img(3)
        ReDim AudioPathImg(3)
        ReDim AudioMuteImg(3)
        ReDim fSearchBackImg(3)
        ReDim fSearchFwdImg(3)
        ReDim fDownImg(3)
        ReDim fUpImg(3)
        ReDim BlendImg(3)
        ReDim StereoImg(3)
        ReDim omenuImg(3)
        ReDim VolUpImg(3)
        ReDim VolDownImg(3)
        ReDim PwrImg(3)

        ' Menu items are only instantiated here. No caption or parent menu is set in this method,
        ' so they stay invisible until other code builds the menu.
        CtxMenu = New ContextMenu

        CtxMenu_Tuner = New MenuItem
        CtxMenu_SetBand = New MenuItem
        CtxMenu_SetBandCCIR = New MenuItem
        CtxMenu_SetBandJPN = New MenuItem
        CtxMenu_SetBandWIDEJPN = New MenuItem
        CtxMenu_TuningStep = New MenuItem
        CtxMenu_TuningStep50 = New MenuItem
        CtxMenu_TuningStep100 = New MenuItem
        CtxMenu_SetRSSI = New MenuItem
        CtxMenu_ScanWaitTimeout = New MenuItem
        CtxMenu_SyncRdsDateTime = New MenuItem
        CtxMenu_ScanBand = New MenuItem
        Ctxmenu_Layout = New MenuItem
        CtxMenu_SkinLoad = New MenuItem
        CtxMenu_ShowStationIcons = New MenuItem
        CtxMenu_ShowBattInfo = New MenuItem
        CtxMenu_FullScreen = New MenuItem
        CtxMenu_SetBankCount = New MenuItem
        CtxMenu_SortPresets = New MenuItem
        CtxMenu_TuneAF = New MenuItem
        CtxMenu_About = New MenuItem
        Ctxmenu_Timer = New MenuItem
        CtxMenu_SetSleepTimer = New MenuItem
        CtxMenu_ClearSleepTimer = New MenuItem
        CtxMenu_SetWakeupTimer = New MenuItem
        CtxMenu_ClearWakeupTimer = New MenuItem
        Ctxmenu_Extras = New MenuItem
        Ctxmenu_Help = New MenuItem
        Ctxmenu_ExitOption = New MenuItem
        Ctxmenu_RestoreVolume = New MenuItem
        Ctxmenu_SquelchLevel = New MenuItem
        Ctxmenu_AutoScanAFLevel = New MenuItem
        Ctxmenu_TAvolume = New MenuItem
        ' These three headset entries use TControls.TMenuItem, while the other entries are plain
        ' MenuItem.
        Ctxmenu_HeadsetbuttonDoubleAction = New TControls.TMenuItem
        Ctxmenu_HeadsetbuttonLongAction = New TControls.TMenuItem
        Ctxmenu_HeadsetAction = New TControls.TMenuItem
        CtxMenu_DEBUG = New MenuItem
        CtxMenu_DEBUG_RdsExit = New MenuItem

        CtxFrequency = New ContextMenu
        CtxFrequency_Enter = New MenuItem

        tmr = New System.Windows.Forms.Timer
        tmr2 = New System.Windows.Forms.Timer
        ' The And tests the bit worth 2, so a loglevel of 3 or 2 creates the timer but 1 does not.
        ' Once created, it ticks every 60000 ms, once a minute.
        If (loglevel And 2) Then
            tmrp = New System.Windows.Forms.Timer
            tmrp.Interval = 60000
            tmrp.Enabled = True
        End If

        ' Both power status structures are allocated once here and kept in fields.
        pwrstatus = New SYSTEM_POWER_STATUS_EX
        pwrstatus2 = New SYSTEM_POWER_STATUS_EX2

        ' There are 16 entries, so every 4-bit code from 0 to 15 has a label.
        RDSCoverageAreas = New String() {"LOC", "INT", "NAT", "SREG", "R1", "R2", "R3", "R4", "R5", "R6", "R7", "R8", "R9", "R10", "R11", "R12"}
        ' The long and short program type tables both hold 32 entries in the same order, so one
        ' index gives both forms: index 10 is "Pop Music" and "Pop M".
        RDSProgramTypesLong = New String() {"None", "News", "Current Affairs", "Information", "Sport", "Education", "Drama", "Cultures", "Science", _
                           "Varied Speech", "Pop Music", "Rock Music", "Easy Listening", "Light Classics M", "Serious Classics", "Other Music", _
                           "Weather & Metr", "Finance", "Children's Progs", "Social Affairs", "Religion", "Phone In", "Travel & Touring", _
                           "Leisure & Hobby", "Jazz Music", "Country Music", "National Music", "Oldies Music", "Folk Music", "Documentary", "Alarm Test", "Alarm - Alarm!"}
        RDSProgramTypesShort = New String() {"None", "News", "Affairs", "Info", "Sport", "Educate", "Drama", "Culture", "Science", _
                         "Varied", "Pop M", "Rock M", "Easy M", "Light M", "Classics", "Other M", _
                         "Weather", "Finance", "Children", "Social", "Religion", "Phone In", "Travel", _
                         "Leisure", "Jazz", "Country", "Nation M", "Oldies", "Folk M", "Document", "TEST", "Alarm!"}
        ' Index 0 holds "??" so that 1 to 7 map straight to the days, starting from Monday.
        RdsWeekDay = New String() {"??", "Mo", "Tu", "We", "Th", "Fr", "Sa", "So"}
        ' The array has 5 rows and 16 columns. Column 0 of each row holds that row's number as
        ' text, and columns 1 to 15 hold country codes. An empty string marks a slot with no
        ' country.
        RDScountries = New String(4, 15) {{CStr(224), "DE", "DZ", "AD", "IL", "IT", "BE", "RU", "PS", "AL", "AT", "HU", "MT", "DE", "", ""}, _
                                         {CStr(225), "GR", "CY", "SM", "CH", "JO", "FI", "LU", "BG", "DK", "GI", "IQ", "GB", "LY", "RO", "FR"}, _
                                         {CStr(226), "MA", "CZ", "PL", "VA", "SK", "SY", "TN", "", "LI", "IS", "MC", "LT", "YU", "ES", "NO"}, _
                                         {CStr(227), "", "IE", "TR", "MK", "", "", "", "NL", "LV", "LB", "", "HR", "", "SE", "BY"}, _
                                         {CStr(228), "MD", "EE", "", "", "", "UA", "", "PT", "SI", "", "", "", "", "", "BA"}}

        ' The table has 128 entries, indices 0 to 127, laid out eight per line. Index 64 is "clean
        ' feed", and unused codes hold empty strings.
        RdsLanguages = New String() {"unknown", "Albanian", "Breton", "Catalan", "Croatian", "Welsh", "Czech", "Danish", _
                                     "German", "English", "Spanish", "Esperanto", "Estonian", "Basque", "Faroese", "French", _
                                     "Frisian", "Irish", "Gaelic", "Galician", "Icelandic", "Italian", "Lappish", "Latin", _
                                     "Latvian", "Luxembourgian", "Lithuanian", "Hungarian", "Maltese", "Dutch", "Norwegian", "Occitan", _
                                     "Polish", "Portuguese", "Romanian", "Romansh", "Serbian", "Slovak", "Slovence", "Finnish", _
                                     "Swedish", "Turkish", "Flemish", "Walloon", "", "", "", "", _
                                     "", "", "", "", "", "", "", "", _
                                     "", "", "", "", "", "", "", "", _
                                     "clean feed", "", "", "", "", "Zulu", "Vietnamese", "Uzbek", _
                                     "Urdu", "Ukrainian", "Thai", "Telugu", "Tatar", "Tamil", "Tadzhik", "Swahili", _
                                     "Sranan Tongo", "Somali", "Sinhalese", "Shona", "Serbo-Croat", "Ruthenian", "Russian", "Quechua", _
                                     "Pushtu", "Punjabi", "Persian", "Papamiento", "Oriya", "Nepali", "Ndebele", "Marathi", _
                                     "Moldavian", "Malaysian", "Malagasay", "Macedonian", "Laotian", "Korean", "Khmer", "Kazakh", _
                                     "Kannada", "Japanese", "Indonesian", "Hindi", "Hebrew", "Hausa", "Gurani", "Gujurati", _
                                     "Greek", "Georgian", "Fulani", "Dari", "Churash", "Chinese", "Burmese", "Bulgarian", _
                                     "Bengali", "Belorussian", "Bambora", "Azerbijani", "Assamese", "Armenian", "Arabic", "Amharic"}

        ' The clear runs on every load before tmr2 starts, so each start begins without the values
        ' a prior run stored, apart from the ones RegistryClear keeps.
        RegistryClear()

        Me.Tag = "FORMLOAD"
        tmr2.Interval = 100
        tmr2.Enabled = True
    End Sub
    ''' <summary>
    ''' Every value under the key is deleted except "OnRdsDataChange" and the LOG* values. If the
    ''' key does not exist, nothing happens.
    ''' </summary>
    Sub RegistryClear()
        Dim keyHandle As Microsoft.Win32.RegistryKey
        Dim valueName() As String
        Dim i As Integer
        Dim delVal As Boolean

        ' The key is opened writable (True) because values are deleted from it. OpenSubKey returns
        ' Nothing when the key is missing, which the check below handles.
        keyHandle = Registry.LocalMachine.OpenSubKey("Software\PowerRadio", True)
        delVal = False
        If Not keyHandle Is Nothing Then
            valueName = keyHandle.GetValueNames()
            For i = 0 To valueName.Length - 1
                ' delVal is reset to True for each name, and both checks can only clear it.
                ' "LogLevel" gives "Log", upper-cased to "LOG", so it is kept. A two-letter name
                ' such as "LO" comes back whole from Left, fails the test and is deleted.
                delVal = True
                If valueName(i) = "OnRdsDataChange" Then delVal = False
                If UCase(Strings.Left(valueName(i), 3)) = "LOG" Then delVal = False
                If delVal Then keyHandle.DeleteValue(valueName(i))
            Next
            ' Close releases the handle, and it is reached only when the key was opened.
            keyHandle.Close()
        End If

    End Sub

End Class
