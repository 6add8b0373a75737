''' <summary>
''' Answers the program's message boxes while a test runs: each box that opens is recorded in
''' Seen and closed with the next button given to Answer (its first button when none is left).
''' </summary>
Public Class Dialogs
    Public Shared ReadOnly Seen As New List(Of String)
    Shared answers As New Queue(Of String)
    Shared WithEvents Watch As Timer

    Public Shared Sub Answer(ByVal ParamArray buttons() As String)
        Seen.Clear()
        answers = New Queue(Of String)(buttons)
        If Watch Is Nothing Then Watch = New Timer With {.Interval = 100}
        Watch.Enabled = True
    End Sub

    Shared Sub Watch_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Watch.Tick
        Const Flags As Reflection.BindingFlags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic
        For Each box As Form In Application.OpenForms
            If box.GetType.Name = "MessageBoxForm" AndAlso box.Visible Then
                Seen.Add(box.GetType.GetField("msgbox_text", Flags).GetValue(box))
                Dim want As String = If(answers.Count > 0, answers.Dequeue, Nothing)
                For Each b As Button In box.GetType.GetField("buttons", Flags).GetValue(box)
                    If b IsNot Nothing AndAlso (want Is Nothing OrElse b.Text.Replace("&", "") = want) Then
                        b.PerformClick()
                        Exit For
                    End If
                Next
                Exit For
            End If
        Next
    End Sub
End Class
