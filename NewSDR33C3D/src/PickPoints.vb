Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput

Partial Public Class Commands

    ''' <summary> Выбор точек COGO в чертеже и сохранение их в файл. </summary>
    Sub PickPoints()
        Dim opt As New PromptSelectionOptions()
        opt.MessageForAdding = vbNewLine & "Выберите точки COGO: "
        ' The filter admits only entities whose DXF start name is AECC_COGO_POINT, so every id
        ' read below can be cast to CogoPoint.
        Dim filter As New SelectionFilter(New TypedValue() {New TypedValue(DxfCode.Start, "AECC_COGO_POINT")})
        Dim res As PromptSelectionResult = ed.GetSelection(opt, filter)
        Select Case res.Status
            Case PromptStatus.OK
            Case PromptStatus.Cancel
                ed.WriteMessage(vbNewLine & "Операция прервана пользователем. ")
                Return
            ' Any status other than OK or Cancel, such as an empty or failed selection, ends the
            ' method with this message.
            Case Else
                ed.WriteMessage(vbNewLine & "Точки COGO не выбраны. ")
                Return
        End Select

        ' Номера выбранных точек.
        Dim ptNumbers As New List(Of UInteger)
        Using trans As Transaction = db.TransactionManager.StartTransaction
            For Each id As ObjectId In res.Value.GetObjectIds()
                Dim pt As Autodesk.Civil.DatabaseServices.CogoPoint = trans.GetObject(id, OpenMode.ForRead)
                ' Only the point numbers are kept, in the order of the selection set, and the
                ' points are opened for read only.
                ptNumbers.Add(pt.PointNumber)
            Next
            trans.Commit()
        End Using

        SavePointsToFile(ptNumbers)
    End Sub

End Class
