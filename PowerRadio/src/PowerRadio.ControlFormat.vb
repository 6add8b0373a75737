' Applies the current color and font theme to the radio form's display and control areas and
' resets the volume and signal bars. A single routine looks up each control by name, casts it to
' the expected type and copies colors from coltable and fonts from fontTable, indexed by the
' AppColors and AppFonts members. Form painting is held off by SuspendPaint for the whole pass.
' Each label is also wrapped in its own SuspendRender pair. The pass ends by zeroing the bar
' arrays and calling UpdateVolumeBars and UpdateRSSIbars, so the bars are drawn from a known
' state.
Imports Microsoft.Drawing
Imports Microsoft.WindowsMobile.Gestures
Imports TControls

Partial Public Class PowerRadio
    Inherits TControls.TForm

#Region "Graphics and controls"
    ''' <summary>
    ''' Every FindControl name used here must exist on the form. A missing name gives Nothing and
    ''' fails on the first property access. A control of another type fails the CType cast with an
    ''' InvalidCastException.
    ''' </summary>
    Private Sub SetFormControlFormat()
        'setting up the form
        SuspendPaint = True

        Dim lbl As TLabel
        'pictureboxes
        Dim pbx As TPictureBox

        ' Chooses between a skin image and flat colors. With no image, the two colored background
        ' labels are shown and the picture box is hidden. With an image, the reverse is done, so
        ' exactly one kind of background is visible.
        If PRbackground.Image Is Nothing Then
            Dim backgr As Label = CType(FindControl("displaybackground"), Label)
            backgr.Visible = True
            backgr = CType(FindControl("controlsbackground"), Label)
            backgr.Visible = True

            Dim backgrimg As TPictureBox = CType(FindControl("PRbackground"), TPictureBox)
            backgrimg.Visible = False
        Else
            Dim backgr As Label = CType(FindControl("displaybackground"), Label)
            backgr.Visible = False
            backgr = CType(FindControl("controlsbackground"), Label)
            backgr.Visible = False

            Dim backgrimg As TPictureBox = CType(FindControl("PRbackground"), TPictureBox)
            backgrimg.Visible = True
        End If

        ' Background colors are set after the branch, whichever way it went. The labels therefore
        ' hold the current theme colors even while hidden behind the image.
        Dim backgrt As Label = CType(FindControl("displaybackground"), Label)
        ' DatapanelColor is the display background color. It is also the BackColor of every label
        ' and icon on the display, so they blend with it. ControlpanelColor colors only the
        ' controls area.
        backgrt.BackColor = coltable(AppColors.DatapanelColor)
        backgrt = CType(FindControl("controlsbackground"), Label)
        backgrt.BackColor = coltable(AppColors.ControlpanelColor)

        ' The two line labels invert the display colors: DatapanelFrequencyColor is the background
        ' and DatapanelColor the text. Every other label uses DatapanelColor as its background.
        lbl = CType(FindControl("line1"), TControls.TLabel)
        ' Each label's changes sit between SuspendRender True and False. The False has to come
        ' after the last property set for that label, or the label is left suspended.
        lbl.SuspendRender = True
        lbl.BackColor = coltable(AppColors.DatapanelFrequencyColor)
        lbl.ForeColor = coltable(AppColors.DatapanelColor)
        lbl.SuspendRender = False

        lbl = CType(FindControl("line2"), TControls.TLabel)
        lbl.SuspendRender = True
        lbl.BackColor = coltable(AppColors.DatapanelFrequencyColor)
        lbl.ForeColor = coltable(AppColors.DatapanelColor)
        lbl.SuspendRender = False

        'frequency label
        lbl = CType(FindControl("frequency"), TControls.TLabel)
        lbl.SuspendRender = True
        lbl.Font = fontTable(AppFonts.DatapanelFrequencyFont)
        lbl.ForeColor = coltable(AppColors.DatapanelFrequencyHighlightColor)
        lbl.BackColor = coltable(AppColors.DatapanelColor)
        lbl.SuspendRender = False

        lbl = CType(FindControl("psname"), TControls.TLabel)
        lbl.SuspendRender = True
        lbl.Font = fontTable(AppFonts.DatapanelStationnameFont)
        lbl.ForeColor = coltable(AppColors.DatapanelStationnameColor)
        lbl.BackColor = coltable(AppColors.DatapanelColor)
        lbl.SuspendRender = False

        'rds date
        lbl = CType(FindControl("RdsDate"), TControls.TLabel)
        lbl.SuspendRender = True
        lbl.Font = fontTable(AppFonts.DatapanelIndicatorFont)
        lbl.ForeColor = coltable(AppColors.DatapanelIndicatorHighlightColor)
        lbl.BackColor = coltable(AppColors.DatapanelColor)
        lbl.SuspendRender = False

        'rds text
        lbl = CType(FindControl("RdsTxt"), TControls.TLabel)
        lbl.SuspendRender = True
        lbl.Font = fontTable(AppFonts.DatapanelRdstextFont)
        lbl.ForeColor = coltable(AppColors.DatapanelRdstextColor)
        lbl.BackColor = coltable(AppColors.DatapanelColor)
        lbl.SuspendRender = False

        'rds text previous
        lbl = CType(FindControl("RdsTxtP"), TControls.TLabel)
        lbl.SuspendRender = True
        lbl.Font = fontTable(AppFonts.DatapanelRdstextFont)
        lbl.ForeColor = coltable(AppColors.DatapanelRdstextColor)
        lbl.BackColor = coltable(AppColors.DatapanelColor)
        lbl.SuspendRender = False

        'traffic programme
        lbl = CType(FindControl("TP"), TControls.TLabel)
        lbl.SuspendRender = True
        lbl.Font = fontTable(AppFonts.DatapanelIndicatorFont)
        lbl.ForeColor = coltable(AppColors.DatapanelIndicatorColor)
        lbl.BackColor = coltable(AppColors.DatapanelColor)
        lbl.SuspendRender = False

        'traffic announcement
        lbl = CType(FindControl("TA"), TControls.TLabel)
        lbl.SuspendRender = True
        lbl.Font = fontTable(AppFonts.DatapanelIndicatorFont)
        lbl.ForeColor = coltable(AppColors.DatapanelIndicatorColor)
        lbl.BackColor = coltable(AppColors.DatapanelColor)
        lbl.SuspendRender = False

        'stereo
        lbl = CType(FindControl("DIstereo"), TControls.TLabel)
        lbl.SuspendRender = True
        lbl.Font = fontTable(AppFonts.DatapanelIndicatorFont)
        lbl.ForeColor = coltable(AppColors.DatapanelIndicatorColor)
        lbl.BackColor = coltable(AppColors.DatapanelColor)
        lbl.SuspendRender = False

        'programme type
        lbl = CType(FindControl("PTY"), TControls.TLabel)
        lbl.SuspendRender = True
        lbl.Font = fontTable(AppFonts.DatapanelIndicatorFont)
        lbl.ForeColor = coltable(AppColors.DatapanelIndicatorColor)
        lbl.BackColor = coltable(AppColors.DatapanelColor)
        lbl.SuspendRender = False

        'programme type dynamic
        lbl = CType(FindControl("DIdynPTY"), TControls.TLabel)
        lbl.SuspendRender = True
        lbl.Font = fontTable(AppFonts.DatapanelIndicatorFont)
        lbl.ForeColor = coltable(AppColors.DatapanelIndicatorColor)
        lbl.BackColor = coltable(AppColors.DatapanelColor)
        lbl.SuspendRender = False

        'coverage
        lbl = CType(FindControl("coverage"), TControls.TLabel)
        lbl.SuspendRender = True
        lbl.Font = fontTable(AppFonts.DatapanelIndicatorFont)
        lbl.ForeColor = coltable(AppColors.DatapanelIndicatorColor)
        lbl.BackColor = coltable(AppColors.DatapanelColor)
        lbl.SuspendRender = False

        'EON available
        lbl = CType(FindControl("EONavail"), TControls.TLabel)
        lbl.SuspendRender = True
        lbl.Font = fontTable(AppFonts.DatapanelIndicatorFont)
        lbl.ForeColor = coltable(AppColors.DatapanelIndicatorColor)
        lbl.BackColor = coltable(AppColors.DatapanelColor)
        lbl.SuspendRender = False

        'TMC available
        lbl = CType(FindControl("TMCavail"), TControls.TLabel)
        lbl.SuspendRender = True
        lbl.Font = fontTable(AppFonts.DatapanelIndicatorFont)
        lbl.ForeColor = coltable(AppColors.DatapanelIndicatorColor)
        lbl.BackColor = coltable(AppColors.DatapanelColor)
        lbl.SuspendRender = False

        'RDS clock
        lbl = CType(FindControl("RdsCLK"), TControls.TLabel)
        lbl.SuspendRender = True
        lbl.Font = fontTable(AppFonts.DatapanelIndicatorFont)
        lbl.ForeColor = coltable(AppColors.DatapanelIndicatorColor)
        lbl.BackColor = coltable(AppColors.DatapanelColor)
        lbl.SuspendRender = False

        'show af on display
        lbl = CType(FindControl("AF"), TControls.TLabel)
        lbl.SuspendRender = True
        lbl.Font = fontTable(AppFonts.DatapanelIndicatorFont)
        lbl.ForeColor = coltable(AppColors.DatapanelIndicatorColor)
        lbl.BackColor = coltable(AppColors.DatapanelColor)
        lbl.SuspendRender = False

        'show presetbank
        lbl = CType(FindControl("presetbanklbl"), TControls.TLabel)
        lbl.SuspendRender = True
        lbl.Font = fontTable(AppFonts.DatapanelIndicatorFont)
        lbl.ForeColor = coltable(AppColors.DatapanelIndicatorHighlightColor)
        lbl.BackColor = coltable(AppColors.DatapanelColor)
        lbl.SuspendRender = False

        'RDS indicator
        lbl = CType(FindControl("RDSind"), TControls.TLabel)
        lbl.SuspendRender = True
        lbl.Font = fontTable(AppFonts.DatapanelIndicatorFont)
        lbl.ForeColor = coltable(AppColors.DatapanelIndicatorColor)
        lbl.BackColor = coltable(AppColors.DatapanelColor)
        lbl.SuspendRender = False

        'programme reference
        lbl = CType(FindControl("ProgRef"), TControls.TLabel)
        lbl.SuspendRender = True
        lbl.Font = fontTable(AppFonts.DatapanelIndicatorFont)
        lbl.ForeColor = coltable(AppColors.DatapanelIndicatorColor)
        lbl.BackColor = coltable(AppColors.DatapanelColor)
        lbl.SuspendRender = False

        'country
        lbl = CType(FindControl("country"), TControls.TLabel)
        lbl.SuspendRender = True
        lbl.Font = fontTable(AppFonts.DatapanelIndicatorFont)
        lbl.ForeColor = coltable(AppColors.DatapanelIndicatorColor)
        lbl.BackColor = coltable(AppColors.DatapanelColor)
        lbl.SuspendRender = False

        'language
        lbl = CType(FindControl("language"), TControls.TLabel)
        lbl.SuspendRender = True
        lbl.Font = fontTable(AppFonts.DatapanelIndicatorFont)
        lbl.ForeColor = coltable(AppColors.DatapanelIndicatorColor)
        lbl.BackColor = coltable(AppColors.DatapanelColor)
        lbl.SuspendRender = False

        'dynamic programme type art
        lbl = CType(FindControl("DIart"), TControls.TLabel)
        lbl.SuspendRender = True
        lbl.Font = fontTable(AppFonts.DatapanelIndicatorFont)
        lbl.ForeColor = coltable(AppColors.DatapanelIndicatorColor)
        lbl.BackColor = coltable(AppColors.DatapanelColor)
        lbl.SuspendRender = False

        'dynamic programme type compressed
        lbl = CType(FindControl("DIcompressed"), TControls.TLabel)
        lbl.SuspendRender = True
        lbl.Font = fontTable(AppFonts.DatapanelIndicatorFont)
        lbl.ForeColor = coltable(AppColors.DatapanelIndicatorColor)
        lbl.BackColor = coltable(AppColors.DatapanelColor)
        lbl.SuspendRender = False

        'music/speech
        lbl = CType(FindControl("MS"), TControls.TLabel)
        lbl.SuspendRender = True
        lbl.Font = fontTable(AppFonts.DatapanelIndicatorFont)
        lbl.ForeColor = coltable(AppColors.DatapanelIndicatorColor)
        lbl.BackColor = coltable(AppColors.DatapanelColor)
        lbl.SuspendRender = False

        'log
        lbl = CType(FindControl("LOG"), TControls.TLabel)
        lbl.SuspendRender = True
        lbl.Font = fontTable(AppFonts.DatapanelIndicatorFont)
        ' The LOG label's text color is fixed to red instead of coming from coltable, so changing
        ' the theme never changes it.
        lbl.ForeColor = Color.Red
        lbl.BackColor = coltable(AppColors.DatapanelColor)
        lbl.SuspendRender = False

        'countdown
        lbl = CType(FindControl("countdown"), TControls.TLabel)
        lbl.SuspendRender = True
        lbl.Font = fontTable(AppFonts.DatapanelIndicatorFont)
        ' The countdown label has its own color entry, DatapanelSleeptimerColor, so it can differ
        ' from the other indicators while sharing their font.
        lbl.ForeColor = coltable(AppColors.DatapanelSleeptimerColor)
        lbl.BackColor = coltable(AppColors.DatapanelColor)
        lbl.SuspendRender = False

        'RSSI label
        lbl = CType(FindControl("RSSIlbl"), TControls.TLabel)
        lbl.SuspendRender = True
        lbl.Font = fontTable(AppFonts.DatapanelIndicatorFont)
        lbl.ForeColor = coltable(AppColors.DatapanelIndicatorHighlightColor)
        lbl.BackColor = coltable(AppColors.DatapanelColor)
        lbl.SuspendRender = False

        'antenna image
        pbx = CType(FindControl("antenna"), TControls.TPictureBox)
        ' The picture boxes follow the same SuspendRender pattern but set no font. They get the
        ' display background color and their icon, imgAntenna here and imgSpeaker below.
        pbx.SuspendRender = True
        pbx.BackColor = coltable(AppColors.DatapanelColor)
        pbx.IImage = imgAntenna
        pbx.SuspendRender = False

        'volume image
        pbx = CType(FindControl("volume"), TControls.TPictureBox)
        pbx.SuspendRender = True
        pbx.BackColor = coltable(AppColors.DatapanelColor)
        pbx.IImage = imgSpeaker
        pbx.SuspendRender = False

        'batt status
        lbl = CType(FindControl("BattStatus"), TControls.TLabel)
        lbl.SuspendRender = True
        ' The battery status is the only label here with its own font entry, BatteryStatusFont,
        ' and its own color entry. It still sits on the display background color.
        lbl.Font = fontTable(AppFonts.BatteryStatusFont)
        lbl.ForeColor = coltable(AppColors.BatteryStatusColor)
        lbl.BackColor = coltable(AppColors.DatapanelColor)
        lbl.SuspendRender = False

        ' Typed as Control, not TLabel, because only BackColor is set on the bars. Since they are
        ' not TControls types, no SuspendRender pair is used.
        Dim c As Control
        ' The loop builds names by appending the index. For example, i = 3 colors "VOL3" and
        ' "RSSI3", so controls VOL1 to VOL15 and RSSI1 to RSSI15 must all exist.
        For i As Integer = 1 To 15
            c = FindControl("VOL" & i)
            c.BackColor = coltable(AppColors.DatapanelVolumebarsColor)
            c = FindControl("RSSI" & i)
            c.BackColor = coltable(AppColors.DatapanelRSSIbarsColor)

            ' The index runs from 1 to 15, so both arrays need an upper bound of at least 15.
            ' Element 0, if the arrays have one, is never reset here.
            arrVolBars(i) = 0
            arrRssiBars(i) = 0
        Next

        ' Called only after all 15 entries of both arrays have been zeroed and every bar has been
        ' recolored, so both updates start from a cleared state with the new colors.
        UpdateVolumeBars()
        UpdateRSSIbars()

        ' Ends the suspension begun at the top. It comes after the bar updates so those changes
        ' are also made while painting is held off.
        SuspendPaint = False
    End Sub

#End Region

End Class
