Public Class LayoutTests
  <Fact>
  Public Sub LayoutsWhoseWiresNameTheDeviceMatchItAndBrokenOnesThrow()
    Dim disk As New cx.DeviceBase(NewFile("disk1.img", New Byte(2047) {}))
    Catalog.DeviceFolder = IO.Path.GetDirectoryName(disk.GetPath)
    cx.LayoutFolder = Catalog.DeviceFolder
    File.WriteAllText(Path.Combine(cx.LayoutFolder, "C.xml"), "<bx cg='1' name='Set' type='DeviceLink'><serve/><serve/><serve/><wire filename='disk1.img'/><bx cg='2'><serve/><serve/><serve/><wire filename='disk1.img'/></bx></bx>")
    Using layout As New cx.DataFile("C")
      Dim references As New List(Of LayoutParser.ItemReference)
      layout.GetLayout.CollectItems(references)
      Assert.Equal(2, references.Count)
      Assert.All(references, Sub(reference) Assert.True(disk.SupportsFunction(reference.Names(0))))
      Assert.Equal({"Set", "DeviceLink", "C"}, {layout.GetDisplayName, Dialogs.GetTypeName(layout.GetDeviceType), layout.TypeId})
    End Using
    ' Too few children, a seq outside the legacy format, a promise with no block, a missing wire file.
    For Each xml As String In {"<bx cg='1'><serve/><serve/><serve/></bx>", "<bx cg='1'><seq cg='2'><serve/><serve/><serve/></seq><serve/><serve/><serve/></bx>", "<ref cg='1' mode='promise'><serve/><serve/><serve/></ref>", "<wire filename='x'/>"}
      File.WriteAllText(Path.Combine(cx.LayoutFolder, "D.xml"), xml)
      ClosingMessages(Sub() Assert.ThrowsAny(Of Exception)(Function() New cx.DataFile("D")))
    Next
  End Sub
End Class
