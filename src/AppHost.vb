''' <summary>
''' Keeps one shared instance, created with the class, that owns the list dialog and a borderless,
''' screen-centred preview window, so every caller reaches the same two forms through the getters.
''' The dialog lays out a property list above a match list, with OK and Cancel buttons whose
''' DialogResult closes it when it is shown modally.
''' </summary>
Friend NotInheritable Class AppHost
  Private Shared ReadOnly _instance As New AppHost
  Private ReadOnly _listDialog As New ListDialog
  Private ReadOnly _previewWindow As New Form With {.FormBorderStyle = FormBorderStyle.None, .StartPosition = FormStartPosition.CenterScreen}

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

' A device's properties and the layouts that match it.
Friend NotInheritable Class ListDialog
  Inherits Form

  Private ReadOnly _propertyList As New ListView With {.View = View.Details, .Dock = DockStyle.Top}
  Private ReadOnly _matchList As New ListView With {.View = View.Details, .Dock = DockStyle.Fill}

  Public Sub New()
    _propertyList.Columns.Add("Name", 150)
    _propertyList.Columns.Add("Value", 300)
    _matchList.Columns.Add("Name", 150)
    _matchList.Columns.Add("Type")
    _matchList.Columns.Add("Letter")
    AcceptButton = New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Bottom}
    CancelButton = New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Dock = DockStyle.Bottom}
    ' Docking runs from the last control added back to the first, so the Fill list, added first,
    ' takes only the space left over.
    Controls.AddRange({_matchList, _propertyList, CType(AcceptButton, Button), CType(CancelButton, Button)})
  End Sub

  Friend Function GetPropertyList() As ListView
    Return _propertyList
  End Function

  Friend Function GetMatchList() As ListView
    Return _matchList
  End Function
End Class
