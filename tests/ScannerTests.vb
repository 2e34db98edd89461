Imports System.Windows.Forms
Imports CellState = BadBlockScanner.CellState

''' <summary>
''' The scanner's fields are shared, so each test sets them before use; the assembly attribute in
''' Helpers keeps tests from running at once.
''' </summary>
Public Class ScannerTests
  ''' <summary>
  ''' WaitForStop after Start lets the scan finish before the image is read back; a device without a
  ''' file on its path, such as FakeDevice, yields Nothing.
  ''' </summary>
  Private Shared Function Scan(device As DiskModel.DeviceBase, writePattern As Boolean) As Byte()
    BadBlockScanner._device = device
    BadBlockScanner._writePattern = writePattern
    BadBlockScanner.Start()
    BadBlockScanner.WaitForStop()
    Return If(File.Exists(device.GetPath), File.ReadAllBytes(device.GetPath), Nothing)
  End Function

  Private Shared Function Device(blocks As Integer) As DiskModel.DeviceBase
    Dim data(blocks * 512 - 1) As Byte
    ' Seeding Random with 1 fills the same nonzero-looking bytes each run, so a fully zeroed
    ' result shows every block was written.
    Call New Random(1).NextBytes(data)
    Catalog.DeviceFolder = IO.Path.GetDirectoryName(NewFile("disk.img", data))
    ' The folder holds only this image, so Single returns its entry.
    Catalog.LoadEntries(False)
    Return Catalog.Entries.Single
  End Function

  <Fact>
  Public Sub ScanZeroesEveryBlockOfTheValidatedDeviceOrWritesThePattern()
    Dim disk As DiskModel.DeviceBase = Device(1300)
    Dim data() As Byte = Scan(disk, True)
    ' In pattern mode block 1299 starts with the same 16 bytes as block 0, followed by its block
    ' number 1299 as an Int64.
    Assert.Equal(data.Take(16), data.Skip(1299 * 512).Take(16))
    Assert.Equal(1299L, BitConverter.ToInt64(data, 1299 * 512 + 16))
    ' Validating with True holds the file open, so a separate open for writing throws IOException.
    Assert.False(New DiskModel.DeviceBase("missing").Validate(False, Nothing))
    Assert.True(disk.Validate(True, Nothing))
    Assert.Throws(Of IOException)(Sub() File.OpenWrite(disk.GetPath))
    ' The validated scan goes through the held stream alone, even with the file moved away.
    File.Move(disk.GetPath, disk.GetPath & ".moved")
    Scan(disk, False)
    Assert.True(File.ReadAllBytes(disk.GetPath & ".moved").All(Function(b) b = 0))
    ' After a full scan no cell is left NotReady, and the status reads 100 percent with zero
    ' failures.
    Assert.DoesNotContain(CellState.NotReady, BadBlockScanner._cells)
    Assert.Equal(String.Format(Global.My.Resources.Status_Checking, 100.0, 0), BadBlockScanner._statusText)
  End Sub

  <Fact>
  Public Sub FailedWritesAreCountedAndASharedCellKeepsTheBadState()
    ' Only the write covering block 100 fails, counted once in the status; cells 0 and 51 end
    ' BadBlock while 52 stays Ready.
    Scan(New FakeDevice With {.Bad = 100}, False)
    Assert.Equal(String.Format(Global.My.Resources.Status_Checking, 100.0, 1), BadBlockScanner._statusText)
    Assert.Equal({CellState.BadBlock, CellState.BadBlock, CellState.Ready}, {BadBlockScanner._cells(0), BadBlockScanner._cells(51), BadBlockScanner._cells(52)})
  End Sub

  ''' <summary>
  ''' Flattens each row's subitem texts in order, so name/value rows read name, value, name, value.
  ''' </summary>
  Private Shared Function Texts(rows As ListView.ListViewItemCollection) As IEnumerable(Of String)
    Return rows.Cast(Of ListViewItem).SelectMany(Function(row) row.SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(cell) cell.Text))
  End Function

  <Fact>
  Public Sub StartShowsTheDeviceAndItsLayoutsAndOkScansIt()
    Dim disk As DiskModel.DeviceBase = Device(4)
    DiskModel.LayoutFolder = Path.GetDirectoryName(NewFile("C.xml", Text.Encoding.UTF8.GetBytes("<bx cg='1' name='Set' type='DiskImage'><serve/><serve/><serve/><wire filename='disk.img'/></bx>")))
    Dim dialog As ListDialog = AppHost.GetInstance.GetListDialog
    Using form As New MainForm
      form.Show()
      ' Index 1 is the image's entry; index 0 holds a different item, as the next test's list
      ' shows.
      form.DeviceSelector.SelectedIndex = 1
      ' Cancel starts nothing.
      Assert.Equal(1, ClosingMessages(AddressOf form.StartButton.PerformClick))
      ' The list dialog still holds the properties and layout matches it last showed, so they are
      ' checked after Cancel.
      Assert.Equal({"1984651002", "disk.img", "1984650438", disk.GetPath, "1984652625", "DiskImage"}, Texts(dialog.GetPropertyList.Items))
      Assert.Equal({"Set", "DiskImage", "C"}, Texts(dialog.GetMatchList.Items))
      Assert.False(form.AbandonButton.Enabled)
      ' OK scans the device, and its end is reported.
      Assert.Equal(1, ClosingMessages(AddressOf form.StartButton.PerformClick, DialogResult.OK))
      Assert.True(form.AbandonButton.Enabled)
      ' Pumps messages until the scan's end disables Abandon; the one window counted is the end
      ' report.
      Assert.Equal(1, ClosingMessages(
        Sub()
          Do While form.AbandonButton.Enabled
            Application.DoEvents()
            Threading.Thread.Sleep(10)
          Loop
        End Sub))
      Assert.True(File.ReadAllBytes(disk.GetPath).All(Function(b) b = 0))
      ' A device that fails validation asks first, and No starts nothing.
      Using reader As New FileStream(disk.GetPath, FileMode.Open, FileAccess.Read, FileShare.Read)
        ' The read handle makes validation fail, so two windows open, answered OK then No, and
        ' Abandon stays disabled.
        Assert.Equal(2, ClosingMessages(AddressOf form.StartButton.PerformClick, DialogResult.OK, DialogResult.No))
      End Using
      Assert.False(form.AbandonButton.Enabled)
    End Using
    ' Cleared after the form is disposed so later tests don't find it here.
    Dialogs.mainWindow = Nothing
  End Sub

  <Fact>
  Public Sub MainWindowListsTheDevicesShowsHelpRedrawsOnResizeAndClosingItStopsTheScan()
    Dim disk As DiskModel.DeviceBase = Device(4)
    Using form As New MainForm
      form.Show()
      Assert.Equal({"1984645236", "disk.img" & "1984645205" & "1984645198" & "1984645187" & disk.GetPath}, form.DeviceSelector.Items.Cast(Of String))
      form.DeviceSelector.SelectedIndex = 1
      Assert.True(form.StartButton.Enabled)
      Assert.Equal(1, ClosingMessages(AddressOf form.HelpButton.PerformClick))
      ' The board's bitmap follows the board's size.
      form.Width += 100
      ' Widening the form resizes the board, and its bitmap is expected to match the new size.
      Assert.Equal(form.Board.Size, form.Board.Image.Size)
      ' 20 ms per write across a million blocks keeps the scan running when Close is called.
      BadBlockScanner._device = New FakeDevice With {.Delay = 20}
      BadBlockScanner.Start()
      ' With Abandon enabled, closing opens one window, which is cancelled, and the scan is
      ' expected to end up stopped.
      form.AbandonButton.Enabled = True
      Assert.Equal(1, ClosingMessages(AddressOf form.Close))
    End Using
    Dialogs.mainWindow = Nothing
    Assert.True(BadBlockScanner.IsStopped)
  End Sub
End Class
