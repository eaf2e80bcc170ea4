' Answers the module's InputBox and MsgBox dialogs (WinForms forms under Mono) while a call runs,
' and records each as "title: prompt". Replies go to the InputBoxes in turn; Nothing presses Cancel.
Friend Class Dialogs
    Implements IDisposable

    Public ReadOnly Shown As New List(Of String)
    Private ReadOnly Replies As Queue(Of String)
    Private ReadOnly Answered As New HashSet(Of Form)
    Private WithEvents Ticker As New Timer With {.Interval = 100, .Enabled = True}

    Public Sub New(ParamArray replies() As String)
        Me.Replies = New Queue(Of String)(replies)
    End Sub

    Private Sub Answer() Handles Ticker.Tick
        For Each dialog In Application.OpenForms.Cast(Of Form).Where(AddressOf Answered.Add).ToList()
            Dim box = dialog.Controls.OfType(Of TextBox).FirstOrDefault()
            If box Is Nothing Then
                Shown.Add(dialog.Text & ": " & CStr(dialog.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(dialog)))
                dialog.Close()
            Else
                Shown.Add(dialog.Text & ": " & dialog.Controls.OfType(Of Label).First().Text)
                Dim reply = If(Replies.Count > 0, Replies.Dequeue(), Nothing)
                box.Text = reply
                dialog.Controls.OfType(Of Button).First(Function(b) b.Text = If(reply Is Nothing, "Cancel", "OK")).PerformClick()
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Ticker.Dispose()
    End Sub

End Class
