' Draws deviation annotations into model space. These are arrows and text labels showing how far a
' point lies from a reference along X and Y, across a line A–B, or in Z. Each public method opens
' its own transaction, opens the model-space record for write, appends new entities and commits.
' Labels are sized by first adding a throwaway left-justified text at the origin, reading its
' right extent as the rendered width, and erasing it. Geometry is built in the plane at Z 0 and
' then mapped by the CurrentUserCoordinateSystem matrix read from ed, so input points act as UCS
' coordinates.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports System.Math
Imports Autodesk.AutoCAD.ApplicationServices.Application
Imports Autodesk.AutoCAD.Runtime

Public Class Graphics
    ''' <summary>
    ''' Draws two arrows from designPt, one along X in direction xSign and one along Y in direction
    ''' ySign. Each starts offset away from the point and is 2*scale long, with its text placed
    ''' beside it on the side away from the other arrow. A sign of 0 collapses that arrow onto
    ''' designPt.
    ''' </summary>
    Public Shared Sub DrawPlaneDifferences(designPt As Point3d _
                                           , layer As String _
                                           , xDiff As String _
                                           , xSign As SByte _
                                           , xColor As Integer _
                                           , yDiff As String _
                                           , ySign As SByte _
                                           , yColor As Integer _
                                           , offset As Double _
                                           , scale As Double)
        ' Nothing is kept unless Commit at the end is reached; an exception inside the Using
        ' discards every entity added by this call.
        Using transaction As Transaction = db.TransactionManager.StartTransaction
            Dim blockTable As BlockTable = _
                transaction.GetObject(db.BlockTableId, OpenMode.ForRead)
            Dim blockTableRecord As BlockTableRecord = _
                transaction.GetObject(blockTable(BlockTableRecord.ModelSpace), OpenMode.ForWrite)

            Dim eraseEntity As Entity

            'X deviation
            Dim polyline As Polyline = New Polyline
            With polyline
                ' Vertices run outward from designPt: the start at offset, the middle at
                ' offset+scale and the tip at offset+2*scale, all times xSign. Only the middle
                ' vertex has a width, tapering from 0.4*scale to 0 over the last segment, which
                ' forms the arrowhead at the tip.
                .AddVertexAt(0, New Point2d(designPt.X + xSign * offset, designPt.Y), 0, 0, 0)
                .AddVertexAt(1, New Point2d(designPt.X + xSign * scale + xSign * offset, designPt.Y), 0, 0.4 * scale, 0)
                .AddVertexAt(2, New Point2d(designPt.X + xSign * 2 * scale + xSign * offset, designPt.Y), 0, 0, 0)
                ' The vertices are given in UCS terms, so this transform has to come after all
                ' AddVertexAt calls to move the finished arrow into world coordinates.
                .TransformBy(ed.CurrentUserCoordinateSystem)
                .Layer = layer
                .ColorIndex = xColor
            End With
            blockTableRecord.AppendEntity(polyline)
            transaction.AddNewlyCreatedDBObject(polyline, True)

            ' Measuring text only: it sits at the origin with left/base justification, so the X of
            ' its bounding box's MaxPoint approximates the width of xDiff at this height.
            Dim dbText As DBText = New DBText
            With dbText
                .Normal = Vector3d.ZAxis
                .Position = Point3d.Origin
                .TextString = xDiff
                .Height = 1 * scale
                .HorizontalMode = TextHorizontalMode.TextLeft
                .VerticalMode = TextVerticalMode.TextBase
                .Layer = layer
            End With
            ' Appended before its Bounds is read, then erased right after, so it does not remain
            ' in the committed drawing.
            blockTableRecord.AppendEntity(dbText)
            transaction.AddNewlyCreatedDBObject(dbText, True)

            Dim extRight = dbText.Bounds.Value.MaxPoint.X
            eraseEntity = transaction.GetObject(dbText.ObjectId, OpenMode.ForWrite)
            eraseEntity.Erase()

            Dim dbTextR As DBText = New DBText
            Dim textPosition As Point3d
            ' Labels narrower than 1.5*scale are centred on the arrow's midpoint, offset+scale
            ' out; wider ones are centred at (width+0.5*scale)/2 so they reach further out.
            ' Example: scale 1 and width 3 give a centre 1.75 beyond offset, spanning about 0.25
            ' to 3.25. The label drops one scale unit against ySign, away from the Y arrow.
            If extRight < 1.5 * scale Then
                textPosition = New Point3d(designPt.X + xSign * 1 * scale + xSign * offset, _
                                            designPt.Y - ySign * 1 * scale, 0)
            Else
                textPosition = New Point3d(designPt.X + xSign * ((extRight + 0.5 * scale) / 2) + xSign * offset, designPt.Y - ySign * 1 * scale, 0)
            End If
            With dbTextR
                .Position = textPosition
                .Height = 1 * scale
                .TextString = xDiff
                .ColorIndex = xColor
                ' With centre/middle justification the AlignmentPoint is the anchor, so it gets
                ' the same point as Position before the UCS transform moves both.
                .HorizontalMode = TextHorizontalMode.TextCenter
                .VerticalMode = TextVerticalMode.TextVerticalMid
                .AlignmentPoint = textPosition
                .TransformBy(ed.CurrentUserCoordinateSystem)
                .Layer = layer
            End With
            blockTableRecord.AppendEntity(dbTextR)
            transaction.AddNewlyCreatedDBObject(dbTextR, True)

            'Y deviation
            polyline = New Polyline
            With polyline
                ' Same arrow shape as the X arrow, built along Y with ySign and offset.
                .AddVertexAt(0, New Point2d(designPt.X, designPt.Y + ySign * offset), 0, 0, 0)
                .AddVertexAt(1, New Point2d(designPt.X, designPt.Y + ySign * scale + ySign * offset), 0, 0.4 * scale, 0)
                .AddVertexAt(2, New Point2d(designPt.X, designPt.Y + ySign * 2 * scale + ySign * offset), 0, 0, 0)
                .TransformBy(ed.CurrentUserCoordinateSystem)
                .Layer = layer
                .ColorIndex = yColor
            End With
            blockTableRecord.AppendEntity(polyline)
            transaction.AddNewlyCreatedDBObject(polyline, True)

            dbText = New DBText
            With dbText
                .Normal = Vector3d.ZAxis
                .Position = Point3d.Origin
                .TextString = yDiff
                .Height = 1 * scale
                .HorizontalMode = TextHorizontalMode.TextLeft
                .VerticalMode = TextVerticalMode.TextBase
                .Layer = layer
            End With
            blockTableRecord.AppendEntity(dbText)
            transaction.AddNewlyCreatedDBObject(dbText, True)

            extRight = dbText.Bounds.Value.MaxPoint.X
            eraseEntity = transaction.GetObject(dbText.ObjectId, OpenMode.ForWrite)
            eraseEntity.Erase()

            dbTextR = New DBText
            If extRight < 1.5 * scale Then
                ' Mirrors the X label: shifted one scale unit against xSign so it stays clear of
                ' the X arrow, with the same short/long rule applied along Y.
                textPosition = New Point3d(designPt.X - xSign * 1 * scale, _
                                            designPt.Y + ySign * 1 * scale + ySign * offset, 0)
            Else
                textPosition = New Point3d(designPt.X - xSign * 1 * scale, designPt.Y + ySign * ((extRight + 0.5 * scale) / 2) + ySign * offset, 0)
            End If

            With dbTextR
                .Position = textPosition
                .Height = 1 * scale
                .TextString = yDiff
                .ColorIndex = yColor
                ' A quarter turn makes the Y label run parallel to the Y arrow.
                .Rotation = PI / 2
                .HorizontalMode = TextHorizontalMode.TextCenter
                .VerticalMode = TextVerticalMode.TextVerticalMid
                .AlignmentPoint = textPosition
                .TransformBy(ed.CurrentUserCoordinateSystem)
                .Layer = layer
            End With
            blockTableRecord.AppendEntity(dbTextR)
            transaction.AddNewlyCreatedDBObject(dbTextR, True)

            ' Commit keeps both arrows and both labels; the two measuring texts stay erased.
            transaction.Commit()
        End Using

    End Sub

    ''' <summary>
    ''' Draws one arrow at oPt pointing from oPt toward pPt, labelled with pDiff, for a deviation
    ''' measured across the line from aPt to bPt. Only the X and Y of the points drive the layout.
    ''' When drawSide is non-zero and pPt lies on the other side of the line, the arrow is drawn
    ''' behind oPt, pointing back at it. textAngle returns the label's rotation before the UCS
    ''' transform.
    ''' </summary>
    Public Shared Sub DrawPerpendicularDifference(aPt As Point3d _
                                                  , bPt As Point3d _
                                                  , pPt As Point3d _
                                                  , oPt As Point3d _
                                                  , layer As String _
                                                  , drawSide As SByte _
                                                  , pDiff As String _
                                                  , pColor As Integer _
                                                  , offset As Double _
                                                  , scale As Double _
                                                  , Optional ByRef textAngle As Double = Nothing)
        Using transaction As Transaction = db.TransactionManager.StartTransaction
            Dim blockTable As BlockTable = _
                    transaction.GetObject(db.BlockTableId, OpenMode.ForRead)
            Dim blockTableRecord As BlockTableRecord = _
                transaction.GetObject(blockTable(BlockTableRecord.ModelSpace), OpenMode.ForWrite)

            Dim A As New Point2d(aPt.X, aPt.Y)
            Dim B As New Point2d(bPt.X, bPt.Y)
            Dim P As New Point2d(pPt.X, pPt.Y)
            Dim O As New Point2d(oPt.X, oPt.Y)
            ' Sign of the 2D cross product of A→B and A→P: 1 when P is left of the directed line,
            ' -1 when right, 0 when on it. Example: A(0,0), B(1,0), P(0,1) gives 1*1 - 0*0 = 1.
            Dim pSign As SByte = Sign((B.X - A.X) * (P.Y - A.Y) - (B.Y - A.Y) * (P.X - A.X))

            Dim eraseEntity As Entity
            Dim vector As Vector3d
            Dim polyline As Polyline = New Polyline
            With polyline
                ' The arrow is laid along +X from O and turned toward P afterwards. drawSide 0 or
                ' a matching side puts it ahead of O with the head at the far end. A mismatching
                ' side puts it on -X behind O, where the first segment widens from 0 at the vertex
                ' nearest O to 0.4*scale, so the head still points at O and on toward P.
                Select Case drawSide
                    Case Is = 0
                        .AddVertexAt(0, New Point2d(O.X + offset, O.Y), 0, 0, 0)
                        .AddVertexAt(1, New Point2d(O.X + scale + offset, O.Y), 0, 0.4 * scale, 0)
                        .AddVertexAt(2, New Point2d(O.X + 2 * scale + offset, O.Y), 0, 0, 0)
                    Case Is <> 0
                        If pSign <> drawSide Then
                            .AddVertexAt(0, New Point2d(O.X - offset, O.Y), 0, 0, 0.4 * scale)
                            .AddVertexAt(1, New Point2d(O.X - scale - offset, O.Y), 0, 0, 0)
                            .AddVertexAt(2, New Point2d(O.X - 2 * scale - offset, O.Y), 0, 0, 0)
                        Else
                            .AddVertexAt(0, New Point2d(O.X + offset, O.Y), 0, 0, 0)
                            .AddVertexAt(1, New Point2d(O.X + scale + offset, O.Y), 0, 0.4 * scale, 0)
                            .AddVertexAt(2, New Point2d(O.X + 2 * scale + offset, O.Y), 0, 0, 0)
                        End If
                End Select

                .Layer = layer
                .ColorIndex = pColor
                ' Vertical axis through oPt, also reused below to rotate the label the same way as
                ' the arrow.
                vector = oPt.GetVectorTo(New Point3d(oPt.X, oPt.Y, oPt.Z + 100))
                ' Turns the +X-built arrow by the angle of O→P about oPt, then maps it from UCS;
                ' the rotation must come first because its angle is measured in the unrotated
                ' plane.
                .TransformBy(Matrix3d.Rotation(O.GetVectorTo(P).Angle, vector, oPt))
                .TransformBy(ed.CurrentUserCoordinateSystem)
            End With
            blockTableRecord.AppendEntity(polyline)
            transaction.AddNewlyCreatedDBObject(polyline, True)

            ' Same width measurement as for the plane labels, at height scale.
            Dim dbText As DBText = New DBText
            With dbText
                .Normal = Vector3d.ZAxis
                .Position = Point3d.Origin
                .TextString = pDiff
                .Height = scale
                .HorizontalMode = TextHorizontalMode.TextLeft
                .VerticalMode = TextVerticalMode.TextBase
                .Layer = layer
            End With
            blockTableRecord.AppendEntity(dbText)
            transaction.AddNewlyCreatedDBObject(dbText, True)
            ' Same width measurement as in DrawPlaneDifferences.
            Dim extRight = dbText.Bounds.Value.MaxPoint.X
            eraseEntity = transaction.GetObject(dbText.ObjectId, OpenMode.ForWrite)
            eraseEntity.Erase()
            Dim dbTextR As DBText = New DBText
            Dim textPosition As Point3d
            Dim angle As Double
            ' Every branch uses the angle of O→P. They differ only in whether the label centre
            ' lies on -X, behind O beside the reversed arrow, or on +X before rotation. The
            ' -scale*pSign term moves the label one scale unit off the arrow axis on a side chosen
            ' by P's side of A–B; when P is on the line, pSign is 0 and the label sits on the
            ' axis.
            If drawSide <> 0 Then
                If pSign <> drawSide Then
                    If extRight < 1.5 * scale Then
                        textPosition = New Point3d(O.X - scale - offset, O.Y - scale * pSign, 0)
                    Else
                        textPosition = New Point3d(O.X - (extRight + 0.5 * scale) / 2 - offset, O.Y - scale * pSign, 0)
                    End If
                    angle = O.GetVectorTo(P).Angle
                Else
                    If extRight < 1.5 * scale Then
                        textPosition = New Point3d(O.X + scale + offset, O.Y - scale * pSign, 0)
                    Else
                        textPosition = New Point3d(O.X + (extRight + 0.5 * scale) / 2 + offset, O.Y - scale * pSign, 0)
                    End If
                    angle = O.GetVectorTo(P).Angle
                End If
            Else
                If extRight < 1.5 * scale Then
                    textPosition = New Point3d(O.X + scale + offset, O.Y - scale * pSign, 0)
                Else
                    textPosition = New Point3d(O.X + (extRight + 0.5 * scale) / 2 + offset, O.Y - scale * pSign, 0)
                End If
                angle = O.GetVectorTo(P).Angle

            End If
            With dbTextR
                .Position = textPosition
                .Height = scale
                .TextString = pDiff
                .HorizontalMode = TextHorizontalMode.TextCenter
                .VerticalMode = TextVerticalMode.TextVerticalMid
                .AlignmentPoint = textPosition
                .Layer = layer
                .ColorIndex = pColor
                ' Rotating about the same axis and point as the arrow turns the pre-rotation
                ' offsets into along-arrow and across-arrow offsets.
                .TransformBy(Matrix3d.Rotation(angle, vector, oPt))
                ' When P is left of A–B the label gets an extra half turn, reversing its reading
                ' direction.
                If pSign = 1 Then
                    .Rotation += PI
                End If
                ' Captured before the UCS transform, so the caller gets the angle in the plane the
                ' label was laid out in.
                textAngle = .Rotation
                .TransformBy(ed.CurrentUserCoordinateSystem)
            End With

            blockTableRecord.AppendEntity(dbTextR)
            transaction.AddNewlyCreatedDBObject(dbTextR, True)

            transaction.Commit()
        End Using

    End Sub
    ''' <summary>
    ''' Places only a Z label, zSign followed by zDiff, with the same side test and along-arrow
    ''' placement as DrawPerpendicularDifference. The cross-axis shift is +scale*pSign instead, so
    ''' for the same points it lands on the opposite side of the arrow axis from that method's
    ''' label.
    ''' </summary>
    Public Shared Sub DrawPerpendicularZDifference(aPt As Point3d _
                                                  , bPt As Point3d _
                                                  , pPt As Point3d _
                                                  , oPt As Point3d _
                                                  , layer As String _
                                                  , drawSide As SByte _
                                                  , zDiff As String _
                                                  , zSign As String _
                                                  , zColor As Integer _
                                                  , offset As Double _
                                                  , scale As Double)
        Using transaction As Transaction = db.TransactionManager.StartTransaction
            Dim blockTable As BlockTable = _
                    transaction.GetObject(db.BlockTableId, OpenMode.ForRead)
            Dim blockTableRecord As BlockTableRecord = _
                transaction.GetObject(blockTable(BlockTableRecord.ModelSpace), OpenMode.ForWrite)

            Dim A As New Point2d(aPt.X, aPt.Y)
            Dim B As New Point2d(bPt.X, bPt.Y)
            Dim P As New Point2d(pPt.X, pPt.Y)
            Dim O As New Point2d(oPt.X, oPt.Y)
            Dim pSign As SByte = Sign((B.X - A.X) * (P.Y - A.Y) - (B.Y - A.Y) * (P.X - A.X))

            ' Vertical axis through oPt used to turn the label toward P.
            Dim turnVector As Vector3d = oPt.GetVectorTo(New Point3d(oPt.X, oPt.Y, oPt.Z + 100))

            Dim eraseEntity As Entity
            Dim dbText As DBText = New DBText
            With dbText
                .Normal = Vector3d.ZAxis
                .Position = Point3d.Origin
                ' The measured string is the same concatenation that is displayed, so the width
                ' includes the sign prefix.
                .TextString = zSign & zDiff
                .Height = scale
                .HorizontalMode = TextHorizontalMode.TextLeft
                .VerticalMode = TextVerticalMode.TextBase
                .Layer = layer
            End With
            blockTableRecord.AppendEntity(dbText)
            transaction.AddNewlyCreatedDBObject(dbText, True)
            Dim extRight = dbText.Bounds.Value.MaxPoint.X
            eraseEntity = transaction.GetObject(dbText.ObjectId, OpenMode.ForWrite)
            eraseEntity.Erase()
            Dim dbTextR As DBText = New DBText
            Dim textPosition As Point3d
            Dim angle As Double
            If drawSide <> 0 Then
                If pSign <> drawSide Then
                    If extRight < 1.5 * scale Then
                        textPosition = New Point3d(O.X - scale - offset, O.Y + scale * pSign, 0)
                    Else
                        textPosition = New Point3d(O.X - (extRight + 0.5 * scale) / 2 - offset, O.Y + scale * pSign, 0)
                    End If
                    angle = O.GetVectorTo(P).Angle
                Else
                    If extRight < 1.5 * scale Then
                        textPosition = New Point3d(O.X + scale + offset, O.Y + scale * pSign, 0)
                    Else
                        textPosition = New Point3d(O.X + (extRight + 0.5 * scale) / 2 + offset, O.Y + scale * pSign, 0)
                    End If
                    angle = O.GetVectorTo(P).Angle
                End If
            Else
                If extRight < 1.5 * scale Then
                    textPosition = New Point3d(O.X + scale + offset, O.Y + scale * pSign, 0)
                Else
                    textPosition = New Point3d(O.X + (extRight + 0.5 * scale) / 2 + offset, O.Y + scale * pSign, 0)
                End If
                angle = O.GetVectorTo(P).Angle
            End If
            With dbTextR
                .Position = textPosition
                .Height = scale
                .TextString = zSign & zDiff
                .HorizontalMode = TextHorizontalMode.TextCenter
                .VerticalMode = TextVerticalMode.TextVerticalMid
                .AlignmentPoint = textPosition
                .Layer = layer
                .ColorIndex = zColor
                ' Same rotation and half-turn flip as the perpendicular label, so both read in the
                ' same direction.
                .TransformBy(Matrix3d.Rotation(angle, turnVector, oPt))
                If pSign = 1 Then
                    .Rotation += PI
                End If
                .TransformBy(ed.CurrentUserCoordinateSystem)
            End With

            blockTableRecord.AppendEntity(dbTextR)
            transaction.AddNewlyCreatedDBObject(dbTextR, True)
            transaction.Commit()
        End Using

    End Sub

    ''' <summary>
    ''' Centres the Z label on pt's X and Y at Z 0, with no offset and no arrow.
    ''' </summary>
    Public Shared Sub DrawZDifference(pt As Point3d _
                                      , layer As String _
                                      , zDiff As String _
                                      , zSign As String _
                                      , zColor As Integer _
                                      , scale As Double)
        Using transaction As Transaction = db.TransactionManager.StartTransaction
            Dim blockTable As BlockTable = _
                transaction.GetObject(db.BlockTableId, OpenMode.ForRead)
            Dim blockTableRecord As BlockTableRecord = _
                transaction.GetObject(blockTable(BlockTableRecord.ModelSpace), OpenMode.ForWrite)

            'Z deviation
            Dim pointOrigin As Point3d = New Point3d(pt.X, pt.Y, 0)

            Dim dbTextR As DBText = New DBText
            With dbTextR
                .Position = pointOrigin
                .Height = 1 * scale
                .TextString = zSign & zDiff
                .ColorIndex = zColor
                .HorizontalMode = TextHorizontalMode.TextCenter
                .VerticalMode = TextVerticalMode.TextVerticalMid
                .AlignmentPoint = pointOrigin
                .Layer = layer
                .TransformBy(ed.CurrentUserCoordinateSystem)
            End With
            blockTableRecord.AppendEntity(dbTextR)
            transaction.AddNewlyCreatedDBObject(dbTextR, True)
            transaction.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Places the Z label diagonally off pt on the corner chosen by quarter. After the label is in
    ''' the database, it switches the label's justification to the corner mode that matches.
    ''' </summary>
    Public Shared Sub DrawZDifference(pt As Point3d _
                                          , layer As String _
                                          , quarter As Integer _
                                          , zDiff As String _
                                          , zSign As String _
                                          , zColor As Integer _
                                          , offset As Double _
                                          , scale As Double)
        Using transaction As Transaction = db.TransactionManager.StartTransaction
            Dim blockTable As BlockTable = _
                transaction.GetObject(db.BlockTableId, OpenMode.ForRead)
            Dim blockTableRecord As BlockTableRecord = _
                transaction.GetObject(blockTable(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
            'Z deviation

            Dim pointOrigin As Point3d

            ' Values above 3 wrap to 0. A negative quarter matches no case, leaving both signs 0,
            ' so the label lands on pt and keeps centre justification.
            If quarter > 3 Then quarter = 0
            Dim xSign As SByte
            Dim ySign As SByte
            Select Case quarter
                Case Is = 0
                    xSign = -1
                    ySign = -1
                Case Is = 1
                    xSign = 1
                    ySign = -1
                Case Is = 2
                    xSign = -1
                    ySign = 1
                Case Is = 3
                    xSign = 1
                    ySign = 1
            End Select
            Dim pointDiag As Double
            ' pointDiag is the per-axis part of a 45-degree move of length offset: offset 2 gives
            ' Sqrt(4/2) ≈ 1.414 on each axis, a diagonal distance of 2. A negative offset gives
            ' the same result as its absolute value.
            If offset = 0 Then
                pointDiag = 0
            Else
                pointDiag = Sqrt(offset ^ 2 / 2)
            End If
            ' Subtracting the signs moves the anchor away from the named quarter: quarter 0 (both
            ' -1) puts it up and right of pt, and quarter 3 (both 1) down and left.
            pointOrigin = New Point3d(pt.X - xSign * pointDiag _
                                              , pt.Y - ySign * pointDiag, 0)

            Dim dbTextR As DBText = New DBText
            With dbTextR
                .Position = pointOrigin
                .Height = 1 * scale
                .TextString = zSign & zDiff
                .ColorIndex = zColor
                .HorizontalMode = TextHorizontalMode.TextCenter
                .VerticalMode = TextVerticalMode.TextVerticalMid
                .AlignmentPoint = pointOrigin
                .Layer = layer
                .TransformBy(ed.CurrentUserCoordinateSystem)

            End With
            blockTableRecord.AppendEntity(dbTextR)
            transaction.AddNewlyCreatedDBObject(dbTextR, True)
            ' Quarter 0 gets left/base, 1 right/base, 2 left/top and 3 right/top, pairing each
            ' anchor with the text corner that faces pt.
            Select Case quarter
                Case Is = 0
                    dbTextR.HorizontalMode = Autodesk.AutoCAD.DatabaseServices.TextHorizontalMode.TextLeft
                    dbTextR.VerticalMode = Autodesk.AutoCAD.DatabaseServices.TextVerticalMode.TextBase
                Case Is = 1
                    dbTextR.HorizontalMode = Autodesk.AutoCAD.DatabaseServices.TextHorizontalMode.TextRight
                    dbTextR.VerticalMode = Autodesk.AutoCAD.DatabaseServices.TextVerticalMode.TextBase
                Case Is = 2
                    dbTextR.HorizontalMode = Autodesk.AutoCAD.DatabaseServices.TextHorizontalMode.TextLeft
                    dbTextR.VerticalMode = Autodesk.AutoCAD.DatabaseServices.TextVerticalMode.TextTop
                Case Is = 3
                    dbTextR.HorizontalMode = Autodesk.AutoCAD.DatabaseServices.TextHorizontalMode.TextRight
                    dbTextR.VerticalMode = Autodesk.AutoCAD.DatabaseServices.TextVerticalMode.TextTop
            End Select
            transaction.Commit()
        End Using
    End Sub
    ''' <summary>
    ''' Like the quarter overload but with explicit signs. The anchor moves out by offset plus the
    ''' per-axis part of half the text height taken diagonally. Example: scale 2 and offset 1 give 1
    ''' + Sqrt(1/2) ≈ 1.707 on each axis.
    ''' </summary>
    Public Shared Sub DrawZDifference(pt As Point3d _
                                          , layer As String _
                                          , xSign As SByte _
                                          , ySign As SByte _
                                          , zDiff As String _
                                          , zSign As String _
                                          , zColor As Integer _
                                          , offset As Double _
                                          , scale As Double)
        Using transaction As Transaction = db.TransactionManager.StartTransaction
            Dim blockTable As BlockTable = _
                transaction.GetObject(db.BlockTableId, OpenMode.ForRead)
            Dim blockTableRecord As BlockTableRecord = _
                transaction.GetObject(blockTable(BlockTableRecord.ModelSpace), OpenMode.ForWrite)

            'Z deviation

            Dim pointZ As Point3d = New Point3d(pt.X - xSign * (offset + Math.Sqrt(((scale / 2) ^ 2) / 2)) _
                                      , pt.Y - ySign * (offset + Math.Sqrt(((scale / 2) ^ 2) / 2)) _
                                      , 0)
            Dim dbText As DBText = New DBText
            With dbText
                .Position = pointZ
                .Height = 1 * scale
                .TextString = zSign & zDiff
                .ColorIndex = zColor
                .HorizontalMode = TextHorizontalMode.TextCenter
                .VerticalMode = TextVerticalMode.TextVerticalMid
                .AlignmentPoint = pointZ
                .Layer = layer
                .TransformBy(ed.CurrentUserCoordinateSystem)
            End With
            blockTableRecord.AppendEntity(dbText)
            transaction.AddNewlyCreatedDBObject(dbText, True)
            ' Signs other than -1 or 1 keep the centre/middle justification set above on that
            ' axis.
            If xSign = -1 Then
                dbText.HorizontalMode = TextHorizontalMode.TextLeft
            ElseIf xSign = 1 Then
                dbText.HorizontalMode = TextHorizontalMode.TextRight
            End If
            If ySign = -1 Then
                dbText.VerticalMode = TextVerticalMode.TextBase
            ElseIf ySign = 1 Then
                dbText.VerticalMode = TextVerticalMode.TextTop
            End If

            transaction.Commit()
        End Using
    End Sub
End Class
