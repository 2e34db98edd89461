Public Class PartitionTests
  Private Shared Function Disk(image() As Byte) As List(Of cx.DiskSection)
    Return New List(Of cx.DiskSection) From {New cx.DeviceBase(NewFile("disk.img", image))}
  End Function

  Private Shared Function Starts(sections As List(Of cx.DiskSection)) As IEnumerable(Of Long)
    Return sections.Select(Function(section) CType(section, LayoutParser.ItemReference).cug)
  End Function

  <Fact>
  Public Sub MbrScanFollowsTheExtendedChain()
    Dim image(9000L * 512 - 1) As Byte
    ' Boot records at blocks 0 and 8192, each with a partition (type, start, count) and a link.
    For Each slot As Integer() In {({0, 0, &H83, 2048, 4096}), ({0, 1, 5, 8192, 800}), ({8192, 0, 7, 63, 100})}
      Dim at As Integer = slot(0) * 512 + 446 + slot(1) * 16
      image(at + 4) = CByte(slot(2))
      BitConverter.GetBytes(slot(3)).CopyTo(image, at + 8)
      BitConverter.GetBytes(slot(4)).CopyTo(image, at + 12)
      BitConverter.GetBytes(&HAA55US).CopyTo(image, slot(0) * 512 + 510)
    Next
    Dim primary As New List(Of cx.DiskSection)
    Dim found As List(Of cx.DiskSection) = Nothing
    ' The chain found away from block 0 is reported.
    Assert.Equal(1, ClosingMessages(Sub() found = PartitionTypes.ScanVolumeRanges(Disk(image), primary, False)))
    Assert.Equal({2048L, 8255L, 8255L}, Starts(found))
    Assert.Equal({2048L}, Starts(primary))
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
    Dim found As cx.DiskSection = PartitionTypes.ReadPartitionEntries(Disk(image)).Single
    Assert.Equal({64L, 100L}, {Starts({found}.ToList).Single, found.Length})
    Assert.Equal("Data" & "1984652899" & "APPLE_HFS", found.Name)
  End Sub

  <Fact>
  Public Sub GptScanReportsTheUnrecognisedDeviceAsOneGap()
    Dim image(200L * 512 - 1) As Byte
    Text.Encoding.ASCII.GetBytes("EFI PART").CopyTo(image, 512)
    Dim gaps As New List(Of cx.DiskSection)
    Assert.Empty(PartitionTypes.ScanPartitions(Disk(image), gaps))
    Assert.Equal(200L, gaps.Single.Length)
  End Sub
End Class
