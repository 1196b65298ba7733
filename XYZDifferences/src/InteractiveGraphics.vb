' Creates annotation entities in model space and lets the user drag them into place with a live
' preview. The two DrawAndDragZDifference overloads add a single height-difference text, and the
' second one also rotates it. DrawAndDragVertDifferences builds two arrow polylines and two
' centred texts around a base point and slides them along a baseline. Each method opens a
' transaction, adds its entities, makes them the implied selection and passes that selection to
' ed.Drag with a sampler callback, then moves, erases or commits them by prompt status. The
' callbacks read shared fields the caller sets before the drag, and VertDiffsDragCallback writes
' endPt for the caller to read afterwards.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

''' <summary>
''' All members are Shared, so the drag state lives in shared fields rather than in instances.
''' </summary>
Public Class InteractiveGraphics
    ''' <summary>
    ''' Adds one text reading zSign followed by zDiff near designPt and lets the user drag it.
    ''' Returns True once the text is placed and committed. On cancel it returns False with msg set
    ''' to a user-abort message, and nothing is committed.
    ''' </summary>
    Public Shared Function DrawAndDragZDifference(ByVal designPt As Point3d, ByVal layer As String, ByVal zDiff As String, ByVal zSign As String, _
                        ByVal zColor As Integer, ByVal scale As Double, ByRef msg As String) As Boolean
        ' Returning from inside this Using block disposes the transaction without Commit, which
        ' rolls back every entity added in it; only the final Commit keeps the text.
        Using trans As Transaction = db.TransactionManager.StartTransaction()
            Dim bt As BlockTable = trans.GetObject(db.BlockTableId, OpenMode.ForRead)
            ' Model space is opened for write because the new text is appended to it.
            Dim btr As BlockTableRecord = trans.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForWrite)

            Dim objectIds() As ObjectId = Nothing
            Dim previousSelection As ObjectId() = Nothing

            'add diff text
            Dim zDiffText As New DBText
            With zDiffText
                ' Z is forced to 0 and the point is mapped by the UCS matrix below, so designPt's
                ' X and Y are read as UCS coordinates.
                .Position = New Point3d(designPt.X, designPt.Y, 0)
                ' Text height grows linearly with scale, e.g. scale 2.5 gives a height of 2.5
                ' drawing units.
                .Height = 1 * scale
                .TextString = zSign + zDiff
                .ColorIndex = zColor
                .HorizontalMode = TextHorizontalMode.TextLeft
                .VerticalMode = TextVerticalMode.TextBase
                .Layer = layer
                ' The text is built in UCS terms above and moved into world coordinates here
                ' before it is appended, so its Position afterwards is a WCS point.
                .TransformBy(ed.CurrentUserCoordinateSystem)
            End With
            btr.AppendEntity(zDiffText)
            ' Registering the new object with the transaction lets it be committed or rolled back
            ' with everything else in it.
            trans.AddNewlyCreatedDBObject(zDiffText, True)
            objectIds.Add(zDiffText.ObjectId)

            'set implied selection
            ed.SetImpliedSelection(objectIds)

            'collect implied selection
            Dim resultSet = ed.SelectImplied().Value
            ' The entities are reopened for write by ObjectId so the OK and Cancel branches can
            ' transform or erase them directly, while resultSet is what the drag prompt previews.
            Dim objectsList As New List(Of Autodesk.AutoCAD.DatabaseServices.Entity)
            Dim ent As Entity
            For Each objID In objectIds
                ent = trans.GetObject(objID, OpenMode.ForWrite)
                objectsList.Add(ent)
            Next

            'set the start point
            startPt = zDiffText.Position

            'get prompt options
            Dim dragSel As Autodesk.AutoCAD.EditorInput.PromptDragOptions = New Autodesk.AutoCAD.EditorInput.PromptDragOptions(resultSet, vbCrLf & "Укажите точку вставки текста отклонения по высоте: ", AddressOf ZDifferenceDragCallback)
            ' With AllowNone off, pressing Enter without a point is not accepted as an answer.
            dragSel.AllowNone = False

            'drag entities
            Dim dragResult As Autodesk.AutoCAD.EditorInput.PromptPointResult = ed.Drag(dragSel)
            Dim entToDrag As Entity

            'process the drag result
            If dragResult.Status = PromptStatus.OK Then
                ' The final move mirrors the callback: a displacement from startPt to the picked
                ' point mapped through the UCS. Example: startPt (10,5,0) with the world UCS and a
                ' pick at (14,8,0) gives a displacement of (4,3,0).
                Dim displaceMatrix3d As Matrix3d = Matrix3d.Displacement(startPt.GetVectorTo(dragResult.Value.TransformBy(ed.CurrentUserCoordinateSystem)))
                For Each entToDrag In objectsList
                    entToDrag.TransformBy(displaceMatrix3d)
                Next
            ElseIf dragResult.Status = PromptStatus.Cancel Then
                ' Cancel erases the text. Any status other than OK or Cancel skips both branches,
                ' leaving the text at its created position and committing it.
                For Each entToDrag In objectsList
                    entToDrag.Erase()
                Next
                'restore previous selection
                ed.SetImpliedSelection(previousSelection)
                ' The message goes back through msg for the caller to show.
                msg = "Операция прервана пользователем. "
                Return False
            End If

            'restore previous selection
            ed.SetImpliedSelection(previousSelection)
            ' Reached for OK and for any status not handled above.
            trans.Commit()
        End Using
        Return True
    End Function

    ''' <summary>
    ''' Same flow as the overload above, but the text is also rotated by zAngle, which
    ''' DBText.Rotation reads in radians.
    ''' </summary>
    Public Shared Function DrawAndDragZDifference(ByVal designPt As Point3d, ByVal layer As String, ByVal zDiff As String, ByVal zSign As String, _
                    ByVal zColor As Integer, ByVal zAngle As Double, ByVal scale As Double, ByRef msg As String) As Boolean
        Using trans As Transaction = db.TransactionManager.StartTransaction()
            Dim bt As BlockTable = trans.GetObject(db.BlockTableId, OpenMode.ForRead)
            Dim btr As BlockTableRecord = trans.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForWrite)

            Dim objectIds() As ObjectId = Nothing
            Dim previousSelection As ObjectId() = Nothing

            'add diff text
            Dim zDiffText As New DBText
            With zDiffText
                .Position = New Point3d(designPt.X, designPt.Y, 0)
                .Height = 1 * scale
                .TextString = zSign + zDiff
                .ColorIndex = zColor
                .HorizontalMode = TextHorizontalMode.TextLeft
                .VerticalMode = TextVerticalMode.TextBase
                ' Rotation is set before TransformBy so the UCS transform turns the already
                ' rotated text as a whole.
                .Rotation = zAngle
                .Layer = layer
                .TransformBy(ed.CurrentUserCoordinateSystem)
            End With
            btr.AppendEntity(zDiffText)
            trans.AddNewlyCreatedDBObject(zDiffText, True)
            objectIds.Add(zDiffText.ObjectId)

            'set implied selection
            ed.SetImpliedSelection(objectIds)

            'collect implied selection
            Dim resultSet = ed.SelectImplied().Value
            Dim objectsList As New List(Of Autodesk.AutoCAD.DatabaseServices.Entity)
            Dim ent As Entity
            For Each objID In objectIds
                ent = trans.GetObject(objID, OpenMode.ForWrite)
                objectsList.Add(ent)
            Next

            'set the start point
            startPt = zDiffText.Position

            'get prompt options
            Dim dragSel As Autodesk.AutoCAD.EditorInput.PromptDragOptions = New Autodesk.AutoCAD.EditorInput.PromptDragOptions(resultSet, vbCrLf & "Укажите точку вставки текста отклонения по высоте: ", AddressOf ZDifferenceDragCallback)
            dragSel.AllowNone = False

            'drag entities
            Dim dragResult As Autodesk.AutoCAD.EditorInput.PromptPointResult = ed.Drag(dragSel)
            Dim entToDrag As Entity

            'process the drag result
            If dragResult.Status = PromptStatus.OK Then
                ' Uses the same displacement as the callback, so the committed position matches
                ' the last preview.
                Dim displaceMatrix3d As Matrix3d = Matrix3d.Displacement(startPt.GetVectorTo(dragResult.Value.TransformBy(ed.CurrentUserCoordinateSystem)))
                For Each entToDrag In objectsList
                    entToDrag.TransformBy(displaceMatrix3d)
                Next
            ElseIf dragResult.Status = PromptStatus.Cancel Then
                ' Cancel branch: erase the text and report the abort; the early return leaves the
                ' transaction uncommitted.
                For Each entToDrag In objectsList
                    entToDrag.Erase()
                Next
                'restore previous selection
                ed.SetImpliedSelection(previousSelection)
                msg = "Операция прервана пользователем. "
                Return False
            End If

            'restore the original selection
            ed.SetImpliedSelection(previousSelection)

            trans.Commit()
        End Using
        Return True
    End Function

    ''' <summary>
    ''' Draws two arrow polylines and two value texts around the midpoint of upperOPt and lowerOPt,
    ''' then lets the user slide the group along the line through aPt and bPt. Each arrow and text
    ''' is turned to the direction from its O point to its P point. drawSide, together with the side
    ''' Calculations.GetPointSide reports for each P point, picks one of four mirrored layouts.
    ''' Returns True after a picked or default position is committed, and False with msg set on
    ''' cancel.
    ''' </summary>
    Public Shared Function DrawAndDragVertDifferences(ByVal aPt As Point3d, ByVal bPt As Point3d, ByVal upperPPt As Point3d, ByRef upperOPt As Point3d, _
                        ByVal lowerPPt As Point3d, ByRef lowerOPt As Point3d, ByVal layer As String, ByVal drawSide As SByte, _
                        ByVal upperDiff As String, ByVal upperColor As Integer, ByVal lowerDiff As String, ByVal lowerColor As Integer, ByVal offset As Double, ByVal scale As Double, ByRef msg As String) As Boolean

        'remember the baseline points
        baselineAPt = aPt
        ' The baseline ends go into shared fields because VertDiffsDragCallback has no other way
        ' to reach them during the drag.
        baselineBPt = bPt

        Dim upperPt As New Point2d(upperPPt.X, upperPPt.Y)
        Dim upperBasePt As New Point2d(upperOPt.X, upperOPt.Y)
        Dim lowerPt As New Point2d(lowerPPt.X, lowerPPt.Y)
        Dim lowerBasePt As New Point2d(lowerOPt.X, lowerOPt.Y)
        ' Both arrows share this base point, the XY midpoint of the two O points; e.g. upper O
        ' (10,4) and lower O (10,0) give (10,2,0).
        Dim basePt As New Point3d((upperBasePt.X + lowerBasePt.X) / 2, (upperBasePt.Y + lowerBasePt.Y) / 2, 0)

        Dim objectIds() As ObjectId = Nothing
        Dim previousSelection() As ObjectId = Nothing

        Using trans As Transaction = db.TransactionManager.StartTransaction()
            Dim bt As BlockTable = trans.GetObject(db.BlockTableId, OpenMode.ForRead)
            Dim btr As BlockTableRecord = trans.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForWrite)

            'upperside
            Dim sideUpper As SByte = Calculations.GetPointSide(aPt, bPt, upperPPt)
            Dim sideLower As SByte = Calculations.GetPointSide(aPt, bPt, lowerPPt)
            Dim arrowLine As New Polyline
            Dim perpendVector As Vector3d
            With arrowLine
                If sideUpper <> drawSide Then
                    If drawSide > 0 Then
                        ' Vertices sit at local X offsets 0, scale and 2*scale beyond offset,
                        ' 0.3*scale above basePt. The first segment widens from 0 to 0.4*scale, so
                        ' the arrow tip is the vertex nearest basePt. Example: basePt (10,2),
                        ' scale 1 and offset 0.5 give (9.5,2.3), (8.5,2.3) and (7.5,2.3).
                        .AddVertexAt(0, New Point2d(basePt.X - offset, basePt.Y + 0.3 * scale), 0, 0, 0.4 * scale)
                        .AddVertexAt(1, New Point2d(basePt.X - scale - offset, basePt.Y + 0.3 * scale), 0, 0, 0)
                        .AddVertexAt(2, New Point2d(basePt.X - 2 * scale - offset, basePt.Y + 0.3 * scale), 0, 0, 0)
                    Else
                        .AddVertexAt(0, New Point2d(basePt.X - offset, basePt.Y - 0.3 * scale), 0, 0, 0.4 * scale)
                        .AddVertexAt(1, New Point2d(basePt.X - scale - offset, basePt.Y - 0.3 * scale), 0, 0, 0)
                        .AddVertexAt(2, New Point2d(basePt.X - 2 * scale - offset, basePt.Y - 0.3 * scale), 0, 0, 0)
                    End If
                Else
                    If drawSide > 0 Then
                        ' Mirrored layout on the positive X side. Here the second segment narrows
                        ' from 0.4*scale to 0, so the tip is the far vertex at 2*scale plus
                        ' offset.
                        .AddVertexAt(0, New Point2d(basePt.X + offset, basePt.Y - 0.3 * scale), 0, 0, 0)
                        .AddVertexAt(1, New Point2d(basePt.X + scale + offset, basePt.Y - 0.3 * scale), 0, 0.4 * scale, 0)
                        .AddVertexAt(2, New Point2d(basePt.X + 2 * scale + offset, basePt.Y - 0.3 * scale), 0, 0, 0)
                    Else
                        .AddVertexAt(0, New Point2d(basePt.X + offset, basePt.Y + 0.3 * scale), 0, 0, 0)
                        .AddVertexAt(1, New Point2d(basePt.X + scale + offset, basePt.Y + 0.3 * scale), 0, 0.4 * scale, 0)
                        .AddVertexAt(2, New Point2d(basePt.X + 2 * scale + offset, basePt.Y + 0.3 * scale), 0, 0, 0)
                    End If
                End If
                .Layer = layer
                .ColorIndex = upperColor
                ' perpendVector points along world Z as (0,0,100), so the rotation below turns the
                ' arrow within the XY plane around basePt.
                perpendVector = basePt.GetVectorTo(New Point3d(basePt.X, basePt.Y, basePt.Z + 100))
                ' The arrow is built along local X and then rotated by the angle of the vector
                ' from upperBasePt to upperPt, measured from the X axis. For example, a vector
                ' (0,3) gives π/2 and turns the arrow to run along Y.
                .TransformBy(Matrix3d.Rotation(upperBasePt.GetVectorTo(upperPt).Angle, perpendVector, basePt))
                'transform to UCS
                .TransformBy(ed.CurrentUserCoordinateSystem)
            End With
            btr.AppendEntity(arrowLine)
            trans.AddNewlyCreatedDBObject(arrowLine, True)
            objectIds.Add(arrowLine.ObjectId)

            Dim arrowLineLow As New Polyline
            With arrowLineLow
                ' The lower arrow follows the same scheme with the Y sides swapped relative to the
                ' upper arrow, so the two sit on opposite sides of basePt.
                If sideLower <> drawSide Then
                    If drawSide > 0 Then
                        .AddVertexAt(0, New Point2d(basePt.X - offset, basePt.Y - 0.3 * scale), 0, 0, 0.4 * scale)
                        .AddVertexAt(1, New Point2d(basePt.X - scale - offset, basePt.Y - 0.3 * scale), 0, 0, 0)
                        .AddVertexAt(2, New Point2d(basePt.X - 2 * scale - offset, basePt.Y - 0.3 * scale), 0, 0, 0)
                    Else
                        .AddVertexAt(0, New Point2d(basePt.X - offset, basePt.Y + 0.3 * scale), 0, 0, 0.4 * scale)
                        .AddVertexAt(1, New Point2d(basePt.X - scale - offset, basePt.Y + 0.3 * scale), 0, 0, 0)
                        .AddVertexAt(2, New Point2d(basePt.X - 2 * scale - offset, basePt.Y + 0.3 * scale), 0, 0, 0)
                    End If
                Else
                    If drawSide > 0 Then
                        .AddVertexAt(0, New Point2d(basePt.X + offset, basePt.Y + 0.3 * scale), 0, 0, 0)
                        .AddVertexAt(1, New Point2d(basePt.X + scale + offset, basePt.Y + 0.3 * scale), 0, 0.4 * scale, 0)
                        .AddVertexAt(2, New Point2d(basePt.X + 2 * scale + offset, basePt.Y + 0.3 * scale), 0, 0, 0)
                    Else
                        .AddVertexAt(0, New Point2d(basePt.X + offset, basePt.Y - 0.3 * scale), 0, 0, 0)
                        .AddVertexAt(1, New Point2d(basePt.X + scale + offset, basePt.Y - 0.3 * scale), 0, 0.4 * scale, 0)
                        .AddVertexAt(2, New Point2d(basePt.X + 2 * scale + offset, basePt.Y - 0.3 * scale), 0, 0, 0)
                    End If
                End If
                .Layer = layer
                .ColorIndex = lowerColor
                perpendVector = basePt.GetVectorTo(New Point3d(basePt.X, basePt.Y, basePt.Z + 100))
                ' Rotated by the lower pair's direction about basePt, around the same Z-axis
                ' vector.
                .TransformBy(Matrix3d.Rotation(lowerBasePt.GetVectorTo(lowerPt).Angle, perpendVector, basePt))
                'transform to UCS
                .TransformBy(ed.CurrentUserCoordinateSystem)
            End With
            btr.AppendEntity(arrowLineLow)
            trans.AddNewlyCreatedDBObject(arrowLineLow, True)
            objectIds.Add(arrowLineLow.ObjectId)

            ' A throwaway text at the origin with left/baseline alignment is used only to measure
            ' the string. Because it starts at X=0, Bounds' MaxPoint.X gives its width at this
            ' height.
            Dim upperDiffText As New DBText
            With upperDiffText
                .Normal = Vector3d.ZAxis
                .Position = Point3d.Origin
                .TextString = upperDiff
                .Height = scale
                .HorizontalMode = TextHorizontalMode.TextLeft
                .VerticalMode = TextVerticalMode.TextBase
                .Layer = layer
            End With
            ' The text is added to the database so its Bounds can be read, and it is erased right
            ' after.
            btr.AppendEntity(upperDiffText)
            trans.AddNewlyCreatedDBObject(upperDiffText, True)

            'get the extent
            Dim extentsUpper = upperDiffText.Bounds
            Dim widthUpper = extentsUpper.Value.MaxPoint.X
            'remove from the database
            Dim e = DirectCast(trans.GetObject(upperDiffText.ObjectId, OpenMode.ForWrite), Entity)
            ' Erased within the same transaction, so the measuring text does not remain in the
            ' drawing.
            e.Erase()

            'add text
            Dim textInsPt As Point3d
            Dim upperBorderText As New DBText
            ' The text goes on the same Y side as its arrow, 1.3*scale from basePt. Strings
            ' narrower than 1.5*scale get a fixed X of scale beyond offset; wider ones move out by
            ' half of width plus 0.5*scale. Example with scale 2 and offset 0: width 2.5 is below
            ' 3, so X = basePt.X - 2, while width 5 gives X = basePt.X - 3.
            If sideUpper <> drawSide Then
                If drawSide > 0 Then
                    If widthUpper < 1.5 * scale Then
                        textInsPt = New Point3d(basePt.X - scale - offset, basePt.Y + (scale + 0.3 * scale), 0)
                    Else
                        textInsPt = New Point3d(basePt.X - (widthUpper + 0.5 * scale) / 2 - offset, basePt.Y + (scale + 0.3 * scale), 0)
                    End If
                Else
                    If widthUpper < 1.5 * scale Then
                        textInsPt = New Point3d(basePt.X - scale - offset, basePt.Y - (scale + 0.3 * scale), 0)
                    Else
                        textInsPt = New Point3d(basePt.X - (widthUpper + 0.5 * scale) / 2 - offset, basePt.Y - (scale + 0.3 * scale), 0)
                    End If
                End If
            Else
                If drawSide > 0 Then
                    If widthUpper < 1.5 * scale Then
                        textInsPt = New Point3d(basePt.X + scale + offset, basePt.Y - (scale + 0.3 * scale), 0)
                    Else
                        textInsPt = New Point3d(basePt.X + (widthUpper + 0.5 * scale) / 2 + offset, basePt.Y - (scale + 0.3 * scale), 0)
                    End If
                Else
                    If widthUpper < 1.5 * scale Then
                        textInsPt = New Point3d(basePt.X + scale + offset, basePt.Y + (scale + 0.3 * scale), 0)
                    Else
                        textInsPt = New Point3d(basePt.X + (widthUpper + 0.5 * scale) / 2 + offset, basePt.Y + (scale + 0.3 * scale), 0)
                    End If
                End If
            End If
            With upperBorderText
                ' Database defaults are applied first so the properties set below override them.
                .SetDatabaseDefaults(db)
                .Position = textInsPt
                .Height = scale
                .TextString = upperDiff
                ' With centre/middle alignment, AlignmentPoint is the anchor, and AdjustAlignment
                ' recomputes Position from it once the text is in the database.
                .HorizontalMode = TextHorizontalMode.TextCenter
                .VerticalMode = TextVerticalMode.TextVerticalMid
                .AlignmentPoint = textInsPt
                .Layer = layer
                .ColorIndex = upperColor
                ' Same rotation about basePt as the upper arrow, so the text turns together with
                ' it.
                .TransformBy(Matrix3d.Rotation(upperBasePt.GetVectorTo(upperPt).Angle, perpendVector, basePt))
                ' When GetPointSide reports 1 for the upper point, the text is turned a further
                ' 180 degrees.
                If sideUpper = 1 Then
                    .Rotation += Math.PI
                End If
                'transform to UCS
                .TransformBy(ed.CurrentUserCoordinateSystem)
            End With
            btr.AppendEntity(upperBorderText)
            trans.AddNewlyCreatedDBObject(upperBorderText, True)
            ' Called only after AppendEntity, since it uses the database to recompute Position
            ' from AlignmentPoint; the drag later moves the adjusted text.
            upperBorderText.AdjustAlignment(db)
            objectIds.Add(upperBorderText.ObjectId)

            ' The lower value is measured the same way as the upper one.
            Dim lowerDiffText As New DBText
            With lowerDiffText
                .Normal = Vector3d.ZAxis
                .Position = Point3d.Origin
                .TextString = lowerDiff
                .Height = scale
                .HorizontalMode = TextHorizontalMode.TextLeft
                .VerticalMode = TextVerticalMode.TextBase
                .Layer = layer
            End With
            btr.AppendEntity(lowerDiffText)
            trans.AddNewlyCreatedDBObject(lowerDiffText, True)

            'get the extent
            Dim extents = lowerDiffText.Bounds
            Dim width = extents.Value.MaxPoint.X
            'remove from the database
            e = DirectCast(trans.GetObject(lowerDiffText.ObjectId, OpenMode.ForWrite), Entity)
            e.Erase()

            'add text
            Dim textLowerInsPt As Point3d
            Dim lowerBorderText As New DBText
            ' Lower text placement uses the same width rule, with its Y side following the lower
            ' arrow; e.g. scale 1 puts it 1.3 units from basePt.
            If sideLower <> drawSide Then
                If drawSide > 0 Then
                    If width < 1.5 * scale Then
                        textLowerInsPt = New Point3d(basePt.X - scale - offset, basePt.Y - (scale + 0.3 * scale), 0)
                    Else
                        textLowerInsPt = New Point3d(basePt.X - (width + 0.5 * scale) / 2 - offset, basePt.Y - (scale + 0.3 * scale), 0)
                    End If
                Else
                    If width < 1.5 * scale Then
                        textLowerInsPt = New Point3d(basePt.X - scale - offset, basePt.Y + (scale + 0.3 * scale), 0)
                    Else
                        textLowerInsPt = New Point3d(basePt.X - (width + 0.5 * scale) / 2 - offset, basePt.Y + (scale + 0.3 * scale), 0)
                    End If
                End If
            Else
                If drawSide > 0 Then
                    If width < 1.5 * scale Then
                        textLowerInsPt = New Point3d(basePt.X + scale + offset, basePt.Y + (scale + 0.3 * scale), 0)
                    Else
                        textLowerInsPt = New Point3d(basePt.X + (width + 0.5 * scale) / 2 + offset, basePt.Y + (scale + 0.3 * scale), 0)
                    End If
                Else
                    If width < 1.5 * scale Then
                        textLowerInsPt = New Point3d(basePt.X + scale + offset, basePt.Y - (scale + 0.3 * scale), 0)
                    Else
                        textLowerInsPt = New Point3d(basePt.X + (width + 0.5 * scale) / 2 + offset, basePt.Y - (scale + 0.3 * scale), 0)
                    End If
                End If
            End If
            With lowerBorderText
                .SetDatabaseDefaults(db)
                .Position = textLowerInsPt
                .Height = scale
                .TextString = lowerDiff
                .HorizontalMode = TextHorizontalMode.TextCenter
                .VerticalMode = TextVerticalMode.TextVerticalMid
                .AlignmentPoint = textLowerInsPt
                .Layer = layer
                .ColorIndex = lowerColor
                ' perpendVector still holds the Z-axis vector set for the lower arrow.
                .TransformBy(Matrix3d.Rotation(lowerBasePt.GetVectorTo(lowerPt).Angle, perpendVector, basePt))
                If sideLower = 1 Then
                    .Rotation += Math.PI
                End If
                'transform to UCS
                .TransformBy(ed.CurrentUserCoordinateSystem)
            End With
            btr.AppendEntity(lowerBorderText)
            trans.AddNewlyCreatedDBObject(lowerBorderText, True)
            ' Recomputes the lower text's Position now that it is in the database, as for the
            ' upper text.
            lowerBorderText.AdjustAlignment(db)
            objectIds.Add(lowerBorderText.ObjectId)

            'set implied selection
            ed.SetImpliedSelection(objectIds)

            'collect implied selection
            Dim resultSet = ed.SelectImplied().Value
            ' Unlike the single-text methods, this list is filled from the ObjectIds in the
            ' implied selection result.
            Dim objectsList As New List(Of Autodesk.AutoCAD.DatabaseServices.Entity)
            Dim ent As Autodesk.AutoCAD.DatabaseServices.Entity
            For Each objID In resultSet.GetObjectIds()
                ent = trans.GetObject(objID, OpenMode.ForWrite)
                objectsList.Add(ent)
            Next

            'remember the application point
            startPt = basePt

            'get prompt options
            Dim dragSel = New Autodesk.AutoCAD.EditorInput.PromptDragOptions(resultSet, vbCrLf & "Укажите точку вставки стрелок и текста, или ", New Autodesk.AutoCAD.EditorInput.DragCallback(AddressOf VertDiffsDragCallback))
            dragSel.AllowNone = False
            dragSel.AppendKeywordsToMessage = True
            ' A keyword answer returns PromptStatus.Keyword, handled below; "Default" is also set
            ' as the default keyword.
            dragSel.Keywords.Add("Default")
            dragSel.Keywords.Default = "Default"

            'drag entities
            Dim dragResult = ed.Drag(dragSel)

            Select Case dragResult.Status
                Case PromptStatus.OK
                    ' The OK branch uses endPt, the last point VertDiffsDragCallback stored,
                    ' rather than dragResult.Value, so the committed move matches the constrained
                    ' preview.
                    Dim displaceVector As Vector3d = startPt.GetVectorTo(endPt)
                    Dim displaceMatrix3d As Matrix3d = Matrix3d.Displacement(displaceVector.TransformBy(ed.CurrentUserCoordinateSystem))
                    For Each entToDrag In objectsList
                        entToDrag.TransformBy(displaceMatrix3d)
                    Next

                Case PromptStatus.Keyword
                    ' The Default keyword moves the group to the midpoint of aPt and bPt, e.g. aPt
                    ' (0,0) and bPt (20,10) give (10,5,0), with the displacement from basePt
                    ' mapped through the UCS.
                    Dim defaultPt As New Point3d(((aPt.X + bPt.X) / 2), ((aPt.Y + bPt.Y) / 2), 0)
                    Dim displaceVector As Vector3d = startPt.GetVectorTo(defaultPt)
                    Dim displaceMatrix3d As Matrix3d = Matrix3d.Displacement(displaceVector.TransformBy(ed.CurrentUserCoordinateSystem))
                    For Each entToDrag In objectsList
                        entToDrag.TransformBy(displaceMatrix3d)
                    Next

                ' Cancel erases all four entities and returns False; the uncommitted transaction
                ' is then disposed.
                Case PromptStatus.Cancel
                    For Each entToDrag In objectsList
                        entToDrag.Erase()
                    Next
                    'restore the original selection
                    ed.SetImpliedSelection(previousSelection)
                    msg = "Операция прервана пользователем. "
                    Return False
            End Select

            'restore the original selection
            ed.SetImpliedSelection(previousSelection)
            ' Reached for OK, Keyword and any status not listed in the Select Case.
            trans.Commit()
        End Using
        Return True
    End Function

