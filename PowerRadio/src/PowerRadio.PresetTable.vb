' Extends the PowerRadio form with control registration, image loading, sleep and wakeup timer
' menus, gesture-driven preset bank paging and relayout on orientation change, and defines the
' preset storage used by that paging. Presets keeps Preset records in one array that may hold
' Nothing gaps, and each stored Preset's Index is set to its slot whenever the setters, Insert,
' Delete or Sort place it. On an orientation flip, the resize handler derives PresetBanksCount
' from the table's last occupied slot. The scroll gesture handler wraps PresetBank within that
' count before redrawing. Sort uses PresetComparer to order unlocked presets by frequency and
' refills the slots around the locked ones.
Imports System.Runtime.InteropServices
Imports TControls
Imports Microsoft.WindowsMobile.Gestures

Partial Public Class PowerRadio
    Inherits TForm

#Region "custom controls"

    ''' <summary>
    ''' Appends ctl to ctls, growing the array by one since the new upper bound equals the old
    ''' length, and maps the hash of its Name to that slot in chash. It then recurses depth-first
    ''' into child controls, so a parent always sits before its descendants. ctls must already
    ''' exist, even if empty.
    ''' </summary>
    Public Sub HashControl(ByVal ctl As Control)
        ReDim Preserve ctls(ctls.Length)
        ctls(ctls.Length - 1) = ctl
        chash.Add(ctls(ctls.Length - 1).Name.GetHashCode, ctls.Length - 1)
        If ctl.Controls.Count > 0 Then
            For i As Integer = 0 To ctl.Controls.Count - 1
                HashControl(ctl.Controls(i))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Decodes the file through the imaging factory's CreateImageFromFile and returns the resulting
    ''' IImage as an untyped Object.
    ''' </summary>
    Public Function GetIImage(ByVal fname As String)
        Dim Factory As Microsoft.Drawing.IImagingFactory
        Dim IImage As Microsoft.Drawing.IImage
        IImage = Nothing
        Factory = Microsoft.Drawing.ImagingFactory.GetImaging()
        Factory.CreateImageFromFile(fname, IImage)
        Return IImage
    End Function

#End Region

