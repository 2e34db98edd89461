Imports LayoutParser

''' <summary>
''' Layout files: DataFile's matches and the rules of ParseNode.
''' </summary>
Public Class LayoutTests
  Public Sub New()
    Catalog.DeviceFolder = NewFolder()
    File.WriteAllBytes(Path.Combine(Catalog.DeviceFolder, "disk1.img"), New Byte(2047) {})
    File.WriteAllBytes(Path.Combine(Catalog.DeviceFolder, "empty.img"), {})
  End Sub

  Private Shared Function Parse(xml As String) As cx.DiskSection
    Dim document As New Xml.XmlDocument
    document.LoadXml(xml)
    Return ParseLayout(document)
  End Function

  <Fact>
  Public Sub LayoutsThatNameTheDeviceMatchIt()
    cx.LayoutFolder = NewFolder()
    File.WriteAllText(Path.Combine(cx.LayoutFolder, "C.xml"), "<bx cg='1' name='Mirror' type='DeviceLink'><serve/><serve/><wire filename='disk1.img'/><bx cg='2'><serve/><serve/><serve/><wire filename='disk1.img'/></bx></bx>")
    File.WriteAllText(Path.Combine(cx.LayoutFolder, "D.xml"), "<bx cg='1'><serve/><serve/><serve/><wire filename='disk1.img' worldwidename='9'/></bx>")
    File.WriteAllText(Path.Combine(cx.LayoutFolder, "E.xml"), "<bx cg='1'>")
    Dim device As New cx.DeviceFile(Path.Combine(Catalog.DeviceFolder, "disk1.img"))
    Dim other As New cx.DeviceFile(Path.Combine(Catalog.DeviceFolder, "other.img"))
    Using layout As New cx.DataFile("C")
      Dim references As New List(Of ItemReference)
      layout.GetLayout.CollectItems(references)
      Assert.Equal(2, references.Count)
      Assert.All(references, Sub(reference) Assert.True(device.SupportsFunction(reference.Names(0))))
      Assert.All(references, Sub(reference) Assert.False(other.SupportsFunction(reference.Names(0))))
      Assert.Equal({"Mirror", "DeviceLink", "C"}, {layout.GetDisplayName, Dialogs.GetTypeName(layout.GetDeviceType), layout.TypeId})
    End Using
    Assert.ThrowsAny(Of Exception)(Function() New cx.DataFile("E"))
    Assert.ThrowsAny(Of Exception)(Function() New cx.DataFile("F"))
  End Sub

  <Fact>
  Public Sub ColumnsReadTheirAttributesInBothFormats()
    Dim current = CType(Parse("<bx cg='5' mode='sync' face='dn' split='split' sub='qp' decision='promise' role='pbottom' write='wide' block='3' state='9'><serve/><serve/><serve/><serve/></bx>"), ColumnItem)
    Assert.Equal({5L, 3L, 9L}, {current.SectionId, current.FirstBlock, current.LastBlock})
    Assert.Equal(Side.Right, current.Face)
    Assert.Equal(WidthMode.Wide, current.Width)
    Assert.Equal(ExecutionMode.Sync, current.Mode)
    Assert.Equal(SplitMode.Split, current.Splitting)
    Assert.Equal(Alignment.Pbottom, current.Role)
    Assert.Equal(PairOrder.QP, current.Order)
    Assert.Equal(FetchMode.Promise, current.Fetch)
    Assert.Equal(4, current.Items.Count)
    Dim legacy = CType(Parse("<bx format='legacy' cg='2' state='0' block='1' sta='4' write='Wide' batch='smart'><serve/><serve/><serve/><serve/></bx>"), ColumnItem)
    Assert.Equal({2L, 4L, 4L}, {legacy.SectionId, legacy.FirstBlock, legacy.LastBlock})
    Assert.Equal(Side.Right, legacy.Face)
    Assert.Equal(WidthMode.Normal, legacy.Width)
    Assert.Equal(Alignment.Ptop, legacy.Role)
    Assert.Equal(SplitMode.Split, legacy.Splitting)
  End Sub

  <Fact>
  Public Sub SequencesReferencesMapsAndGroupsBuildTheirItems()
    Dim root = CType(Parse("<bx format='legacy' cg='1' state='2' block='3'>" &
      "<seq cg='7' state='1' block='2' sta='3' mode='sync'><serve/><serve/><serve/></seq>" &
      "<ref cg='3' mode='promise' block='12'><serve/><serve/><serve/></ref>" &
      "<map cg='4' data='6' states='a, b,'><serve/><serve/></map>" &
      "<reg tr='2' tp='mirror'><plane oid='7' names='3,x' root='5'/><tp/><unmap cg='8'><serve/><serve/></unmap></reg></bx>"), ColumnItem)
    Assert.Equal(Side.Left, root.Face)
    Dim cell = CType(root.Items(0), GridCell)
    Assert.Equal({7L, 1L, 2L, 3L, 3L}, {cell.SectionId, cell.StateIndex, cell.BlockIndex, cell.FirstBlock, cell.LastBlock})
    Assert.Equal(ExecutionMode.Sync, cell.Mode)
    Dim placed = CType(root.Items(1), PlacedItem)
    Assert.Equal({3L, 12L}, {placed.SectionId, placed.Block})
    Assert.Equal(Placement.Promise, placed.Place)
    Dim map = CType(root.Items(2), SegmentedItem)
    Assert.Equal({4L, 6L}, {map.SectionId, map.DataId})
    Assert.Equal({"a", "b", ""}, map.Segments.Select(Function(segment) segment.State))
    Dim group = CType(root.Items(3), ParityGroup)
    Assert.Equal(StubModule.RaidLevel.Mirror, group.Level)
    Assert.Equal({-13, -1}, group.Members(-17))
    Assert.Equal(5, group.Roots(-17))
    Assert.Equal(8L, CType(group.Items.Single, ReservedItem).SectionId)
  End Sub

  <Fact>
  Public Sub WiresWrapTheirDeviceOrCarryItsBlocks()
    Dim wrapped = CType(Parse("<wire filename='disk1.img' bytesize='8' worldwidename='3' tag='""DiskImage""'/>"), ItemReference)
    Assert.Equal({8L, 3L}, {wrapped.cug, wrapped.Length})
    Assert.Equal("disk1.img", wrapped.Names(0))
    Dim device = CType(Parse("<wire filename='disk1.img' blocks='6'/>"), cx.DeviceFile)
    Assert.Equal({6L, 4L}, {device.Blocks, device.Length})
    Assert.Same(cx.EmptySection, Parse("<wire filename='empty.img'/>"))
    Assert.Equal(0L, cx.EmptySection.Blocks)
  End Sub

  <Theory>
  <InlineData("<map cg='1' data='2'><serve/><serve/></map>")>
  <InlineData("<map cg='1' data='2' states='a'><serve/></map>")>
  <InlineData("<unmap><serve/><serve/></unmap>")>
  <InlineData("<bx cg='1'><seq cg='2'><serve/><serve/><serve/></seq><serve/><serve/><serve/></bx>")>
  <InlineData("<bx format='legacy' cg='1'><seq cg='2'><serve/><serve/></seq><serve/><serve/><serve/></bx>")>
  <InlineData("<bx format='legacy' cg='1' state='4'><serve/><serve/><serve/><serve/></bx>")>
  <InlineData("<bx cg='1'><serve/><serve/><serve/></bx>")>
  <InlineData("<ref cg='1' mode='far'><serve/><serve/><serve/></ref>")>
  <InlineData("<ref cg='1' mode='promise'><serve/><serve/><serve/></ref>")>
  <InlineData("<reg tr='2' tp='raid'/>")>
  <InlineData("<reg tr='2' tp='parity'><plane names='1'/></reg>")>
  <InlineData("<bx cg='1'><serve/><serve/><serve/><other/></bx>")>
  <InlineData("<bx cg='1'><serve/><serve/><serve/><wire filename='disk1.img'><serve/></wire></bx>")>
  Public Sub BrokenLayoutsThrow(xml As String)
    Assert.ThrowsAny(Of Exception)(Function() Parse(xml))
  End Sub

  <Fact>
  Public Sub WiresThatCannotBeLoadedOrDoNotMatchTheirTagAreReportedAndThrow()
    For Each xml As String In {"<wire filename='missing.img'/>", "<wire/>", "<wire filename='disk1.img' tag='DeviceLink'/>"}
      Assert.Equal(1, ClosingMessages(Sub() Assert.ThrowsAny(Of Exception)(Function() Parse(xml))))
    Next
  End Sub
End Class
