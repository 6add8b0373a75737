' Creates, lays out and refreshes the picture-box buttons of the radio's control panel.
' CreateModeButton loads a button's images from imgpath into the caller's array. On the first call
' for a name, it builds a control named ctlname & "i", wires its handlers, registers it and hands
' it to SetModeButtonPL. On later calls it only swaps the button's images. SetModeButtonPL places
' each button on a grid anchored to the bottom of the "controlsbackground" label, so that label
' must exist before any button is created.
#Region " Option Statements "

Option Explicit On
Option Infer Off

#End Region

#Region " Imports Statements "

Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports Microsoft.Win32

#End Region

Partial Public Class PowerRadio
    Inherits TControls.TForm

#Region " Variables "

    Private i As Integer

#End Region

    ''' <summary>
    ''' imgarr is filled in place and needs at least two slots, or four when f2 and f2p are passed.
    ''' Only imgarr(0) is drawn on the button here; the other slots stay in the array for the
    ''' caller.
    ''' </summary>
    Private Sub CreateModeButton(ByVal ctlname As String, ByRef imgarr() As Microsoft.Drawing.IImage, ByVal f1 As String, ByVal f1p As String, _
    Optional ByVal f2 As String = Nothing, Optional ByVal f2p As String = Nothing)
        Dim pControl_i As TControls.TPictureBox

        'init array
        For x As Integer = 0 To imgarr.Length - 1
            ' Every slot is cleared first, so a call without f2 or f2p leaves no images from an
            ' earlier call in slots 2 and 3.
            If Not imgarr(x) Is Nothing Then
                imgarr(x) = Nothing
            End If
        Next

        'get images into array
        imgarr(0) = GetIImage(imgpath & f1)
        ' The first two images are always loaded; slots 2 and 3 stay Nothing when their optional
        ' file names are omitted.
        imgarr(1) = GetIImage(imgpath & f1p)
        If Not f2 Is Nothing Then
            imgarr(2) = GetIImage(imgpath & f2)
        End If
        If Not f2p Is Nothing Then
            imgarr(3) = GetIImage(imgpath & f2p)
        End If

        'create controls if not existing
        pControl_i = CType(FindControl(ctlname & "i"), TControls.TPictureBox)
        ' The Nothing result means this name has no control yet, so the button is built and wired
        ' only once; later calls fall into the Else branch.
        If pControl_i Is Nothing Then
            pControl_i = New TControls.TPictureBox
            'performance
            pControl_i.SuspendRender = True

            ' Rendering is already suspended, so setting name, size and images after adding the
            ' control shows no half-built button.
            Me.Controls.Add(pControl_i)
            pControl_i.Name = ctlname & "i"
            ' The 90 x 56 base size is scaled below, so a ScaleFactor of 2 gives 180 x 112. The
            ' images are scaled separately through the IImageScale properties.
            pControl_i.Size = New Size(90, 56)
            pControl_i.IImage = imgControlButton
            pControl_i.IImageScale = ScaleFactor
            pControl_i.IImage2 = imgarr(0)
            pControl_i.IImage2Scale = ScaleFactor
            pControl_i.IImage2Alignment = TControls.TPictureBox.TAlignment.MiddleCenter
            pControl_i.BackImage = PRbackground
            ' Scale also multiplies Location, which is still at its default here. That is why the
            ' position is set afterwards in SetModeButtonPL, where it is already scaled; calling
            ' Scale after placement would scale it twice.
            pControl_i.Scale(New SizeF(ScaleFactor, ScaleFactor))

            ' Names are matched after UCase, so their case does not matter. Most buttons share the
            ' CtlButton handlers and receive this control as sender.
            Select Case UCase(ctlname)
                Case "FSEARCHBACK"
                    AddHandler pControl_i.MouseDown, AddressOf CtlButton_MouseDown
                    AddHandler pControl_i.MouseUp, AddressOf CtlButton_MouseUp
                Case "FDOWN"
                    AddHandler pControl_i.MouseDown, AddressOf CtlButton_MouseDown
                    AddHandler pControl_i.MouseUp, AddressOf CtlButton_MouseUp
                Case "FUP"
                    AddHandler pControl_i.MouseDown, AddressOf CtlButton_MouseDown
                    AddHandler pControl_i.MouseUp, AddressOf CtlButton_MouseUp
                Case "FSEARCHFWD"
                    AddHandler pControl_i.MouseDown, AddressOf CtlButton_MouseDown
                    AddHandler pControl_i.MouseUp, AddressOf CtlButton_MouseUp
                ' Both volume buttons get their own down and up handlers instead of the shared
                ' ones.
                Case "VOLUP"
                    AddHandler pControl_i.MouseDown, AddressOf volUp_MouseDown
                    AddHandler pControl_i.MouseUp, AddressOf volUp_MouseUp
                Case "AUDIOPATH"
                    AddHandler pControl_i.MouseDown, AddressOf CtlButton_MouseDown
                    AddHandler pControl_i.MouseUp, AddressOf CtlButton_MouseUp
                Case "AUDIOMUTE"
                    AddHandler pControl_i.MouseDown, AddressOf CtlButton_MouseDown
                    AddHandler pControl_i.MouseUp, AddressOf CtlButton_MouseUp
                Case "BLEND"
                    AddHandler pControl_i.MouseDown, AddressOf CtlButton_MouseDown
                    AddHandler pControl_i.MouseUp, AddressOf CtlButton_MouseUp
                Case "STEREO"
                    AddHandler pControl_i.MouseDown, AddressOf CtlButton_MouseDown
                    AddHandler pControl_i.MouseUp, AddressOf CtlButton_MouseUp
                Case "VOLDOWN"
                    AddHandler pControl_i.MouseDown, AddressOf volDown_MouseDown
                    AddHandler pControl_i.MouseUp, AddressOf volDown_MouseUp
                Case "OMENU"
                    AddHandler pControl_i.MouseDown, AddressOf omenu_MouseDown
                    AddHandler pControl_i.MouseUp, AddressOf omenu_MouseUp
                    AddHandler pControl_i.Click, AddressOf omenu_Click
                    AddHandler pControl_i.Paint, AddressOf omenupic_Paint
                    ' The form field omenu keeps this control so other code can reach the menu
                    ' button directly. It is the only button with Click and Paint handlers besides
                    ' mouse ones.
                    omenu = pControl_i
                Case "PWR"
                    ' The power button reacts only to Click and has no press or release handling.
                    AddHandler pControl_i.Click, AddressOf pwr_Click
                ' An unknown name still gets its control added, registered and passed to
                ' SetModeButtonPL, which shows a second message and leaves it at its default
                ' location.
                Case Else : MsgBox("CONTROL DEFINITION UNKNOWN: " & ctlname, MsgBoxStyle.Critical)
            End Select
            ' Registration happens before SetModeButtonPL, which looks the control up again
            ' through FindControl by the same name.
            HashControl(pControl_i)

            SetModeButtonPL(ctlname)

            ' Bringing the button to the front keeps it above the background label it is placed
            ' on.
            pControl_i.BringToFront()
            'performance
            pControl_i.SuspendRender = False
        Else
            ' The existing control keeps its handlers and location, so repeated calls never add
            ' duplicate handlers; only the button face and icon change.
            pControl_i = CType(FindControl(ctlname & "i"), TControls.TPictureBox)
            'performance
            pControl_i.SuspendRender = True
            'change control style and contents
            pControl_i.IImage = imgControlButton
            pControl_i.IImage2 = imgarr(0)
            'performance
            pControl_i.SuspendRender = False
        End If
    End Sub

    ''' <summary>
    ''' Places one button on a grid of 96-pixel columns (x = 3, 99, 195 and so on) and 62-pixel
    ''' rows, all multiplied by ScaleFactor. Landscape on an 800-pixel-wide screen uses one long
    ''' row; other landscape widths shift the row two columns left and wrap some buttons to a second
    ''' row; portrait uses four columns.
    ''' </summary>
    Private Sub SetModeButtonPL(ByVal ctlname As String)
        Dim controlsLabel As System.Windows.Forms.Label
        ' yPos is an Object because IIf returns Object; each use converts it with CInt.
        Dim yPos As Object
        Dim screenWidth As Integer
        Dim pControl_i As TControls.TPictureBox

        ' The 800 test compares the raw screen width, not a scaled one.
        screenWidth = Screen.PrimaryScreen.Bounds.Width

        controlsLabel = CType(FindControl("controlsbackground"), System.Windows.Forms.Label)
        ' The top row sits two rows (124) above the label's bottom in landscape and three rows
        ' (186) in portrait. For example, with Top 300, Height 200 and ScaleFactor 1, landscape
        ' gives 376 and its second row 438.
        yPos = IIf(Landscape, controlsLabel.Top + controlsLabel.Height - 124 * ScaleFactor, controlsLabel.Top + controlsLabel.Height - 186 * ScaleFactor)

        pControl_i = CType(FindControl(ctlname & "i"), TControls.TPictureBox)

        Select Case UCase(ctlname)
            Case "FSEARCHBACK"
                'change position
                pControl_i.Location = CType( _
                                IIf(Landscape, _
                                IIf(screenWidth = 800, New Point(CInt(195 * ScaleFactor), CInt(yPos)), New Point(CInt(3 * ScaleFactor), CInt(yPos))), _
                                New Point(CInt(3 * ScaleFactor), CInt(yPos))), System.Drawing.Point)
                ' Rendering resumes here for each known button, before the caller brings it to the
                ' front.
                pControl_i.SuspendRender = False
            Case "FDOWN"
                'change position
                pControl_i.Location = CType( _
                                IIf(Landscape, _
                                 IIf(screenWidth = 800, New Point(CInt(291 * ScaleFactor), CInt(yPos)), New Point(CInt(99 * ScaleFactor), CInt(yPos))), _
                                New Point(CInt(99 * ScaleFactor), CInt(yPos))), System.Drawing.Point)
                pControl_i.SuspendRender = False
            Case "FUP"
                'change position
                pControl_i.Location = CType( _
                                IIf(Landscape, _
                                IIf(screenWidth = 800, New Point(CInt(387 * ScaleFactor), CInt(yPos)), New Point(CInt(195 * ScaleFactor), CInt(yPos))), _
                                New Point(CInt(195 * ScaleFactor), CInt(yPos))), System.Drawing.Point)
                pControl_i.SuspendRender = False
            Case "FSEARCHFWD"
                'change position
                pControl_i.Location = CType( _
                                IIf(Landscape, _
                                IIf(screenWidth = 800, New Point(CInt(483 * ScaleFactor), CInt(yPos)), New Point(CInt(291 * ScaleFactor), CInt(yPos))), _
                                New Point(CInt(291 * ScaleFactor), CInt(yPos))), System.Drawing.Point)
                pControl_i.SuspendRender = False
            Case "VOLUP"
                'change position
                pControl_i.Location = CType( _
                                IIf(Landscape, _
                                IIf(screenWidth = 800, New Point(CInt(579 * ScaleFactor), CInt(yPos)), New Point(CInt(387 * ScaleFactor), CInt(yPos))), _
                                New Point(CInt(387 * ScaleFactor), CInt(yPos))), System.Drawing.Point)
                pControl_i.SuspendRender = False
            ' On landscape screens not 800 wide, the audio path and mute buttons leave the top row
            ' for the second row, behind BLEND.
            Case "AUDIOPATH"
                'change position
                pControl_i.Location = CType( _
                                IIf(Landscape, _
                                IIf(screenWidth = 800, New Point(CInt(3 * ScaleFactor), CInt(yPos)), New Point(CInt(195 * ScaleFactor), CInt(yPos + 62 * ScaleFactor))), _
                                New Point(CInt(3 * ScaleFactor), CInt(yPos + 62 * ScaleFactor))), System.Drawing.Point)
                pControl_i.SuspendRender = False
            Case "AUDIOMUTE"
                'change position
                pControl_i.Location = CType( _
                                IIf(Landscape, _
                                IIf(screenWidth = 800, New Point(CInt(99 * ScaleFactor), CInt(yPos)), New Point(CInt(291 * ScaleFactor), CInt(yPos + 62 * ScaleFactor))), _
                                New Point(CInt(99 * ScaleFactor), CInt(yPos + 62 * ScaleFactor))), System.Drawing.Point)
                pControl_i.SuspendRender = False
            ' BLEND ignores screen width, so in landscape it always sits in the second row at
            ' column 99.
            Case "BLEND"
                'change position
                pControl_i.Location = CType( _
                                IIf(Landscape, _
                                New Point(CInt(99 * ScaleFactor), CInt(yPos + 62 * ScaleFactor)), _
                                New Point(CInt(195 * ScaleFactor), CInt(yPos + 62 * ScaleFactor))), System.Drawing.Point)
                pControl_i.SuspendRender = False
            ' In portrait, STEREO fills the second row at x 291, next to the audio and blend
            ' buttons.
            Case "STEREO"
                'change position
                pControl_i.Location = CType( _
                                IIf(Landscape, _
                                IIf(screenWidth = 800, New Point(CInt(579 * ScaleFactor), CInt(yPos + 62 * ScaleFactor)), New Point(CInt(387 * ScaleFactor), CInt(yPos + 62 * ScaleFactor))), _
                                New Point(CInt(291 * ScaleFactor), CInt(yPos + 62 * ScaleFactor))), System.Drawing.Point)
                pControl_i.SuspendRender = False
            ' In portrait, VOLDOWN drops to the second row at 387, under VOLUP, while in landscape
            ' it ends the top row.
            Case "VOLDOWN"
                'change position
                pControl_i.Location = CType( _
                                IIf(Landscape, _
                                IIf(screenWidth = 800, New Point(CInt(675 * ScaleFactor), CInt(yPos)), New Point(CInt(483 * ScaleFactor), CInt(yPos))), _
                                New Point(CInt(387 * ScaleFactor), CInt(yPos + 62 * ScaleFactor))), System.Drawing.Point)
                pControl_i.SuspendRender = False
            Case "OMENU"
                'change position
                pControl_i.Location = CType(IIf(Landscape, New Point(CInt(3 * ScaleFactor), CInt(yPos + 62 * ScaleFactor)), New Point(CInt(3 * ScaleFactor), CInt(yPos + 124 * ScaleFactor))), System.Drawing.Point)
                pControl_i.SuspendRender = False
            Case "PWR"
                'change position
                pControl_i.Location = CType( _
                                IIf(Landscape, _
                                IIf(screenWidth = 800, New Point(CInt(675 * ScaleFactor), CInt(yPos + 62 * ScaleFactor)), New Point(CInt(483 * ScaleFactor), CInt(yPos + 62 * ScaleFactor))), _
                                New Point(CInt(387 * ScaleFactor), CInt(yPos + 124 * ScaleFactor))), System.Drawing.Point)
                pControl_i.SuspendRender = False
            ' An unknown name leaves the control's location unchanged.
            Case Else : MsgBox("CONTROL DEFINITION UNKNOWN: " & ctlname, MsgBoxStyle.Critical)
        End Select

    End Sub
End Class