#Region "Enums and Consts"

    ''' <summary>
    ''' Values run from 0 with no gaps, so count ends up as 25, the number of colour slots before
    ''' it.
    ''' </summary>
    Enum AppColors
        DatapanelColor = 0
        DatapanelIndicatorColor
        DatapanelIndicatorHighlightColor
        DatapanelTAHighlightColor
        DatapanelFrequencyColor
        DatapanelFrequencyHighlightColor
        DatapanelStationnameColor
        DatapanelStationnameHighlightColor
        DatapanelVolumebarsColor
        DatapanelVolumebarsHighlightColor
        DatapanelRSSIbarsColor
        DatapanelRSSIbarsHighlightColor
        DatapanelRdstextColor
        DatapanelSleeptimerColor
        DatapanelPresetButtonBackColor
        DatapanelPresetButtonFrequencyColor
        DatapanelPresetButtonFrequencyHighlightColor
        DatapanelPresetButtonStationnameColor
        DatapanelPresetButtonStationnameHighlightColor
        DatapanelTPEonColor
        ControlpanelColor
        ControlpanelButtonBackColor
        ControlpanelButtonColor
        ControlpanelButtonHighlightColor
        BatteryStatusColor
        count
    End Enum

    ''' <summary>
    ''' The coltable slots (named by AppColors) that the RDS indicators use.
    ''' </summary>
    Enum PowerRadioColorTableIndex
        RDSnormal = AppColors.DatapanelIndicatorColor
        RDSowner = AppColors.DatapanelIndicatorHighlightColor
        RDStraffic = AppColors.DatapanelTAHighlightColor
        ''' <summary>
        ''' Scanning and RDSownerPS both resolve to DatapanelStationnameHighlightColor (7), so they
        ''' name one and the same slot.
        ''' </summary>
        Scanning = AppColors.DatapanelStationnameHighlightColor
        RDSownerPS = AppColors.DatapanelStationnameHighlightColor
        EONavail = AppColors.DatapanelTPEonColor
    End Enum

    ''' <summary>
    ''' Numbered from 0, so count is 9, the number of font slots.
    ''' </summary>
    Enum AppFonts
        DatapanelIndicatorFont
        DatapanelFrequencyFont
        DatapanelStationnameFont
        DatapanelRdstextFont
        DatapanelPresetbuttonFrequencyFont
        DatapanelPresetbuttonFrequencyHighlightFont
        DatapanelPresetbuttonStationnameFont
        DatapanelPresetbuttonStationnameHighlightFont
        BatteryStatusFont
        count
    End Enum

    ''' <summary>
    ''' none is 0 and Length, last, equals 21, the number of entries before it.
    ''' </summary>
    Enum PRcontrol
        none = 0
        RemoteControl
        HeadsetButtonDouble
        HeadsetButtonLong
        PresetPrev
        PresetNext
        SeekFwd
        SeekRev
        Mute
        Unmute
        MuteToggle
        Headset
        Speaker
        AudioPathToggle
        BlendOn
        BlendOff
        BlendToggle
        Stereo
        Mono
        StereoToggle
        PowerOff
        Length
    End Enum

    Enum PresetsUpdateFunction
        RemoveHighlight = 0
        SetHighlight
        ForceRepaint
    End Enum

#End Region

    ''' <summary>
    ''' Stops tmr2 and zeroes both the start and duration of the sleep timer, then hides and empties
    ''' the countdown label.
    ''' </summary>
    Private Sub CtxMenu_ClearSleepTimer_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CtxMenu_ClearSleepTimer.Click
        tmr2.Enabled = False
        SleepTimerStart = 0
        SleepTimer = 0
        countdown.Visible = False
        countdown.Text = ""
    End Sub

#Region "context menu Clear Wakeup Timer (#)"

    ''' <summary>
    ''' Rebuilds the submenu from the notifications registered under "PowerRadio". Nothing means
    ''' there are none, so the item shows the plain caption and is disabled. Otherwise the caption
    ''' carries the count, e.g. "(2)", and each notification gets one child item labelled with its
    ''' DateTime, all wired to the same click handler.
    ''' </summary>
    Private Sub CreateCtxWakeuptimerClear()
        WakeupTimers = TNotifications.GetNotifications("PowerRadio")
        CtxMenu_ClearWakeupTimer.MenuItems.Clear()
        If WakeupTimers Is Nothing Then
            CtxMenu_ClearWakeupTimer.Text = CTXWAKEUPTIMERCLEAR
            CtxMenu_ClearWakeupTimer.Enabled = False
        Else
            CtxMenu_ClearWakeupTimer.Text = CTXWAKEUPTIMERCLEAR & " (" & WakeupTimers.Length & ")"
            For Each a As TNotifications.Notification In WakeupTimers
                Dim m2 As New MenuItem
                m2.Text = a.DateTime
                AddHandler m2.Click, AddressOf CtxMenu_ClearWakeupTimer_Click
                CtxMenu_ClearWakeupTimer.MenuItems.Add(m2)
            Next
            CtxMenu_ClearWakeupTimer.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' The call uses only this executable's path and t, not which item raised the click. Afterwards
    ''' the menu is rebuilt so its caption and children match the notifications that now exist.
    ''' </summary>
    Private Sub CtxMenu_ClearWakeupTimer_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim name As String
        Dim t As TPlatform.SYSTEM_TIME
        name = System.Reflection.Assembly.GetExecutingAssembly.GetName.CodeBase
        TPlatform.CeRunAppAtTime(name, t)
        CreateCtxWakeuptimerClear()
    End Sub

#End Region

#Region "gesture handling"

    ''' <summary>
    ''' GestureKind stays set until GestureRecognizer_End clears it.
    ''' </summary>
    Private Sub GestureRecognizer_DoubleSelect(ByVal sender As Object, ByVal e As Microsoft.WindowsMobile.Gestures.GestureEventArgs) Handles GestureRecognizer.DoubleSelect
        GestureKind = e.Kind
    End Sub

    ''' <summary>
    ''' Paging is ignored while fspending is above zero. A left scroll moves to the next bank and a
    ''' right scroll to the previous, wrapping at both ends. With PresetBanksCount 3, bank 2 plus
    ''' left becomes 3 and wraps to 0, and bank 0 plus right becomes -1 and wraps to 2.
    ''' </summary>
    Private Sub GestureRecognizer_Scroll(ByVal sender As Object, ByVal e As Microsoft.WindowsMobile.Gestures.GestureScrollEventArgs) Handles GestureRecognizer.Scroll
        If fspending > 0 Then Exit Sub
        GestureKind = e.Kind
        Select Case e.ScrollDirection
            Case GestureScrollDirection.Left
                PresetBank += 1
                If PresetBank >= PresetBanksCount Then PresetBank = 0
            Case GestureScrollDirection.Right
                PresetBank -= 1
                If PresetBank < 0 Then PresetBank = PresetBanksCount - 1
        End Select
        PresetsShow()
    End Sub

    ''' <summary>
    ''' Comes after the release's own MouseUp (preset_MouseUp has already skipped tuning), so a
    ''' gesture that did not end on a preset key does not keep the next tap from tuning.
    ''' </summary>
    Private Sub GestureRecognizer_End(ByVal sender As Object, ByVal e As Microsoft.WindowsMobile.Gestures.GestureEventArgs) Handles GestureRecognizer.End
        ' Clears the recorded gesture so later taps are treated as plain taps.
        GesturePointBeg = New Point(0, 0)
        GesturePointEnd = New Point(0, 0)
        GestureKind = 0
    End Sub

#End Region

    ''' <summary>
    ''' Adds the form's Top to Y before asking the OS which window lies at the point. It then
    ''' compares that handle only with the form's direct child controls. It returns the matching
    ''' control's Name, or "" when no direct child owns the window.
    ''' </summary>
    Private Function GetControlFromPoint(ByVal p As Point)
        Dim p2 As Point = New Point(p.X, p.Y + Top)
        Dim hwnd As IntPtr = TPlatform.WindowFromPoint(p2)
        Dim returnval As String = ""
        For Each c As Control In Controls
            If c.Handle = hwnd Then
                returnval = c.Name
                Exit For
            End If
        Next
        Return returnval
    End Function

    ''' <summary>
    ''' Relays out only when the screen's width/height relation has flipped and the form already has
    ''' controls. SuspendPaint is raised for the whole relayout and lowered at the end.
    ''' </summary>
    Private Sub PowerRadio_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        Dim bounds As Rectangle = Screen.PrimaryScreen.Bounds
        Dim newLandscape As Boolean = bounds.Width > bounds.Height

        If newLandscape <> Landscape And Controls.Count > 0 Then
            Dim starttick As Integer = System.Environment.TickCount

            System.Diagnostics.Trace.WriteLine(System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width & " x " & System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height)
            Landscape = newLandscape

            SuspendPaint = True

            SetScreenVars()

            ReInit()

            ' Without a background image name the background is cleared. Otherwise the landscape
            ' or portrait bitmap is chosen and the control is sized to it.
            If BgImgName Is Nothing Then
                PRbackground.Image = Nothing
            Else
                PRbackground.Image = IIf(Landscape, BGbmpL, BGbmpP)
                PRbackground.Size = PRbackground.Image.Size
            End If
            ' The background ends up behind every other control once its rendering is re-enabled.
            PRbackground.BringToFront()
            PRbackground.SuspendRender = False
            PRbackground.SendToBack()

            SetFormPL()

            ' In landscape the bars are anchored to the right edge, e.g. width 640 puts RSSI at x
            ' 602 and VOL at x 622. In portrait both sit at x 462, with VOL lower at y 107.
            If Landscape Then
                SetBarControlPL("RSSI", bounds.Width - 38, 29)
                SetBarControlPL("VOL", bounds.Width - 18, 29)
            Else
                SetBarControlPL("RSSI", 462, 29)

                SetBarControlPL("VOL", 462, 107)

            End If

            SetModeButtonsPL()

            PresetButtonCount = PresetButtonRows * PresetButtonCols
            For i As Integer = 0 To PresetButtonCount - 1
                SetPresetButtonPL(i)
            Next

            ' Integer division gives enough banks to reach the last occupied slot. With 4x3 = 12
            ' buttons and last slot 25, 25 \ 12 = 2, so there are 3 banks. An empty table gives
            ' last index 0 and one bank.
            PresetBanksCount = (pTable.GetLastIndex \ PresetButtonCount) + 1

            SuspendPaint = False

            ' Logs the elapsed milliseconds of the relayout.
            System.Diagnostics.Trace.WriteLine(System.Environment.TickCount - starttick)
        End If

    End Sub


