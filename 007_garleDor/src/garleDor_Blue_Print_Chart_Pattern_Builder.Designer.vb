<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class garleDor_Blue_Print_Chart_Pattern_Builder
  Inherits System.Windows.Forms.UserControl

  'UserControl overrides dispose to clean up the component list.
  <System.Diagnostics.DebuggerNonUserCode()> _
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    Try
      If disposing AndAlso components IsNot Nothing Then
        components.Dispose()
      End If
    Finally
      MyBase.Dispose(disposing)
    End Try
  End Sub

  'Required by the Windows Form Designer
  Private components As System.ComponentModel.IContainer

  'NOTE: The following procedure is required by the Windows Form Designer
  'It can be modified using the Windows Form Designer.  
  'Do not modify it using the code editor.
  <System.Diagnostics.DebuggerStepThrough()> _
  Private Sub InitializeComponent()
    Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(garleDor_Blue_Print_Chart_Pattern_Builder))
    Me.PictureBox1 = New System.Windows.Forms.PictureBox()
    Me.ToolStrip1 = New System.Windows.Forms.ToolStrip()
    Me.btnLoad = New System.Windows.Forms.ToolStripButton()
    Me.btnSave = New System.Windows.Forms.ToolStripButton()
    Me.btnSaveAs = New System.Windows.Forms.ToolStripButton()
    Me.btnNew = New System.Windows.Forms.ToolStripButton()
    Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
    Me.btnOveralay = New System.Windows.Forms.ToolStripButton()
    Me.btnRemoveOverlayImage = New System.Windows.Forms.ToolStripButton()
    Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
    Me.DrawingModeList = New System.Windows.Forms.ToolStripComboBox()
    Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
    Me.PropertyGrid1 = New System.Windows.Forms.PropertyGrid()
    CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.ToolStrip1.SuspendLayout()
    CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.SplitContainer1.Panel1.SuspendLayout()
    Me.SplitContainer1.Panel2.SuspendLayout()
    Me.SplitContainer1.SuspendLayout()
    Me.SuspendLayout()
    '
    'PictureBox1
    '
    Me.PictureBox1.Dock = System.Windows.Forms.DockStyle.Fill
    Me.PictureBox1.Location = New System.Drawing.Point(0, 0)
    Me.PictureBox1.Name = "PictureBox1"
    Me.PictureBox1.Size = New System.Drawing.Size(400, 502)
    Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
    Me.PictureBox1.TabIndex = 0
    Me.PictureBox1.TabStop = False
    '
    'ToolStrip1
    '
    Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnLoad, Me.btnSave, Me.btnSaveAs, Me.btnNew, Me.ToolStripSeparator1, Me.btnOveralay, Me.btnRemoveOverlayImage, Me.ToolStripSeparator2, Me.DrawingModeList})
    Me.ToolStrip1.Location = New System.Drawing.Point(0, 0)
    Me.ToolStrip1.Name = "ToolStrip1"
    Me.ToolStrip1.Size = New System.Drawing.Size(860, 25)
    Me.ToolStrip1.TabIndex = 1
    Me.ToolStrip1.Text = "ToolStrip1"
    '
    'btnLoad
    '
    Me.btnLoad.AutoToolTip = False
    Me.btnLoad.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
    Me.btnLoad.Image = CType(resources.GetObject("btnLoad.Image"), System.Drawing.Image)
    Me.btnLoad.ImageTransparentColor = System.Drawing.Color.Magenta
    Me.btnLoad.Name = "btnLoad"
    Me.btnLoad.Size = New System.Drawing.Size(37, 22)
    Me.btnLoad.Text = "Load"
    Me.btnLoad.ToolTipText = "Load Chart Pattern"
    '
    'btnSave
    '
    Me.btnSave.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
    Me.btnSave.Image = CType(resources.GetObject("btnSave.Image"), System.Drawing.Image)
    Me.btnSave.ImageTransparentColor = System.Drawing.Color.Magenta
    Me.btnSave.Name = "btnSave"
    Me.btnSave.Size = New System.Drawing.Size(35, 22)
    Me.btnSave.Text = "Save"
    Me.btnSave.ToolTipText = "Save Chart Pattern"
    '
    'btnSaveAs
    '
    Me.btnSaveAs.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
    Me.btnSaveAs.Image = CType(resources.GetObject("btnSaveAs.Image"), System.Drawing.Image)
    Me.btnSaveAs.ImageTransparentColor = System.Drawing.Color.Magenta
    Me.btnSaveAs.Name = "btnSaveAs"
    Me.btnSaveAs.RightToLeftAutoMirrorImage = True
    Me.btnSaveAs.Size = New System.Drawing.Size(60, 22)
    Me.btnSaveAs.Text = "Save As..."
    Me.btnSaveAs.ToolTipText = "Save Chart Pattern...As..."
    '
    'btnNew
    '
    Me.btnNew.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
    Me.btnNew.Image = CType(resources.GetObject("btnNew.Image"), System.Drawing.Image)
    Me.btnNew.ImageTransparentColor = System.Drawing.Color.Magenta
    Me.btnNew.Name = "btnNew"
    Me.btnNew.Size = New System.Drawing.Size(35, 22)
    Me.btnNew.Text = "New"
    Me.btnNew.ToolTipText = "New Chart Pattern"
    '
    'ToolStripSeparator1
    '
    Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
    Me.ToolStripSeparator1.Size = New System.Drawing.Size(6, 25)
    '
    'btnOveralay
    '
    Me.btnOveralay.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
    Me.btnOveralay.Image = CType(resources.GetObject("btnOveralay.Image"), System.Drawing.Image)
    Me.btnOveralay.ImageTransparentColor = System.Drawing.Color.Magenta
    Me.btnOveralay.Name = "btnOveralay"
    Me.btnOveralay.Size = New System.Drawing.Size(87, 22)
    Me.btnOveralay.Text = "Overlay Image"
    '
    'btnRemoveOverlayImage
    '
    Me.btnRemoveOverlayImage.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
    Me.btnRemoveOverlayImage.Image = CType(resources.GetObject("btnRemoveOverlayImage.Image"), System.Drawing.Image)
    Me.btnRemoveOverlayImage.ImageTransparentColor = System.Drawing.Color.Magenta
    Me.btnRemoveOverlayImage.Name = "btnRemoveOverlayImage"
    Me.btnRemoveOverlayImage.Size = New System.Drawing.Size(133, 22)
    Me.btnRemoveOverlayImage.Text = "Remove Overlay Image"
    Me.btnRemoveOverlayImage.ToolTipText = "Remove Overlay Image"
    '
    'ToolStripSeparator2
    '
    Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
    Me.ToolStripSeparator2.Size = New System.Drawing.Size(6, 25)
    '
    'DrawingModeList
    '
    Me.DrawingModeList.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
    Me.DrawingModeList.IntegralHeight = False
    Me.DrawingModeList.Name = "DrawingModeList"
    Me.DrawingModeList.Size = New System.Drawing.Size(121, 25)
    '
    'SplitContainer1
    '
    Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
    Me.SplitContainer1.Location = New System.Drawing.Point(0, 25)
    Me.SplitContainer1.Name = "SplitContainer1"
    '
    'SplitContainer1.Panel1
    '
    Me.SplitContainer1.Panel1.Controls.Add(Me.PictureBox1)
    '
    'SplitContainer1.Panel2
    '
    Me.SplitContainer1.Panel2.Controls.Add(Me.PropertyGrid1)
    Me.SplitContainer1.Panel2MinSize = 200
    Me.SplitContainer1.Size = New System.Drawing.Size(860, 502)
    Me.SplitContainer1.SplitterDistance = 400
    Me.SplitContainer1.TabIndex = 3
    '
    'PropertyGrid1
    '
    Me.PropertyGrid1.BackColor = System.Drawing.SystemColors.ActiveBorder
    Me.PropertyGrid1.Dock = System.Windows.Forms.DockStyle.Fill
    Me.PropertyGrid1.Location = New System.Drawing.Point(0, 0)
    Me.PropertyGrid1.Name = "PropertyGrid1"
    Me.PropertyGrid1.Size = New System.Drawing.Size(456, 502)
    Me.PropertyGrid1.TabIndex = 0
    '
    'garleDor_Blue_Print_Chart_Pattern_Builder
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.Controls.Add(Me.SplitContainer1)
    Me.Controls.Add(Me.ToolStrip1)
    Me.Name = "garleDor_Blue_Print_Chart_Pattern_Builder"
    Me.Size = New System.Drawing.Size(860, 527)
    CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
    Me.ToolStrip1.ResumeLayout(False)
    Me.ToolStrip1.PerformLayout()
    Me.SplitContainer1.Panel1.ResumeLayout(False)
    Me.SplitContainer1.Panel1.PerformLayout()
    Me.SplitContainer1.Panel2.ResumeLayout(False)
    CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
    Me.SplitContainer1.ResumeLayout(False)
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub
  Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
  Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
  Friend WithEvents btnLoad As System.Windows.Forms.ToolStripButton
  Friend WithEvents btnSave As System.Windows.Forms.ToolStripButton
  Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
  Friend WithEvents btnOveralay As System.Windows.Forms.ToolStripButton
  Friend WithEvents btnNew As System.Windows.Forms.ToolStripButton
  Friend WithEvents btnRemoveOverlayImage As System.Windows.Forms.ToolStripButton
  Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
  Friend WithEvents DrawingModeList As System.Windows.Forms.ToolStripComboBox
  Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
  Friend WithEvents PropertyGrid1 As System.Windows.Forms.PropertyGrid
  Friend WithEvents btnSaveAs As System.Windows.Forms.ToolStripButton
End Class
