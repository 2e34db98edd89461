Imports System.Reflection
Imports LayoutParser

''' <summary>
''' Partition scans on device files, and the rules they rest on.
''' </summary>
Public Class PartitionTests
  Private Shared Function Device(image() As Byte) As cx.DeviceFile
    Dim path As String = IO.Path.Combine(NewFolder(), "disk.img")
    File.WriteAllBytes(path, image)
    Return New cx.DeviceFile(path)
  End Function

  Private Shared Function Starts(sections As IEnumerable(Of cx.DiskSection)) As IEnumerable(Of Long)
    Return sections.Select(Function(section) CType(section, ItemReference).cug)
  End Function

  <Fact>
  Public Sub MbrScanFollowsTheExtendedChainAndSkipsBadAndProtectiveRecords()
    Dim image(16400L * 512 - 1) As Byte
    PutSlot(image, 0, 0, &H83, 2048, 4096)
    PutSlot(image, 0, 1, &H5, 8192, 8192)
    PutSlot(image, 8192, 0, &H7, 63, 1000)
    PutSlot(image, 8192, 1, &H5, 2000, 3000)
    PutSlot(image, 10192, 0, &HC, 63, 500)
    PutSlot(image, 5, 0, &H83, 100, 100)
    PutSlot(image, 5, 1, &H83, 300, 100, &H7F)
    PutSlot(image, 6, 0, &HEE, 1, 16000)
    Dim disk As cx.DeviceFile = Device(image)
    Dim primary As New List(Of cx.DiskSection)
    Dim found As List(Of cx.DiskSection) = Nothing
    ' The chains found at blocks 6 and 8192 are reported.
    Assert.Equal(2, ClosingMessages(Sub() found = PartitionTypes.ScanVolumeRanges(New List(Of cx.DiskSection) From {disk}, primary, False)))
    Assert.Equal({2048L, 8255L, 10255L, 8255L, 10255L}, Starts(found))
    Assert.Equal({2048L}, Starts(primary))
    Assert.Equal(cx.db.DataStartupFirmaware, CType(found(1), ItemReference).Role)
    Assert.Equal({6144L, 9255L, 10755L}, disk.aof.OrderBy(Function(offset) offset))
  End Sub

  <Fact>
  Public Sub MbrChainThatLinksToItselfStopsAtTheDepthLimit()
    Dim image(1000L * 512 - 1) As Byte
    PutSlot(image, 100, 0, &H7, 63, 100)
    PutSlot(image, 100, 1, &H5, 400, 100)
    PutSlot(image, 500, 0, &H5, 100, 100)
    PutSlot(image, 600, 0, &H5, 100, 100)
    Dim found As List(Of cx.DiskSection) = Nothing
    Assert.Equal(3, ClosingMessages(Sub() found = PartitionTypes.ScanVolumeRanges(New List(Of cx.DiskSection) From {Device(image)}, New List(Of cx.DiskSection), False)))
    Assert.Equal({163L}, Starts(found))
  End Sub

  <Fact>
  Public Sub ApplePartitionMapEntriesAreReadAndOneRunningPastTheEndIsSkipped()
    Dim image(2000L * 512 - 1) As Byte
    For Each entry In {New With {.At = 512, .Start = 64UI}, New With {.At = 2 * 512 + 256, .Start = 1950UI}}
      Dim fields() As UInteger = {2, entry.Start, 100}
      image(entry.At) = &H50
      image(entry.At + 1) = &H4D
      For i As Integer = 0 To 2
        Dim bigEndian() As Byte = BitConverter.GetBytes(fields(i)).Reverse.ToArray
        bigEndian.CopyTo(image, entry.At + 4 + i * 4)
      Next
      Text.Encoding.ASCII.GetBytes("Data").CopyTo(image, entry.At + 16)
      Text.Encoding.ASCII.GetBytes("Apple_HFS").CopyTo(image, entry.At + 48)
    Next
    Dim disk As cx.DeviceFile = Device(image)
    Dim found = CType(PartitionTypes.ReadPartitionEntries(New List(Of cx.DiskSection) From {disk}).Single, ItemReference)
    Assert.Equal({64L, 100L}, {found.cug, found.Length})
    Assert.Equal("Data" & "1984652899" & "APPLE_HFS", found.Name)
    Assert.Equal(cx.db.DataBackup, found.Role)
    Assert.Equal({164L}, disk.aof)
  End Sub

  <Fact>
  Public Sub GptScanRecognisesNoHiddenTypeAndReportsTheWholeDeviceAsOneGap()
    Dim image(200L * 512 - 1) As Byte
    Text.Encoding.ASCII.GetBytes("EFI PART").CopyTo(image, 512)
    Guid.NewGuid.ToByteArray.CopyTo(image, 1024)
    BitConverter.GetBytes(34L).CopyTo(image, 1024 + 32)
    BitConverter.GetBytes(99L).CopyTo(image, 1024 + 40)
    Dim disk As cx.DeviceFile = Device(image)
    Dim gaps As New List(Of cx.DiskSection)
    Assert.Empty(PartitionTypes.ScanPartitions(New List(Of cx.DiskSection) From {disk}, gaps))
    Dim gap = CType(gaps.Single, ItemReference)
    Assert.Equal({0L, 200L}, {gap.cug, gap.Length})
  End Sub

  <Fact>
  Public Sub BootSectorsAndTypeNamesFollowTheirTables()
    Dim block As cx.BlockInfo = cx.aia
    block.ajx(510) = &HDE
    block.ajx(511) = &HAD
    Assert.True(PartitionTypes.IsValidBootSector(block))
    block.ajx(511) = &HAA
    Assert.False(PartitionTypes.IsValidBootSector(block.ajx))
    block.ajx(510) = &H55
    Assert.True(PartitionTypes.IsValidBootSector(block.ajx))
    Assert.Equal("1984647219", PartitionTypes.GetMbrTypeDescription(&H83))
    Assert.Equal("1984637059", PartitionTypes.GetMbrTypeDescription(&H99))
    Dim type As Guid = Guid.NewGuid
    Assert.False(PartitionTypes.HasPartitionType(type))
    Assert.Equal(type.ToString.ToUpper, PartitionTypes.GetPartitionTypeOrGuid(type))
  End Sub

  <Fact>
  Public Sub DuplicatesGoByKeyAndOnlyGapsOver2097152Count()
    Dim disk As New ItemReference(0, 10000000, cx.EmptySection, "disk", String.Empty)
    Dim first As New ItemReference(0, 1000, disk, "a", String.Empty)
    Dim near As New ItemReference(1000 + 2097152, 10, disk, "b", String.Empty)
    Dim far As New ItemReference(2098162 + 2097153, 10, disk, "c", String.Empty)
    Dim references As New List(Of ItemReference) From {first, New ItemReference(0, 1000, disk, "copy", String.Empty), near, far}
    Dim flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Static
    GetType(PartitionTypes).GetMethod("RemoveDuplicates", flags, Nothing, {references.GetType}, Nothing).Invoke(Nothing, {references})
    Assert.Equal({first, near, far}, references)
    Dim gaps = CType(GetType(PartitionTypes).GetMethod("FindGaps", flags).Invoke(Nothing, {references, disk}), List(Of cx.DiskSection))
    Assert.Equal({2098162L, 4195325L}, Starts(gaps))
    Assert.Equal({2097153L, 5804675L}, gaps.Select(Function(gap) gap.Length))
  End Sub
End Class
