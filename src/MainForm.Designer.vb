<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class MainForm
  Inherits System.Windows.Forms.Form

  'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
  <System.Diagnostics.DebuggerNonUserCode()>
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    Try
      If disposing AndAlso components IsNot Nothing Then
        components.Dispose()
      End If
    Finally
      MyBase.Dispose(disposing)
    End Try
  End Sub

  'Wird vom Windows Form-Designer benötigt.
  Private components As System.ComponentModel.IContainer

  'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
  'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
  'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
  <System.Diagnostics.DebuggerStepThrough()>
  Private Sub InitializeComponent()
    Me.components = New System.ComponentModel.Container()
    Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainForm))
    Me.StatusBar = New System.Windows.Forms.StatusStrip()
    Me.StatusLabel = New System.Windows.Forms.ToolStripStatusLabel()
    Me.ToolBar = New System.Windows.Forms.ToolStrip()
    Me.DeviceSelector = New System.Windows.Forms.ToolStripComboBox()
    Me.StartButton = New System.Windows.Forms.ToolStripButton()
    Me.AbandonButton = New System.Windows.Forms.ToolStripButton()
    Me.HelpButton = New System.Windows.Forms.ToolStripButton()
    Me.Board = New System.Windows.Forms.PictureBox()
    Me.RefreshTimer = New System.Windows.Forms.Timer(Me.components)
    Me.Images = New System.Windows.Forms.ImageList(Me.components)
    Me.HideTimer = New System.Windows.Forms.Timer(Me.components)
    Me.StatusBar.SuspendLayout()
    Me.ToolBar.SuspendLayout()
    CType(Me.Board, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.SuspendLayout()
    '
    'StatusBar
    '
    Me.StatusBar.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.StatusLabel})
    Me.StatusBar.Location = New System.Drawing.Point(0, 523)
    Me.StatusBar.Name = ResourceDecoder.GetString(1984645657)
    Me.StatusBar.Size = New System.Drawing.Size(711, 22)
    Me.StatusBar.TabIndex = 0
    Me.StatusBar.Text = ResourceDecoder.GetString(1984645657)
    '
    'StatusLabel
    '
    Me.StatusLabel.Name = ResourceDecoder.GetString(1984645636)
    Me.StatusLabel.Size = New System.Drawing.Size(76, 17)
    Me.StatusLabel.Text = ResourceDecoder.GetString(1984646036)
    '
    'ToolBar
    '
    Me.ToolBar.ImageScalingSize = New System.Drawing.Size(48, 48)
    Me.ToolBar.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.DeviceSelector, Me.StartButton, Me.AbandonButton, Me.HelpButton})
    Me.ToolBar.Location = New System.Drawing.Point(0, 0)
    Me.ToolBar.Name = ResourceDecoder.GetString(1984645750)
    Me.ToolBar.Size = New System.Drawing.Size(711, 70)
    Me.ToolBar.TabIndex = 1
    Me.ToolBar.Text = ResourceDecoder.GetString(1984645750)
    '
    'DeviceSelector
    '
    Me.DeviceSelector.AutoSize = False
    Me.DeviceSelector.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
    Me.DeviceSelector.Name = ResourceDecoder.GetString(1984645735)
    Me.DeviceSelector.Size = New System.Drawing.Size(121, 23)
    '
    'StartButton
    '
    Me.StartButton.Enabled = False
    Me.StartButton.Image = CType(resources.GetObject(ResourceDecoder.GetString(1984645712)), System.Drawing.Image)
    Me.StartButton.ImageTransparentColor = System.Drawing.Color.Magenta
    Me.StartButton.Name = ResourceDecoder.GetString(1984644541)
    Me.StartButton.Size = New System.Drawing.Size(52, 67)
    Me.StartButton.Text = ResourceDecoder.GetString(1984644524)
    Me.StartButton.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
    '
    'AbandonButton
    '
    Me.AbandonButton.Enabled = False
    Me.AbandonButton.Image = CType(resources.GetObject(ResourceDecoder.GetString(1984644512)), System.Drawing.Image)
    Me.AbandonButton.ImageTransparentColor = System.Drawing.Color.Magenta
    Me.AbandonButton.Name = ResourceDecoder.GetString(1984644492)
    Me.AbandonButton.Size = New System.Drawing.Size(52, 67)
    Me.AbandonButton.Text = ResourceDecoder.GetString(1984644482)
    Me.AbandonButton.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
    '
    'HelpButton
    '
    Me.HelpButton.Image = CType(resources.GetObject(ResourceDecoder.GetString(1984644597)), System.Drawing.Image)
    Me.HelpButton.ImageTransparentColor = System.Drawing.Color.Magenta
    Me.HelpButton.Name = ResourceDecoder.GetString(1984644577)
    Me.HelpButton.Size = New System.Drawing.Size(52, 67)
    Me.HelpButton.Text = ResourceDecoder.GetString(1984644567)
    Me.HelpButton.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
    '
    'Board
    '
    Me.Board.Dock = System.Windows.Forms.DockStyle.Fill
    Me.Board.Location = New System.Drawing.Point(0, 70)
    Me.Board.Name = ResourceDecoder.GetString(1984644554)
    Me.Board.Size = New System.Drawing.Size(711, 453)
    Me.Board.TabIndex = 2
    Me.Board.TabStop = False
    '
    'RefreshTimer
    '
    Me.RefreshTimer.Interval = 1000
    '
    'Images
    '
    Me.Images.ImageStream = CType(resources.GetObject(ResourceDecoder.GetString(1984644408)), System.Windows.Forms.ImageListStreamer)
    Me.Images.TransparentColor = System.Drawing.Color.Transparent
    Me.Images.Images.SetKeyName(0, ResourceDecoder.GetString(1984644377))
    Me.Images.Images.SetKeyName(1, ResourceDecoder.GetString(1984644359))
    Me.Images.Images.SetKeyName(2, ResourceDecoder.GetString(1984644467))
    Me.Images.Images.SetKeyName(3, ResourceDecoder.GetString(1984644447))
    Me.Images.Images.SetKeyName(4, ResourceDecoder.GetString(1984644425))
    '
    'MainForm
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(711, 545)
    Me.Controls.Add(Me.Board)
    Me.Controls.Add(Me.ToolBar)
    Me.Controls.Add(Me.StatusBar)
    Me.Icon = CType(resources.GetObject(ResourceDecoder.GetString(1984644283)), System.Drawing.Icon)
    Me.MinimumSize = New System.Drawing.Size(300, 200)
    Me.Name = ResourceDecoder.GetString(1984644260)
    Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
    Me.Text = ResourceDecoder.GetString(1984644250)
    Me.StatusBar.ResumeLayout(False)
    Me.StatusBar.PerformLayout()
    Me.ToolBar.ResumeLayout(False)
    Me.ToolBar.PerformLayout()
    CType(Me.Board, System.ComponentModel.ISupportInitialize).EndInit()
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub
  Friend WithEvents StatusBar As System.Windows.Forms.StatusStrip
  Friend WithEvents ToolBar As System.Windows.Forms.ToolStrip
  Friend WithEvents DeviceSelector As System.Windows.Forms.ToolStripComboBox
  Friend WithEvents StartButton As System.Windows.Forms.ToolStripButton
  Friend WithEvents AbandonButton As System.Windows.Forms.ToolStripButton
  Friend WithEvents HelpButton As System.Windows.Forms.ToolStripButton
  Friend WithEvents Board As System.Windows.Forms.PictureBox
  Friend WithEvents RefreshTimer As System.Windows.Forms.Timer
  Friend WithEvents Images As System.Windows.Forms.ImageList
  Friend WithEvents StatusLabel As System.Windows.Forms.ToolStripStatusLabel
  Friend WithEvents HideTimer As System.Windows.Forms.Timer
End Class
