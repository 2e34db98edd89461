Imports System.Windows.Forms
Imports CellState = BadBlockScanner.CellState

''' <summary>
''' Devices, the scan and the main window.
''' </summary>
Public Class ScannerTests
  Private Shared Function Scan(device As cx.DeviceBase, writePattern As Boolean) As CellState()
    BadBlockScanner._device = device
    BadBlockScanner._writePattern = writePattern
    BadBlockScanner.Start()
    BadBlockScanner.WaitForStop()
    Return BadBlockScanner._cells
  End Function

  Private Shared Sub StartSlowScan()
    BadBlockScanner._device = New FakeDevice(1000000) With {.Delay = 20}
    BadBlockScanner._writePattern = False
    BadBlockScanner.Start()
  End Sub

  Private Shared Function CatalogDevice(blocks As Integer) As cx.DeviceFile
    Catalog.DeviceFolder = NewFolder()
    Dim data(blocks * 512 - 1) As Byte
    Call New Random(1).NextBytes(data)
    File.WriteAllBytes(Path.Combine(Catalog.DeviceFolder, "disk.img"), data)
    Catalog.LoadEntries(False)
    Return CType(Catalog.Entries.Single, cx.DeviceFile)
  End Function

  <Fact>
  Public Sub ScanOfACatalogDeviceZeroesEveryBlock()
    Dim device As cx.DeviceFile = CatalogDevice(1300)
    Dim held As List(Of IntPtr) = Nothing
    Assert.True(device.Validate(True, held))
    Dim cells() As CellState = Scan(device, False)
    Assert.True(File.ReadAllBytes(device.GetPath).All(Function(b) b = 0))
    Assert.DoesNotContain(CellState.NotReady, cells)
    Assert.Equal(String.Format(Global.My.Resources.Status_Checking, 100.0, 0), BadBlockScanner._statusText)
  End Sub

  <Fact>
  Public Sub PatternSwitchWritesMarkerBlockNumberAndSingleBitBytes()
    Dim device As cx.DeviceFile = CatalogDevice(600)
    Scan(device, True)
    Dim data() As Byte = File.ReadAllBytes(device.GetPath)
    For Each block As Integer In {0, 1, 599}
      Assert.Equal(data.Take(16), data.Skip(block * 512).Take(16))
      Assert.Equal(CLng(block), BitConverter.ToInt64(data, block * 512 + 16))
      For i As Integer = 64 To 112
        Assert.Contains(data(block * 512 + i), {1, 2, 4, 8, 16, 32, 64, 128}.Select(Function(v) CByte(v)))
      Next
    Next
    Assert.NotEqual(0, data(0))
  End Sub

  <Fact>
  Public Sub FailedWritesAreCountedAndTheSharedCellKeepsTheWorseState()
    Dim device As New FakeDevice(1024)
    device.Bad.UnionWith({100L, 101L})
    Dim cells() As CellState = Scan(device, False)
    Assert.Equal(String.Format(Global.My.Resources.Status_Checking, 100.0, 2), BadBlockScanner._statusText)
    ' Blocks 0 to 511 end at cell 50000, where the next chunk's cells begin.
    Assert.Equal(CellState.BadBlock, cells(0))
    Assert.Equal(CellState.BadBlock, cells(50000))
    Assert.Equal(CellState.Ready, cells(50001))
  End Sub

  <Fact>
  Public Sub StopEndsARunningScan()
    StartSlowScan()
    Threading.Thread.Sleep(200)
    BadBlockScanner.Stop()
    BadBlockScanner.WaitForStop()
    Assert.True(BadBlockScanner.IsStopped())
    Assert.Equal(CellState.NotReady, BadBlockScanner._cells(99999))
  End Sub

  <Fact>
  Public Sub ValidationHoldsTheDeviceUntilReleasedAndFailsWhenItCannotBeOpened()
    Dim device As cx.DeviceFile = CatalogDevice(4)
    Dim held As List(Of IntPtr) = Nothing
    Assert.True(device.Validate(True, held))
    Assert.Throws(Of IOException)(Sub() File.OpenWrite(device.GetPath).Dispose())
    device.ApplyValidation(held)
    File.OpenWrite(device.GetPath).Dispose()
    Dim missing As New cx.DeviceFile(Path.Combine(Catalog.DeviceFolder, "missing.img"))
    Assert.False(missing.Validate(False, held))
    Assert.Equal(0L, missing.TotalBlocks)
  End Sub

  <Fact>
  Public Sub MainWindowListsTheDevicesAndTracksTheSelection()
    Dim device As cx.DeviceFile = CatalogDevice(4)
    Dim gone As String = Path.Combine(Catalog.DeviceFolder, "gone.img")
    Diagnostics.Process.Start("ln", "-s /nonexistent " & gone).WaitForExit()
    Dim between As String = "1984645205" & "1984645198" & "1984645187"
    Using form As New MainForm
      form.Show()
      Assert.Equal("1984645161" & "1984652899" & BuildInfo.GetVersion() & "1984652899" & "1984645140", form.Text)
      Assert.Equal({"1984645236", "disk.img" & between & device.GetPath, "gone.img" & between & gone & "1984652899" & "1984646068"}, form.PuzzleSelector.Items.Cast(Of String))
      form.PuzzleSelector.SelectedIndex = 1
      Assert.True(form.StartButton.Enabled)
      Assert.Equal("1984646048", form.StatusLabel.Text)
      form.PuzzleSelector.SelectedIndex = 0
      Assert.False(form.StartButton.Enabled)
      form.ClientSize = New Drawing.Size(900, 700)
      Assert.Equal(form.Board.Size, form.Board.Image.Size)
    End Using
    Dialogs.mainWindow = Nothing
  End Sub

  <Fact>
  Public Sub ClosingTheWindowMidScanStopsTheScanAndSaysSo()
    CatalogDevice(4)
    Using form As New MainForm
      form.Show()
      StartSlowScan()
      form.AbandonButton.Enabled = True
      Assert.Equal(1, ClosingMessages(AddressOf form.Close))
    End Using
    Assert.True(BadBlockScanner.IsStopped())
    Dialogs.mainWindow = Nothing
  End Sub
End Class
