''' <summary>
''' Holds the windows that the whole program shares.
''' </summary>
Friend NotInheritable Class AppHost
  Private Shared ReadOnly _instance As New AppHost
  Private ReadOnly _listDialog As New ListDialog
  ''' <summary>
  ''' A blank placeholder window, shown while the main window loads.
  ''' </summary>
  Private ReadOnly _previewWindow As New Form With {.FormBorderStyle = FormBorderStyle.None, .StartPosition = FormStartPosition.CenterScreen, .ShowInTaskbar = False}

  Friend Shared Function GetInstance() As AppHost
    Return _instance
  End Function

  Friend Function GetListDialog() As ListDialog
    Return _listDialog
  End Function

  Friend Function GetPreviewWindow() As Form
    Return _previewWindow
  End Function
End Class

''' <summary>
''' Lists a device's properties (name, value) and its matches (name, type, letter). ShowDialog gives
''' OK only when OK is pressed.
''' </summary>
Friend NotInheritable Class ListDialog
  Inherits Form

  Private ReadOnly _propertyList As New ListView With {.View = View.Details, .Dock = DockStyle.Top, .Height = 120, .FullRowSelect = True}
  Private ReadOnly _matchList As New ListView With {.View = View.Details, .Dock = DockStyle.Fill, .FullRowSelect = True}

  Public Sub New()
    _propertyList.Columns.Add("Name", 150)
    _propertyList.Columns.Add("Value", 300)
    _matchList.Columns.Add("Name", 150)
    _matchList.Columns.Add("Type", 150)
    _matchList.Columns.Add("Letter", 60)
    Dim okButton As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
    Dim cancelButton As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}
    Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 35}
    buttons.Controls.AddRange({cancelButton, okButton})
    Controls.AddRange({_matchList, _propertyList, buttons})
    AcceptButton = okButton
    Me.CancelButton = cancelButton
    StartPosition = FormStartPosition.CenterParent
    Size = New Size(500, 360)
  End Sub

  Friend Function GetPropertyList() As ListView
    Return _propertyList
  End Function

  Friend Function GetMatchList() As ListView
    Return _matchList
  End Function
End Class