#Region "z difference text"
    ''' <summary>
    ''' Preview sampler for the single text. It returns NoChange while the cursor sits on startPt;
    ''' otherwise it returns a displacement from startPt to the cursor, mapped through the UCS,
    ''' which ed.Drag applies to the selected text.
    ''' </summary>
    Private Shared Function ZDifferenceDragCallback(ByVal mousePosition As Point3d, ByRef newPositionMatrix As Matrix3d) As SamplerStatus
        If mousePosition.IsEqualTo(startPt) Then
            Return SamplerStatus.NoChange
        Else
            newPositionMatrix = Matrix3d.Displacement(startPt.GetVectorTo(mousePosition.TransformBy(ed.CurrentUserCoordinateSystem)))
            Return SamplerStatus.OK
        End If
    End Function

    ''' <summary>
    ''' Drag origin shared by both callbacks; each DrawAndDrag method sets it before calling
    ''' ed.Drag.
    ''' </summary>
    Private Shared startPt As Point3d
#End Region

#Region "arrows and text"
    ''' <summary>
    ''' Preview sampler for the arrows and texts. The cursor is replaced by the point
    ''' Calculations.GetBaseOfPerpendicular derives from the baseline ends and the cursor, so the
    ''' group moves only as that point changes. NoChange is returned when that point equals startPt.
    ''' </summary>
    Private Shared Function VertDiffsDragCallback(ByVal mousePosition As Point3d, ByRef newPositionMatrix As Matrix3d) As SamplerStatus
        If Calculations.GetBaseOfPerpendicular(baselineAPt, baselineBPt, mousePosition).IsEqualTo(startPt) Then
            Return SamplerStatus.NoChange
        Else
            ' endPt is rewritten on each changed sample and read by the OK branch after the drag
            ' ends.
            endPt = Calculations.GetBaseOfPerpendicular(baselineAPt, baselineBPt, mousePosition)
            newPositionMatrix = Matrix3d.Displacement(startPt.GetVectorTo(endPt).TransformBy(ed.CurrentUserCoordinateSystem))
            Return SamplerStatus.OK
        End If
    End Function

    ''' <summary>
    ''' Holds the constrained point from the most recent changed drag sample.
    ''' </summary>
    Private Shared endPt As Point3d
    ''' <summary>
    ''' Baseline ends, set at the start of DrawAndDragVertDifferences and read by
    ''' VertDiffsDragCallback.
    ''' </summary>
    Private Shared baselineAPt As Point3d
    Private Shared baselineBPt As Point3d
#End Region

End Class
