' Extends PictureBox with three image layers and two text layers, each with its own position,
' alignment and further settings, plus an optional background picture, all kept in fields. Setters
' that change content, place or alignment invalidate and call Render. Scale, rounding, visibility
' and BlitBackground only store the value. OnPaint does not paint the layers itself: it copies
' either its own rectangle of the parent TForm's shared buffer or, when BlitBackground is on, its
' own bitmap lBuf, and then lets the base PictureBox draw Image over it.
Partial Public Class TPictureBox : Inherits PictureBox

    ''' <summary>
    ''' none has the value 0, so every alignment field starts as none until set, as none of them has
    ''' an initializer.
    ''' </summary>
    Public Enum TAlignment
        none
        TopLeft
        TopCenter
        TopRight
        MiddleLeft
        MiddleCenter
        MiddleRight
        BottomLeft
        BottomCenter
        BottomRight
        Station
        Frequency
    End Enum


    ''' <summary>
    ''' Storing this invalidates and calls Render, but OnPaint itself never reads it.
    ''' </summary>
    Dim bg As TPictureBox
    Dim dontrender As Boolean = False
    ''' <summary>
    ''' Chooses what OnPaint copies from: False uses the form's shared buffer, True uses lBuf.
    ''' </summary>
    Dim blitbg As Boolean = False
    ''' <summary>
    ''' Local bitmap and its graphics, read by OnPaint in the control's own coordinates and freed
    ''' together in Dispose, which tests only lBuf.
    ''' </summary>
    Dim lBuf As Bitmap
    Dim lGx As Graphics

    Dim iimg As Microsoft.Drawing.IImage
    Dim iimgloc As Point
    Dim iimgalign As TAlignment
    ''' <summary>
    ''' Scales start at 1 and rounding flags at False. Changing them later stores the value without
    ''' redrawing.
    ''' </summary>
    Dim iimgscale As Double = 1
    Dim iimground As Boolean = False

    Dim iimg2 As Microsoft.Drawing.IImage
    Dim iimg2loc As Point
    Dim iimg2align As TAlignment
    Dim iimg2scale As Double = 1
    Dim iimg2round As Boolean = False

    Dim iimg3 As Microsoft.Drawing.IImage
    Dim iimg3loc As Point
    Dim iimg3align As TAlignment
    Dim iimg3scale As Double = 1
    Dim iimg3round As Boolean = False

    Dim itext As String
    Dim itextvisible As Boolean = True
    Dim itextfont As Font
    ''' <summary>
    ''' Text colours default to white, and the fonts start as Nothing until set.
    ''' </summary>
    Dim itextforecolor As Color = Color.White
    Dim itextloc As Point
    Dim itextalign As TAlignment

    Dim itext2 As String
    Dim itext2visible As Boolean = True
    Dim itext2font As Font
    Dim itext2forecolor As Color = Color.White
    Dim itext2loc As Point
    Dim itext2align As TAlignment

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

    ''' <summary>
    ''' Only stored, with no Invalidate, so the new source shows on the next paint that something
    ''' else triggers.
    ''' </summary>
    Public Property BlitBackground() As Boolean
        Get
            Return blitbg
        End Get
        Set(ByVal value As Boolean)
            blitbg = value
        End Set
    End Property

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

    ''' <summary>
    ''' Unlike the other content setters, this one does not call Invalidate itself before Render.
    ''' </summary>
    Public Overloads Property Image() As Image
        Get
            Return MyBase.Image
        End Get
        Set(ByVal value As Image)
            MyBase.Image = value
            Render()
        End Set
    End Property

    Public Property IImage() As Microsoft.Drawing.IImage
        Get
            Return iimg
        End Get
        Set(ByVal value As Microsoft.Drawing.IImage)
            iimg = value
            Invalidate()
            Render()
        End Set
    End Property

    Public Property IImageLocation() As Point
        Get
            Return iimgloc
        End Get
        Set(ByVal value As Point)
            iimgloc = value
            Invalidate()
            Render()
        End Set
    End Property

    Public Property IImageAlignment() As TAlignment
        Get
            Return iimgalign
        End Get
        Set(ByVal value As TAlignment)
            iimgalign = value
            Invalidate()
            Render()
        End Set
    End Property

    ''' <summary>
    ''' Stored only, so it takes effect the next time Render runs, for example after setting IImage
    ''' or its location. The other scale and rounding properties behave the same.
    ''' </summary>
    Public Property IImageScale() As Double
        Get
            Return iimgscale
        End Get
        Set(ByVal value As Double)
            iimgscale = value
        End Set
    End Property

    Public Property IImageRounded() As Boolean
        Get
            Return iimground
        End Get
        Set(ByVal value As Boolean)
            iimground = value
        End Set
    End Property

    Public Property IImage2() As Microsoft.Drawing.IImage
        Get
            Return iimg2
        End Get
        Set(ByVal value As Microsoft.Drawing.IImage)
            iimg2 = value
            Invalidate()
            Render()
        End Set
    End Property

    Public Property IImage2Location() As Point
        Get
            Return iimg2loc
        End Get
        Set(ByVal value As Point)
            iimg2loc = value
            Invalidate()
            Render()
        End Set
    End Property

    Public Property IImage2Alignment() As TAlignment
        Get
            Return iimg2align
        End Get
        Set(ByVal value As TAlignment)
            iimg2align = value
            Invalidate()
            Render()
        End Set
    End Property

    Public Property IImage2Scale() As Double
        Get
            Return iimg2scale
        End Get
        Set(ByVal value As Double)
            iimg2scale = value
        End Set
    End Property

    Public Property IImage2Rounded() As Boolean
        Get
            Return iimg2round
        End Get
        Set(ByVal value As Boolean)
            iimg2round = value
        End Set
    End Property


    Public Property IImage3() As Microsoft.Drawing.IImage
        Get
            Return iimg3
        End Get
        Set(ByVal value As Microsoft.Drawing.IImage)
            iimg3 = value
            Invalidate()
            Render()
        End Set
    End Property

    Public Property IImage3Location() As Point
        Get
            Return iimg3loc
        End Get
        Set(ByVal value As Point)
            iimg3loc = value
            Invalidate()
            Render()
        End Set
    End Property

    Public Property IImage3Alignment() As TAlignment
        Get
            Return iimg3align
        End Get
        Set(ByVal value As TAlignment)
            iimg3align = value
            Invalidate()
            Render()
        End Set
    End Property

    Public Property IImage3Scale() As Double
        Get
            Return iimg3scale
        End Get
        Set(ByVal value As Double)
            iimg3scale = value
        End Set
    End Property

    Public Property IImage3Rounded() As Boolean
        Get
            Return iimg3round
        End Get
        Set(ByVal value As Boolean)
            iimg3round = value
        End Set
    End Property


    ''' <summary>
    ''' Keeps the string in itext instead of the base Text, so the underlying control's Text is left
    ''' unchanged.
    ''' </summary>
    Public Overrides Property Text() As String
        Get
            Return itext
        End Get
        Set(ByVal value As String)
            itext = value
            Invalidate()
            Render()
        End Set
    End Property

    ''' <summary>
    ''' Stored without Invalidate or Render, unlike the other text setters, so showing or hiding the
    ''' text appears only after the next redraw.
    ''' </summary>
    Public Property TextVisible() As Boolean
        Get
            Return itextvisible
        End Get
        Set(ByVal value As Boolean)
            itextvisible = value
        End Set
    End Property

    Public Property TextFont() As Font
        Get
            Return itextfont
        End Get
        Set(ByVal value As Font)
            itextfont = value
            Invalidate()
            Render()
        End Set
    End Property

    Public Property TextForeColor() As Color
        Get
            Return itextforecolor
        End Get
        Set(ByVal value As Color)
            itextforecolor = value
            Invalidate()
            Render()
        End Set
    End Property

    Public Property TextLocation() As Point
        Get
            Return itextloc
        End Get
        Set(ByVal value As Point)
            itextloc = value
            Invalidate()
            Render()
        End Set
    End Property

    Public Property TextAlignment() As TAlignment
        Get
            Return itextalign
        End Get
        Set(ByVal value As TAlignment)
            itextalign = value
            Invalidate()
            Render()
        End Set
    End Property


    Public Property Text2() As String
        Get
            Return itext2
        End Get
        Set(ByVal value As String)
            itext2 = value
            Invalidate()
            Render()
        End Set
    End Property

    Public Property Text2Visible() As Boolean
        Get
            Return itext2visible
        End Get
        Set(ByVal value As Boolean)
            itext2visible = value
        End Set
    End Property

    Public Property Text2Font() As Font
        Get
            Return itext2font
        End Get
        Set(ByVal value As Font)
            itext2font = value
            Invalidate()
            Render()
        End Set
    End Property

    Public Property Text2ForeColor() As Color
        Get
            Return itext2forecolor
        End Get
        Set(ByVal value As Color)
            itext2forecolor = value
            Invalidate()
            Render()
        End Set
    End Property

    Public Property Text2Location() As Point
        Get
            Return itext2loc
        End Get
        Set(ByVal value As Point)
            itext2loc = value
            Invalidate()
            Render()
        End Set
    End Property

    Public Property Text2Alignment() As TAlignment
        Get
            Return itext2align
        End Get
        Set(ByVal value As TAlignment)
            itext2align = value
            Invalidate()
            Render()
        End Set
    End Property

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        ' The buffer is fetched before the suspend test, so a missing or non-TForm parent fails
        ' here even while painting is suspended.
        Dim gBuf As Bitmap = CType(Parent, TForm).gBuf

        If Not (CType(Parent, TForm).SuspendPaint) Then
            If (blitbg = False) Then
                ' Maps the clip rectangle from control coordinates into the form-sized buffer by
                ' adding the Bounds corner: a clip of (0, 0, 30, 20) on a control at (100, 50)
                ' reads buffer pixels (100, 50) to (130, 70).
                e.Graphics.DrawImage(gBuf, e.ClipRectangle, New Rectangle(Bounds.Left + e.ClipRectangle.Left, Bounds.Top + e.ClipRectangle.Top, e.ClipRectangle.Width, e.ClipRectangle.Height), GraphicsUnit.Pixel)
            Else
                ' lBuf is read in control coordinates, so the clip rectangle is used unchanged as
                ' both source and destination.
                e.Graphics.DrawImage(lBuf, e.ClipRectangle, e.ClipRectangle, GraphicsUnit.Pixel)
            End If
        End If

        ' Runs even when the form suspends painting, so Image is still drawn, on top of whatever
        ' background was copied.
        If (Image IsNot Nothing) Then
            MyBase.OnPaint(e)
        End If
    End Sub

    ''' <summary>
    ''' Left empty so the default erase does not draw over the area before OnPaint copies the
    ''' background.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Both references are set to Nothing, so a second Dispose call skips this block.
        If (lBuf IsNot Nothing) Then
            lGx.Dispose()
            lGx = Nothing
            lBuf.Dispose()
            lBuf = Nothing
        End If

        ' The local bitmap is released before the base PictureBox runs its own cleanup.
        MyBase.Dispose(disposing)
    End Sub

End Class
