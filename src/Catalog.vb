' The devices that can be scanned: the files in the DeviceFolder setting's folder, in name order.
Friend Module Catalog
  Friend DeviceFolder As String = Configuration.ConfigurationManager.AppSettings("DeviceFolder")
  Friend Entries As New List(Of DiskModel.DeviceBase)

  Friend Sub LoadEntries(ByVal includeSubfolders As Boolean)
    Dim files() As String = IO.Directory.GetFiles(DeviceFolder, "*", If(includeSubfolders, IO.SearchOption.AllDirectories, IO.SearchOption.TopDirectoryOnly))
    Array.Sort(files)
    Entries = files.Select(Function(file) New DiskModel.DeviceBase(file)).ToList
  End Sub
End Module
