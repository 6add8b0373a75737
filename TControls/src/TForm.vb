''' <summary>
''' Off-screen buffer the size of the primary screen. Child controls draw into it at their
''' form-relative bounds and copy from it when they paint.
''' </summary>
Public Class TForm : Inherits Form
    Public gGx As Graphics
    Public gBuf As Bitmap
    Private dontpaint As Boolean = False
    Public Property SuspendPaint() As Boolean
        Get
            Return dontpaint
        End Get
        Set(ByVal value As Boolean)
            dontpaint = value
        End Set
    End Property

    ''' <summary>
    ''' While SuspendPaint is true, both painting and background erasing are skipped.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        If dontpaint = False Then
            MyBase.OnPaint(e)
        End If
    End Sub

    Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
        If dontpaint = False Then
            MyBase.OnPaintBackground(e)
        End If
    End Sub

    Public Sub New()
        gBuf = New Bitmap(Screen.PrimaryScreen.Bounds.Width, Screen.PrimaryScreen.Bounds.Height)
        gGx = Graphics.FromImage(gBuf)
    End Sub

    ''' <summary>
    ''' Makes the buffer again at the primary screen's present size, after the screen has turned.
    ''' The old buffer's content is dropped; the controls draw themselves into the new one.
    ''' </summary>
    Public Sub ReInit()
        gGx.Dispose()
        gBuf.Dispose()
        gBuf = New Bitmap(Screen.PrimaryScreen.Bounds.Width, Screen.PrimaryScreen.Bounds.Height)
        gGx = Graphics.FromImage(gBuf)
    End Sub

    ''' <summary>
    ''' The buffer and its graphics go with the form.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
        If disposing Then
            gGx.Dispose()
            gBuf.Dispose()
        End If
    End Sub

End Class
