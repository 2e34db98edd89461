Namespace My
  Partial Friend Class MyApplication

    ' MainForm's HideTimer hides the preview window once the main window has loaded.
    Protected Overrides Sub OnCreateMainForm()
      AppHost.GetInstance.GetPreviewWindow.Show()
      Me.MainForm = New Global.MainForm
    End Sub
  End Class
End Namespace

Friend Module BuildInfo
  Friend ReadOnly Randomizer As New Random

  Friend Function GetVersion() As String
    Return GetType(BuildInfo).Assembly.GetName.Version.ToString
  End Function
End Module

Public Enum UiLanguage
  English
  German
  Turkish
  Italian
End Enum
