' Helpers that prepare the drawing for the program's work: they make sure a layer exists and is
' usable, copy a block and a dimension style in from DWG files in the Extensions folder beside the
' assembly, and refresh Civil 3D point groups. The layer, block and dimension-style helpers each
' open and commit their own transaction, so they do not depend on each other and can be called in
' any order. The layer helper works on the active document, while the block and dimension-style
' helpers use the database held in XYZDifferences.db. Those two report failure through a Boolean
' result and a message instead of throwing.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Windows.Data
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.Civil.ApplicationServices


Public Class Infrastructure


    '===============================================================================================
    '-----------------------------------------------
    '   контроль наличия в текущем чертеже слоя
    '-----------------------------------------------
    Public Shared Sub LayerControl(layerName As String)
        Dim doc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        ' There is no exception handling here, so any failure goes to the caller, and the
        ' uncommitted transaction is rolled back when the Using block disposes it.
        Using trans As Transaction = db.TransactionManager.StartTransaction
            Dim layerTbl As LayerTable = trans.GetObject(db.LayerTableId, OpenMode.ForRead)
            Dim layerRecord As LayerTableRecord
            If layerTbl.Has(layerName) = False Then
                layerRecord = New LayerTableRecord
                layerRecord.Name = layerName
                ' The table was opened for read, so it must be upgraded before Add. The new record
                ' is then registered with the transaction so that it is written on commit.
                layerTbl.UpgradeOpen()
                layerTbl.Add(layerRecord)
                trans.AddNewlyCreatedDBObject(layerRecord, True)
            Else
                ' An existing layer is made usable by unlocking, thawing and switching it on, and
                ' its other properties are kept.
                layerRecord = trans.GetObject(layerTbl.Item(layerName), OpenMode.ForWrite)
                layerRecord.IsLocked = False
                layerRecord.IsFrozen = False
                layerRecord.IsOff = False
            End If
            trans.Commit()
        End Using
    End Sub

    '===============================================================================================
    '-----------------------------------------------------
    '   контроль наличия в текущем чертеже блока
    '-----------------------------------------------------
    Public Shared Function BlockControl(blockFile As String, blockName As String, ByRef msg As String) As Boolean

        Try
            Using trans As Transaction = XYZDifferences.db.TransactionManager.StartTransaction
                Dim bt As BlockTable = trans.GetObject(XYZDifferences.db.BlockTableId, OpenMode.ForRead)
                ' Only a missing block is loaded. An existing definition with the same name is
                ' left as it is, even if it differs from the file.
                If bt.Has(blockName) = False Then
                    ' An empty database without default content is needed as the target for
                    ' ReadDwgFile, and it is disposed when the Using block ends.
                    Using blocksDb As New Database(False, False)
                        Dim blockPath As String = My.Application.Info.DirectoryPath & "\Extensions\" & blockFile
                        blocksDb.ReadDwgFile(blockPath, FileOpenMode.OpenForReadAndReadShare, True, Nothing)

                        ' The whole file database is inserted into the drawing under the name
                        ' blockName.
                        XYZDifferences.db.Insert(blockName, blocksDb, False)
                    End Using
                End If
                trans.Commit()
            End Using

            Return True
        Catch ex As Exception
            ' Any failure lands here, such as a missing or unreadable file. Because msg is written
            ' only on failure, the caller's value is unchanged on success.
            msg = "Сбой загрузки блока в активный чертёж. "
            Return False
        End Try
    End Function


    '===============================================================================================
    '--------------------------------------------------------------
    '   контроль наличия в текущем чертеже размерного стиля
    '--------------------------------------------------------------
    Public Shared Function DimensionStyleControl(dimFile As String, dimName As String, ByRef msg As String) As Boolean
        Try
            Using trans As Transaction = XYZDifferences.db.TransactionManager.StartTransaction
                Dim dt As DimStyleTable = trans.GetObject(XYZDifferences.db.DimStyleTableId, OpenMode.ForRead)
                ' This follows the same pattern as BlockControl: the file is read only when no
                ' dimension style named dimName exists, and then the whole file database is
                ' inserted under that name.
                If dt.Has(dimName) = False Then
                    Using dimStyleDb As New Database(False, False)
                        Dim dimsPath As String = My.Application.Info.DirectoryPath & "\Extensions\" & dimFile
                        dimStyleDb.ReadDwgFile(dimsPath, FileOpenMode.OpenForReadAndReadShare, True, Nothing)

                        XYZDifferences.db.Insert(dimName, dimStyleDb, False)
                    End Using
                End If
                trans.Commit()
            End Using

            Return True
        Catch ex As Exception
            ' The failure text goes back through msg, and the caller decides whether to show it.
            msg = "Сбой загрузки размерного стиля в активный чертёж. "
            Return False
        End Try
    End Function

    '===============================================================================================
    '---------------------------------------------------------------
    '  обновление всех существующих в ACAD групп точек C3D
    '---------------------------------------------------------------
    Public Shared Sub UpdateExistPointGroups()
        ' This relies on the Civil 3D API and the active Civil document, and asks every point
        ' group in that document to update itself.
        CivilApplication.ActiveDocument.PointGroups.UpdateAllPointGroups()
    End Sub



End Class
