' Dialog that lets the user either take an entry from a list or choose to pick points in the
' drawing. The answer comes back through choice, and cancelling sets exitThere and errMsg instead.
' The pick box and the list's enabled state are restored from, and saved to, the
' ShowSelectWithOption setting.
Imports System.Windows.Forms
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.DatabaseServices
Imports System.Drawing

Public Class SelectWithOption


    Private Sub SelectWithOption_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Font = New Font(familyName:="SegoeUI", emSize:=8.0F)
        ' The setting stores the inverse of the pick box, so True means the list was in use last
        ' time.
        PickCheckBox.Checked = Not My.Settings.ShowSelectWithOption
        ArrayListBox.Enabled = My.Settings.ShowSelectWithOption
        ArrayListBox.SetSelected(0, True)
    End Sub


    Private Sub PickCheckBox_CheckedChanged(sender As Object, e As EventArgs) Handles PickCheckBox.CheckedChanged
        If PickCheckBox.Checked Then
            ArrayListBox.Enabled = False
        Else
            ArrayListBox.Enabled = True
        End If

    End Sub

    Private Sub ArrayListBox_DoubleClick(sender As Object, e As EventArgs) Handles ArrayListBox.DoubleClick
        choice = ArrayListBox.SelectedItem.ToString
        Me.Close()

    End Sub


    Private Sub OKButton_Click(sender As Object, e As EventArgs) Handles OKButton.Click
        If PickCheckBox.Checked = False Then
            choice = ArrayListBox.Text
        Else
            ' A fixed marker returned in place of a list entry.
            choice = "#PICK_POINTS_IN_DRAWING"
        End If
        My.Settings.ShowSelectWithOption = Not PickCheckBox.Checked
        My.Settings.Save()

        Me.Close()

    End Sub


    Private Sub AbortButton_Click(sender As Object, e As EventArgs) Handles AbortButton.Click
        ' Marks the run as cancelled, with a message saying the user aborted it.
        exitThere = True
        errMsg = "Операция прервана пользователем. "
        Me.Close()

        Return

    End Sub


End Class
