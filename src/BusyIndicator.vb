''' <summary>
''' A small window that tells the user that work is going on, with a Cancel button when asked for.
''' </summary>
Friend Module BusyIndicator
  Private _window As Form
  Private _cancelled As Boolean

  Friend Sub ShowMessage(ByVal text As String, ByVal canCancel As Boolean, ByVal topMost As Boolean, ByVal owner As Form, ByVal showInTaskbar As Boolean)
    CloseMessage()
    _cancelled = False
    _window = New Form With {.Text = text, .FormBorderStyle = FormBorderStyle.FixedToolWindow, .ControlBox = False, .StartPosition = FormStartPosition.CenterScreen, .Size = New Size(320, 110), .TopMost = topMost, .ShowInTaskbar = showInTaskbar}
    _window.Controls.Add(New Label With {.Text = text, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter})
    If canCancel Then
      Dim cancelButton As New Button With {.Text = "Cancel", .Dock = DockStyle.Bottom}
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

  ''' <summary>
  ''' True once the user has pressed Cancel.
  ''' </summary>
  Friend Function cyi() As Boolean
    Return _cancelled
  End Function
End Module
