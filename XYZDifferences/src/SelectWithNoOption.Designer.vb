<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class SelectWithNoOption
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
        Me.ArrayListBox = New System.Windows.Forms.ListBox()
        Me.OKButton = New System.Windows.Forms.Button()
        Me.AbortButton = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'ArrayListBox
        '
        Me.ArrayListBox.FormattingEnabled = True
        Me.ArrayListBox.Location = New System.Drawing.Point(14, 13)
        Me.ArrayListBox.Name = "ArrayListBox"
        Me.ArrayListBox.Size = New System.Drawing.Size(257, 212)
        Me.ArrayListBox.Sorted = True
        Me.ArrayListBox.TabIndex = 0
        '
        'OKButton
        '
        Me.OKButton.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.OKButton.Location = New System.Drawing.Point(49, 242)
        Me.OKButton.Name = "OKButton"
        Me.OKButton.Size = New System.Drawing.Size(75, 23)
        Me.OKButton.TabIndex = 1
        Me.OKButton.Text = "ОК"
        Me.OKButton.UseVisualStyleBackColor = True
        '
        'AbortButton
        '
        Me.AbortButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.AbortButton.Location = New System.Drawing.Point(160, 242)
        Me.AbortButton.Name = "AbortButton"
        Me.AbortButton.Size = New System.Drawing.Size(75, 23)
        Me.AbortButton.TabIndex = 2
        Me.AbortButton.Text = "Отмена"
        Me.AbortButton.UseVisualStyleBackColor = True
        '
        'SelectWithNoOption
        '
        Me.AcceptButton = Me.OKButton
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.AbortButton
        Me.ClientSize = New System.Drawing.Size(284, 278)
        Me.ControlBox = False
        Me.Controls.Add(Me.AbortButton)
        Me.Controls.Add(Me.OKButton)
        Me.Controls.Add(Me.ArrayListBox)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "SelectWithNoOption"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "SelectWithNoOption"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ArrayListBox As System.Windows.Forms.ListBox
    Friend WithEvents OKButton As System.Windows.Forms.Button
    Friend WithEvents AbortButton As System.Windows.Forms.Button
End Class
