Imports TControls
Imports Microsoft.Drawing

''' <summary>
''' Renders TPictureBox layers into a TForm's shared buffer and reads pixels back, and drives
''' MaskedBox through its key handlers; each test builds its own form and disposes it.
''' </summary>
Public Class TControlsTests

    ''' <summary>
    ''' Keys reach the box as typed keys do.
    ''' </summary>
    Private Class TypedBox : Inherits MaskedBox
        ''' <summary>
        ''' Calls the protected OnKeyPress once per character, in order, so the mask logic and any
        ''' KeyPress handler see the keys as typed; Chr(8) and Chr(13) go the same way.
        ''' </summary>
        Public Sub Type(ByVal keys As String)
            For Each c As Char In keys
                OnKeyPress(New KeyPressEventArgs(c))
            Next
        End Sub
        ''' <summary>
        ''' Delete produces no character, so it can only arrive as a KeyDown, never through Type.
        ''' </summary>
        Public Sub Del()
            OnKeyDown(New KeyEventArgs(Keys.Delete))
        End Sub
    End Class

    ''' <summary>
    ''' Builds a solid red w x h image: draws it with GDI+, saves it as PNG under a GUID name in the
    ''' temp folder so no two calls share a file, then loads it through the imaging factory.
    ''' </summary>
    Private Shared Function Img(ByVal w As Integer, ByVal h As Integer) As IImage
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".png")
        Using b As New Bitmap(w, h)
            Using g As Graphics = Graphics.FromImage(b)
                g.Clear(Color.Red)
            End Using
            b.Save(file, Imaging.ImageFormat.Png)
        End Using
        Dim i As IImage = Nothing
        ' The image comes back through the ByRef argument i.
        ImagingFactory.GetImaging().CreateImageFromFile(file, i)
        Return i
    End Function

    ''' <summary>
    ''' A black 90 x 56 key at (10, 20) on f, with rendering suspended.
    ''' </summary>
    Private Shared Function Key(ByVal f As TForm) As TPictureBox
        Dim p As New TPictureBox
        ' Rendering stays off while the key is added, coloured and sized, so a test can finish
        ' setting layers and then draw once by clearing SuspendRender.
        p.SuspendRender = True
        f.Controls.Add(p)
        p.BackColor = Color.Black
        p.Bounds = New Rectangle(10, 20, 90, 56)
        Return p
    End Function

    ''' <summary>
    ''' The form buffer's pixel at (x, y) of p, as ARGB.
    ''' </summary>
    Private Shared Function At(ByVal p As TPictureBox, ByVal x As Integer, ByVal y As Integer) As Integer
        ' Coordinates are relative to p and shifted by its position; with Key's bounds, At(p, 0,
        ' 0) reads buffer pixel (10, 20). The form buffer is read, not the screen.
        Return CType(p.Parent, TForm).gBuf.GetPixel(p.Left + x, p.Top + y).ToArgb()
    End Function

    ''' <summary>
    ''' Colours are compared as ARGB integers because Color equality also compares names, so
    ''' Color.Red would not equal a pixel read back through FromArgb.
    ''' </summary>
    Private Shared ReadOnly Red As Integer = Color.Red.ToArgb()
    Private Shared ReadOnly Black As Integer = Color.Black.ToArgb()

    ''' <summary>
    ''' Bounding box of the light (text) pixels of p in the form buffer.
    ''' </summary>
    Private Shared Function Ink(ByVal p As TPictureBox) As Rectangle
        ' Stays Empty when no pixel is light, which the hidden-text check relies on.
        Dim r As Rectangle = Rectangle.Empty
        For y As Integer = 0 To p.Height - 1
            For x As Integer = 0 To p.Width - 1
                ' Green above 128 separates white text (G 255) from the black background and the
                ' red test images (both G 0).
                If Color.FromArgb(At(p, x, y)).G > 128 Then
                    ' The first light pixel starts the box and later ones widen it; the result is
                    ' in p's coordinates.
                    r = If(r.IsEmpty, New Rectangle(x, y, 1, 1), Rectangle.Union(r, New Rectangle(x, y, 1, 1)))
                End If
            Next
        Next
        Return r
    End Function

    ' Location is an offset from the aligned place; the layer is clipped to the control.
    <Theory>
    <InlineData(TPictureBox.TAlignment.none, 5, 3)>
    <InlineData(TPictureBox.TAlignment.MiddleCenter, 45, 26)>
    <InlineData(TPictureBox.TAlignment.BottomRight, 85, 49)>
    Public Sub ImageLayerIsPlacedByAlignmentThenLocation(ByVal align As TPictureBox.TAlignment, ByVal x As Integer, ByVal y As Integer)
        Using f As New TForm
            Dim p As TPictureBox = Key(f)
            p.IImage2 = Img(10, 10)
            p.IImage2Alignment = align
            p.IImage2Location = New Point(5, 3)
            p.SuspendRender = False

            ' Expected top-left is the aligned place plus (5, 3): for MiddleCenter (90-10)/2+5 =
            ' 45 and (56-10)/2+3 = 26; for BottomRight 80+5 = 85 and 46+3 = 49.
            Assert.Equal(Red, At(p, x, y))
            ' A pixel toward the image's far corner, clamped to the control's last column 89 and
            ' row 55, so the BottomRight case still reads inside the control.
            Assert.Equal(Red, At(p, Math.Min(x + 9, 89), Math.Min(y + 6, 55)))
            Assert.Equal(Black, At(p, x - 1, y - 1))
            ' (90, 56) lies just outside the control in the form buffer, so red there would mean
            ' the layer spilled past its bounds.
            Assert.NotEqual(Red, At(p, 90, 56))
        End Using
    End Sub

    <Fact>
    Public Sub ImageIsScaledAndRoundedCornersAreCut()
        Using f As New TForm
            Dim p As TPictureBox = Key(f)
            ' Set before the images, so they are drawn with the scale in force.
            p.IImageScale = 2
            p.IImage3Rounded = True
            p.IImage = Img(10, 10)
            p.IImage3 = Img(40, 40)
            p.IImage3Alignment = TPictureBox.TAlignment.TopRight
            p.SuspendRender = False

            ' The 10 x 10 IImage doubled to 20 x 20 at the top-left: (18, 18) is inside, (21, 21)
            ' outside.
            Assert.Equal(Red, At(p, 18, 18))
            Assert.Equal(Black, At(p, 21, 21))
            ' The 40 x 40 IImage3 keeps its size at TopRight, columns 50 to 89; its top-left
            ' corner pixel is cut by rounding while (50, 20) and (70, 0) stay red.
            Assert.Equal(Black, At(p, 50, 0))
            Assert.Equal(Red, At(p, 50, 20))
            Assert.Equal(Red, At(p, 70, 0))
        End Using
    End Sub

    ' A preset key shows Text (Station) centred above Text2 (Frequency); hidden texts leave no ink.
    <Fact>
    Public Sub TextLayersFollowAlignmentAndVisibility()
        Using f As New TForm
            Dim p As TPictureBox = Key(f)
            p.TextFont = New Font(FontFamily.GenericSansSerif, 10)
            p.Text2Font = p.TextFont
            p.TextForeColor = Color.White
            p.Text2ForeColor = Color.White
            p.TextAlignment = TPictureBox.TAlignment.Station
            p.Text2Alignment = TPictureBox.TAlignment.Frequency
            p.Text = "88.8"
            p.SuspendRender = False
            Dim station As Rectangle = Ink(p)

            ' Each property change re-renders now that rendering is not suspended, so Ink sees
            ' only Text2.
            p.Text = Nothing
            p.Text2 = "RADIO"
            Dim freq As Rectangle = Ink(p)

            ' Width / 2 is a Double division; the control is 90 wide, so a centred text has its
            ' middle near 45.
            Assert.InRange(station.Left + station.Width / 2, 40, 50)
            Assert.InRange(freq.Left + freq.Width / 2, 40, 50)
            Assert.True(station.Bottom <= freq.Top, station.ToString() & " " & freq.ToString())
            Assert.InRange(freq.Bottom, 40, 56)

            p.Text2Visible = False
            ' Reassigning Text2 renders again after hiding it, so the check sees the new state.
            p.Text2 = "RADIO"
            Assert.True(Ink(p).IsEmpty)
        End Using
    End Sub

    <Fact>
    Public Sub BackgroundIsTheBackImagePartUnderTheControlElseBackColor()
        Using f As New TForm, bmp As New Bitmap(200, 200)
            For y As Integer = 0 To 199
                For x As Integer = 0 To 199
                    ' Each pixel's red and green equal its x and y, so a colour read back tells
                    ' which back image pixel was used.
                    bmp.SetPixel(x, y, Color.FromArgb(x, y, 0))
                Next
            Next
            Dim bg As New TPictureBox
            bg.Image = bmp
            Dim p As TPictureBox = Key(f)
            p.BackImage = bg
            p.SuspendRender = False
            ' Pixel (5, 7) of the key is form pixel (15, 27), and the expected colour (15, 27, 0)
            ' is the back image pixel at that same form position.
            Assert.Equal(Color.FromArgb(15, 27, 0).ToArgb(), At(p, 5, 7))

            p.BackImage = Nothing
            Assert.Equal(Black, At(p, 5, 7))

            ' With BlitBackground the look goes to the control's own buffer, not the form's.
            Dim q As New TPictureBox
            q.SuspendRender = True
            f.Controls.Add(q)
            q.Bounds = New Rectangle(120, 100, 30, 20)
            q.BlitBackground = True
            q.BackImage = bg
            q.IImage = Img(10, 10)
            q.SuspendRender = False
            ' Form pixel (135, 105) still reads 0, all channels zero, so nothing was written to
            ' the form buffer for q.
            Assert.Equal(0, At(q, 15, 5))
            Using shot As New Bitmap(30, 20)
                ' DrawToBitmap shows q's own drawing: the IImage at its top-left and, beside it,
                ' back image pixel (135, 105).
                q.DrawToBitmap(shot, New Rectangle(0, 0, 30, 20))
                Assert.Equal(Red, shot.GetPixel(5, 5).ToArgb())
                Assert.Equal(Color.FromArgb(135, 105, 0).ToArgb(), shot.GetPixel(15, 5).ToArgb())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub NothingIsDrawnWithoutParentOrWhileSuspended()
        Using f As New TForm
            Dim p As New TPictureBox
            p.IImage = Img(10, 10)
            p.SuspendRender = True
            f.Controls.Add(p)
            p.Bounds = New Rectangle(10, 20, 90, 56)
            p.IImage2 = Img(10, 10)
            ' Nothing is drawn while suspended, even with a parent and images set; 0 is the
            ' untouched buffer.
            Assert.Equal(0, At(p, 0, 0))

            p.SuspendRender = False
            Assert.Equal(Red, At(p, 0, 0))
        End Using
    End Sub

    <Fact>
    Public Sub ReInitMakesTheBufferAgainAtTheScreenSize()
        Using f As New TForm
            ' A small buffer with its matching Graphics, so the resize done by ReInit can be seen.
            f.gBuf = New Bitmap(10, 10)
            f.gGx = Graphics.FromImage(f.gBuf)
            f.ReInit()
            Assert.Equal(Screen.PrimaryScreen.Bounds.Size, f.gBuf.Size)

            Dim p As TPictureBox = Key(f)
            p.SuspendRender = False
            ' Form pixel (99, 75) lies outside the old 10 x 10 buffer, so drawing there needs the
            ' rebuilt buffer and Graphics.
            Assert.Equal(Black, At(p, 89, 55))
        End Using
    End Sub

    ' Empty places read as _; characters the mask does not take are dropped; literals pass.
    <Theory>
    <InlineData("##", "5", "5_")>
    <InlineData("&##", "-12345", "-12")>
    <InlineData("##:##", "1a2:3", "12:3_")>
    <InlineData(Nothing, "98.5", "98.5")>
    Public Sub SetTextFillsTheMask(ByVal mask As String, ByVal value As String, ByVal expected As String)
        ' With ##:## the 'a' is refused, ':' fills the literal and the last place stays '_'; with
        ' &## the sign is kept and input stops after two digits.
        Dim b As New MaskedBox
        b.Mask = mask
        b.SetText(value)
        Assert.Equal(expected, b.Text)
    End Sub

    <Fact>
    Public Sub TypingFollowsTheMask()
        Dim b As New TypedBox
        Dim keys As String = ""
        ' Records every character that reaches KeyPress handlers, to check that Enter is passed
        ' on.
        AddHandler b.KeyPress, Sub(s, e) keys &= e.KeyChar
        b.Mask = "&#:#"
        b.SetText("12:3")
        b.SelectionStart = 0
        b.SelectionLength = 4

        ' The full selection is replaced from 0: '-' fills &, 'x' is refused, 7 and 9 fill the #
        ' places and ':' meets the literal.
        b.Type("-x7:9")
        Assert.Equal("-7:9", b.Text)
        ' Two backspaces clear the 9, step over the literal ':' and clear the 7.
        b.Type(Chr(8) & Chr(8))
        Assert.Equal("-_:_", b.Text)
        b.SelectionStart = 0
        ' Delete at position 0 clears the '-' without shifting the rest.
        b.Del()
        Assert.Equal("__:_", b.Text)
        b.Type(Chr(13))
        Assert.Equal("__:_", b.Text)
        ' Enter changes no text but still reaches KeyPress handlers.
        Assert.Equal(Chr(13), keys.Chars(keys.Length - 1))
    End Sub

End Class
