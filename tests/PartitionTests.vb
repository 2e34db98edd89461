Public Class PartitionTests
  Private Shared Function Disk(image() As Byte) As List(Of DiskModel.DiskSection)
    Return New List(Of DiskModel.DiskSection) From {New DiskModel.DeviceBase(NewFile("disk.img", image))}
  End Function

  Private Shared Function Starts(sections As List(Of DiskModel.DiskSection)) As IEnumerable(Of Long)
    Return sections.Select(Function(section) CType(section, LayoutParser.ItemReference).Start)
  End Function

  ' A disk of the given blocks with boot records; each slot is {block, slot, type, start, count, status}, the status optional.
  Private Shared Function Image(blocks As Integer, ParamArray slots As Integer()()) As Byte()
    Dim data(blocks * 512L - 1) As Byte
    For Each slot As Integer() In slots
      Dim at As Integer = slot(0) * 512 + 446 + slot(1) * 16
      If slot.Length > 5 Then data(at) = CByte(slot(5))
      data(at + 4) = CByte(slot(2))
      BitConverter.GetBytes(slot(3)).CopyTo(data, at + 8)
      BitConverter.GetBytes(slot(4)).CopyTo(data, at + 12)
      BitConverter.GetBytes(&HAA55US).CopyTo(data, slot(0) * 512 + 510)
    Next
    Return data
  End Function

  <Fact>
  Public Sub MbrScanFollowsTheExtendedChain()
    ' Boot records at blocks 0 and 8192, each with a partition and the first with a link.
    Dim data() As Byte = Image(9000, {0, 0, &H83, 2048, 4096}, {0, 1, 5, 8192, 800}, {8192, 0, 7, 63, 100})
    Dim primary As New List(Of DiskModel.DiskSection)
    Dim found As List(Of DiskModel.DiskSection) = Nothing
    ' The chain found away from block 0 is reported.
    Assert.Equal(1, ClosingMessages(Sub() found = PartitionTypes.ScanVolumeRanges(Disk(data), primary, False)))
    Assert.Equal({2048L, 8255L, 8255L}, Starts(found))
    Assert.Equal({2048L}, Starts(primary))
  End Sub

  <Fact>
  Public Sub MbrRecordsWithABadSlotOrSignatureAreSkippedAndALoopingChainStops()
    ' Records at 100, 200 and 300 are kept. From 400 to 1000 each breaks one rule: an empty slot with
    ' a start, an empty slot with a status, a start past the end, 62 sectors, status 1, start 0, the
    ' signature. 1500 links to 1600, 1600 to 1700, and 1700 to itself.
    Dim data() As Byte = Image(3000, {100, 0, 7, 10, 63, 128}, {200, 0, 7, 10, 100}, {300, 0, 7, 10, 100},
      {400, 0, 7, 10, 100}, {400, 1, 0, 5, 0}, {500, 0, 7, 10, 100}, {500, 1, 0, 0, 0, 128}, {600, 0, 7, 3001, 100},
      {700, 0, 7, 10, 62}, {800, 0, 7, 10, 100, 1}, {900, 0, 7, 0, 100}, {1000, 0, 7, 10, 100},
      {1500, 0, 5, 100, 100}, {1600, 0, 5, 100, 100}, {1700, 0, 5, 100, 100})
    ' DE/AD at 200, DE/BB at 300, 55/AB at 1000.
    data(200 * 512 + 510) = &HDE
    data(200 * 512 + 511) = &HAD
    data(300 * 512 + 510) = &HDE
    data(300 * 512 + 511) = &HBB
    data(1000 * 512 + 511) = &HAB
    Dim found As List(Of DiskModel.DiskSection) = Nothing
    Assert.Equal(6, ClosingMessages(Sub() found = PartitionTypes.ScanVolumeRanges(Disk(data), New List(Of DiskModel.DiskSection), False)))
    Assert.Equal({110L, 210L, 310L}, Starts(found))
  End Sub

  <Fact>
  Public Sub DuplicatesGoByKeyAndOnlyGapsOver2097152Count()
    Dim disk As New LayoutParser.ItemReference(0, 10000000, DiskModel.EmptySection, "disk", String.Empty)
    Dim first As New LayoutParser.ItemReference(0, 1000, disk, "a", String.Empty)
    Dim near As New LayoutParser.ItemReference(1000 + 2097152, 10, disk, "b", String.Empty)
    Dim far As New LayoutParser.ItemReference(2098162 + 2097153, 10, disk, "c", String.Empty)
    Dim overlapping As New LayoutParser.ItemReference(4195320, 10, disk, "d", String.Empty)
    Dim references As New List(Of LayoutParser.ItemReference) From {first, New LayoutParser.ItemReference(0, 1000, disk, "copy", String.Empty), near, far, overlapping}
    Dim flags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static
    GetType(PartitionTypes).GetMethod("RemoveDuplicates", flags, Nothing, {references.GetType}, Nothing).Invoke(Nothing, {references})
    Assert.Equal({first, near, far, overlapping}, references)
    Dim gaps = CType(GetType(PartitionTypes).GetMethod("FindGaps", flags).Invoke(Nothing, {references, disk}), List(Of DiskModel.DiskSection))
    Assert.Equal({2098162L, 4195330L}, Starts(gaps))
    Assert.Equal({2097153L, 5804670L}, gaps.Select(Function(gap) gap.Length))
  End Sub

  <Fact>
  Public Sub ApplePartitionMapEntriesAreRead()
    Dim image(2000L * 512 - 1) As Byte
    ' Binary bytes ahead of the map, where a header's names would lie.
    For at As Integer = 16 To 79
      image(at) = &HFF
    Next
    image(512) = &H50
    image(513) = &H4D
    image(519) = 2
    image(523) = 64
    image(527) = 100
    Text.Encoding.ASCII.GetBytes("Data").CopyTo(image, 528)
    Text.Encoding.ASCII.GetBytes("Apple_HFS").CopyTo(image, 560)
    ' A second entry, blocks 1900 to 1999, ends at the disk's end.
    Array.Copy(image, 512, image, 1024, 512)
    image(1034) = 7
    image(1035) = &H6C
    Dim both As List(Of DiskModel.DiskSection) = PartitionTypes.ReadPartitionEntries(Disk(image))
    Assert.Equal({64L, 1900L}, Starts(both))
    Dim found As DiskModel.DiskSection = both(0)
    Assert.Equal({64L, 100L}, {Starts({found}.ToList).Single, found.Length})
    Assert.Equal("Data" & "1984652899" & "APPLE_HFS", found.Name)
  End Sub

  <Fact>
  Public Sub GptScanReportsTheUnrecognisedDeviceAsOneGap()
    Dim image(200L * 512 - 1) As Byte
    Text.Encoding.ASCII.GetBytes("EFI PART").CopyTo(image, 512)
    Dim gaps As New List(Of DiskModel.DiskSection)
    Assert.Empty(PartitionTypes.ScanPartitions(Disk(image), gaps))
    Assert.Equal(200L, gaps.Single.Length)
  End Sub
End Class
