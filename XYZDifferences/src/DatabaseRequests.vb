Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.Civil
Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.Civil.DatabaseServices



''' <summary>
''' Shared lookups against the active drawing. Each method opens and ends its own transaction,
''' and most report failure by setting msg and returning False.
''' </summary>
Public Class DatabaseRequests
    ''' <summary>
    ''' Получение ИД группы точек по названию.
    ''' </summary>
    Public Shared Function GetPointGroupIDByName(groupName As String) As ObjectId
        ' When no group has this name, the loop ends without a Return and the function gives
        ' the default (null) ObjectId, which callers test with = Nothing.
        Using tr As Transaction = db.TransactionManager.StartTransaction
            For Each Id As ObjectId In CivilApplication.ActiveDocument.PointGroups
                Dim pntGrp As PointGroup = tr.GetObject(Id, OpenMode.ForRead)
                If groupName = pntGrp.Name Then
                    Return Id
                End If
            Next
        End Using
    End Function


    ''' <summary>
    ''' Получение точек из объекта PointgGroup в чертеже.
    ''' </summary>
    ''' <param name="groupName">Название группы точек.</param>
    ''' <param name="pts">Массив точек COGO (ObjectId[]).</param>
    ''' <param name="msg">Сообщение об ошибке.</param>
    Public Shared Function GetPointsFromGroup(
                                             groupName As String,
                                             ByRef pts() As ObjectId,
                                             ByRef msg As String) As Boolean
        Using tr As Transaction = db.TransactionManager.StartTransaction
            Dim pntGrpID As ObjectId = GetPointGroupIDByName(groupName)
            ' Nothing here is the default ObjectId, i.e. no group with this name was found.
            If pntGrpID = Nothing Then
                msg = "Ошибка обращения к группе точек. "
                Return False
            End If
            
            Dim pntGrp As PointGroup = tr.GetObject(pntGrpID, OpenMode.ForRead)
            ' PointsCount = Nothing is a zero count, so an empty group is rejected before its
            ' numbers are read.
            If pntGrp.PointsCount = Nothing Then
                msg = "Отсутствуют точки в группе. "
                Return False
            End If

            ' The group yields point numbers, not object ids; each number is turned into the
            ' id of its COGO point below.
            Dim ptsNumber As UInteger() = pntGrp.GetPointNumbers()

            For Each pt In ptsNumber
                pts.Add(CivilApplication.ActiveDocument.CogoPoints.GetPointByPointNumber(pt))
            Next

            ' The 10000 limit is checked only after every id has been collected, so a larger
            ' group is read in full and then rejected.
            If pts.Count > 10000 Then
                msg = "Максимальное количество точек в группе = 10000. "
                Return False
            End If
            ed.WriteMessage("" & vbCrLf & "Точек: " & pts.Count.ToString)
        End Using
        Return True
    End Function

    ''' <summary>
    ''' Получение точек из слоя в чертеже.
    ''' </summary>
    ''' <param name="layerName">Название слоя.</param>
    ''' <param name="pts">Массив точек обычных AutoCAD (ObjectId[]).</param>
    ''' <param name="msg">Сообщение об ошибке.</param>
    Public Shared Function GetPointsFromLayer(
                                         layerName As String,
                                         ByRef pts() As ObjectId,
                                         ByRef msg As String) As Boolean
        Using tr As Transaction = db.TransactionManager.StartTransaction

            ' The filter keeps only plain POINT entities (DBPoint) on the named layer. COGO
            ' points on that layer are not selected.
            Dim f(1) As TypedValue
            f(0) = New TypedValue(DxfCode.Start, "POINT")
            f(1) = New TypedValue(DxfCode.LayerName, layerName)
            Dim filter As New SelectionFilter(f)
            ' SelectAll scans the whole drawing without prompting the user; any status other
            ' than OK, including no match, ends with False.
            Dim res As PromptSelectionResult = ed.SelectAll(filter)
            If res.Status = PromptStatus.OK Then
                pts = res.Value.GetObjectIds
            Else
                msg = "Отсутствуют точки. "
                Return False
            End If
            ' This is the same 10000 cap as for point groups.
            If pts.Count > 10000 Then
                msg = "Максимальное количество точек в слое = 10000. "
                Return False
            End If
            ed.WriteMessage("" & vbCrLf &
                            "Точек: " &
                            pts.Count.ToString &
                            ". ")
        End Using
        Return True
    End Function

    ''' <summary>
    ''' Получение координат точки COGO по ее ИД.
    ''' В ПСК.
    ''' </summary>
    ''' <param name="cogoPtID">ИД точки COGO.</param>
    Public Shared Function GetCOGOPointCoordinatesByID(cogoPtID As ObjectId) As Point3d
        Dim pt As Point3d
        Using tr As Transaction = db.TransactionManager.StartTransaction
            ' ObjectId.GetObject opens the point through the transaction started just above.
            Dim cogoPoint As CogoPoint = cogoPtID.GetObject(OpenMode.ForRead)
            pt = New Point3d(cogoPoint.Easting,
                             cogoPoint.Northing,
                             cogoPoint.Elevation)
            ' Easting, Northing and Elevation are world coordinates. The current UCS matrix
            ' maps UCS to WCS, so its inverse gives UCS values. With a UCS moved to
            ' (100,200,0) and not rotated, WCS (150,250,10) becomes (50,50,10).
            pt = pt.TransformBy(ed.CurrentUserCoordinateSystem.Inverse)
            cogoPoint.Dispose()
            tr.Commit()
        End Using
        Return pt
    End Function

    ''' <summary>
    ''' Получение координат точки DBPoint по ее ИД.
    ''' В ПСК.
    ''' </summary>
    ''' <param name="dbPtID">ИД точки DBPoint.</param>
    Public Shared Function GetDBPointCoordinatesByID(dbPtID As ObjectId) As Point3d
        Dim pt As Point3d
        Using tr As Transaction = db.TransactionManager.StartTransaction
            Dim dBPoint As DBPoint = dbPtID.GetObject(OpenMode.ForRead)
            pt = New Point3d(dBPoint.Position.X,
                             dBPoint.Position.Y,
                             dBPoint.Position.Z)
            ' Position is in WCS; it is converted to the current UCS exactly as for COGO
            ' points.
            pt = pt.TransformBy(ed.CurrentUserCoordinateSystem.Inverse)
            dBPoint.Dispose()
            tr.Commit()
        End Using
        Return pt
    End Function

    ''' <summary>
    ''' Получение имен слоев чертежа.
    ''' </summary>
    ''' <param name="layerNames">Список для записи имен слоев.</param>
    ''' <param name="msg">Сообщение об ошибке.</param>
    ''' <param name="allowOneLayer">Разрешить только один слой в списке? Например, при анализе точек
    ''' слоя ни к чему видеть в списке только один слой; а при анализе групп точек это уже разумно.</param>
    Public Shared Function LayerNamesToArray(
                                      ByRef layerNames As List(Of String),
                                      ByRef msg As String,
                                      allowOneLayer As Boolean) As Boolean
        Using tr As Transaction = db.TransactionManager.StartTransaction
            Dim layerTable As LayerTable = tr.GetObject(db.LayerTableId, OpenMode.ForRead)
            ' Names are appended to the list as passed in. It is not cleared, so the count
            ' checked below includes entries the caller already added.
            For Each Id As ObjectId In layerTable
                Dim layerTblrec As LayerTableRecord = tr.GetObject(Id, OpenMode.ForRead)
                layerNames.Add(layerTblrec.Name)
            Next

            ' With only one layer there is nothing to compare a layer against, so the list is
            ' refused unless one layer is allowed.
            If allowOneLayer = False AndAlso layerNames.Count = 1 Then
                msg = "В чертеже содержится всего один слой. "
                Return False
            End If
        End Using
        Return True
    End Function

    ''' <summary>
    ''' Получение списка объектов PointGroup чертежа.
    ''' </summary>
    ''' <param name="ptsGroupNames">Список для записи имен объектов PointGroup.</param>
    ''' <param name="msg">Сообщение об ошибке.</param>
    ''' <param name="allowOneGroup">Разрешить только одну группу точек в списке?</param>
    Public Shared Function GroupNamesToArray(
                                      ByRef ptsGroupNames As List(Of String),
                                      ByRef msg As String,
                                      allowOneGroup As Boolean) As Boolean
        Using tr As Transaction = db.TransactionManager.StartTransaction
            ' A zero count means the drawing has no point groups at all.
            If CivilApplication.ActiveDocument.PointGroups.Count = Nothing Then
                msg = "В чертеже отсутствуют точки COGO? "
                Return False
            End If
            Dim allPointsPointGroup As PointGroup
            Try
                ' This is the built-in group holding every point. When a single group is not
                ' allowed it is left out, so only the user's own groups are offered.
                Dim allPointsPointGroupID As ObjectId = CivilApplication.ActiveDocument.PointGroups.AllPointsPointGroupId
                allPointsPointGroup = tr.GetObject(allPointsPointGroupID, OpenMode.ForRead)
                For Each Id As ObjectId In CivilApplication.ActiveDocument.PointGroups
                    If allowOneGroup = False Then
                        If Id <> allPointsPointGroupID Then
                            Dim pntsGrp As PointGroup = tr.GetObject(Id, OpenMode.ForRead)
                            ptsGroupNames.Add(pntsGrp.Name)
                        End If
                    Else
                        Dim pntsGrp As PointGroup = tr.GetObject(Id, OpenMode.ForRead)
                        ptsGroupNames.Add(pntsGrp.Name)
                    End If
                Next
            Catch
                msg = "Ошибка получения списка групп точек COGO. "
                Return False
            End Try
            ' если групп нет (или только одна).
            If allowOneGroup = False Then
                If ptsGroupNames Is Nothing Then
                    msg = "В чертеже должно быть минимум две группы точек" & _
                          " (не считая группы " & allPointsPointGroup.Name & "). "
                    Return False
                ElseIf ptsGroupNames.Count < 2 Then
                    msg = "В чертеже должно быть минимум две группы точек" &
                          " (не считая группы " & allPointsPointGroup.Name & "). "
                    Return False
                End If
            End If
        End Using
        Return True
    End Function

    ''' <summary>
    ''' Получение списка объектов TinSurface чертежа.
    ''' </summary>
    ''' <param name="surfaceNames">Список для записи имен объектов TinSurface.</param>
    ''' <param name="msg">Сообщение об ошибке.</param>
    Public Shared Function SurfaceNamesToArray(
                                        ByRef surfaceNames As List(Of String),
                                        ByRef msg As String) As Boolean
        Using tr As Transaction = db.TransactionManager.StartTransaction
            ' GetSurfaceIds returns surfaces of every kind. Non-TIN ones are skipped by the
            ' TryCast below.
            If CivilApplication.ActiveDocument.GetSurfaceIds.Count = Nothing Then
                msg = "В чертеже отсутствуют поверхности TIN? "
                Return False
            End If
            For Each Id As ObjectId In CivilApplication.ActiveDocument.GetSurfaceIds
                Dim tinSurf = TryCast(Id.GetObject(OpenMode.ForRead), TinSurface)
                If tinSurf IsNot Nothing Then
                    surfaceNames.Add(tinSurf.Name)
                End If
            Next
            ' This catches drawings that have surfaces but none of them TIN.
            If surfaceNames.Count = Nothing Then
                msg = "В чертеже отсутствуют поверхности TIN? "
                Return False
            End If
            tr.Commit()
        End Using
        Return True
    End Function

    ''' <summary>
    ''' Получение поверхности TIN чертежа по имени.
    ''' </summary>
    ''' <param name="name">Имя поверхности TIN.</param>
    ''' <param name="surfaceID">Получаемая поверхность TIN.</param>
    ''' <param name="msg">Сообщение об ошибке.</param>
    Public Shared Function GetSurfaceIDByName(
                                       name As String,
                                       ByRef surfaceID As ObjectId,
                                       ByRef msg As String) As Boolean
        Try
            Using tr As Transaction = db.TransactionManager.StartTransaction
                ' If more than one TIN surface has this name, the last one found wins. Without
                ' a match, True is still returned and surfaceID keeps the value it came in
                ' with.
                For Each id As Object In CivilApplication.ActiveDocument.GetSurfaceIds
                    Dim surface As TinSurface = TryCast(id.GetObject(OpenMode.ForRead), TinSurface)
                    If Not surface Is Nothing Then
                        If surface.Name = name Then
                            surfaceID = id
                        End If
                    End If
                Next
                tr.Commit()
            End Using
            Return True
        Catch
            msg = "Ошибка обращения к поверхности TIN. "
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Получение отметки поверхности в точке.
    ''' </summary>
    ''' <param name="surfaceID">ИД поверхности TIN.</param>
    ''' <param name="ptID">ИД точки COGO.</param>
    Public Shared Function GetElevationInPoint(ByRef surfaceID As ObjectId, ByRef ptID As ObjectId) As Double
        Try
            Dim v As Double
            Using tr As Transaction = db.TransactionManager.StartTransaction
                Dim surface As TinSurface = surfaceID.GetObject(OpenMode.ForRead)
                Dim cogoPoint As CogoPoint = ptID.GetObject(OpenMode.ForRead)
                ' The surface is queried with the point's world Easting and Northing, not with
                ' the UCS values returned by the coordinate methods.
                v = surface.FindElevationAtXY(cogoPoint.Easting, cogoPoint.Northing)
                tr.Commit()
            End Using
            Return v
        Catch ex As PointNotOnEntityException
            Return Double.NaN
        End Try
    End Function
    ''' <summary>
    ''' Puts each survey point (DBPoint) into the octree at its plan position; GetNode is asked with z = 0.
    ''' </summary>
    Public Shared Sub DBPointsToOctreeNodes(octree As OctreeSearch.Octree, ids As ObjectId())
        For Each id As ObjectId In ids
            Dim pt As Point3d = GetDBPointCoordinatesByID(id)
            octree.AddNode(pt.X, pt.Y, 0, id)
        Next
    End Sub

    ''' <summary>
    ''' Puts each survey COGO point into the octree at its plan position.
    ''' </summary>
    Public Shared Sub COGOPointsToOctreeNodes(octree As OctreeSearch.Octree, ids As ObjectId())
        For Each id As ObjectId In ids
            Dim pt As Point3d = GetCOGOPointCoordinatesByID(id)
            octree.AddNode(pt.X, pt.Y, 0, id)
        Next
    End Sub
End Class
