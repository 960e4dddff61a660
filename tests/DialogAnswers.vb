''' <summary>
''' Answers the library's dialogs, in order, from a Forms timer that ticks inside their modal
''' loops. A reply is a button's text, "=text" typed into an input box before OK, a path chosen
''' in a file or folder dialog, "Stop" for the progress form's Stop button, or "Close".
''' Messages holds the text of every message box met, the problem form's compatibility line, and
''' the title of every other dialog; one met with no reply left is closed.
''' </summary>
Public Class DialogAnswers
    Implements IDisposable
    Public ReadOnly Messages As New List(Of String)
    Private ReadOnly Replies As Queue(Of String)
    Private ReadOnly Seen As New HashSet(Of Form)
    Private WithEvents Ticker As New Timer With {.Interval = 100}

    Public Sub New(ParamArray replies() As String)
        Me.Replies = New Queue(Of String)(replies)
        Ticker.Start()
    End Sub

    Private Sub Answer(sender As Object, e As EventArgs) Handles Ticker.Tick
        Dim forms As New List(Of Form)
        For Each f As Form In Application.OpenForms
            If f.Visible Then forms.Add(f)
        Next
        For Each f In forms
            If f.Name = "frmProgress" Then
                If Replies.Count > 0 AndAlso Replies.Peek() = "Stop" AndAlso f.Controls("cmdStop").Visible Then
                    ' Clicked even while a message box of the load holds the form disabled.
                    GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(f.Controls("cmdStop"), {EventArgs.Empty})
                    Replies.Dequeue()
                End If
                Continue For
            End If
            If Seen.Add(f) Then Messages.Add(TextOf(f))
            If Replies.Count = 0 OrElse Replies.Peek() = "Stop" Then
                Messages.Add("unanswered")
                f.Close()
            Else
                Reply(f, Replies.Dequeue())
            End If
            Exit Sub
        Next
    End Sub

    Private Shared Function TextOf(f As Form) As String
        Dim field = f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        If f.Controls.ContainsKey("lblCompatibility") Then Return f.Controls("lblCompatibility").Text
        Return If(field Is Nothing, f.Text, CStr(field.GetValue(f)))
    End Function

    Private Shared Sub Reply(f As Form, r As String)
        If r = "Close" Then f.Close() : Exit Sub
        For Each c As Control In f.Controls
            If r.StartsWith("/") AndAlso c.GetType().Name = "FolderBrowserTreeView" Then
                Dim dialog = c.GetType().GetField("parentDialog", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(c)
                CType(dialog, FolderBrowserDialog).SelectedPath = r
                r = "OK"
            ElseIf r.StartsWith("/") AndAlso TypeOf c Is ComboBox AndAlso CType(c, ComboBox).DropDownStyle = ComboBoxStyle.DropDown Then
                c.Text = r
                r = "Open"
            ElseIf r.StartsWith("=") AndAlso TypeOf c Is TextBox Then
                c.Text = r.Substring(1)
                r = "OK"
            End If
        Next
        For Each c As Control In f.Controls
            If TypeOf c Is Button AndAlso c.Text = r Then CType(c, Button).PerformClick() : Exit Sub
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Ticker.Dispose()
    End Sub
End Class
