''' <summary>
''' Draws a text label into the parent form's shared off-screen bitmap rather than onto itself, then
''' shows it by copying its own rectangle of that bitmap to the screen. Each setter that changes the
''' look stores the value, invalidates and calls Render. Render paints either the matching region of
''' a background picture's image or a flat BackColor fill, then the aligned text. The parent must be
''' a TForm, and Render does nothing while there is no parent or while SuspendRender is True.
''' </summary>
Public Class TLabel : Inherits Control
    Dim bg As PictureBox
    Dim dontrender As Boolean = False
    Dim txtalign As ContentAlignment

    ''' <summary>
    ''' Setting this back to False redraws at once, so changes made while it is True end in one
    ''' visible Render.
    ''' </summary>
    Public Property SuspendRender() As Boolean
        Get
            Return dontrender
        End Get
        Set(ByVal value As Boolean)
            dontrender = value

            If dontrender = False Then
                Render()
            End If
        End Set
    End Property

    Public Property BackImage() As TPictureBox
        Get
            Return bg
        End Get
        Set(ByVal value As TPictureBox)
            bg = value
            Invalidate()
            Render()
        End Set
    End Property

    Public Property TextAlign() As ContentAlignment
        Get
            Return txtalign
        End Get
        Set(ByVal value As ContentAlignment)
            txtalign = value
            Invalidate()
            Render()
        End Set
    End Property

    Public Overloads Property Text() As String
        Get
            Return MyBase.Text
        End Get
        Set(ByVal value As String)
            MyBase.Text = value
            Invalidate()
            Render()
        End Set
    End Property

    Public Overloads Property ForeColor() As Color
        Get
            Return MyBase.ForeColor()
        End Get
        Set(ByVal value As Color)
            MyBase.ForeColor = value
            Invalidate()
            Render()
        End Set
    End Property

    ''' <summary>
    ''' Moving only redraws into the buffer at the new spot, with no Invalidate, and the old area in
    ''' the buffer keeps its old pixels until something else draws there.
    ''' </summary>
    Public Overloads Property Location() As Point
        Get
            Return MyBase.Location
        End Get
        Set(ByVal value As Point)
            MyBase.Location = value
            Render()
        End Set
    End Property

    Public Overloads Property Left()
        Get
            Return MyBase.Left
        End Get
        Set(ByVal value)
            MyBase.Left = value
            Invalidate()
            Render()
        End Set
    End Property

    Private Sub Render()
        Dim gGx As Graphics
        Dim nrm As Boolean = True

        If Parent Is Nothing Then Exit Sub

        If dontrender Then Exit Sub
        ' The cast throws if the parent is any other kind of control, because the label draws into
        ' the form's buffer and owns none of its own.
        gGx = (CType(Parent, TForm)).gGx

        If (Not (bg Is Nothing)) Then
            If Not (bg.Image Is Nothing) Then
                ' Source and destination are both Bounds, so the background image must line up
                ' with form coordinates: a label at (20, 30) sized 50 by 10 copies the image's
                ' pixels from (20, 30) to (70, 40).
                gGx.DrawImage(bg.Image, Bounds.Left, Bounds.Top, Bounds, GraphicsUnit.Pixel)
                nrm = False
            End If
        End If

        If nrm Then
            Using br As New SolidBrush(BackColor)
                gGx.FillRectangle(br, Left, Top, Width, Height)
            End Using
        End If

        Dim loc As Point
        Dim nsize As Size
        Dim mstr As SizeF

        ' And evaluates both sides, and an invisible label still repaints its background but skips
        ' the text.
        If Text IsNot Nothing And Visible Then
            mstr = gGx.MeasureString(Text, Font)
            ' The measured size is rounded to whole pixels before the alignment is worked out.
            nsize = New Size(mstr.Width, mstr.Height)

            loc = GetLocationFromContentAlignment(txtalign, nsize)
            Using br As New SolidBrush(ForeColor)
                gGx.DrawString(Text, Font, br, Bounds.Left + loc.X, Bounds.Top + loc.Y)
            End Using
        End If
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim gBuf As Bitmap = CType(Parent, TForm).gBuf

        If (CType(Parent, TForm).SuspendPaint) Then
            Exit Sub
        End If

        ' The clip rectangle is in the label's coordinates, so adding the Bounds corner finds the
        ' same pixels in the form-sized buffer: clip (5, 0, 10, 8) on a label at (20, 30) reads
        ' the buffer from (25, 30).
        e.Graphics.DrawImage(gBuf, e.ClipRectangle, New Rectangle(Bounds.Left + e.ClipRectangle.Left, Bounds.Top + e.ClipRectangle.Top, e.ClipRectangle.Width, e.ClipRectangle.Height), GraphicsUnit.Pixel)
    End Sub

    ''' <summary>
    ''' Left empty so the default erase does not draw over the area before OnPaint copies the
    ''' buffer.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
    End Sub

    ''' <summary>
    ''' Example: with Width 100 and text 40 wide, TopCenter gives X = 30 and TopRight gives 100 - 40
    ''' - 2 = 58. Y is 0 for the top row, centred for the middle one and at the bottom for the last.
    ''' </summary>
    Private Function GetLocationFromContentAlignment(ByVal alignment As ContentAlignment, ByVal sizeContent As Size) As Point
        Dim pt As New Point(0, 0)
        ' The two-pixel inset applies only to the left and right columns, and vertical positions
        ' get no inset.
        Dim PADDING As Byte = 2

        Select Case alignment
            Case ContentAlignment.TopLeft, ContentAlignment.MiddleLeft, ContentAlignment.BottomLeft
                pt.X += PADDING
            Case ContentAlignment.TopRight, ContentAlignment.MiddleRight, ContentAlignment.BottomRight
                pt.X += (Width - sizeContent.Width - PADDING)
            Case ContentAlignment.TopCenter, ContentAlignment.MiddleCenter, ContentAlignment.BottomCenter
                ' The halves are Double and are rounded into the Integer X: with Width 101 and
                ' text 40 wide, 50.5 - 20 = 30.5 becomes 30 under banker's rounding.
                pt.X += (Width / 2) - (sizeContent.Width / 2)
        End Select
        Select Case alignment
            Case ContentAlignment.MiddleLeft, ContentAlignment.MiddleCenter, ContentAlignment.MiddleRight
                pt.Y += (Height / 2) - (sizeContent.Height / 2)
            Case ContentAlignment.BottomLeft, ContentAlignment.BottomCenter, ContentAlignment.BottomRight
                ' Bottom rows sit flush with the lower edge, with no padding.
                pt.Y += (Height - sizeContent.Height)
        End Select

        Return pt
    End Function

End Class
