Imports System.Windows.Forms
Imports System.Drawing

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SelectWithOption
    Inherits System.Windows.Forms.Form

    'Форма переопределяет dispose для очистки списка компонентов.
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

    'Является обязательной для конструктора форм Windows Forms
    Private components As System.ComponentModel.IContainer

    'Примечание: следующая процедура является обязательной для конструктора форм Windows Forms
    'Для ее изменения используйте конструктор форм Windows Form.  
    'Не изменяйте ее в редакторе исходного кода.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ArrayListBox = New System.Windows.Forms.ListBox()
        Me.OKButton = New System.Windows.Forms.Button()
        Me.AbortButton = New System.Windows.Forms.Button()
        Me.PickCheckBox = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'ArrayListBox
        '
        Me.ArrayListBox.FormattingEnabled = True
        Me.ArrayListBox.Location = New System.Drawing.Point(14, 13)
        Me.ArrayListBox.Name = "ArrayListBox"
        Me.ArrayListBox.Size = New System.Drawing.Size(257, 186)
        Me.ArrayListBox.Sorted = True
        Me.ArrayListBox.TabIndex = 0
        '
        'OKButton
        '
        Me.OKButton.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.OKButton.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.OKButton.Location = New System.Drawing.Point(49, 242)
        Me.OKButton.Name = "OKButton"
        Me.OKButton.Size = New System.Drawing.Size(75, 23)
        Me.OKButton.TabIndex = 2
        Me.OKButton.Text = "ОК"
        Me.OKButton.UseVisualStyleBackColor = True
        '
        'AbortButton
        '
        Me.AbortButton.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.AbortButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.AbortButton.Location = New System.Drawing.Point(160, 242)
        Me.AbortButton.Name = "AbortButton"
        Me.AbortButton.Size = New System.Drawing.Size(75, 23)
        Me.AbortButton.TabIndex = 3
        Me.AbortButton.Text = "Отмена"
        Me.AbortButton.UseVisualStyleBackColor = True
        '
        'PickCheckBox
        '
        Me.PickCheckBox.AutoSize = True
        Me.PickCheckBox.Location = New System.Drawing.Point(13, 213)
        Me.PickCheckBox.Name = "PickCheckBox"
        Me.PickCheckBox.Size = New System.Drawing.Size(237, 17)
        Me.PickCheckBox.TabIndex = 1
        Me.PickCheckBox.Text = "Указывать точки в пространстве модели" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        Me.PickCheckBox.UseVisualStyleBackColor = True
        '
        'SelectWithOption
        '
        Me.AcceptButton = Me.OKButton
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.CancelButton = Me.AbortButton
        Me.ClientSize = New System.Drawing.Size(284, 278)
        Me.ControlBox = False
        Me.Controls.Add(Me.PickCheckBox)
        Me.Controls.Add(Me.AbortButton)
        Me.Controls.Add(Me.OKButton)
        Me.Controls.Add(Me.ArrayListBox)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(400, 400)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(250, 250)
        Me.Name = "SelectWithOption"
        Me.Padding = New System.Windows.Forms.Padding(10)
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "SelectWithOption"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ArrayListBox As System.Windows.Forms.ListBox
    Friend WithEvents OKButton As System.Windows.Forms.Button
    Friend WithEvents AbortButton As System.Windows.Forms.Button
    Friend WithEvents PickCheckBox As System.Windows.Forms.CheckBox
End Class