End Class

#Region "Presets related Classes"

''' <summary>
''' Sparse, auto-growing table of presets addressed by slot number, where empty slots are Nothing
''' and Length counts them while Count does not.
''' </summary>
Class Presets
#Region "custom Presets code && types"
    ''' <summary>
    ''' Nothing until the first write.
    ''' </summary>
    Private lpTable() As Preset
    ''' <summary>
    ''' Returns the live array itself, which may be Nothing and may contain Nothing gaps.
    ''' </summary>
    ReadOnly Property Items
        Get
            Return lpTable
        End Get
    End Property

    ''' <summary>
    ''' Counts slots including empty ones. Use Count for occupied slots only.
    ''' </summary>
    ReadOnly Property Length()
        Get
            If lpTable Is Nothing Then
                Return 0
            Else
                Return lpTable.Length
            End If
        End Get
    End Property

    ''' <summary>
    ''' Reading past the end or an empty slot yields Nothing. Writing grows the array so that index
    ''' is its upper bound: setting slot 5 on a 3-slot table gives 6 slots with 3 and 4 empty. The
    ''' written preset's Index is then set to the slot.
    ''' </summary>
    Default Property Preset(ByVal index As Integer)
        Get
            If Not lpTable Is Nothing AndAlso index < lpTable.Length AndAlso Not lpTable(index) Is Nothing Then Return lpTable(index)
            Return Nothing
        End Get

        Set(ByVal value)
            If lpTable Is Nothing Then ReDim lpTable(index)
            If index >= lpTable.Length Then ReDim Preserve lpTable(index)
            lpTable(index) = value
            lpTable(index).Index = index
        End Set
    End Property

    ''' <summary>
    ''' Like the other getters below, this only looks up the slot and never creates one. A missing
    ''' preset yields a default: Nothing here, 0 for PI, "" for the station name and Nothing for
    ''' AFs.
    ''' </summary>
    Public Function GetFrequency(ByVal index) As Object
        Dim p As Preset = Preset(index)
        If Not p Is Nothing Then Return p.Frequency
        Return Nothing 'code must not create an empty index position here, just return if it doesn't exist
    End Function

    Public Function GetPI(ByVal index) As Object
        Dim p As Preset = Preset(index)
        If Not p Is Nothing Then Return p.PI
        Return 0 ' code must not create an empty index position here, just return if it doesn't exist
    End Function

    Public Function GetStationName(ByVal index) As Object
        Dim p As Preset = Preset(index)
        If Not p Is Nothing Then Return p.StationName
        Return "" ' code must not create an empty index position here, just return if it doesn't exist
    End Function

    Public Function GetAFs(ByVal index) As Integer()
        Dim p As Preset = Preset(index)
        If Not p Is Nothing Then Return p.AFs
        Return Nothing ' code must not create an empty index position here, just return if it doesn't exist
    End Function

    ''' <summary>
    ''' Like the other setters, creates the table, grows it to reach index and places a new Preset
    ''' with its Index stamped when the slot is empty, then sets the single field.
    ''' </summary>
    Public Sub SetFrequency(ByVal index, ByVal frequency)
        Dim p As Preset = Preset(index)
        If p Is Nothing Then
            If lpTable Is Nothing Then
                ReDim lpTable(0)
            End If
            If index >= lpTable.Length Then
                ReDim Preserve lpTable(index)
            End If
            If lpTable(index) Is Nothing Then
                lpTable(index) = New Preset
                lpTable(index).Index = index
            End If
            p = lpTable(index)
        End If
        p.Frequency = frequency
    End Sub

    Public Sub SetPI(ByVal index, ByVal PI)
        Dim p As Preset = Preset(index)
        If p Is Nothing Then
            If lpTable Is Nothing Then
                ReDim lpTable(0)
            End If
            If index >= lpTable.Length Then
                ReDim Preserve lpTable(index)
            End If
            If lpTable(index) Is Nothing Then
                lpTable(index) = New Preset
                lpTable(index).Index = index
            End If
            p = lpTable(index)
        End If
        p.PI = PI
    End Sub

    Public Sub SetStationName(ByVal index, ByVal stationname)
        Dim p As Preset = Preset(index)
        If p Is Nothing Then
            If lpTable Is Nothing Then
                ReDim lpTable(0)
            End If
            If index >= lpTable.Length Then
                ReDim Preserve lpTable(index)
            End If
            If lpTable(index) Is Nothing Then
                lpTable(index) = New Preset
                lpTable(index).Index = index
            End If
            p = lpTable(index)
        End If
        p.StationName = stationname
    End Sub

    Public Sub SetAFlist(ByVal index As Integer, ByVal AF As Integer())
        Dim p As Preset = Preset(index)
        If p Is Nothing Then
            If lpTable Is Nothing Then
                ReDim lpTable(0)
            End If
            If index >= lpTable.Length Then
                ReDim Preserve lpTable(index)
            End If
            If lpTable(index) Is Nothing Then
                lpTable(index) = New Preset
                lpTable(index).Index = index
            End If
            p = lpTable(index)
        End If
        p.AFs = AF
    End Sub

    ''' <summary>
    ''' Returns the first empty slot, or appends one slot and returns it when none is free. The slot
    ''' is left empty for the caller to fill. For [A, Nothing, B] it returns 1; for [A, B] the table
    ''' grows to 3 slots and 2 is returned.
    ''' </summary>
    Public Function GetEmptyPreset() As Integer
        If lpTable Is Nothing Then
            ReDim lpTable(0)
        Else
            For i As Integer = 0 To lpTable.Length - 1
                If preset(i) Is Nothing Then Return i
            Next
            ReDim Preserve lpTable(lpTable.Length)
        End If
        Return lpTable.Length - 1
    End Function

    ''' <summary>
    ''' Empties the slot without shrinking the table; the table and index must already exist.
    ''' </summary>
    Public Sub ClearPreset(ByVal index)
        lpTable(index) = Nothing
    End Sub

    ''' <summary>
    ''' Removes every unlocked preset, then trims trailing empty slots down to the last locked one.
    ''' For example, [L, U, L, U, U] becomes [L, Nothing, L]. If nothing locked remains, last stays
    ''' 0 and one empty slot is left.
    ''' </summary>
    Public Sub ClearAllPresets()
        Dim p As Preset
        Dim last As Integer
        If lpTable Is Nothing Then Exit Sub
        For i As Integer = 0 To lpTable.Length - 1
            p = Preset(i)
            If Not p Is Nothing Then
                If p.Locked = False Then
                    lpTable(i) = Nothing
                End If
            End If
        Next

        last = 0
        For i As Integer = lpTable.Length - 1 To 0 Step -1
            If Not lpTable(i) Is Nothing Then
                last = i
                Exit For
            End If
        Next

        ReDim Preserve lpTable(last)
    End Sub

    ''' <summary>
    ''' A missing preset reports False.
    ''' </summary>
    Public Function GetLockedState(ByVal index) As Object
        Dim p As Preset = Preset(index)
        If p Is Nothing Then
            Return False
        Else
            Return p.Locked
        End If
    End Function

    Public Sub SetLockedState(ByVal index, ByVal lockstate)
        Dim p As Preset = Preset(index)
        If p Is Nothing Then
            If lpTable Is Nothing Then
                ReDim lpTable(0)
            End If
            If index >= lpTable.Length Then
                ReDim Preserve lpTable(index)
            End If
            If lpTable(index) Is Nothing Then
                lpTable(index) = New Preset
                lpTable(index).Index = index
            End If
            p = lpTable(index)
        End If
        p.Locked = lockstate
    End Sub

    ''' <summary>
    ''' Grows the table by one and shifts the slots from index upward, restamping each Index.
    ''' Inserting X at 1 into [A, B, C] gives [A, X, B, C], with B.Index 2 and C.Index 3. The table
    ''' must already exist.
    ''' </summary>
    Public Sub Insert(ByVal index, ByVal preset)

        ReDim Preserve lpTable(lpTable.Length)

        For i = lpTable.Length - 1 To index + 1 Step -1
            lpTable(i) = lpTable(i - 1)
            If Not lpTable(i) Is Nothing Then lpTable(i).Index = i
        Next

        lpTable(index) = preset
        lpTable(index).Index = index
    End Sub

    ''' <summary>
    ''' Shifts later slots down over index and drops the last slot, so [A, B, C] minus slot 0 is [B,
    ''' C]. A one-slot table becomes a zero-length array.
    ''' </summary>
    Public Sub Delete(ByVal index)

        For i = index To lpTable.Length - 2
            lpTable(i) = lpTable(i + 1)
            If Not lpTable(i) Is Nothing Then lpTable(i).Index = i
        Next

        ReDim Preserve lpTable(lpTable.Length - 2)

    End Sub

    ''' <summary>
    ''' Counts occupied slots only.
    ''' </summary>
    Public Function Count()
        Dim c As Integer = 0
        If lpTable Is Nothing Then
            Return 0
        Else
            For i As Integer = 0 To lpTable.Length - 1
                If Not IsNothing(lpTable(i)) Then
                    c += 1
                End If
            Next
        End If
        Return c
    End Function

    ''' <summary>
    ''' Scans down from the end for the highest occupied slot. Both a missing table and an all-empty
    ''' one return 0, the same as when only slot 0 is occupied.
    ''' </summary>
    Public Function GetLastIndex()
        If lpTable Is Nothing Then
            Return 0
        Else
            For i As Integer = lpTable.Length - 1 To 0 Step -1
                If Not IsNothing(lpTable(i)) Then
                    Return i
                End If
            Next
        End If
        Return 0
    End Function

    ' returns the next non-empty Preset after index, looping around; returns null when no other preset is available
    Public Function GetNext(ByVal current As Integer)
        Dim p As Preset
        Dim index As Integer = current
        For n As Integer = 1 To lpTable.Length
            index += 1
            If index > lpTable.Length - 1 Then index = 0
            If index = current Then Return Nothing
            p = Preset(index)
            If Not p Is Nothing Then Return p
        Next
        Return Nothing
    End Function

    ' returns the first non-empty Preset before index
    Public Function GetPrevious(ByVal current As Integer)
        Dim p As Preset
        Dim index As Integer = current
        For n As Integer = 1 To lpTable.Length
            index -= 1
            If index < 0 Then index = lpTable.Length - 1
            If index = current Then Return Nothing
            p = Preset(index)
            If Not p Is Nothing Then Return p
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Gathers the unlocked, non-empty presets, orders them with PresetComparer and clears them
    ''' from the table. Each is then placed into the next empty slot, so locked presets keep their
    ''' slots and the sorted ones fill the gaps around them. For [U 980, L, U 880], clearing leaves
    ''' [Nothing, L], so 880 goes to slot 0 and 980 to a new slot 2.
    ''' </summary>
    Public Sub Sort()
        Dim s As PresetComparer
        s = New PresetComparer
        Dim PresetsToSort() As Preset = Nothing
        For Each p As Preset In lpTable
            If Not p Is Nothing AndAlso p.Locked = False Then
                If PresetsToSort Is Nothing Then
                    ReDim PresetsToSort(0)
                Else : ReDim Preserve PresetsToSort(PresetsToSort.Length)
                End If
                PresetsToSort(PresetsToSort.Length - 1) = p
            End If
        Next
        ' Nothing to sort, so the table is left untouched, including its trailing empty slots.
        If PresetsToSort Is Nothing Then Exit Sub

        Array.Sort(PresetsToSort, s)

        ClearAllPresets()

        Dim ind As Integer
        For Each sortedPreset As Preset In PresetsToSort
            ind = GetEmptyPreset()
            sortedPreset.Index = ind
            lpTable(ind) = sortedPreset
        Next

    End Sub
#End Region
End Class

''' <summary>
''' A MenuItem that also carries a string in SkinPath.
''' </summary>
Class PRMenuItem
    Inherits MenuItem
    Private lPath As String

    Property SkinPath()
        Get
            Return lPath
        End Get
        Set(ByVal value)
            lPath = value
        End Set
    End Property

End Class

''' <summary>
''' Plain preset record in which Index is the slot it occupies in a Presets table.
''' </summary>
Class Preset
    Public Index As Integer
    Public Frequency As Integer
    Public StationName As String
    Public Locked As Boolean
    Public PI As Integer
    Public AFs() As Integer
    Public Structure PresetLink
        Public displayname As String
        Public app As String
        Public url As String
    End Structure
    Public Links() As PresetLink

    ''' <summary>
    ''' Copies the fields into a new Preset with fresh AFs and Links arrays, so changing the copy's
    ''' arrays leaves the source alone. Index is not copied and stays 0 until the copy is stored.
    ''' </summary>
    Public Function Clone()
        Dim p As New Preset
        p.Frequency = Frequency
        p.StationName = StationName
        p.Locked = Locked
        p.PI = PI
        If Not AFs Is Nothing Then
            Dim a() As Integer = CType(AFs.Clone, Integer())
            p.AFs = a
        End If
        If Not Links Is Nothing Then
            Dim l(Links.Length - 1) As PresetLink
            Array.Copy(Links, l, Links.Length)
            p.Links = l
        End If
        Return p
    End Function

    ''' <summary>
    ''' Appends pl, creating the array on first use and otherwise growing it by one.
    ''' </summary>
    Public Shared Sub AddLink(ByVal p As Preset, ByVal pl As PresetLink)
        If p.Links Is Nothing Then
            ReDim p.Links(0)
        Else
            ReDim Preserve p.Links(p.Links.Length)
        End If
        p.Links(p.Links.Length - 1) = pl
    End Sub

End Class

''' <summary>
''' Orders presets by ascending frequency, with frequency 0 placed after all positive ones.
''' </summary>
Class PresetComparer
    Implements System.Collections.IComparer

    Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
        Dim p1, p2 As Preset
        'returning -1 means x is smaller than y 
        'returning 1 means x is greater then y
        p1 = CType(x, Preset)
        p2 = CType(y, Preset)
        ' Both positive compare by value, both zero are equal, and a single zero sorts last: 880
        ' against 0 gives -1.
        If p1.Frequency > 0 And p2.Frequency > 0 Then
            Return p1.Frequency.CompareTo(p2.Frequency)
        ElseIf p1.Frequency = 0 And p2.Frequency = 0 Then
            Return 0
        ElseIf p1.Frequency = 0 Then
            Return 1
        ElseIf p2.Frequency = 0 Then
            Return -1
        End If
    End Function
End Class

#End Region
