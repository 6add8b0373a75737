''' <summary>
''' A text box held to a mask: # takes a digit, &amp; a sign (+ or -) or a digit, and any other mask
''' character stands as it is. Places not filled read as _, which the callers strip. With Mask
''' Nothing it is a plain text box.
''' </summary>
Public Class MaskedBox : Inherits TextBox
    Dim imask As String

    ''' <summary>
    ''' No redraw here; SetText shows the new mask.
    ''' </summary>
    Public Property Mask() As String
        Get
            Return imask
        End Get
        Set(ByVal value As String)
            imask = value
        End Set
    End Property

    ''' <summary>
    ''' With a mask, value is typed into the empty mask from its start, so "5" in "##" gives "5_"
    ''' and "-3" in "&amp;##" gives "-3_". Characters the mask does not take are dropped, and what
    ''' does not fit is cut off.
    ''' </summary>
    Public Sub SetText(ByVal value As String)
        If imask Is Nothing Then
            Text = value
            Exit Sub
        End If

        Dim s As Char() = imask.ToCharArray()
        Dim pos As Integer = 0
        For i As Integer = 0 To s.Length - 1
            If IsSlot(i) Then s(i) = "_"c
        Next
        For Each c As Char In value
            pos = Put(s, pos, c)
        Next
        Text = New String(s)
    End Sub

    ''' <summary>
    ''' Typing overwrites the mask's places from the caret on, passing over literals; a selection
    ''' is emptied first. Backspace empties the place before the caret. Other control keys (Enter)
    ''' pass on as they are.
    ''' </summary>
    Protected Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)
        MyBase.OnKeyPress(e)
        If imask Is Nothing Or e.Handled Then Exit Sub
        If Char.IsControl(e.KeyChar) And e.KeyChar <> Chr(8) Then Exit Sub
        e.Handled = True
        Edit(e.KeyChar)
    End Sub

    ''' <summary>
    ''' Delete empties the selection or the place at the caret, leaving the others where they are.
    ''' </summary>
    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        If imask Is Nothing Or e.Handled Or e.KeyCode <> Keys.Delete Then Exit Sub
        e.Handled = True
        Edit(Chr(127))
    End Sub

    Private Sub Edit(ByVal c As Char)
        Dim s As Char() = Text.ToCharArray()
        Dim pos As Integer = SelectionStart
        Dim i As Integer

        For i = pos To pos + SelectionLength - 1
            If IsSlot(i) Then s(i) = "_"c
        Next

        If c = Chr(8) Then
            If SelectionLength = 0 Then
                i = pos - 1
                Do While i >= 0 AndAlso Not IsSlot(i)
                    i -= 1
                Loop
                If i >= 0 Then
                    s(i) = "_"c
                    pos = i
                End If
            End If
        ElseIf c = Chr(127) Then
            If SelectionLength = 0 AndAlso pos < s.Length AndAlso IsSlot(pos) Then s(pos) = "_"c
        Else
            pos = Put(s, pos, c)
        End If

        Text = New String(s)
        [Select](pos, 0)
    End Sub

    Private Function IsSlot(ByVal i As Integer) As Boolean
        Return imask.Chars(i) = "#"c Or imask.Chars(i) = "&"c
    End Function

    ''' <summary>
    ''' Puts c in the first place from pos on, passing over literals; c equal to a literal passed
    ''' only moves past it. Returns the position after c, or pos when the mask does not take c.
    ''' </summary>
    Private Function Put(ByVal s As Char(), ByVal pos As Integer, ByVal c As Char) As Integer
        Dim i As Integer = pos
        Do While i < s.Length AndAlso Not IsSlot(i)
            If s(i) = c Then Return i + 1
            i += 1
        Loop
        If i < s.Length AndAlso ((c >= "0"c And c <= "9"c) Or (imask.Chars(i) = "&"c And (c = "+"c Or c = "-"c))) Then
            s(i) = c
            Return i + 1
        End If
        Return pos
    End Function

End Class
