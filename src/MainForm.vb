''' <summary>
''' Main window: it lists catalog devices in a selector, confirms a start through a list dialog,
''' runs BadBlockScanner, and uses a timer to repaint a grid of cell states. The form and the
''' scanner share state through BadBlockScanner's shared fields _device, _cells, _statusText and
''' _writePattern. Selector index 0 is a placeholder, so device i in _devices sits at selector index
''' i + 1. A run is Start, then RefreshTimer ticks until IsStopped, then WaitForStop; AbandonButton
''' calls Stop and WaitForStop instead, and its Enabled state marks a run in progress.
''' </summary>
Public NotInheritable Class MainForm

  Private _devices As New List(Of DiskModel.DeviceBase)()
  Private _heldHandles As List(Of IntPtr) = Nothing

  Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load
    For Each arg As String In Environment.GetCommandLineArgs
      ' Each argument is lowercased before the comparison; the first match turns on the scanner's
      ' _writePattern and ends the search.
      If arg.ToLower = ResourceDecoder.GetString(1984645312) Then
        BadBlockScanner._writePattern = True
        Exit For
      End If
    Next

    LocalizationHelper.ApplyLanguage(Me)
    Me.Text = LocalizationHelper.TranslateText(ResourceDecoder.GetString(1984645161)) & _
      ResourceDecoder.GetString(1984652899) & _
      BuildInfo.GetVersion() & _
      ResourceDecoder.GetString(1984652899) & _
      LocalizationHelper.TranslateText(ResourceDecoder.GetString(1984645140))

    _devices = New List(Of DiskModel.DeviceBase)()
    Dim heldHandles As List(Of IntPtr) = Nothing

    'Load list
    Call Catalog.LoadEntries(False)
    For Each entry As DiskModel.DiskSection In Catalog.Entries
      _devices.Add(entry)
    Next

    'Setup list
    Me.DeviceSelector.Items.Clear()
    ' This placeholder row occupies index 0, which shifts every device row down by one.
    Me.DeviceSelector.Items.Add(LocalizationHelper.TranslateText(ResourceDecoder.GetString(1984645236)))

    For Each entry As DiskModel.DeviceBase In _devices
      Dim itemText As String = entry.GetDisplayName & _
        ResourceDecoder.GetString(1984645205) & _
        LocalizationHelper.TranslateText(ResourceDecoder.GetString(1984645198)) & _
        ResourceDecoder.GetString(1984645187) & _
        entry.GetPath
      ' An entry that fails validation is still listed, with a suffix, which keeps selector
      ' indices aligned with _devices.
      If entry.Validate(False, heldHandles) Then
        ' A device that validates is released straight away, so nothing stays held while the form
        ' is idle.
        entry.Release(heldHandles)
      Else
        itemText &= ResourceDecoder.GetString(1984652899) & LocalizationHelper.TranslateText(ResourceDecoder.GetString(1984646068))
      End If
      Me.DeviceSelector.Items.Add(itemText)
    Next

    Me.DeviceSelector.SelectedIndex = 0

    'autoresize
    Dim measureImage As New Bitmap(100, 100)
    Dim p As Graphics = Graphics.FromImage(measureImage)
    Dim maxSize As Integer = 0
    For Each item As String In DeviceSelector.Items
      ' Text is measured on a scratch bitmap with a 10000-pixel layout width so that it does not
      ' wrap; the Single width is rounded into an Integer.
      Dim itemWidth As Integer = p.MeasureString(item, DeviceSelector.Font, 10000).Width

      maxSize = Math.Max(maxSize, itemWidth)
    Next
    p.Dispose()
    measureImage.Dispose()
    ' The selector takes the widest row plus 50 pixels, so a widest row of 212 pixels gives a
    ' selector 262 pixels wide.
    Me.DeviceSelector.Width = maxSize + 50

    'final
    Me.HideTimer.Enabled = True
    Dialogs.mainWindow = Me
  End Sub

  Private Function show_start_dialog() As Boolean
    'open analyzer ui
    BusyIndicator.ShowMessage(LocalizationHelper.TranslateText(ResourceDecoder.GetString(1984646017)), False, False, Nothing, False)
    Dim itm As ListViewItem
    Dim tools_dia As ListDialog = AppHost.GetInstance.GetListDialog
    tools_dia.GetPropertyList.Items.Clear()
    tools_dia.GetMatchList.Items.Clear()

    itm = New ListViewItem
    itm.Text = LocalizationHelper.TranslateText(ResourceDecoder.GetString(1984651002))
    itm.SubItems.Add(BadBlockScanner._device.GetDisplayName)
    tools_dia.GetPropertyList.Items.Add(itm)
    If BadBlockScanner._device.GetPath <> String.Empty Then
      itm = New ListViewItem
      itm.Text = LocalizationHelper.TranslateText(ResourceDecoder.GetString(1984650438))
      itm.SubItems.Add(BadBlockScanner._device.GetPath)
      tools_dia.GetPropertyList.Items.Add(itm)
    End If

    itm = New ListViewItem
    itm.Text = LocalizationHelper.TranslateText(ResourceDecoder.GetString(1984652625))
    itm.SubItems.Add(Dialogs.GetTypeName(BadBlockScanner._device.GetDeviceType))
    tools_dia.GetPropertyList.Items.Add(itm)

    If BadBlockScanner._device.GetArguments <> String.Empty Then
      itm = New ListViewItem
      itm.Text = LocalizationHelper.TranslateText(ResourceDecoder.GetString(1984646097))
      itm.SubItems.Add(BadBlockScanner._device.GetArguments)
      tools_dia.GetPropertyList.Items.Add(itm)
    End If


    ' Each letter from C to Z is tried as a DataFile; an exception from construction or from
    ' collecting the layout skips that letter silently.
    For t As Integer = Asc("C") To Asc("Z")

      Dim str_type As String = Chr(t)
      Dim ct As DiskModel.DataFile
      Try
        ct = New DiskModel.DataFile(str_type)

        Using ct


          System.Diagnostics.Trace.Assert(ct.GetLayout IsNot Nothing)
          Dim funcList As New List(Of LayoutParser.ItemReference)
          ct.GetLayout.CollectItems(funcList)
          For Each func As LayoutParser.ItemReference In funcList
            ' One row is added for each supported function, matched on the item's first name, so a
            ' single data file can appear several times.
            If BadBlockScanner._device.SupportsFunction(func.Names(0)) Then
              itm = New ListViewItem
              itm.Text = ct.GetDisplayName
              itm.SubItems.Add(Dialogs.GetTypeName(ct.GetDeviceType))
              itm.SubItems.Add(ct.TypeId)
              tools_dia.GetMatchList.Items.Add(itm)
            End If
          Next

        End Using
      Catch ex As Exception

      End Try

    Next
    tools_dia = Nothing

    BusyIndicator.CloseMessage()


    ' Returns True only when the user closes the list dialog with OK; StartButton_Click stops
    ' otherwise.
    Return AppHost.GetInstance.GetListDialog.ShowDialog() = DialogResult.OK



  End Function

  Private Sub init_display()


    If Board.Image Is Nothing Then
      Board.Image = New Bitmap(Board.Width, Board.Height, Imaging.PixelFormat.Format32bppRgb)
    End If
    ' A resize needs both dimensions to be positive; the old bitmap is disposed only after the new
    ' one has been assigned.
    If Board.Width > 0 AndAlso _
      Board.Height > 0 AndAlso _
      ((Board.Image.Width <> Board.Width) Or _
      (Board.Image.Height <> Board.Height)) Then
      Dim oldImage As Image = Board.Image
      Board.Image = New Bitmap(Board.Width, Board.Height, Imaging.PixelFormat.Format32bppRgb)
      oldImage.Dispose()
    End If

  End Sub

  Private Sub redraw() Handles Me.Resize
    init_display()
    ' There is one texture brush per CellState value, indexed by the value itself, so the enum
    ' must run from 0 to count-1 and Images must hold that many square tiles of cell_size, in the
    ' same order.
    Dim celltype_count As Integer = System.Enum.GetValues(GetType(BadBlockScanner.CellState)).Length
    Dim cell_size As Integer = Me.Images.Images(0).Height

    'init sets
    Dim sets(0 To celltype_count - 1) As System.Drawing.TextureBrush
    For i As Integer = 0 To UBound(sets)
      sets(i) = New System.Drawing.TextureBrush(Images.Images(i))
      System.Diagnostics.Trace.Assert(sets(i).Image.Height = cell_size)
      System.Diagnostics.Trace.Assert(sets(i).Image.Width = cell_size)
    Next

    ' Integer division drops partial cells: a board 250 pixels wide with 16-pixel tiles shows 15
    ' columns.
    Dim boardsizeY As Integer = Me.Board.Height \ cell_size
    Dim boardsizeX As Integer = Me.Board.Width \ cell_size
    Dim cellcount As Integer = boardsizeY * boardsizeX

    Dim bmpFrame As Bitmap = CType(Board.Image, Bitmap)
    Dim g As Graphics = Graphics.FromImage(bmpFrame)
    Dim colorBack As System.Drawing.Color = Color.FromArgb(&HFFF0F0F0)
    g.Clear(colorBack)

    For vx As Integer = 0 To boardsizeX - 1
      For vy As Integer = 0 To boardsizeY - 1
        Dim ix As Integer = vx * cell_size
        Dim iy As Integer = vy * cell_size

        'calculating the cells
        Dim valiux As Integer = vx + vy * boardsizeX

        ' Screen cell valiux, counted row by row, covers _cells from i1 to i2 inclusive. With 1000
        ' cells and 100 screen cells, cell 5 covers 50 to 60 and shares index 60 with cell 6. With
        ' fewer cells than screen cells, neighbouring screen cells repeat the same sample.
        Dim i1 As Integer = Math.Floor((valiux) / CDbl(cellcount) * BadBlockScanner._cells.Length)
        Dim i2 As Integer = Math.Floor((valiux + 1) / CDbl(cellcount) * BadBlockScanner._cells.Length)
        i1 = Math.Max(i1, 0)
        ' Clamping keeps i2 inside the array. With an empty _cells, i2 becomes -1 and the loop
        ' below never runs, which leaves the cell at Unknown.
        i2 = Math.Min(UBound(BadBlockScanner._cells), i2)

        Dim eSetIndex As BadBlockScanner.CellState = BadBlockScanner.CellState.Unknown
        For i As Integer = i1 To i2
          ' The highest CellState in the range wins, starting from Unknown, so the order of the
          ' enum decides which state shows when cells are merged.
          eSetIndex = Math.Max(eSetIndex, BadBlockScanner._cells(i))
        Next

        g.FillRectangle(sets(eSetIndex), ix, iy, cell_size, cell_size)

      Next
    Next

    g.Dispose()
    For Each brush As System.Drawing.TextureBrush In sets
      brush.Dispose()
    Next
    Board.Image = bmpFrame
  End Sub

  Private Sub RefreshTimer_Tick(sender As Object, e As EventArgs) Handles RefreshTimer.Tick

    redraw()
    ' Reading under Dialogs.syncLock only serializes with code that takes the same lock when it
    ' writes _statusText.
    SyncLock Dialogs.syncLock
      StatusLabel.Text = BadBlockScanner._statusText
    End SyncLock


    If BadBlockScanner.IsStopped() Then
      ' The timer is stopped before WaitForStop and the message box, so that no further tick
      ' repeats this completion path while the modal box is open.
      RefreshTimer.Enabled = False
      BadBlockScanner.WaitForStop()

      StartButton.Enabled = DeviceSelector.SelectedIndex > 0
      AbandonButton.Enabled = False
      DeviceSelector.Enabled = True
      MessageBox.Show(Me, LocalizationHelper.TranslateText(ResourceDecoder.GetString(1984645807)), LocalizationHelper.TranslateText(ResourceDecoder.GetString(1984645783)), MessageBoxButtons.OK, MessageBoxIcon.Information)
    End If
  End Sub

  Private Sub MainForm_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
    ' AbandonButton is enabled only while a run is active, so closing the form stops a running
    ' scan and waits for it to end.
    If AbandonButton.Enabled Then
      AbandonButton_Click(Nothing, Nothing)
    End If
  End Sub

  Private Sub AbandonButton_Click(sender As Object, e As EventArgs) Handles AbandonButton.Click
    ' Disabling the timer first keeps RefreshTimer_Tick from also reporting completion after Stop.
    RefreshTimer.Enabled = False
    BadBlockScanner.Stop()
    BadBlockScanner.WaitForStop()

    AbandonButton.Enabled = False
    StartButton.Enabled = DeviceSelector.SelectedIndex > 0
    DeviceSelector.Enabled = True
    MessageBox.Show(Me, LocalizationHelper.TranslateText(ResourceDecoder.GetString(1984645770)), LocalizationHelper.TranslateText(ResourceDecoder.GetString(1984645852)), MessageBoxButtons.OK, MessageBoxIcon.Information)
  End Sub

  Private Sub HideTimer_Tick(sender As Object, e As EventArgs) Handles HideTimer.Tick
    ' The timer runs only once: it disables itself, so the preview window is hidden a single time
    ' after load.
    Me.HideTimer.Enabled = False
    AppHost.GetInstance.GetPreviewWindow.Hide()
  End Sub

  Private Sub PuzzleSelector_SelectedIndexChanged(sender As Object, e As EventArgs) Handles DeviceSelector.SelectedIndexChanged
    StartButton.Enabled = DeviceSelector.SelectedIndex > 0
    If DeviceSelector.SelectedIndex > 0 Then
      StatusLabel.Text = LocalizationHelper.TranslateText(ResourceDecoder.GetString(1984646048))
    Else
      StatusLabel.Text = LocalizationHelper.TranslateText(ResourceDecoder.GetString(1984646036))
    End If
  End Sub

  Private Sub StartButton_Click(sender As Object, e As EventArgs) Handles StartButton.Click
    Try
      ' Subtracting 1 maps the selector row back into _devices, past the placeholder row.
      BadBlockScanner._device = _devices(DeviceSelector.SelectedIndex - 1)
      ' The form is disabled while the dialogs are open; the Finally block enables it again on
      ' every exit, including the early Returns and any caught exception.
      Me.Enabled = False
      If Not show_start_dialog() Then
        Return
      End If
      ' A failed full validation does not stop the run by itself; only answering No to the prompt
      ' does.
      If Not BadBlockScanner._device.Validate(True, _heldHandles) AndAlso _
        MessageBox.Show(Me, LocalizationHelper.TranslateText(ResourceDecoder.GetString(1984645948)) & _
          ResourceDecoder.GetString(1984652899) & _
          LocalizationHelper.TranslateText(ResourceDecoder.GetString(1984645896)) & _
          ResourceDecoder.GetString(1984652899) & _
          LocalizationHelper.TranslateText(ResourceDecoder.GetString(1984645969)), _
          LocalizationHelper.TranslateText(ResourceDecoder.GetString(1984648870)), _
          MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then
        Return
      End If
      StartButton.Enabled = False
      AbandonButton.Enabled = True
      DeviceSelector.Enabled = False
      BadBlockScanner.Start()
      RefreshTimer.Enabled = True
    Catch ex As Exception
    Finally
      Me.Enabled = True
    End Try
  End Sub

  Private Sub HelpButton_Click(sender As Object, e As EventArgs) Handles HelpButton.Click
    Dialogs.ShowHelp(Me, LocalizationHelper.TranslateText(ResourceDecoder.GetString(1984645842)))
  End Sub


End Class
