''' <summary>
''' Checks that layout XML is read into item trees and that malformed layouts are rejected. The
''' first test writes a disk image and a layout file into one shared folder. It opens the layout
''' through DiskModel.DataFile and checks that the layout's wires lead back to that device. The
''' second test hands XML strings straight to LayoutParser through the Parse helper and checks which
''' item type each element yields. Both tests point Catalog.DeviceFolder at a freshly written
''' image's folder before any wire element is read.
''' </summary>
Public Class LayoutTests
  <Fact>
  Public Sub LayoutsWhoseWiresNameTheDeviceMatchItAndBrokenOnesThrow()
    ' A zeroed image of 2048 bytes, four 512-byte blocks.
    Dim disk As New DiskModel.DeviceBase(NewFile("disk1.img", New Byte(2047) {}))
    Catalog.DeviceFolder = IO.Path.GetDirectoryName(disk.GetPath)
    ' Layouts share the device's folder, so DataFile("C") below opens the C.xml written next.
    DiskModel.LayoutFolder = Catalog.DeviceFolder
    ' The outer bx nests a second bx, and each holds a wire naming disk1.img, so CollectItems
    ' should find exactly two references.
    File.WriteAllText(Path.Combine(DiskModel.LayoutFolder, "C.xml"), "<bx cg='1' name='Set' type='DeviceLink'><serve/><serve/><serve/><wire filename='disk1.img'/><bx cg='2'><serve/><serve/><serve/><wire filename='disk1.img'/></bx></bx>")
    Using layout As New DiskModel.DataFile("C")
      Dim references As New List(Of LayoutParser.ItemReference)
      layout.GetLayout.CollectItems(references)
      Assert.Equal(2, references.Count)
      Assert.All(references, Sub(reference) Assert.True(disk.SupportsFunction(reference.Names(0))))
      ' Display name and type come from the name and type attributes, and the type id from the
      ' file name C.
      Assert.Equal({"Set", "DeviceLink", "C"}, {layout.GetDisplayName, Dialogs.GetTypeName(layout.GetDeviceType), layout.TypeId})
    End Using
    ' Too few children, a seq outside the legacy format, a promise with no block, a missing wire file.
    For Each xml As String In {"<bx cg='1'><serve/><serve/><serve/></bx>", "<bx cg='1'><seq cg='2'><serve/><serve/><serve/></seq><serve/><serve/><serve/></bx>", "<ref cg='1' mode='promise'><serve/><serve/><serve/></ref>", "<wire filename='x'/>"}
      File.WriteAllText(Path.Combine(DiskModel.LayoutFolder, "D.xml"), xml)
      ' Opening a broken layout may raise modal windows; ClosingMessages cancels them so the
      ' expected exception is reached instead of the test hanging.
      ClosingMessages(Sub() Assert.ThrowsAny(Of Exception)(Function() New DiskModel.DataFile("D")))
    Next
  End Sub

  ''' <summary>
  ''' Loads the string into an XmlDocument and parses it directly, without any layout file on disk.
  ''' </summary>
  Private Shared Function Parse(xml As String) As DiskModel.DiskSection
    Dim document As New Xml.XmlDocument
    document.LoadXml(xml)
    Return LayoutParser.ParseLayout(document)
  End Function

  <Fact>
  Public Sub ParseNodeBuildsEachElementsItemAndChecksItsAttributes()
    Catalog.DeviceFolder = Path.GetDirectoryName(NewFile("disk1.img", New Byte(2047) {}))
    Dim root = CType(Parse("<bx format='legacy' cg='1' state='3' block='2'>" &
      "<seq cg='7' state='2' block='0'><serve/><serve/><serve/></seq><ref cg='3' mode='promise' block='12'><serve/><serve/><serve/></ref>" &
      "<map cg='4' data='6' states='a,b'><serve/><serve/></map><reg tr='2' tp='mirror'><plane oid='7' names='3,x'/><tp/><unmap cg='8'><serve/><serve/></unmap></reg>" &
      "<wire filename='disk1.img' tag='""DiskImage""'/></bx>"), LayoutParser.ColumnItem)
    ' Children in order seq, ref, map, reg and wire give GridCell, PlacedItem, SegmentedItem,
    ' ParityGroup and ItemReference.
    Assert.Equal({GetType(LayoutParser.GridCell), GetType(LayoutParser.PlacedItem), GetType(LayoutParser.SegmentedItem), GetType(LayoutParser.ParityGroup), GetType(LayoutParser.ItemReference)}, root.Items.Select(Function(item) item.GetType))
    ' A plane's names and oid are each appended to "-1": 3 is member -13 of plane -17, x is -1.
    Assert.Equal({-13, -1}, CType(root.Items(3), LayoutParser.ParityGroup).Members(-17))
    ' Missing or zero cg, state or block out of range, a plane whose names don't match tr, an unknown tp.
    For Each xml As String In {"<bx><serve/><serve/><serve/><serve/></bx>", "<bx cg='0'><serve/><serve/><serve/><serve/></bx>",
        "<map data='6' states='a'><serve/><serve/></map>", "<unmap><serve/><serve/></unmap>", "<ref cg='0' mode='near'><serve/><serve/><serve/></ref>",
        "<bx format='legacy' cg='1' state='4'><serve/><serve/><serve/><serve/></bx>", "<bx format='legacy' cg='1' block='-1'><serve/><serve/><serve/><serve/></bx>",
        "<bx format='legacy' cg='1'><seq cg='7' block='3'><serve/><serve/><serve/></seq><serve/><serve/><serve/></bx>",
        "<reg tr='2' tp='mirror'><plane names='3'/></reg>", "<reg tr='2' tp='raid'><plane names='3,4'/></reg>"}
      Assert.ThrowsAny(Of Exception)(Function() Parse(xml))
    Next
    ' A tag that isn't the device's definition id is reported.
    Assert.Equal(1, ClosingMessages(Sub() Assert.ThrowsAny(Of Exception)(Function() Parse("<wire filename='disk1.img' tag='DeviceLink'/>"))))
  End Sub
End Class
