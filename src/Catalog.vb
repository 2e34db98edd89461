''' <summary>
''' The devices that can be scanned: every file in the folder that the DeviceFolder setting names.
''' </summary>
Friend Module Catalog
  Friend DeviceFolder As String = Configuration.ConfigurationManager.AppSettings("DeviceFolder")
  Friend Entries As New List(Of cx.DeviceBase)

  ''' <summary>
  ''' Rebuilds Entries from scratch, in name order.
  ''' </summary>
  Friend Sub LoadEntries(ByVal includeSubfolders As Boolean)
    Dim files() As String = IO.Directory.GetFiles(DeviceFolder, "*", If(includeSubfolders, IO.SearchOption.AllDirectories, IO.SearchOption.TopDirectoryOnly))
    Array.Sort(files)
    Entries = New List(Of cx.DeviceBase)
    For Each file As String In files
      Entries.Add(New cx.DeviceFile(file))
    Next
  End Sub
End Module
