Imports System.Windows.Forms

''' <summary>
''' Answers the MsgBox and InputBox dialogs that a job opens, in-process, and records their text.
''' Application.Idle fires inside a dialog's modal loop, and Application.OpenForms holds it.
''' </summary>
Public Module Dialogs
    Private ReadOnly replies As New Queue(Of String)
    Public ReadOnly Shown As New List(Of String)

    ''' <summary>
    ''' Queues the replies to the next dialogs: a button's text for a MsgBox ("OK", "Yes", "No",
    ''' "Cancel"), the text to type for an InputBox (Nothing cancels it). With no reply left, a MsgBox
    ''' gets its first button and an InputBox is cancelled.
    ''' </summary>
    Public Sub Answer(ByVal ParamArray answers() As String)
        replies.Clear()
        Shown.Clear()
        For Each a As String In answers
            replies.Enqueue(a)
        Next
        RemoveHandler Application.Idle, AddressOf OnIdle
        AddHandler Application.Idle, AddressOf OnIdle
    End Sub

    Private Sub OnIdle(ByVal sender As Object, ByVal e As EventArgs)
        For Each dialog As Form In Application.OpenForms.Cast(Of Form)().ToList()
            Dim isMessage As Boolean = dialog.GetType().Name = "MessageBoxForm"
            If (Not isMessage AndAlso dialog.GetType() IsNot GetType(Form)) OrElse dialog.DialogResult <> DialogResult.None Then Continue For
            Dim buttons = dialog.Controls.OfType(Of Button)().ToList()
            Dim reply As String = If(replies.Count > 0, replies.Dequeue(), Nothing)
            If isMessage Then
                Shown.Add(CStr(dialog.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(dialog)))
                Dim button = If(buttons.FirstOrDefault(Function(b) b.Text.Replace("&", "") = reply), buttons(0))
                button.PerformClick()
            Else
                Shown.Add(dialog.Controls.OfType(Of Label)().First().Text)
                dialog.Controls.OfType(Of TextBox)().First().Text = If(reply, "")
                buttons.First(Function(b) b.Text = If(reply Is Nothing, "Cancel", "OK")).PerformClick()
            End If
        Next
    End Sub
End Module
