' A stand-in for the phone's gesture library (Microsoft.WindowsMobile.Gestures), for running here:
' the gestures are recognised from the mouse input of the target control and of every control in it.
Namespace Microsoft.WindowsMobile.Gestures

    Public Enum GestureKind
        [End] = 2
        Scroll = 8
        DoubleSelect = 11
    End Enum

    Public Enum GestureScrollDirection
        Left = 1
        Right = 2
    End Enum

    Public Class GestureEventArgs : Inherits EventArgs
        Dim lKind As GestureKind

        Friend Sub New(ByVal kind As GestureKind)
            lKind = kind
        End Sub

        Public ReadOnly Property Kind() As GestureKind
            Get
                Return lKind
            End Get
        End Property
    End Class

    Public Class GestureScrollEventArgs : Inherits GestureEventArgs
        Dim lDirection As GestureScrollDirection

        Friend Sub New(ByVal direction As GestureScrollDirection)
            MyBase.New(GestureKind.Scroll)
            lDirection = direction
        End Sub

        Public ReadOnly Property ScrollDirection() As GestureScrollDirection
            Get
                Return lDirection
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A sideways drag over a tenth of the target's width raises Scroll once (while dragging), a
    ''' second press within the double-click time and size of a tap raises DoubleSelect, and every
    ''' release raises End after the control's own MouseUp handlers have run. The controls in the
    ''' target get the mouse, not the target, so they are listened to as well, also those added later.
    ''' </summary>
    Public Class GestureRecognizer
        Dim target As Control
        Dim pressed As Boolean
        Dim kind As GestureKind
        Dim pBeg As Point
        Dim pTap As Point
        Dim tTap As DateTime = DateTime.MinValue

        Public Event Scroll As EventHandler(Of GestureScrollEventArgs)
        Public Event DoubleSelect As EventHandler(Of GestureEventArgs)
        Public Event [End] As EventHandler(Of GestureEventArgs)

        Public Property TargetControl() As Control
            Get
                Return target
            End Get
            Set(ByVal value As Control)
                target = value
                Hook(value)
            End Set
        End Property

        Private Sub Hook(ByVal ctl As Control)
            AddHandler ctl.MouseDown, AddressOf Control_MouseDown
            AddHandler ctl.MouseMove, AddressOf Control_MouseMove
            AddHandler ctl.MouseUp, AddressOf Control_MouseUp
            AddHandler ctl.ControlAdded, AddressOf Control_ControlAdded
            For Each c As Control In ctl.Controls
                Hook(c)
            Next
        End Sub

        Private Sub Control_ControlAdded(ByVal sender As Object, ByVal e As ControlEventArgs)
            Hook(e.Control)
        End Sub

        Private Sub Control_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
            Dim p As Point = CType(sender, Control).PointToScreen(e.Location)
            Dim near As Size = SystemInformation.DoubleClickSize
            pressed = True
            pBeg = p
            kind = 0
            If (Now - tTap).TotalMilliseconds <= SystemInformation.DoubleClickTime AndAlso _
               Math.Abs(p.X - pTap.X) <= near.Width AndAlso Math.Abs(p.Y - pTap.Y) <= near.Height Then
                kind = GestureKind.DoubleSelect
                RaiseEvent DoubleSelect(target, New GestureEventArgs(kind))
            End If
        End Sub

        Private Sub Control_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs)
            If Not pressed Or kind <> 0 Then Exit Sub
            Dim p As Point = CType(sender, Control).PointToScreen(e.Location)
            Dim dx As Integer = p.X - pBeg.X
            If Math.Abs(dx) > target.Width \ 10 AndAlso Math.Abs(dx) > Math.Abs(p.Y - pBeg.Y) Then
                kind = GestureKind.Scroll
                RaiseEvent Scroll(target, New GestureScrollEventArgs(IIf(dx < 0, GestureScrollDirection.Left, GestureScrollDirection.Right)))
            End If
        End Sub

        Private Sub Control_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
            If Not pressed Then Exit Sub
            pressed = False
            ' Only a plain tap can be the first of a double tap.
            If kind = 0 Then
                tTap = Now
                pTap = CType(sender, Control).PointToScreen(e.Location)
            Else
                tTap = DateTime.MinValue
            End If
            target.BeginInvoke(New MethodInvoker(AddressOf RaiseEnd))
        End Sub

        Private Sub RaiseEnd()
            RaiseEvent [End](target, New GestureEventArgs(GestureKind.End))
        End Sub
    End Class

End Namespace
