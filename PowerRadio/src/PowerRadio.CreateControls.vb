' Creates, reuses and positions the radio form's preset buttons, triangular bar indicators and
' display labels. CreatePresetButton finds or builds the picture box named "p"&nr&"i" and sets its
' menu state and its text or icon mode. SetPresetButtonPL later looks up the same name, places the
' button and shows it, so it must run after CreatePresetButton. CreateBarControl and
' SetBarControlPL share one naming scheme and one position formula, so the second can move what
' the first built. CreateFormControls adds each display label to the form, stores it in a form
' field for direct access elsewhere and registers it with HashControl.
Imports System
Imports System.IO
Imports System.Threading
Imports System.Drawing.Color
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal
Imports TControls

Partial Public Class PowerRadio
    Inherits TForm

#Region " preset buttons and display controls "
    ''' <summary>
    ''' Builds the preset button on first use or refreshes an existing one. An existing button keeps
    ''' its size, images, handlers and context menu; only its texts, colours and fonts are reset.
    ''' validbutton decides which menu entries are enabled, and imagepath plus ShowStationIcons
    ''' decide between text and icon mode. Rendering is suspended while the button changes and set
    ''' back to the saved state at the end.
    ''' </summary>
    Sub CreatePresetButton(ByVal nr As Integer, Optional ByVal validbutton As Boolean = False, Optional ByVal imagepath As String = "")
        ' Stays False for a newly created button, so a new button ends this method with rendering
        ' switched on.
        Dim wasSuspended As Boolean = False

        ' Command button for preset ...
        Dim pic As TPictureBox = Nothing
        Dim ctx As ContextMenu = Nothing
        ' The name pattern is shared with SetPresetButtonPL; for example, nr = 4 gives "p4i".
        pic = CType(FindControl("p" & nr & "i"), TPictureBox)
        If (pic IsNot Nothing) Then ' empty button exists!
            ' Saving the previous state means a caller that had suspended rendering still has it
            ' suspended after the restore at the end.
            wasSuspended = pic.SuspendRender
            pic.SuspendRender = True

            pic.Text = Nothing
            pic.TextForeColor = coltable(AppColors.DatapanelPresetButtonFrequencyColor) '.White
            pic.TextFont = fontTable(AppFonts.DatapanelPresetbuttonFrequencyFont)
            pic.Text2 = Nothing
            pic.Text2ForeColor = coltable(AppColors.DatapanelPresetButtonStationnameColor) '.LightGreen
            pic.Text2Font = fontTable(AppFonts.DatapanelPresetbuttonStationnameFont)
            ' Taking the existing menu means ctx is set in both branches, which the enable/disable
            ' block below needs.
            ctx = pic.ContextMenu
        Else ' create a new button
            pic = New TPictureBox()
            pic.SuspendRender = True

            ' The button stays hidden until SetPresetButtonPL positions it and sets Visible.
            pic.Visible() = False
            pic.Name() = "p" & nr & "i"
            Me.Controls.Add(pic)

            pic.Text = Nothing
            pic.TextForeColor = coltable(AppColors.DatapanelPresetButtonFrequencyColor) '.White
            pic.TextFont = fontTable(AppFonts.DatapanelPresetbuttonFrequencyFont)
            pic.Text2 = Nothing
            pic.Text2ForeColor = coltable(AppColors.DatapanelPresetButtonStationnameColor) '.LightGreen
            pic.Text2Font = fontTable(AppFonts.DatapanelPresetbuttonStationnameFont)

            ' These are unscaled units; the Scale call further down applies ScaleFactor.
            ' SetPresetButtonPL uses the same 90 x 56.
            pic.Size = New Size(90, 56)
            pic.IImage = imgPresetButton
            pic.IImageScale = ScaleFactor
            pic.BackImage() = PRbackground

            pic.IImage2Scale = ScaleFactor
            ' centered; image is too big to be displayed completely, but does indicate preset in use
            pic.IImage3Alignment = TControls.TPictureBox.TAlignment.BottomRight
            pic.IImage3Scale = ScaleFactor
            ' Handlers are attached only when the button is created, so refreshing an existing
            ' button never adds them twice.
            AddHandler pic.MouseDown, AddressOf preset_MouseDown
            AddHandler pic.MouseUp, AddressOf preset_MouseUp
            pic.TextAlignment = TControls.TPictureBox.TAlignment.Station
            pic.Text2Alignment = TControls.TPictureBox.TAlignment.Frequency

            ' Add context menu to the button.
            ctx = New ContextMenu()
            ' The order of the Add calls below fixes the menu indexes: 0 Store, 1 Clear, 2 Rename,
            ' 3 Lock, 4 separator, 5 Cut, 6 Copy, 7 Paste, 8 Insert, 9 Delete.
            Dim storeMenuItem As New MenuItem
            storeMenuItem.Text = "Store Station"
            Dim clearMenuItem As New MenuItem
            clearMenuItem.Text = "Clear Preset"
            Dim renameMenuItem As New MenuItem
            renameMenuItem.Text = "Rename"
            Dim lockMenuItem As New MenuItem
            lockMenuItem.Text = "Lock Preset"
            Dim menuSplit1 As New MenuItem
            ' A "-" caption makes this item a separator line, which is why it gets no Click
            ' handler.
            menuSplit1.Text = "-"
            Dim cutMenuItem As New MenuItem
            cutMenuItem.Text = "Cut"
            Dim copyMenuItem As New MenuItem
            copyMenuItem.Text = "Copy"
            Dim pasteMenuItem As New MenuItem
            pasteMenuItem.Text = "Paste"
            Dim insertMenuItem As New MenuItem
            insertMenuItem.Text = "Insert"
            Dim deleteMenuItem As New MenuItem
            deleteMenuItem.Text = "Delete"

            ctx.MenuItems.Add(storeMenuItem)
            ctx.MenuItems.Add(clearMenuItem)
            ctx.MenuItems.Add(renameMenuItem)
            ctx.MenuItems.Add(lockMenuItem)
            ctx.MenuItems.Add(menuSplit1)
            ctx.MenuItems.Add(cutMenuItem)
            ctx.MenuItems.Add(copyMenuItem)
            ctx.MenuItems.Add(pasteMenuItem)
            ctx.MenuItems.Add(insertMenuItem)
            ctx.MenuItems.Add(deleteMenuItem)

            ' All nine items share one handler, so CtxPreset_Click must tell the items apart from
            ' its sender.
            AddHandler storeMenuItem.Click, AddressOf CtxPreset_Click
            AddHandler clearMenuItem.Click, AddressOf CtxPreset_Click
            AddHandler renameMenuItem.Click, AddressOf CtxPreset_Click
            AddHandler lockMenuItem.Click, AddressOf CtxPreset_Click
            AddHandler cutMenuItem.Click, AddressOf CtxPreset_Click
            AddHandler copyMenuItem.Click, AddressOf CtxPreset_Click
            AddHandler pasteMenuItem.Click, AddressOf CtxPreset_Click
            AddHandler insertMenuItem.Click, AddressOf CtxPreset_Click
            AddHandler deleteMenuItem.Click, AddressOf CtxPreset_Click

            pic.ContextMenu = ctx

            ' CtxPreset_Popup runs each time the menu opens, after the enable states set below.
            AddHandler ctx.Popup, AddressOf CtxPreset_Popup

            pic.Scale(New SizeF(ScaleFactor, ScaleFactor))
            HashControl(pic)
            pic.BringToFront()
        End If

        ' Only indexes 1, 2, 3, 5 and 6 (Clear, Rename, Lock, Cut, Copy) follow validbutton.
        ' Store, Paste, Insert and Delete keep whatever state they already have.
        If validbutton Then
            ctx.MenuItems(1).Enabled = True
            ctx.MenuItems(2).Enabled = True
            ctx.MenuItems(3).Enabled = True
            ctx.MenuItems(5).Enabled = True
            ctx.MenuItems(6).Enabled = True
        Else
            ctx.MenuItems(1).Enabled = False
            ctx.MenuItems(2).Enabled = False
            ctx.MenuItems(3).Enabled = False
            ctx.MenuItems(5).Enabled = False
            ctx.MenuItems(6).Enabled = False
            ' An invalid preset also loses its bottom-right third image.
            pic.IImage3 = Nothing
        End If

        ' Text mode is used when the icon file is missing or station icons are switched off. The
        ' Tag records the mode chosen: "T" for text, "I" for icon.
        If Not System.IO.File.Exists(imagepath) Or ShowStationIcons = 0 Then
            pic.Tag = "T"
            pic.IImage = imgPresetButton
            pic.IImage2 = Nothing
            pic.IImage2Rounded = False

            pic.TextVisible = True
            pic.Text2Visible = True
        Else
            ' In icon mode, both text lines are hidden and the station image is drawn with rounded
            ' corners in place of the labels.
            pic.Tag = "I"
            Dim myIImage As Microsoft.Drawing.IImage
            myIImage = GetIImage(imagepath)
            pic.IImage2 = myIImage
            pic.IImage2Rounded = True

            pic.TextVisible = False
            pic.Text2Visible = False
            pic.BringToFront()
        End If

        ' Puts back the state saved at the start; for a new button, this is False.
        pic.SuspendRender = wasSuspended

    End Sub
    ''' <summary>
    ''' Preset numbers start at 0 in column 0. Location and size are reset to unscaled values on
    ''' every call before Scale is applied. Calling this again, for example after an orientation
    ''' change, therefore starts from the same base values instead of scaling an already scaled
    ''' button.
    ''' </summary>
    Private Sub SetPresetButtonPL(ByVal nr As Integer)
        ' Presets fill row by row on a 96 x 62 pitch in unscaled units, from y = 200 in portrait
        ' and 175 in landscape. For example, with 3 columns preset 4 sits at column 1, row 1: x =
        ' 99, y = 62 + 175 = 237 in landscape.
        Dim x As Integer = (nr Mod PresetButtonCols) * 96 + 3
        Dim y = (nr \ PresetButtonCols) * 62 + IIf(Landscape, 175, 200)

        ' Command button for preset ...
        Dim pic As TPictureBox = CType(FindControl("p" & nr & "i"), TPictureBox)
        If (pic IsNot Nothing) Then ' empty button exists!
            pic.Location = New Point(x, y)
            pic.Size = New Size(90, 56)
            pic.Scale(New SizeF(ScaleFactor, ScaleFactor))

            ' This is the point where a preset button becomes visible and rendering resumes.
            pic.Visible() = True
            pic.SuspendRender = False
        Else
            ' A missing button is only reported; it is not created here.
            MsgBox("Preset " & nr & " is unknown.")
        End If
    End Sub

    ''' <summary>
    ''' Builds a wedge of 15 labels, each one pixel tall. The counter named height sets each label's
    ''' width, from 15 down to 1, and is appended to the name, such as ctlname &amp; "15". Every
    ''' label is right-aligned at (posx + 15) * ScaleFactor and moved down 2 * ScaleFactor for each
    ''' step. For example, with ScaleFactor 1, posx 10 and posy 20, width 15 sits at (10, 20) and
    ''' width 1 sits at (24, 48).
    ''' </summary>
    Private Sub CreateBarControl(ByVal ctlname, ByVal posx, ByVal posy)
        Dim ctl As Label
        Dim height As Integer = 15
        Do
            ctl = New Label
            ctl.Name = ctlname & height
            ctl.Location = New Point(Fix((posx + 15) * ScaleFactor) - height, Fix(posy * ScaleFactor) + 2 * ScaleFactor * (15 - height))
            ctl.Size = New Size(height, 1)
            Me.Controls.Add(ctl)
            HashControl(ctl)
            ctl.BringToFront()
            height -= 1
        Loop While height >= 1
    End Sub
    ''' <summary>
    ''' Moves the wedge made by CreateBarControl, using the same names and the same formula. Labels
    ''' that cannot be found are skipped silently, so a name mismatch leaves the wedge where it was.
    ''' </summary>
    Private Sub SetBarControlPL(ByVal ctlname, ByVal posx, ByVal posy)
        Dim ctl As Label
        Dim height As Integer = 15
        Do
            ctl = FindControl(ctlname & height)
            If (ctl IsNot Nothing) Then
                ctl.Location = New Point(Fix((posx + 15) * ScaleFactor) - height, Fix(posy * ScaleFactor) + 2 * ScaleFactor * (15 - height))
            End If
            height -= 1
        Loop While height >= 1
    End Sub

    ''' <summary>
    ''' Creates every display label once, adds it to Controls, stores it in its form field and
    ''' brings it to front. Each later control therefore sits above the earlier ones. Most labels
    ''' share PRbackground as their back image. No positions or sizes are set here.
    ''' </summary>
    Private Sub CreateFormControls()
        Dim lbl As Label = New Label()
        Dim tlbl As TLabel
        lbl.Name = "displaybackground"
        HashControl(lbl)
        ' Both background labels start hidden and are kept in no field, so other code can reach
        ' them only by name.
        lbl.Visible = False
        Me.Controls.Add(lbl)
        lbl.BringToFront()

        lbl = New Label()
        lbl.Name = "controlsbackground"
        HashControl(lbl)
        lbl.Visible = False
        Me.Controls.Add(lbl)
        lbl.BringToFront()

        tlbl = New TLabel()
        tlbl.Name = "frequency"
        tlbl.TextAlign = ContentAlignment.TopCenter
        ' Placeholder text shown until a frequency is set.
        tlbl.Text = "--.--"
        tlbl.BackImage = PRbackground
        Me.Controls.Add(tlbl)
        frequency = tlbl
        tlbl.BringToFront()
        HashControl(tlbl)

        tlbl = New TLabel()
        tlbl.Name = "psname"
        tlbl.TextAlign = ContentAlignment.TopCenter
        tlbl.Text = "--------"
        tlbl.BackImage = PRbackground
        Me.Controls.Add(tlbl)
        PSname = tlbl
        tlbl.BringToFront()
        HashControl(tlbl)

        ' Item 6: RSSI value
        tlbl = New TLabel
        tlbl.Name = "RSSIlbl"
        tlbl.TextAlign = ContentAlignment.TopRight
        tlbl.BackImage = PRbackground
        ' location later in setcontrols()
        Me.Controls.Add(tlbl)
        RSSIlbl = tlbl
        tlbl.BringToFront()
        HashControl(tlbl)

        ' Item 9( 10: RDS Date/Time
        tlbl = New TLabel()
        tlbl.Name = "RdsDate"
        tlbl.BackImage = PRbackground
        Me.Controls.Add(tlbl)
        RdsDate = tlbl
        tlbl.BringToFront()
        HashControl(tlbl)

        ' Item 10: RDS Text
        tlbl = New TLabel()
        tlbl.Name = "RdsTxt"
        tlbl.BackImage = PRbackground
        Me.Controls.Add(tlbl)
        RdsTxt = tlbl
        tlbl.BringToFront()
        HashControl(tlbl)

        ' Item 10: RDS Programme Type Name Text
        tlbl = New TLabel()
        tlbl.Name = "RdsTxtP"
        tlbl.BackImage = PRbackground
        Me.Controls.Add(tlbl)
        RdsTxtP = tlbl
        tlbl.BringToFront()
        HashControl(tlbl)

        ' Item 11: RDS TP
        tlbl = New TLabel()
        tlbl.Name = "TP"
        tlbl.Text = "TP"
        tlbl.BackImage = PRbackground
        Me.Controls.Add(tlbl)
        TP = tlbl
        tlbl.BringToFront()
        HashControl(tlbl)

        ' Item 11: RDS TA
        tlbl = New TLabel()
        tlbl.Name = "TA"
        tlbl.Text = "TA"
        tlbl.BackImage = PRbackground
        Me.Controls.Add(tlbl)
        TA = tlbl
        tlbl.BringToFront()
        HashControl(tlbl)

        ' Item 11: DI Stereo
        tlbl = New TLabel()
        tlbl.Name = "DIstereo"
        tlbl.Text = "ST"
        tlbl.BackImage = PRbackground
        Me.Controls.Add(tlbl)
        DIstereo = tlbl
        tlbl.BringToFront()
        HashControl(tlbl)

        ' Item 11: RDS PTY
        tlbl = New TLabel()
        tlbl.Name = "PTY"
        tlbl.Text = "PTY"
        tlbl.BackImage = PRbackground
        Me.Controls.Add(tlbl)
        PTY = tlbl
        tlbl.BringToFront()
        HashControl(tlbl)

        ' Item 11: DI Dynamic PTY
        tlbl = New TLabel()
        tlbl.Name = "DIdynPTY"
        tlbl.Text = "sta"
        tlbl.BackImage = PRbackground
        Me.Controls.Add(tlbl)
        DIdynPTY = tlbl
        tlbl.BringToFront()
        HashControl(tlbl)

        ' Item 11: RDS coverage area
        tlbl = New TLabel()
        tlbl.Name = "coverage"
        tlbl.Text = "AREA"
        tlbl.BackImage = PRbackground
        Me.Controls.Add(tlbl)
        coverage = tlbl
        tlbl.BringToFront()
        HashControl(tlbl)
        ' Item 11: RDS EON
        tlbl = New TLabel()
        tlbl.Name = "EONavail"
        tlbl.Text = "EON"
        tlbl.BackImage = PRbackground
        Me.Controls.Add(tlbl)
        EONavail = tlbl
        tlbl.BringToFront()
        HashControl(tlbl)
        ' Item 11: RDS TMC
        tlbl = New TLabel()
        tlbl.Name = "TMCavail"
        tlbl.Text = "TMC"
        tlbl.BackImage = PRbackground
        Me.Controls.Add(tlbl)
        TMCavail = tlbl
        tlbl.BringToFront()
        HashControl(tlbl)

        ' Item 11: RDS CLK
        tlbl = New TLabel()
        tlbl.Name = "RdsCLK"
        tlbl.Text = "CLK"
        tlbl.BackImage = PRbackground
        Me.Controls.Add(tlbl)
        RdsCLK = tlbl
        tlbl.BringToFront()
        HashControl(tlbl)

        ' Item 11: RDS AF
        tlbl = New TLabel()
        tlbl.Name = "AF"
        tlbl.Text = "AF"
        tlbl.BackImage = PRbackground
        Me.Controls.Add(tlbl)
        AF = tlbl
        tlbl.BringToFront()
        HashControl(tlbl)

        tlbl = New TLabel()
        tlbl.Name = "presetbanklbl"
        tlbl.BackImage = PRbackground
        Me.Controls.Add(tlbl)
        presetbanklbl = tlbl
        tlbl.BringToFront()
        HashControl(tlbl)
        ' The preset bank label is the only control here that gets a Click handler.
        AddHandler tlbl.Click, AddressOf presetbanklbl_click

        ' user selectable
        ' Item 13: Download Progress Reference - or ECC on RDS radios
        tlbl = New TLabel()
        tlbl.Name = "RDSind"
        tlbl.Text = "RDS"
        tlbl.BackImage = PRbackground
        Me.Controls.Add(tlbl)
        RDSind = tlbl
        tlbl.BringToFront()
        HashControl(tlbl)

        ' Item 13: Download Progress Reference - or ECC on RDS radios
        tlbl = New TLabel()
        tlbl.Name = "ProgRef"
        tlbl.Text = ""
        tlbl.BackImage = PRbackground
        Me.Controls.Add(tlbl)
        ProgRef = tlbl
        tlbl.BringToFront()
        HashControl(tlbl)

        ' Item 14: ISO3166country
        tlbl = New TLabel()
        tlbl.Name = "country"
        tlbl.Text = ""
        tlbl.BackImage = PRbackground
        Me.Controls.Add(tlbl)
        country = tlbl
        tlbl.BringToFront()
        HashControl(tlbl)

        ' Item 14: ISO639language
        tlbl = New TLabel()
        tlbl.Name = "language"
        tlbl.Text = ""
        tlbl.BackImage = PRbackground
        Me.Controls.Add(tlbl)
        language = tlbl
        tlbl.BringToFront()
        HashControl(tlbl)

        ' Item 14: DI ART
        tlbl = New TLabel()
        tlbl.Name = "DIart"
        tlbl.Text = "ART"
        tlbl.BackImage = PRbackground
        Me.Controls.Add(tlbl)
        DIart = tlbl
        tlbl.BringToFront()
        HashControl(tlbl)

        ' Item 14: DI Compressed
        tlbl = New TLabel()
        tlbl.Name = "DIcompressed"
        tlbl.Text = "COMP"
        tlbl.BackImage = PRbackground
        Me.Controls.Add(tlbl)
        DIcompressed = tlbl
        tlbl.BringToFront()
        HashControl(tlbl)

        ' Item 14: DI MS
        tlbl = New TLabel()
        tlbl.Name = "MS"
        tlbl.Text = "M/S"
        tlbl.BackImage = PRbackground
        Me.Controls.Add(tlbl)
        MS = tlbl
        tlbl.BringToFront()
        HashControl(tlbl)

        ' Item 15: Logging indicator
        tlbl = New TLabel()
        tlbl.Name = "LOG"
        ' Shows "L" only when loglevel is above zero; otherwise the label is empty.
        tlbl.Text = IIf(loglevel > 0, "L", "")
        tlbl.BackImage = PRbackground
        Me.Controls.Add(tlbl)
        LOGIND = tlbl
        tlbl.BringToFront()
        HashControl(tlbl)

        ' only meaningful if scan with seek is activated.
        tlbl = New TLabel()
        tlbl.Name = "countdown"
        tlbl.TextAlign = ContentAlignment.TopCenter
        tlbl.BackImage = PRbackground
        Me.Controls.Add(tlbl)
        countdown = tlbl
        tlbl.BringToFront()
        HashControl(tlbl)

        ' Item 16: RSSI progress bar
        Dim tpctrl As TPictureBox
        tpctrl = New TPictureBox
        tpctrl.Name = "antenna"
        ' location later in setcontrols()
        tpctrl.BackImage = PRbackground
        Me.Controls.Add(tpctrl)
        antenna = tpctrl
        tpctrl.BringToFront()
        HashControl(tpctrl)

        tpctrl = New TPictureBox
        tpctrl.Name = "volume"
        ' location later in setcontrols()
        tpctrl.BackImage = PRbackground
        Me.Controls.Add(tpctrl)
        volume = tpctrl
        tpctrl.BringToFront()
        HashControl(tpctrl)

        ' The hidden masked input box is stored in the TextBox field and, unlike the labels, is
        ' not brought to front.
        Dim txtBox As MaskedBox
        txtBox = New MaskedBox()
        txtBox.Name = "TextBox"
        txtBox.Visible = False
        TextBox = txtBox
        Me.Controls.Add(txtBox)
        HashControl(txtBox)

        ' At this point tlbl still holds the countdown label, so only that label is scaled here.
        With tlbl
            .Scale(New SizeF(ScaleFactor, ScaleFactor))
        End With

        ' line1 and line2 get no BackImage, unlike the other labels.
        tlbl = New TLabel()
        tlbl.Name = "line1"
        Me.Controls.Add(tlbl)
        line1 = tlbl
        tlbl.BringToFront()
        HashControl(tlbl)

        tlbl = New TLabel()
        tlbl.Name = "line2"
        Me.Controls.Add(tlbl)
        line2 = tlbl
        tlbl.BringToFront()
        HashControl(tlbl)

        tlbl = New TLabel()
        ' Created last, so the battery label is topmost among the controls this method adds.
        tlbl.Name = "BattStatus"
        tlbl.TextAlign = ContentAlignment.TopCenter
        tlbl.Text = ""
        tlbl.BackImage = PRbackground
        Me.Controls.Add(tlbl)
        BattStatus = tlbl
        tlbl.BringToFront()
        HashControl(tlbl)

    End Sub
#End Region
End Class
