''' <summary>
''' List dialog of GetSelection: the user picks one layer, point group or surface. OK or a
''' double-click sets choice; Cancel sets exitThere and errMsg.
''' </summary>
Public Class SelectWithNoOption

    Private Sub SelectWithNoOption_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Font = New Font(familyName:="SegoeUI", emSize:=8.0F)
        If ArrayListBox.Items.Count > 0 Then ArrayListBox.SetSelected(0, True)
    End Sub

    Private Sub ArrayListBox_DoubleClick(sender As Object, e As EventArgs) Handles ArrayListBox.DoubleClick
        choice = ArrayListBox.SelectedItem.ToString
        Me.Close()
    End Sub

    Private Sub OKButton_Click(sender As Object, e As EventArgs) Handles OKButton.Click
        choice = ArrayListBox.Text
        Me.Close()
    End Sub

    Private Sub AbortButton_Click(sender As Object, e As EventArgs) Handles AbortButton.Click
        exitThere = True
        errMsg = "Операция прервана пользователем. "
        Me.Close()
    End Sub

End Class
