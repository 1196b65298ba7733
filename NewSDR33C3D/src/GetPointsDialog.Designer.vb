<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class GetPointsDialog
    Inherits System.Windows.Forms.Form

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

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.FromGroupRadioButton = New System.Windows.Forms.RadioButton()
        Me.GroupNamesComboBox = New System.Windows.Forms.ComboBox()
        Me.AllRadioButton = New System.Windows.Forms.RadioButton()
        Me.FromSelectionRadioButton = New System.Windows.Forms.RadioButton()
        Me.OKButton = New System.Windows.Forms.Button()
        Me.AbortButton = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'FromGroupRadioButton
        '
        Me.FromGroupRadioButton.AutoSize = True
        Me.FromGroupRadioButton.Checked = True
        Me.FromGroupRadioButton.Location = New System.Drawing.Point(12, 12)
        Me.FromGroupRadioButton.Name = "FromGroupRadioButton"
        Me.FromGroupRadioButton.TabIndex = 0
        Me.FromGroupRadioButton.TabStop = True
        Me.FromGroupRadioButton.Text = "Группа точек:"
        '
        'GroupNamesComboBox
        '
        Me.GroupNamesComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.GroupNamesComboBox.Location = New System.Drawing.Point(30, 36)
        Me.GroupNamesComboBox.Name = "GroupNamesComboBox"
        Me.GroupNamesComboBox.Size = New System.Drawing.Size(240, 21)
        Me.GroupNamesComboBox.TabIndex = 1
        '
        'AllRadioButton
        '
        Me.AllRadioButton.AutoSize = True
        Me.AllRadioButton.Location = New System.Drawing.Point(12, 68)
        Me.AllRadioButton.Name = "AllRadioButton"
        Me.AllRadioButton.TabIndex = 2
        Me.AllRadioButton.Text = "Все точки"
        '
        'FromSelectionRadioButton
        '
        Me.FromSelectionRadioButton.AutoSize = True
        Me.FromSelectionRadioButton.Location = New System.Drawing.Point(12, 92)
        Me.FromSelectionRadioButton.Name = "FromSelectionRadioButton"
        Me.FromSelectionRadioButton.TabIndex = 3
        Me.FromSelectionRadioButton.Text = "Указать точки в чертеже"
        '
        'OKButton
        '
        Me.OKButton.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.OKButton.Location = New System.Drawing.Point(49, 128)
        Me.OKButton.Name = "OKButton"
        Me.OKButton.Size = New System.Drawing.Size(75, 23)
        Me.OKButton.TabIndex = 4
        Me.OKButton.Text = "ОК"
        '
        'AbortButton
        '
        Me.AbortButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.AbortButton.Location = New System.Drawing.Point(160, 128)
        Me.AbortButton.Name = "AbortButton"
        Me.AbortButton.Size = New System.Drawing.Size(75, 23)
        Me.AbortButton.TabIndex = 5
        Me.AbortButton.Text = "Отмена"
        '
        'GetPointsDialog
        '
        Me.AcceptButton = Me.OKButton
        Me.CancelButton = Me.AbortButton
        Me.ClientSize = New System.Drawing.Size(284, 165)
        Me.Controls.Add(Me.FromGroupRadioButton)
        Me.Controls.Add(Me.GroupNamesComboBox)
        Me.Controls.Add(Me.AllRadioButton)
        Me.Controls.Add(Me.FromSelectionRadioButton)
        Me.Controls.Add(Me.OKButton)
        Me.Controls.Add(Me.AbortButton)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "GetPointsDialog"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Экспорт точек SDR33"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents FromGroupRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents GroupNamesComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents AllRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents FromSelectionRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents OKButton As System.Windows.Forms.Button
    Friend WithEvents AbortButton As System.Windows.Forms.Button
End Class
