<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CommandsAndSettings
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(CommandsAndSettings))
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.ButtonStrip = New System.Windows.Forms.ToolStrip()
        Me.CustomXYZDropDownButton = New System.Windows.Forms.ToolStripDropDownButton()
        Me.CustomXYZ = New System.Windows.Forms.ToolStripMenuItem()
        Me.CustomXY = New System.Windows.Forms.ToolStripMenuItem()
        Me.CustomZ = New System.Windows.Forms.ToolStripMenuItem()
        Me.AutoXYZDropDownButton = New System.Windows.Forms.ToolStripDropDownButton()
        Me.AutoXYZ = New System.Windows.Forms.ToolStripMenuItem()
        Me.AutoXY = New System.Windows.Forms.ToolStripMenuItem()
        Me.AutoZ = New System.Windows.Forms.ToolStripMenuItem()
        Me.CustomPerpZDropDownButton = New System.Windows.Forms.ToolStripDropDownButton()
        Me.CustomPerpZ = New System.Windows.Forms.ToolStripMenuItem()
        Me.CustomPerp = New System.Windows.Forms.ToolStripMenuItem()
        Me.AutoPerpZDropDownButton = New System.Windows.Forms.ToolStripDropDownButton()
        Me.AutoPerpZ = New System.Windows.Forms.ToolStripMenuItem()
        Me.AutoPerp = New System.Windows.Forms.ToolStripMenuItem()
        Me.VertButton = New System.Windows.Forms.ToolStripButton()
        Me.DimButton = New System.Windows.Forms.ToolStripButton()
        Me.FlatButton = New System.Windows.Forms.ToolStripButton()
        Me.TINButton = New System.Windows.Forms.ToolStripButton()
        Me.paramDataGridView = New System.Windows.Forms.DataGridView()
        Me.Param = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Value = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ButtonStrip.SuspendLayout()
        CType(Me.paramDataGridView, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ButtonStrip
        '
        Me.ButtonStrip.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtonStrip.AutoSize = False
        Me.ButtonStrip.BackColor = System.Drawing.SystemColors.Control
        Me.ButtonStrip.Dock = System.Windows.Forms.DockStyle.None
        Me.ButtonStrip.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.ButtonStrip.GripMargin = New System.Windows.Forms.Padding(0)
        Me.ButtonStrip.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.ButtonStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CustomXYZDropDownButton, Me.AutoXYZDropDownButton, Me.CustomPerpZDropDownButton, Me.AutoPerpZDropDownButton, Me.VertButton, Me.DimButton, Me.FlatButton, Me.TINButton})
        Me.ButtonStrip.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.HorizontalStackWithOverflow
        Me.ButtonStrip.Location = New System.Drawing.Point(7, 7)
        Me.ButtonStrip.Margin = New System.Windows.Forms.Padding(6, 6, 6, 3)
        Me.ButtonStrip.Name = "ButtonStrip"
        Me.ButtonStrip.Padding = New System.Windows.Forms.Padding(0)
        Me.ButtonStrip.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        Me.ButtonStrip.Size = New System.Drawing.Size(270, 25)
        Me.ButtonStrip.TabIndex = 1
        '
        'CustomXYZDropDownButton
        '
        Me.CustomXYZDropDownButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.CustomXYZDropDownButton.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CustomXYZ, Me.CustomXY, Me.CustomZ})
        Me.CustomXYZDropDownButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.CustomXYZDropDownButton.Image = CType(resources.GetObject("CustomXYZDropDownButton.Image"), System.Drawing.Image)
        Me.CustomXYZDropDownButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.CustomXYZDropDownButton.Margin = New System.Windows.Forms.Padding(0, 2, 4, 2)
        Me.CustomXYZDropDownButton.Name = "CustomXYZDropDownButton"
        Me.CustomXYZDropDownButton.Size = New System.Drawing.Size(29, 21)
        '
        'CustomXYZ
        '
        Me.CustomXYZ.Image = CType(resources.GetObject("CustomXYZ.Image"), System.Drawing.Image)
        Me.CustomXYZ.Name = "CustomXYZ"
        Me.CustomXYZ.Size = New System.Drawing.Size(229, 22)
        Me.CustomXYZ.Text = "Вручную - В плане и по высоте"
        '
        'CustomXY
        '
        Me.CustomXY.Image = CType(resources.GetObject("CustomXY.Image"), System.Drawing.Image)
        Me.CustomXY.Name = "CustomXY"
        Me.CustomXY.Size = New System.Drawing.Size(229, 22)
        Me.CustomXY.Text = "Вручную - В плане"
        '
        'CustomZ
        '
        Me.CustomZ.Image = CType(resources.GetObject("CustomZ.Image"), System.Drawing.Image)
        Me.CustomZ.Name = "CustomZ"
        Me.CustomZ.Size = New System.Drawing.Size(229, 22)
        Me.CustomZ.Text = "Вручную - По высоте"
        '
        'AutoXYZDropDownButton
        '
        Me.AutoXYZDropDownButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.AutoXYZDropDownButton.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AutoXYZ, Me.AutoXY, Me.AutoZ})
        Me.AutoXYZDropDownButton.Image = CType(resources.GetObject("AutoXYZDropDownButton.Image"), System.Drawing.Image)
        Me.AutoXYZDropDownButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.AutoXYZDropDownButton.Margin = New System.Windows.Forms.Padding(0, 2, 4, 2)
        Me.AutoXYZDropDownButton.Name = "AutoXYZDropDownButton"
        Me.AutoXYZDropDownButton.Size = New System.Drawing.Size(29, 21)
        '
        'AutoXYZ
        '
        Me.AutoXYZ.Image = CType(resources.GetObject("AutoXYZ.Image"), System.Drawing.Image)
        Me.AutoXYZ.Name = "AutoXYZ"
        Me.AutoXYZ.Size = New System.Drawing.Size(265, 22)
        Me.AutoXYZ.Text = "Автоматически - В плане и по высоте"
        '
        'AutoXY
        '
        Me.AutoXY.Image = CType(resources.GetObject("AutoXY.Image"), System.Drawing.Image)
        Me.AutoXY.Name = "AutoXY"
        Me.AutoXY.Size = New System.Drawing.Size(265, 22)
        Me.AutoXY.Text = "Автоматически - В плане"
        '
        'AutoZ
        '
        Me.AutoZ.Image = CType(resources.GetObject("AutoZ.Image"), System.Drawing.Image)
        Me.AutoZ.Name = "AutoZ"
        Me.AutoZ.Size = New System.Drawing.Size(265, 22)
        Me.AutoZ.Text = "Автоматически - По высоте"
        '
        'CustomPerpZDropDownButton
        '
        Me.CustomPerpZDropDownButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.CustomPerpZDropDownButton.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CustomPerpZ, Me.CustomPerp})
        Me.CustomPerpZDropDownButton.Image = CType(resources.GetObject("CustomPerpZDropDownButton.Image"), System.Drawing.Image)
        Me.CustomPerpZDropDownButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.CustomPerpZDropDownButton.Margin = New System.Windows.Forms.Padding(0, 2, 4, 2)
        Me.CustomPerpZDropDownButton.Name = "CustomPerpZDropDownButton"
        Me.CustomPerpZDropDownButton.Size = New System.Drawing.Size(29, 21)
        '
        'CustomPerpZ
        '
        Me.CustomPerpZ.Image = CType(resources.GetObject("CustomPerpZ.Image"), System.Drawing.Image)
        Me.CustomPerpZ.Name = "CustomPerpZ"
        Me.CustomPerpZ.Size = New System.Drawing.Size(243, 22)
        Me.CustomPerpZ.Text = "Вручную - От прямой и по высоте"
        '
        'CustomPerp
        '
        Me.CustomPerp.Image = CType(resources.GetObject("CustomPerp.Image"), System.Drawing.Image)
        Me.CustomPerp.Name = "CustomPerp"
        Me.CustomPerp.Size = New System.Drawing.Size(243, 22)
        Me.CustomPerp.Text = "Вручную - От прямой"
        '
        'AutoPerpZDropDownButton
        '
        Me.AutoPerpZDropDownButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.AutoPerpZDropDownButton.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AutoPerpZ, Me.AutoPerp})
        Me.AutoPerpZDropDownButton.Image = CType(resources.GetObject("AutoPerpZDropDownButton.Image"), System.Drawing.Image)
        Me.AutoPerpZDropDownButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.AutoPerpZDropDownButton.Margin = New System.Windows.Forms.Padding(0, 2, 4, 2)
        Me.AutoPerpZDropDownButton.Name = "AutoPerpZDropDownButton"
        Me.AutoPerpZDropDownButton.Size = New System.Drawing.Size(29, 21)
        '
        'AutoPerpZ
        '
        Me.AutoPerpZ.Image = CType(resources.GetObject("AutoPerpZ.Image"), System.Drawing.Image)
        Me.AutoPerpZ.Name = "AutoPerpZ"
        Me.AutoPerpZ.Size = New System.Drawing.Size(279, 22)
        Me.AutoPerpZ.Text = "Автоматически - От прямой и по высоте"
        '
        'AutoPerp
        '
        Me.AutoPerp.Image = CType(resources.GetObject("AutoPerp.Image"), System.Drawing.Image)
        Me.AutoPerp.Name = "AutoPerp"
        Me.AutoPerp.Size = New System.Drawing.Size(279, 22)
        Me.AutoPerp.Text = "Автоматически - От прямой"
        '
        'VertButton
        '
        Me.VertButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.VertButton.Image = CType(resources.GetObject("VertButton.Image"), System.Drawing.Image)
        Me.VertButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.VertButton.Margin = New System.Windows.Forms.Padding(0, 2, 4, 2)
        Me.VertButton.Name = "VertButton"
        Me.VertButton.Size = New System.Drawing.Size(23, 21)
        '
        'DimButton
        '
        Me.DimButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.DimButton.Image = CType(resources.GetObject("DimButton.Image"), System.Drawing.Image)
        Me.DimButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.DimButton.Margin = New System.Windows.Forms.Padding(0, 2, 4, 2)
        Me.DimButton.Name = "DimButton"
        Me.DimButton.Size = New System.Drawing.Size(23, 21)
        '
        'FlatButton
        '
        Me.FlatButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.FlatButton.Image = CType(resources.GetObject("FlatButton.Image"), System.Drawing.Image)
        Me.FlatButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.FlatButton.Margin = New System.Windows.Forms.Padding(0, 2, 4, 2)
        Me.FlatButton.Name = "FlatButton"
        Me.FlatButton.Size = New System.Drawing.Size(23, 21)
        '
        'TINButton
        '
        Me.TINButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.TINButton.Image = CType(resources.GetObject("TINButton.Image"), System.Drawing.Image)
        Me.TINButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.TINButton.Margin = New System.Windows.Forms.Padding(0, 2, 4, 2)
        Me.TINButton.Name = "TINButton"
        Me.TINButton.Size = New System.Drawing.Size(23, 21)
        '
        'paramDataGridView
        '
        Me.paramDataGridView.AllowUserToAddRows = False
        Me.paramDataGridView.AllowUserToDeleteRows = False
        Me.paramDataGridView.AllowUserToResizeColumns = False
        Me.paramDataGridView.AllowUserToResizeRows = False
        Me.paramDataGridView.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.paramDataGridView.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.paramDataGridView.BackgroundColor = System.Drawing.SystemColors.Window
        Me.paramDataGridView.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.paramDataGridView.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.Disable
        Me.paramDataGridView.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        Me.paramDataGridView.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.paramDataGridView.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Param, Me.Value})
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Info
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle2.NullValue = "0"
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.paramDataGridView.DefaultCellStyle = DataGridViewCellStyle2
        Me.paramDataGridView.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.paramDataGridView.Location = New System.Drawing.Point(2, 36)
        Me.paramDataGridView.Margin = New System.Windows.Forms.Padding(1)
        Me.paramDataGridView.MaximumSize = New System.Drawing.Size(400, 500)
        Me.paramDataGridView.MultiSelect = False
        Me.paramDataGridView.Name = "paramDataGridView"
        Me.paramDataGridView.RowHeadersVisible = False
        Me.paramDataGridView.RowHeadersWidth = 22
        Me.paramDataGridView.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        Me.paramDataGridView.ScrollBars = System.Windows.Forms.ScrollBars.None
        Me.paramDataGridView.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.CellSelect
        Me.paramDataGridView.Size = New System.Drawing.Size(280, 223)
        Me.paramDataGridView.TabIndex = 2
        '
        'Param
        '
        Me.Param.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.Param.HeaderText = "Параметр"
        Me.Param.Name = "Param"
        Me.Param.ReadOnly = True
        Me.Param.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Param.Width = 64
        '
        'Value
        '
        DataGridViewCellStyle1.Format = "0.000"
        DataGridViewCellStyle1.NullValue = "0.000"
        Me.Value.DefaultCellStyle = DataGridViewCellStyle1
        Me.Value.HeaderText = "Значение"
        Me.Value.MaxInputLength = 16
        Me.Value.Name = "Value"
        Me.Value.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'CommandsAndSettings
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.ClientSize = New System.Drawing.Size(284, 261)
        Me.Controls.Add(Me.paramDataGridView)
        Me.Controls.Add(Me.ButtonStrip)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.DataBindings.Add(New System.Windows.Forms.Binding("Location", My.MySettings.Default, "FormLocation", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Location = My.MySettings.Default.FormLocation
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(400, 600)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(250, 200)
        Me.Name = "CommandsAndSettings"
        Me.Padding = New System.Windows.Forms.Padding(1)
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "XYZDifferences 8"
        Me.ButtonStrip.ResumeLayout(False)
        Me.ButtonStrip.PerformLayout()
        CType(Me.paramDataGridView, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ButtonStrip As System.Windows.Forms.ToolStrip
    Friend WithEvents CustomXYZDropDownButton As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents CustomXYZ As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CustomXY As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CustomZ As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AutoXYZDropDownButton As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents AutoXYZ As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AutoXY As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AutoZ As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CustomPerpZDropDownButton As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents CustomPerpZ As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CustomPerp As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents VertButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents paramDataGridView As System.Windows.Forms.DataGridView
    Friend WithEvents Param As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Value As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents FlatButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents DimButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents TINButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents AutoPerpZDropDownButton As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents AutoPerpZ As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AutoPerp As System.Windows.Forms.ToolStripMenuItem
End Class
