' Positions the radio form's display controls for either portrait or landscape and then sizes the
' two background labels to fit the screen. Each named control is looked up with FindControl and
' given a location and size in layout units (a 480-unit-wide grid in portrait, 800 in landscape).
' Scale then multiplies those units by ScaleFactor. Both branches assign lbl1 and lbl2, so the
' shared block after the If can recompute their heights. That block depends on ScaleFactor,
' PresetButtonRows, the form's Top and the screen height, so it must run after the form has been
' placed.
Imports Microsoft.Win32
Imports Microsoft.WindowsMobile.Gestures
Imports TControls

Partial Public Class PowerRadio
    Inherits TForm

    ''' <summary>
    ''' Rebuilds the whole layout on each call. Every control gets absolute values rather than
    ''' offsets, so calling it again after an orientation change gives the same result for the same
    ''' inputs. Each looked-up name must resolve to a control that can be assigned to the variable's
    ''' type (Label, TLabel or TPictureBox).
    ''' </summary>
    Private Sub SetFormPL()
        ' W and H are physical screen pixels, not layout units, so the backgrounds are sized
        ' unscaled. W is also compared directly against 800 in the landscape branch.
        Dim W As Integer = Screen.PrimaryScreen.Bounds.Width
        Dim H As Integer = Screen.PrimaryScreen.Bounds.Height
        Dim sc As Integer
        Dim lbl1 As Label
        Dim lbl2 As Label

        ' The portrait branch uses a 480-unit-wide design grid. The Else branch is the landscape
        ' layout, where some rows shift and the right-hand items depend on the screen width.
        If Landscape = False Then
            lbl1 = FindControl("displaybackground")
            ' Only the backgrounds' X position and width survive from these assignments. Their Top
            ' and Height are recomputed after the If.
            lbl1.Location = New Point(0, 0)
            lbl1.Size = New Size(W, H)
            lbl2 = FindControl("controlsbackground")
            lbl2.Location = New Point(0, 0)
            lbl2.Size = New Size(W, H)

            Dim pline1 As TLabel = FindControl("line1")
            ' Every control below follows the same four steps: set SuspendRender True, assign
            ' Location and Size in layout units, call Scale, then set SuspendRender False.
            ' Location and Size must be set before Scale, because Scale multiplies whatever values
            ' are current.
            pline1.SuspendRender = True
            pline1.Location = New Point(0, 140)
            ' The height is given as 1/ScaleFactor so that Scale multiplies it back down toward a
            ' single pixel instead of ScaleFactor pixels. With ScaleFactor 1 it stays 1.
            pline1.Size = New Size(480, 1 / ScaleFactor)
            pline1.Scale(New SizeF(ScaleFactor, ScaleFactor))
            pline1.SuspendRender = False

            ' The second divider sits 48 units below the first (188 against 140), leaving room for
            ' the two RDS text rows between them.
            pline1 = FindControl("line2")
            pline1.SuspendRender = True
            pline1.Location = New Point(0, 188)
            pline1.Size = New Size(480, 1 / ScaleFactor)
            pline1.Scale(New SizeF(ScaleFactor, ScaleFactor))
            pline1.SuspendRender = False

            Dim ptrl As TLabel = FindControl("frequency")
            ptrl.SuspendRender = True
            ptrl.Location = New Point(20, 38)
            ptrl.Size = New Size(240, 87)
            ' Worked example with ScaleFactor 2: location (20,38) and size 240x87 become (40,76)
            ' and 480x174 after this call.
            ptrl.Scale(New SizeF(ScaleFactor, ScaleFactor))
            ptrl.SuspendRender = False

            ptrl = FindControl("psname")
            ptrl.SuspendRender = True
            ptrl.Location = New Point(235, 49)
            ptrl.Size = New Size(233, 58)
            ptrl.Scale(New SizeF(ScaleFactor, ScaleFactor))
            ptrl.SuspendRender = False

            ptrl = FindControl("RdsDate")
            ptrl.SuspendRender = True
            ptrl.Location = New Point(4, 0)
            ptrl.Size = New Size(450, 22)
            ptrl.Scale(New SizeF(ScaleFactor, ScaleFactor))
            ptrl.SuspendRender = False

            ptrl = FindControl("RdsTxt")
            ptrl.SuspendRender = True
            ' RdsTxt at 163 and RdsTxtP at 141 stack two 25-unit text rows in the band between
            ' line1 (140) and line2 (188).
            ptrl.Location = New Point(0, 163)
            ptrl.Size = New Size(1000, 25)
            ptrl.Scale(New SizeF(ScaleFactor, ScaleFactor))
            ptrl.SuspendRender = False

            ptrl = FindControl("RdsTxtP")
            ptrl.SuspendRender = True
            ptrl.Location = New Point(0, 141)
            ptrl.Size = New Size(1000, 25)
            ptrl.Scale(New SizeF(ScaleFactor, ScaleFactor))
            ptrl.SuspendRender = False

            ' TP, TA and DIstereo form a column at x=1, spaced 22 units apart (49, 71, 93), which
            ' matches their 22-unit height.
            ptrl = FindControl("TP")
            ptrl.SuspendRender = True
            ptrl.Location = New Point(1, 49)
            ptrl.Size = New Size(30, 22)
            ptrl.Scale(New SizeF(ScaleFactor, ScaleFactor))
            ptrl.SuspendRender = False

            ptrl = FindControl("TA")
            ptrl.SuspendRender = True
            ptrl.Location = New Point(1, 71)
            ptrl.Size = New Size(30, 22)
            ptrl.Scale(New SizeF(ScaleFactor, ScaleFactor))
            ptrl.SuspendRender = False

            ptrl = FindControl("DIstereo")
            ptrl.SuspendRender = True
            ptrl.Location = New Point(1, 93)
            ptrl.Size = New Size(30, 22)
            ptrl.Scale(New SizeF(ScaleFactor, ScaleFactor))
            ptrl.SuspendRender = False

            ' From here to presetbanklbl, the indicators form one row at y=116, placed left to
            ' right. Each X is roughly the previous X plus its width plus a small gap; for
            ' example, PTY 0+94 is followed by DIdynPTY at 100.
            ptrl = FindControl("PTY")
            ptrl.SuspendRender = True
            ptrl.Location = New Point(0, 116)
            ptrl.Size = New Size(94, 22)
            ptrl.Scale(New SizeF(ScaleFactor, ScaleFactor))
            ptrl.SuspendRender = False

            ptrl = FindControl("DIdynPTY")
            ptrl.SuspendRender = True
            ptrl.Location = New Point(100, 116)
            ptrl.Size = New Size(38, 22)
            ptrl.Scale(New SizeF(ScaleFactor, ScaleFactor))
            ptrl.SuspendRender = False

            ptrl = FindControl("coverage")
            ptrl.SuspendRender = True
            ptrl.Location = New Point(144, 116)
            ptrl.Size = New Size(55, 22)
            ptrl.Scale(New SizeF(ScaleFactor, ScaleFactor))
            ptrl.SuspendRender = False

            ptrl = FindControl("EONavail")
            ptrl.SuspendRender = True
            ptrl.Location = New Point(203, 116)
            ptrl.Size = New Size(44, 22)
            ptrl.Scale(New SizeF(ScaleFactor, ScaleFactor))
            ptrl.SuspendRender = False

            ptrl = FindControl("TMCavail")
            ptrl.SuspendRender = True
            ptrl.Location = New Point(253, 116)
            ptrl.Size = New Size(44, 22)
            ptrl.Scale(New SizeF(ScaleFactor, ScaleFactor))
            ptrl.SuspendRender = False

            ptrl = FindControl("RdsCLK")
            ptrl.SuspendRender = True
            ptrl.Location = New Point(303, 116)
            ptrl.Size = New Size(44, 22)
            ptrl.Scale(New SizeF(ScaleFactor, ScaleFactor))
            ptrl.SuspendRender = False

            ptrl = FindControl("AF")
            ptrl.SuspendRender = True
            ptrl.Location = New Point(353, 116)
            ptrl.Size = New Size(30, 22)
            ptrl.Scale(New SizeF(ScaleFactor, ScaleFactor))
            ptrl.SuspendRender = False

            ptrl = FindControl("presetbanklbl")
            ptrl.SuspendRender = True
            ptrl.Location = New Point(395, 116)
            ptrl.Size = New Size(60, 22)
            ptrl.Scale(New SizeF(ScaleFactor, ScaleFactor))
            ptrl.SuspendRender = False

            ' From RDSind to countdown, the items form a second row at y=24, just below the
            ' RdsDate line at y=0.
            ptrl = FindControl("RDSind")
            ptrl.SuspendRender = True
            ptrl.Location = New Point(1, 24)
            ptrl.Size = New Size(40, 22)
            ptrl.Scale(New SizeF(ScaleFactor, ScaleFactor))
            ptrl.SuspendRender = False

            ptrl = FindControl("ProgRef")
            ptrl.SuspendRender = True
            ptrl.Location = New Point(50, 24)
            ptrl.Size = New Size(44, 22)
            ptrl.Scale(New SizeF(ScaleFactor, ScaleFactor))
            ptrl.SuspendRender = False

            ptrl = FindControl("country")
            ptrl.SuspendRender = True
            ptrl.Location = New Point(106, 24)
            ptrl.Size = New Size(44, 22)
            ptrl.Scale(New SizeF(ScaleFactor, ScaleFactor))
            ptrl.SuspendRender = False

            ptrl = FindControl("language")
            ptrl.SuspendRender = True
            ptrl.Location = New Point(150, 24)
            ptrl.Size = New Size(90, 22)
            ptrl.Scale(New SizeF(ScaleFactor, ScaleFactor))
            ptrl.SuspendRender = False

            ptrl = FindControl("DIart")
            ptrl.SuspendRender = True
            ptrl.Location = New Point(253, 24)
            ptrl.Size = New Size(44, 22)
            ptrl.Scale(New SizeF(ScaleFactor, ScaleFactor))
            ptrl.SuspendRender = False

            ptrl = FindControl("DIcompressed")
            ptrl.SuspendRender = True
            ptrl.Location = New Point(300, 24)
            ptrl.Size = New Size(60, 22)
            ptrl.Scale(New SizeF(ScaleFactor, ScaleFactor))
            ptrl.SuspendRender = False

            ptrl = FindControl("MS")
            ptrl.SuspendRender = True
            ptrl.Location = New Point(366, 24)
            ptrl.Size = New Size(40, 22)
            ptrl.Scale(New SizeF(ScaleFactor, ScaleFactor))
            ptrl.SuspendRender = False

            ptrl = FindControl("LOG")
            ptrl.SuspendRender = True
            ' LOG is positioned only in this portrait branch. In landscape it keeps whatever
            ' location it already had.
            ptrl.Location = New Point(450, 4)
            ptrl.Size = New Size(10, 22)
            ptrl.Scale(New SizeF(ScaleFactor, ScaleFactor))
            ptrl.SuspendRender = False

            ptrl = FindControl("countdown")
            ptrl.SuspendRender = True
            ptrl.Location = New Point(412, 24)
            ptrl.Size = New Size(44, 22)
            ptrl.Scale(New SizeF(ScaleFactor, ScaleFactor))
            ptrl.SuspendRender = False

            ptrl = FindControl("RSSIlbl")
            ptrl.SuspendRender = True
            ' RSSIlbl at x=454 with width 26 ends exactly at the 480-unit right edge.
            ptrl.Location = New Point(454, 62)
            ptrl.Size = New Size(26, 22)
            ptrl.Scale(New SizeF(ScaleFactor, ScaleFactor))
            ptrl.SuspendRender = False

            ptrl = FindControl("BattStatus")
            ptrl.SuspendRender = True
            ' The form Height is divided by ScaleFactor to convert it into layout units, so after
            ' Scale the label sits 35 scaled units above the form bottom. Example: Height 1280
            ' with ScaleFactor 2 gives 640-35=605, which becomes 1210 pixels, 70 pixels above the
            ' bottom.
            ptrl.Location = New Point(100, Height / ScaleFactor - 35)
            ptrl.Size = New Size(280, 22)
            ptrl.Scale(New SizeF(ScaleFactor, ScaleFactor))
            ptrl.SuspendRender = False

            ' The picture boxes use the same suspend, place, scale and resume sequence as the
            ' labels.
            Dim pimg As TPictureBox = FindControl("antenna")
            pimg.SuspendRender = True
            pimg.Location = New Point(462, 8)
            pimg.Size = New Size(17, 15)
            pimg.Scale(New SizeF(ScaleFactor, ScaleFactor))
            pimg.SuspendRender = False

            pimg = FindControl("volume")
            pimg.SuspendRender = True
            pimg.Location = New Point(467, 89)
            pimg.Size = New Size(17, 15)
            pimg.Scale(New SizeF(ScaleFactor, ScaleFactor))
            pimg.SuspendRender = False

        Else
            lbl1 = FindControl("displaybackground")
            lbl1.Location = New Point(0, 0)
            lbl1.Size = New Size(W, H)
            lbl2 = FindControl("controlsbackground")
            ' This Top of 380 does not last, because the block after the If recomputes lbl2.Top
            ' from the screen height.
            lbl2.Location = New Point(0, 380)
            lbl2.Size = New Size(W, H)

            ' Here frequency is placed before the divider lines. The order does not matter,
            ' because each control is set independently.
            Dim ptrl As TLabel = FindControl("frequency")
            ptrl.SuspendRender = True
            ptrl.Location = New Point(20, 38)
            ptrl.Size = New Size(240, 87)
            ptrl.Scale(New SizeF(ScaleFactor, ScaleFactor))
            ptrl.SuspendRender = False

            Dim pline1 As TLabel = FindControl("line1")
            pline1.SuspendRender = True
            ' The landscape dividers sit 20 units higher than in portrait (120 and 168 against 140
            ' and 188) and span 800 units.
            pline1.Location = New Point(0, 120)
            pline1.Size = New Size(800, 1 / ScaleFactor)
            pline1.Scale(New SizeF(ScaleFactor, ScaleFactor))
            pline1.SuspendRender = False

            pline1 = FindControl("line2")
            pline1.SuspendRender = True
            pline1.Location = New Point(0, 168)
            pline1.Size = New Size(800, 1 / ScaleFactor)
            pline1.Scale(New SizeF(ScaleFactor, ScaleFactor))
            pline1.SuspendRender = False

            ptrl = FindControl("psname")
            ptrl.SuspendRender = True
            ptrl.Location = New Point(235, 49)
            ptrl.Size = New Size(233, 58)
            ptrl.Scale(New SizeF(ScaleFactor, ScaleFactor))
            ptrl.SuspendRender = False

            ptrl = FindControl("RdsDate")
            ptrl.SuspendRender = True
            ptrl.Location = New Point(4, 0)
            ptrl.Size = New Size(450, 22)
            ptrl.Scale(New SizeF(ScaleFactor, ScaleFactor))
            ptrl.SuspendRender = False

            ptrl = FindControl("RdsTxt")
            ptrl.SuspendRender = True
            ' The RDS text rows move up by the same 20 units as the dividers (143 and 121),
            ' keeping the same offsets from line1 and line2.
            ptrl.Location = New Point(0, 143)
            ptrl.Size = New Size(1000, 25)
            ptrl.Scale(New SizeF(ScaleFactor, ScaleFactor))
            ptrl.SuspendRender = False

            ptrl = FindControl("RdsTxtP")
            ptrl.SuspendRender = True
            ptrl.Location = New Point(0, 121)
            ptrl.Size = New Size(1000, 25)
            ptrl.Scale(New SizeF(ScaleFactor, ScaleFactor))
            ptrl.SuspendRender = False

            ptrl = FindControl("TP")
            ptrl.SuspendRender = True
            ptrl.Location = New Point(1, 49)
            ptrl.Size = New Size(30, 22)
            ptrl.Scale(New SizeF(ScaleFactor, ScaleFactor))
            ptrl.SuspendRender = False

            ptrl = FindControl("TA")
            ptrl.SuspendRender = True
            ptrl.Location = New Point(1, 71)
            ptrl.Size = New Size(30, 22)
            ptrl.Scale(New SizeF(ScaleFactor, ScaleFactor))
            ptrl.SuspendRender = False

            ptrl = FindControl("DIstereo")
            ptrl.SuspendRender = True
            ptrl.Location = New Point(1, 93)
            ptrl.Size = New Size(30, 22)
            ptrl.Scale(New SizeF(ScaleFactor, ScaleFactor))
            ptrl.SuspendRender = False

            ptrl = FindControl("PTY")
            ptrl.SuspendRender = True
            ' PTY leaves the indicator row and joins the top row at x=462, just past countdown
            ' (412+44=456).
            ptrl.Location = New Point(462, 24)
            ptrl.Size = New Size(94, 22)
            ptrl.Scale(New SizeF(ScaleFactor, ScaleFactor))
            ptrl.SuspendRender = False

            ptrl = FindControl("DIdynPTY")
            ptrl.SuspendRender = True
            ' The remaining indicators shift to y=96 and start at x=253, to the right of the
            ' frequency display (20+240), instead of starting at the left edge.
            ptrl.Location = New Point(253, 96)
            ptrl.Size = New Size(38, 22)
            ptrl.Scale(New SizeF(ScaleFactor, ScaleFactor))
            ptrl.SuspendRender = False

            ptrl = FindControl("coverage")
            ptrl.SuspendRender = True
            ptrl.Location = New Point(294, 96)
            ptrl.Size = New Size(55, 22)
            ptrl.Scale(New SizeF(ScaleFactor, ScaleFactor))
            ptrl.SuspendRender = False

            ptrl = FindControl("EONavail")
            ptrl.SuspendRender = True
            ptrl.Location = New Point(352, 96)
            ptrl.Size = New Size(44, 22)
            ptrl.Scale(New SizeF(ScaleFactor, ScaleFactor))
            ptrl.SuspendRender = False

            ptrl = FindControl("TMCavail")
            ptrl.SuspendRender = True
            ptrl.Location = New Point(403, 96)
            ptrl.Size = New Size(44, 22)
            ptrl.Scale(New SizeF(ScaleFactor, ScaleFactor))
            ptrl.SuspendRender = False

            ptrl = FindControl("RdsCLK")
            ptrl.SuspendRender = True
            ptrl.Location = New Point(453, 96)
            ptrl.Size = New Size(44, 22)
            ptrl.Scale(New SizeF(ScaleFactor, ScaleFactor))
            ptrl.SuspendRender = False

            ptrl = FindControl("AF")
            ptrl.SuspendRender = True
            ptrl.Location = New Point(503, 96)
            ptrl.Size = New Size(30, 22)
            ptrl.Scale(New SizeF(ScaleFactor, ScaleFactor))
            ptrl.SuspendRender = False

            ptrl = FindControl("presetbanklbl")
            ptrl.SuspendRender = True
            ' IIf evaluates both values and returns an Object, which is converted to Integer for
            ' the Point. The physical width W selects x=651 on an 800-pixel screen and 551
            ' otherwise.
            ptrl.Location = New Point(IIf(W = 800, 651, 551), 96)
            ptrl.Size = New Size(60, 22)
            ptrl.Scale(New SizeF(ScaleFactor, ScaleFactor))
            ptrl.SuspendRender = False

            ptrl = FindControl("RDSind")
            ptrl.SuspendRender = True
            ptrl.Location = New Point(1, 24)
            ptrl.Size = New Size(40, 22)
            ptrl.Scale(New SizeF(ScaleFactor, ScaleFactor))
            ptrl.SuspendRender = False

            ptrl = FindControl("ProgRef")
            ptrl.SuspendRender = True
            ptrl.Location = New Point(50, 24)
            ptrl.Size = New Size(44, 22)
            ptrl.Scale(New SizeF(ScaleFactor, ScaleFactor))
            ptrl.SuspendRender = False

            ptrl = FindControl("country")
            ptrl.SuspendRender = True
            ptrl.Location = New Point(106, 24)
            ptrl.Size = New Size(44, 22)
            ptrl.Scale(New SizeF(ScaleFactor, ScaleFactor))
            ptrl.SuspendRender = False

            ptrl = FindControl("language")
            ptrl.SuspendRender = True
            ptrl.Location = New Point(150, 24)
            ptrl.Size = New Size(90, 22)
            ptrl.Scale(New SizeF(ScaleFactor, ScaleFactor))
            ptrl.SuspendRender = False

            ptrl = FindControl("DIart")
            ptrl.SuspendRender = True
            ptrl.Location = New Point(253, 24)
            ptrl.Size = New Size(44, 22)
            ptrl.Scale(New SizeF(ScaleFactor, ScaleFactor))
            ptrl.SuspendRender = False

            ptrl = FindControl("DIcompressed")
            ptrl.SuspendRender = True
            ptrl.Location = New Point(300, 24)
            ptrl.Size = New Size(60, 22)
            ptrl.Scale(New SizeF(ScaleFactor, ScaleFactor))
            ptrl.SuspendRender = False

            ptrl = FindControl("MS")
            ptrl.SuspendRender = True
            ptrl.Location = New Point(366, 24)
            ptrl.Size = New Size(40, 22)
            ptrl.Scale(New SizeF(ScaleFactor, ScaleFactor))
            ptrl.SuspendRender = False

            ptrl = FindControl("countdown")
            ptrl.SuspendRender = True
            ptrl.Location = New Point(412, 24)
            ptrl.Size = New Size(44, 22)
            ptrl.Scale(New SizeF(ScaleFactor, ScaleFactor))
            ptrl.SuspendRender = False

            ptrl = FindControl("RSSIlbl")
            ptrl.SuspendRender = True
            ' The same width test places RSSIlbl at 760 on an 800-pixel screen and at 600 on any
            ' other width.
            ptrl.Location = New Point(IIf(W = 800, 760, 600), 62)
            ptrl.Size = New Size(26, 22)
            ptrl.Scale(New SizeF(ScaleFactor, ScaleFactor))
            ptrl.SuspendRender = False

            ptrl = FindControl("BattStatus")
            ptrl.SuspendRender = True
            ' BattStatus uses the same bottom-relative Y as in portrait, but it is moved right to
            ' x=250 to sit nearer the middle of the wider screen.
            ptrl.Location = New Point(250, Height / ScaleFactor - 35)
            ptrl.Size = New Size(280, 22)
            ptrl.Scale(New SizeF(ScaleFactor, ScaleFactor))
            ptrl.SuspendRender = False

            Dim pimg As TPictureBox = FindControl("antenna")
            pimg.SuspendRender = True
            ' The antenna and volume icons share the top line at y=8 (760 and 786). Their X values
            ' do not depend on W.
            pimg.Location = New Point(760, 8)
            pimg.Size = New Size(17, 15)
            pimg.Scale(New SizeF(ScaleFactor, ScaleFactor))
            pimg.SuspendRender = False

            pimg = FindControl("volume")
            pimg.SuspendRender = True
            pimg.Location = New Point(786, 8)
            pimg.Size = New Size(17, 15)
            pimg.Scale(New SizeF(ScaleFactor, ScaleFactor))
            pimg.SuspendRender = False

        End If

        ' The controls background has a fixed height of 186 layout units, scaled to pixels: 186 at
        ' ScaleFactor 1 and 372 at ScaleFactor 2. The Double product is converted to the Integer
        ' Height.
        lbl2.Height = ScaleFactor * 186
        ' Anchors the controls background to the bottom of the screen. Me.Top is subtracted
        ' because the label's Top is relative to the form, which starts Me.Top pixels below the
        ' screen top. Example: H=640, Me.Top=26, Height 186 gives Top 428.
        lbl2.Top = H - lbl2.Height - Me.Top
        ' The display background fills everything above the controls background, so the two labels
        ' meet with no gap or overlap.
        lbl1.Height = lbl2.Top
        ' sc is the leftover height: the screen height below the form top, minus the preset button
        ' area (PresetButtonRows * 62 below its portrait top of 200, less 6, scaled), minus the
        ' background. It is converted to Integer here. The next line halves it with truncation
        ' toward zero, and half the slack is given to the controls background.
        sc = H - Me.Top - ((200 + PresetButtonRows * 62) - 6) * ScaleFactor - lbl2.Height
        sc \= 2
        ' Continuing the example with PresetButtonRows 2 and ScaleFactor 1: sc = 640-26-318-186 =
        ' 110, halved to 55. The Top moves from 428 to 373 and the Height grows from 186 to 241,
        ' so the bottom edge stays at the same place. If the preset area needs more than the spare
        ' height, sc is negative and the background shrinks and moves down instead.
        lbl2.Top -= sc
        lbl2.Height += sc
        ' The display background height is recomputed because lbl2.Top has just moved. Without
        ' this line it would keep its earlier height and overlap the enlarged controls background
        ' (428 against 373 in the example).
        lbl1.Height = lbl2.Top
    End Sub

End Class
