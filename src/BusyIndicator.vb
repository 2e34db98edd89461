' A small window that tells the user that work is going on, with Cancel when asked for.
Friend Module BusyIndicator
  Private _window As Form
  Private _cancelled As Boolean

  Friend Sub ShowMessage(ByVal text As String, ByVal canCancel As Boolean, ByVal topMost As Boolean, ByVal owner As Form, ByVal showInTaskbar As Boolean)
    CloseMessage()
    _cancelled = False
    _window = New Form With {.Text = text, .ControlBox = False, .StartPosition = FormStartPosition.CenterScreen, .TopMost = topMost, .ShowInTaskbar = showInTaskbar}
    If canCancel Then
      Dim cancelButton As New Button With {.Text = "Cancel", .Dock = DockStyle.Fill}
      AddHandler cancelButton.Click, Sub() _cancelled = True
      _window.Controls.Add(cancelButton)
    End If
    _window.Show(owner)
    _window.Refresh()
  End Sub

  Friend Sub CloseMessage()
    _window?.Close()
    _window = Nothing
  End Sub

  ' True once the user has pressed Cancel.
  Friend Function IsCancelled() As Boolean
    Return _cancelled
  End Function
End Module
