Imports CellState = BadBlockScanner.CellState

Public Class ScannerTests
  Private Shared Function Scan(device As cx.DeviceBase, writePattern As Boolean) As Byte()
    BadBlockScanner._device = device
    BadBlockScanner._writePattern = writePattern
    BadBlockScanner.Start()
    BadBlockScanner.WaitForStop()
    Return If(File.Exists(device.GetPath), File.ReadAllBytes(device.GetPath), Nothing)
  End Function

  Private Shared Function Device(blocks As Integer) As cx.DeviceBase
    Dim data(blocks * 512 - 1) As Byte
    Call New Random(1).NextBytes(data)
    Catalog.DeviceFolder = IO.Path.GetDirectoryName(NewFile("disk.img", data))
    Catalog.LoadEntries(False)
    Return Catalog.Entries.Single
  End Function

  <Fact>
  Public Sub ScanZeroesEveryBlockOfTheValidatedDeviceOrWritesThePattern()
    Dim disk As cx.DeviceBase = Device(1300)
    Dim data() As Byte = Scan(disk, True)
    Assert.Equal(data.Take(16), data.Skip(1299 * 512).Take(16))
    Assert.Equal(1299L, BitConverter.ToInt64(data, 1299 * 512 + 16))
    Assert.False(New cx.DeviceBase("missing").Validate(False, Nothing))
    Assert.True(disk.Validate(True, Nothing))
    Assert.Throws(Of IOException)(Sub() File.OpenWrite(disk.GetPath))
    ' The validated scan goes through the held stream alone, even with the file moved away.
    File.Move(disk.GetPath, disk.GetPath & ".moved")
    Scan(disk, False)
    Assert.True(File.ReadAllBytes(disk.GetPath & ".moved").All(Function(b) b = 0))
    Assert.DoesNotContain(CellState.NotReady, BadBlockScanner._cells)
    Assert.Equal(String.Format(Global.My.Resources.Status_Checking, 100.0, 0), BadBlockScanner._statusText)
  End Sub

  <Fact>
  Public Sub FailedWritesAreCountedAndASharedCellKeepsTheBadState()
    Scan(New FakeDevice With {.Bad = 100}, False)
    Assert.Equal(String.Format(Global.My.Resources.Status_Checking, 100.0, 1), BadBlockScanner._statusText)
    Assert.Equal({CellState.BadBlock, CellState.BadBlock, CellState.Ready}, {BadBlockScanner._cells(0), BadBlockScanner._cells(51), BadBlockScanner._cells(52)})
  End Sub

  <Fact>
  Public Sub MainWindowListsTheDevicesAndClosingItStopsTheScan()
    Dim disk As cx.DeviceBase = Device(4)
    Using form As New MainForm
      form.Show()
      Assert.Equal({"1984645236", "disk.img" & "1984645205" & "1984645198" & "1984645187" & disk.GetPath}, form.PuzzleSelector.Items.Cast(Of String))
      form.PuzzleSelector.SelectedIndex = 1
      Assert.True(form.StartButton.Enabled)
      BadBlockScanner._device = New FakeDevice With {.Delay = 20}
      BadBlockScanner.Start()
      form.AbandonButton.Enabled = True
      Assert.Equal(1, ClosingMessages(AddressOf form.Close))
    End Using
    Dialogs.mainWindow = Nothing
    Assert.True(BadBlockScanner.IsStopped)
  End Sub
End Class
