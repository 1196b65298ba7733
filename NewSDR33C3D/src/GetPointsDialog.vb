''' <summary>
''' Диалог выбора точек для выгрузки: группа точек, все точки или точки, указанные в чертеже.
''' OK sets Commands.ptGroupName (a group, or the all-points group for All) or Commands.getCustom;
''' Cancel sets Commands.exitThere.
''' </summary>
Public Class GetPointsDialog

    ''' <summary> The chosen way of export. </summary>
    Friend ReadOnly Property ExportType As Commands.ExportType
        Get
            If AllRadioButton.Checked Then Return Commands.ExportType.All
            If FromSelectionRadioButton.Checked Then Return Commands.ExportType.FromSelection
            Return Commands.ExportType.FromGroup
        End Get
    End Property

    Private Sub GetPointsDialog_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        GroupNamesComboBox.Items.AddRange(Commands.ptGroupNames)
        If GroupNamesComboBox.Items.Count > 0 Then GroupNamesComboBox.SelectedIndex = 0
    End Sub

    Private Sub FromGroupRadioButton_CheckedChanged(sender As Object, e As EventArgs) Handles FromGroupRadioButton.CheckedChanged
        GroupNamesComboBox.Enabled = FromGroupRadioButton.Checked
    End Sub

    Private Sub OKButton_Click(sender As Object, e As EventArgs) Handles OKButton.Click
        Select Case ExportType
            Case Commands.ExportType.FromGroup
                Commands.ptGroupName = GroupNamesComboBox.Text
            Case Commands.ExportType.All
                Commands.ptGroupName = Commands.allPtsGrName
            Case Commands.ExportType.FromSelection
                Commands.getCustom = True
        End Select
        Me.Close()
    End Sub

    Private Sub AbortButton_Click(sender As Object, e As EventArgs) Handles AbortButton.Click
        Commands.exitThere = True
        Me.Close()
    End Sub

End Class
