Imports System.Runtime.InteropServices.Marshal

Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.GraphicsInterface
Imports Autodesk.AutoCAD.Internal
Imports Autodesk.AutoCAD.Runtime
Imports OctreeSearch

''' <summary>
''' Главный класс расширения XYZDifferences, содержащий все команды
''' разницы отметок проектных и фактических точек.
''' </summary>
''' <remarks>Реализованы счтетчик ссылок,
''' тихий запуск и доступ через ActiveX.</remarks>
Public Class XYZDifferences

#Region " Объявление переменных "
    ''' <summary>
    ''' Shared, so that there is one panel for all documents and every command instance can lock and
    ''' unlock it.
    ''' </summary>
    Friend Shared mainform As CommandsAndSettings = Nothing
    ''' <summary>
    ''' Shared, so that GetSelection can build the selection dialog while callers read the result
    ''' from shared fields.
    ''' </summary>
    Friend Shared newSelectWithNoOption As SelectWithNoOption = Nothing
    Friend Shared newSelectWithOption As SelectWithOption = Nothing

    'ActiveX
    Private formInstance As Form  'ссылка на диалоговое окно
    ''' <summary>
    ''' Stays Nothing until FormClosed has been hooked; OnFormClosed detaches it with this value and
    ''' clears it.
    ''' </summary>
    Private formClosed As FormClosedEventHandler  'ссылка на функцию закрытия окна
    ''' <summary>
    ''' Decides in OnFormClosed whether the document events are also detached.
    ''' </summary>
    Private permClosing As Boolean 'настоящее закрытие

    'Для работы нескольких расширений одновременно
    Private docCollection As DocumentCollection = Application.DocumentManager
    ''' <summary>
    ''' These must hold the same delegates that were attached, or RemoveHandler detaches nothing.
    ''' </summary>
    Private docActivated As DocumentCollectionEventHandler
    Private docDestroyed As DocumentDestroyedEventHandler

    'AutoCAD
    Friend Shared doc As Document
    Friend Shared ed As Editor
    Friend Shared db As Database
    Friend Shared choice As String
#End Region

#Region " Константы "
    ''' <summary>
    ''' All annotations go on these fixed layers; LayerControl is called for each before anything is
    ''' drawn on it.
    ''' </summary>
    Const xyLayer As String = "0_ОТКЛОНЕНИЯ_В_ПЛАНЕ"
    Const zLayer As String = "0_ОТКЛОНЕНИЯ_ПО_ВЫСОТЕ"
    Const dLayer As String = "0_ОТКЛОНЕНИЯ_ОТ_ЛИНЕЙНЫХ_РАЗМЕРОВ"
#End Region

#Region " Глобальные переменные "
    ''' <summary>
    ''' Reset to False before the selection dialogs and tested after each one; True ends the command
    ''' with errMsg.
    ''' </summary>
    Friend Shared exitThere As Boolean
    ''' <summary>
    ''' Helpers put their failure text here. Each command clears it at the start so an old message
    ''' is never printed.
    ''' </summary>
    Friend Shared errMsg As String
    'для подсветки размерной линии
    Dim transients As DBObjectCollection = Nothing

    ''' <summary>
    ''' These are class fields, shared between DIMDIFFS and BlockDragCallback. PZDIFFS, PDIFFS,
    ''' APZDIFFS, APDIFFS and VERTDIFFS declare locals with the same names that hide these fields,
    ''' so only DIMDIFFS reads or writes them. AutoCAD creates a separate instance of a class with
    ''' instance command methods for each document, so these values are per drawing.
    ''' </summary>
    Dim baseLineAPt As Point3d
    Dim baseLineBPt As Point3d
    Dim desDimPt As Point3d
    Dim surDimPt As Point3d
    Dim desDimBasePt As Point3d
    Dim surDimBasePt As Point3d
    Dim desDimStr As String
    Dim surDimStr As String
    Dim endPt As Point3d

    ''' <summary>
    ''' Holds the dynamic block state between DIMDIFFS and BlockDragCallback; reset at the start of
    ''' every pass.
    ''' </summary>
    Dim params As InternalStructures.BlockParameters
#End Region

#Region " Вызов формы "
    ''' <summary>
    ''' Вызов главной формы расширения. Отображение в
    ''' момент запуска не позволяет калибровать значение
    ''' абсолютного смещения первой точки правой панели
    ''' в программе Autocad 2007. При каждом последующем 
    ''' отображении формы положение точки смещается на 20
    ''' пикселей вправо и вниз, однако в остальных версий
    ''' Autocad этого не наблюдалось.
    ''' </summary>
    <CommandMethod("XYZDIFFERENCES")>
    Public Sub XYZDIFFERENCES()
        'Устанавливаем ссылки
        doc = Application.DocumentManager.MdiActiveDocument
        ' The shared doc, ed and db are set before Unselect, which uses ed.
        ed = doc.Editor
        db = doc.Database

        Call Unselect()
        Call ShowForm()
    End Sub
#End Region

#Region " Команды "

#Region " Вызов пользовательских команд AutoCAD "
#Region " Линейные команды "
    ''' <summary>
    ''' Строит отклонения по высоте и в плане и динамически
    ''' перемещает отклонение по высоте.
    ''' </summary>
    <CommandMethod("CustomXYZProcessing")>
    Public Sub XYZDIFFS()
        Dim pt1, pt2 As Point3d
        'Устанавливаем значения смещения и масштаба
        Dim Offset As Double
        ' Settings are read once when the command starts; panel changes made while it runs apply
        ' from the next run.
        Offset = My.Settings.Offset
        Dim Scale As Double
        Scale = My.Settings.Scale
        'Устанавливаем единицы, разброс отметок и допуски 
        Dim units As Double
        units = My.Settings.Units
        Dim toleranceOnPlane As Boolean
        Dim tolerancePlane As Double
        toleranceOnPlane = My.Settings.PlaneToleranceOn
        tolerancePlane = My.Settings.PlaneTolerance
        Dim toleranceOnTop As Boolean
        Dim toleranceTop As Double
        toleranceOnTop = My.Settings.TopToleranceOn
        toleranceTop = My.Settings.TopTolerance
        Dim toleranceOnBottom As Boolean
        Dim toleranceBottom As Double
        toleranceOnBottom = My.Settings.BottomToleranceOn
        toleranceBottom = My.Settings.BottomTolerance

        'Устанавливаем ссылку на графическую область
        doc = Application.DocumentManager.MdiActiveDocument
        ' The shared doc, ed and db are set again because the active drawing may have changed
        ' since the last command.
        ed = doc.Editor
        db = doc.Database

        'Выполняем проверки для организации цикла команд
        Call LockFormControls()
        ' Unselect must come after ed is set here, as it reads the shared editor.
        Call Unselect()
        errMsg = vbNullString

        'Возвращаем фокус в область построения
        Call Utils.SetFocusToDwgView()

        'Получаем точки
        Try
            ' The document is locked for the whole loop so that commands started from the modeless
            ' panel can write to the drawing.
            Using locker As DocumentLock = doc.LockDocument()
                'Проверяем наличие и заморозку слоя в текущем пространстве
                Call LayerControl(xyLayer)
                Call LayerControl(zLayer)

                ' The loop runs until the point prompt or the height drag fails or is cancelled;
                ' then errMsg is printed once.
                Do
                    'Запрос проектной и фактической точки
                    If Not GetDesignAndSurveyPoints(pt1, pt2, errMsg) Then
                        ed.WriteMessage(vbCrLf & errMsg)
                        Exit Do
                    End If

                    '*** Расчет проектного значения и фактического отклонения ***
                    'Плановые отклонения
                    Dim dOfX As String
                    ' units scales the drawing difference into output units: 1000, 100 and 1 stand
                    ' for millimetres, centimetres and metres, as in the dimension style mapping
                    ' in DIMDIFFS.
                    dOfX = GetDifference(pt1.X, pt2.X, units)
                    Dim dOfY As String
                    dOfY = GetDifference(pt1.Y, pt2.Y, units)

                    'Вертикальные отклонения
                    Dim dOfZ As String
                    dOfZ = GetDifference(pt1.Z, pt2.Z, units)

                    'Знаки вертикальных отклонений
                    Dim dOfXSign As SByte
                    ' X and Y each get their own sign and colour, so the two plan readings are
                    ' judged separately against the same plan tolerance.
                    dOfXSign = GetSignOfPlaneDifference(pt1.X, pt2.X)
                    Dim dOfYSign As SByte
                    dOfYSign = GetSignOfPlaneDifference(pt1.Y, pt2.Y)
                    Dim dOfZSign As String
                    dOfZSign = GetSignOfZDifference(pt1.Z, pt2.Z, units)

                    Dim colordX As Integer
                    Dim colordY As Integer
                    If toleranceOnPlane = False Then
                        ' 255 × 0.0275 = 7.0125, which CInt rounds to colour index 7. Every
                        ' untoleranced annotation in this file uses this colour.
                        colordX = CInt(Byte.MaxValue * 0.0275)
                        colordY = CInt(Byte.MaxValue * 0.0275)
                    Else
                        colordX = GetColorOfPlaneDifference(pt1.X, pt2.X, units, tolerancePlane)
                        colordY = GetColorOfPlaneDifference(pt1.Y, pt2.Y, units, tolerancePlane)
                    End If

                    'Опция цветового оформления верхней и нижней отметки
                    Dim colordZ As Integer
                    ' The height check is skipped only when both the top and the bottom tolerances
                    ' are off. With either one on, GetColorOfZDifference decides.
                    If toleranceOnTop = False AndAlso toleranceOnBottom = False Then
                        colordZ = CInt(Byte.MaxValue * 0.0275)
                    Else
                        colordZ = GetColorOfZDifference(pt1.Z, pt2.Z, units, toleranceOnTop, toleranceTop, toleranceOnBottom, toleranceBottom)
                    End If

                    'Отображение плановых отклонений
                    Call DrawPlaneDifferences(pt1,
                                              xyLayer,
                                              dOfX, dOfXSign, colordX,
                                              dOfY, dOfYSign, colordY,
                                              Offset, Scale)

                    'Отображение вертикальных отклонений
                    If DrawAndDragZDifference(pt1,
                                              zLayer,
                                              dOfZ, dOfZSign, colordZ,
                                              Scale, errMsg) = False Then
                        ed.WriteMessage(vbCrLf & errMsg)
                        Exit Do
                    End If
                Loop
            End Using
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            ed.WriteMessage(vbCrLf & "Во время выполнения произошла ошибка. ")
        End Try

        'Освобождаем элементы пользовательского интерфейса
        Call UnlockFormControls()
    End Sub

    ''' <summary>
    ''' Строит отклонения в плане между двумя точками.
    ''' </summary>
    <CommandMethod("CustomXYProcessing")>
    Public Sub XYDIFFS()
        Dim pt1, pt2 As Point3d
        'Смещение отклонений по типам и масштаб текста
        Dim Offset As Double
        Offset = My.Settings.Offset
        Dim Scale As Double
        Scale = My.Settings.Scale
        'Устанавливаем единицы и разброс отметок
        Dim units As Double
        units = My.Settings.Units
        Dim toleranceOnPlane As Boolean
        Dim tolerancePlane As Double
        toleranceOnPlane = My.Settings.PlaneToleranceOn
        tolerancePlane = My.Settings.PlaneTolerance

        'Устанавливаем ссылку на графическую область
        doc = Application.DocumentManager.MdiActiveDocument
        ed = doc.Editor
        db = doc.Database

        'Проверяем выполнение команд и разрешаем выполнение
        Call LockFormControls()
        Call Unselect()
        errMsg = vbNullString

        'Возвращаем фокус в область построения
        Call Utils.SetFocusToDwgView()

        Try
            Using locker As DocumentLock = doc.LockDocument()
                'Проверяем наличие и заморозку слоя в текущем пространстве
                Call LayerControl(xyLayer)
                Do
                    'Проектная и фактическая точка
                    If GetDesignAndSurveyPoints(pt1, pt2, errMsg) = False Then
                        ed.WriteMessage(vbCrLf & errMsg)
                        Exit Do
                    End If

                    '*** Расчет проектного значения и фактического отклонения ***
                    'Плановые отклонения
                    Dim dOfX As String
                    dOfX = GetDifference(pt1.X, pt2.X, units)
                    Dim dOfY As String
                    dOfY = GetDifference(pt1.Y, pt2.Y, units)
                    'Знаки плановых отклонений
                    Dim dOfXSign As SByte
                    dOfXSign = GetSignOfPlaneDifference(pt1.X, pt2.X)
                    Dim dOfYSign As SByte
                    dOfYSign = GetSignOfPlaneDifference(pt1.Y, pt2.Y)
                    'Цвета плановых отклонений
                    Dim colordX As Integer
                    Dim colordY As Integer
                    If toleranceOnPlane = False Then
                        colordX = CInt(Byte.MaxValue * 0.0275)
                        colordY = CInt(Byte.MaxValue * 0.0275)
                    Else
                        colordX = GetColorOfPlaneDifference(pt1.X, pt2.X, units, tolerancePlane)
                        colordY = GetColorOfPlaneDifference(pt1.Y, pt2.Y, units, tolerancePlane)
                    End If

                    'Отрисовка плановых отклонений
                    Call DrawPlaneDifferences(pt1,
                                                xyLayer,
                                                dOfX, dOfXSign, colordX,
                                                dOfY, dOfYSign, colordY,
                                                Offset, Scale)
                Loop
            End Using
        Catch ex As System.Exception
            ed.WriteMessage(vbCrLf & "Во время выполнения произошла ошибка. ")
        End Try

        'Освобождаем элементы пользовательского интерфейса
        Call UnlockFormControls()
    End Sub

    ''' <summary>
    ''' Строит отклонения по высоте между двумя точками.
    ''' </summary>
    <CommandMethod("CustomZProcessing")>
    Public Sub ZDIFFS()
        Dim pt1, pt2 As Point3d
        'Получаем значение масштаба
        Dim Scale As Double
        Scale = My.Settings.Scale
        'Устанавливаем единицы и разброс отметок
        Dim units As Double
        units = My.Settings.Units
        Dim toleranceOnTop As Boolean
        Dim toleranceTop As Double
        toleranceOnTop = My.Settings.TopToleranceOn
        toleranceTop = My.Settings.TopTolerance
        Dim toleranceOnBottom As Boolean
        Dim toleranceBottom As Double
        toleranceOnBottom = My.Settings.BottomToleranceOn
        toleranceBottom = My.Settings.BottomTolerance

        'Устанавливаем ссылку на графическую область
        doc = Application.DocumentManager.MdiActiveDocument
        ed = doc.Editor
        db = doc.Database

        'Проверяем выполнение команд и разрешаем выполнение
        Call LockFormControls()
        Call Unselect()
        errMsg = vbNullString

        'Возвращаем фокус в область построения
        Call Utils.SetFocusToDwgView()

        'При переходе к новой фактической точке не 
        'обнуляется высотная отметка проектной точки
        Try
            Using locker As DocumentLock = doc.LockDocument()
                'Проверяем наличие и заморозку слоя в текущем пространстве
                Call LayerControl(zLayer)

                Do
                    'Проектная и фактическая точка
                    If GetDesignAndSurveyPoints(pt1, pt2, errMsg) = False Then
                        ed.WriteMessage(vbCrLf & errMsg)
                        Exit Do
                    End If

                    'Вертикальные отклонения
                    Dim dOfZ As String
                    dOfZ = GetDifference(pt1.Z, pt2.Z, units)

                    'Знаки вертикальных отклонений
                    Dim dOfZSign As String
                    dOfZSign = GetSignOfZDifference(pt1.Z, pt2.Z, units)

                    'Опция цветового оформления верхней и нижней отметки
                    Dim colordZ As Integer
                    If toleranceOnTop = False AndAlso toleranceOnBottom = False Then
                        colordZ = CInt(Byte.MaxValue * 0.0275)
                    Else
                        colordZ = GetColorOfZDifference(pt1.Z, pt2.Z, units, toleranceOnTop, toleranceTop, toleranceOnBottom, toleranceBottom)
                    End If

                    'Динамическое перемещение отклонений по высоте
                    If DrawAndDragZDifference(pt1, zLayer,
                                              dOfZ, dOfZSign, colordZ,
                                              Scale, errMsg) = False Then
                        ed.WriteMessage(vbCrLf & errMsg)
                        Exit Do
                    End If
                Loop
            End Using
        Catch ex As System.Exception
            ed.WriteMessage(vbCrLf & "Во время выполнения произошла ошибка. ")
        End Try

        'Освобождаем элементы пользовательского интерфейса
        Call UnlockFormControls()
    End Sub
#End Region

#Region " Автоматические команды "
    ''' <summary>
    ''' Строит отклонения по высоте и в плане без указания начальных точек,
    ''' перемещение отклонения по высоте не предусмотрено.
    ''' </summary>
    <CommandMethod("AutoXYZProcessing")>
    Public Sub Call_AXYZDIFFS()
        'Устанавливаем ссылку на графическую область
        doc = Application.DocumentManager.MdiActiveDocument
        ed = doc.Editor
        db = doc.Database

        ' The automatic commands need the Octree Search module; without it only a message is
        ' written.
        If octLoad = True Then
            Call AXYZDIFFS()
        Else
            ed.WriteMessage(vbCrLf & "Модуль Octree Search не загружен. ")
        End If
    End Sub

    Sub AXYZDIFFS()
        'Устанавливаем радиус поиска фактических точек
        Dim radius As Double = My.Settings.Radius
        'Устанавливаем значения сещения и масштаба
        Dim Offset As Double
        Offset = My.Settings.Offset
        Dim Scale As Double
        Scale = My.Settings.Scale
        'Устанавливаем единицы, разброс отметок и допуски 
        Dim units As Double
        units = My.Settings.Units
        Dim toleranceOnPlane As Boolean
        Dim tolerancePlane As Double
        toleranceOnPlane = My.Settings.PlaneToleranceOn
        tolerancePlane = My.Settings.PlaneTolerance
        Dim toleranceOnTop As Boolean
        Dim toleranceTop As Double
        toleranceOnTop = My.Settings.TopToleranceOn
        toleranceTop = My.Settings.TopTolerance
        Dim toleranceOnBottom As Boolean
        Dim toleranceBottom As Double
        toleranceOnBottom = My.Settings.BottomToleranceOn
        toleranceBottom = My.Settings.BottomTolerance

        'Определяем габариты рабочего пространства
        Dim xMax As Single = Convert.ToSingle(db.Extmax.X)
        Dim xMin As Single = Convert.ToSingle(db.Extmin.X)
        Dim yMax As Single = Convert.ToSingle(db.Extmax.Y)
        Dim yMin As Single = Convert.ToSingle(db.Extmin.Y)
        'Устанавливаем фрагменты и уровни сортировки
        Dim fragment As Single = 1
        Dim level As Single = -1

        'Присряоваем начальные значения сообщению и выбранным точкам
        Dim warningMsg As String = vbNullString
        Dim designPointsIDs As ObjectId() = Nothing
        Dim surveyPointsIDs As ObjectId() = Nothing
        Dim designPtAC As Point3d
        Dim surveyPtAC As Point3d

        'Устанавливаем ссылку на графическую область
        doc = Application.DocumentManager.MdiActiveDocument
        ed = doc.Editor
        db = doc.Database

        'Проверяем выполнение команд и разрешаем выполнение
        Call LockFormControls()
        Call Unselect()
        errMsg = vbNullString

        'Возвращаем фокус в область построения
        Call Utils.SetFocusToDwgView()

        'Выполняем преобразование и анализ точек
        exitThere = False
        Dim layerNames As New List(Of String)
        choice = vbNullString

        Try
            Using locker As DocumentLock = doc.LockDocument()

                Select Case Initialization.environment
                    Case "ACAD"
                        'Передаем содержимое коллекции слоев трехмерной точки
                        If LayerNamesToArray(layerNames, errMsg, False) = False Then
                            ed.WriteMessage(vbCrLf & errMsg)
                            ' Every early Exit Sub must re-enable the panel itself, because it
                            ' skips the UnlockFormControls call at the end of the method.
                            Call UnlockFormControls()
                            Exit Sub
                        End If

                        'Находим, какой слой выбран пользователем и копируем точки
                        Call GetSelection(RequestType.DesignPoints, layerNames)
                        If exitThere = True Then
                            ed.WriteMessage(vbCrLf & errMsg)
                            Call UnlockFormControls()
                            Exit Sub
                        End If
                        If GetPointsFromLayer(choice, designPointsIDs, errMsg) = False Then
                            ed.WriteMessage(vbCrLf & errMsg)
                            Call UnlockFormControls()
                            Exit Sub
                        End If
                        ' The chosen design layer is removed from the list before the second
                        ' dialog, so the same layer cannot be offered as the survey layer.
                        layerNames.Remove(choice)

                        'Находим, какой слой выбран пользователем и копируем точки
                        Call GetSelection(RequestType.SurveyPoints, layerNames)
                        If exitThere = True Then
                            ed.WriteMessage(vbCrLf & errMsg)
                            Call UnlockFormControls()
                            Exit Sub
                        End If
                        If GetPointsFromLayer(choice, surveyPointsIDs, errMsg) = False Then
                            ed.WriteMessage(vbCrLf & errMsg)
                            Call UnlockFormControls()
                            Exit Sub
                        End If

                        'Проверяем наличие и заморозку слоя в текущем пространстве
                        Call LayerControl(xyLayer)
                        Call LayerControl(zLayer)

                        'Присваиваем значения октодереву
                        Dim octreePointsDB As Octree
                        ' The tree holds only the survey points and is sized by their count.
                        ' Design points are looked up in it one by one below.
                        octreePointsDB = New Octree(xMax, xMin, yMax, yMin, fragment, level, surveyPointsIDs.Count)
                        Call DBPointsToOctreeNodes(octreePointsDB, surveyPointsIDs)

                        'Перебираем точки
                        Dim designPointID As ObjectId
                        For Each designPointID In designPointsIDs
                            'Получаем координаты объекта текущей точки в параметрическом пространстве
                            designPtAC = GetDBPointCoordinatesByID(designPointID)
                            Dim surveyPointID As ObjectId
                            'Присваиваем выходные значения октодерева найденным объектам
                            surveyPointID = octreePointsDB.GetNode(designPtAC.X, designPtAC.Y, 0, radius)

                            ' A default ObjectId means no survey point was found within the
                            ' radius. That design point gets no annotation, and the loop goes on
                            ' to the next one.
                            If surveyPointID = ObjectId.Null Then
                                warningMsg = "Не для каждой проектной точки найдена фактическая пара в указанном радиусе поиска. "
                            Else
                                'Получаем координаты найденной точки в октодереве
                                surveyPtAC = GetDBPointCoordinatesByID(surveyPointID)

                                'Расстановка обозначений отклонений
                                Dim dOfX As String
                                dOfX = GetDifference(designPtAC.X, surveyPtAC.X, units)
                                Dim dOfY As String
                                dOfY = GetDifference(designPtAC.Y, surveyPtAC.Y, units)
                                Dim dOfZ As String
                                dOfZ = GetDifference(designPtAC.Z, surveyPtAC.Z, units)
                                'Знаки отклонений
                                Dim dOfXSign As SByte
                                dOfXSign = GetSignOfPlaneDifference(designPtAC.X, surveyPtAC.X)
                                Dim dOfYSign As SByte
                                dOfYSign = GetSignOfPlaneDifference(designPtAC.Y, surveyPtAC.Y)
                                Dim dOfZSign As String
                                dOfZSign = GetSignOfZDifference(designPtAC.Z, surveyPtAC.Z, units)
                                'Цвета плановых отклонений
                                Dim colordX As Integer
                                Dim colordY As Integer
                                If toleranceOnPlane = False Then
                                    colordX = CInt(Byte.MaxValue * 0.0275)
                                    colordY = CInt(Byte.MaxValue * 0.0275)
                                Else
                                    colordX = GetColorOfPlaneDifference(designPtAC.X, surveyPtAC.X, units, tolerancePlane)
                                    colordY = GetColorOfPlaneDifference(designPtAC.Y, surveyPtAC.Y, units, tolerancePlane)
                                End If
                                'Опция цветового оформления вертикальных отклонений
                                Dim colordZ As Integer
                                If toleranceOnTop = False AndAlso toleranceOnBottom = False Then
                                    colordZ = CInt(Byte.MaxValue * 0.0275)
                                Else
                                    colordZ = GetColorOfZDifference(designPtAC.Z, surveyPtAC.Z, units, toleranceOnTop, toleranceTop, toleranceOnBottom, toleranceBottom)
                                End If

                                'Отрисовка проектных и фактических точек
                                Call DrawPlaneDifferences(designPtAC, xyLayer,
                                                          dOfX, dOfXSign, colordX,
                                                          dOfY, dOfYSign, colordY,
                                                          Offset, Scale)

                                'Отрисовка фактических точек и вертикальных отклонений
                                Call DrawZDifference(designPtAC, zLayer,
                                                     dOfXSign, dOfYSign,
                                                     dOfZ, dOfZSign, colordZ,
                                                     Offset, Scale)
                            End If
                        Next

                    Case "C3D"
                        '***Требуется обновление коллекций***
                        Call UpdateExistPointGroups()

                        'Передаем содержимое в коллекцию название точечных групп
                        If GroupNamesToArray(layerNames, errMsg, False) = False Then
                            ed.WriteMessage(vbCrLf & errMsg)
                            Call UnlockFormControls()
                            Exit Sub
                        End If

                        'Находим, какая точечная группа выбрана пользователем и копируем точки
                        Call GetSelection(RequestType.DesignPoints, layerNames)
                        If exitThere = True Then
                            ed.WriteMessage(vbCrLf & errMsg)
                            Call UnlockFormControls()
                            Exit Sub
                        End If
                        If GetPointsFromGroup(choice, designPointsIDs, errMsg) = False Then
                            ed.WriteMessage(vbCrLf & errMsg)
                            Call UnlockFormControls()
                            Exit Sub
                        End If

                        'Находим, какая точечная группа выбрана пользователем и копируем точки
                        layerNames.Remove(choice)
                        Call GetSelection(RequestType.SurveyPoints, layerNames)
                        If exitThere = True Then
                            ed.WriteMessage(vbCrLf & errMsg)
                            Call UnlockFormControls()
                            Exit Sub
                        End If
                        If GetPointsFromGroup(choice, surveyPointsIDs, errMsg) = False Then
                            ed.WriteMessage(vbCrLf & errMsg)
                            Call UnlockFormControls()
                            Exit Sub
                        End If

                        'Проверяем наличие и заморозку слоя в текущем пространстве
                        Call LayerControl(xyLayer)
                        Call LayerControl(zLayer)

                        'Присваиваем значения октодереву
                        Dim octreePointsCOGO As Octree
                        octreePointsCOGO = New Octree(xMax, xMin, yMax, yMin, fragment, level, surveyPointsIDs.Count)
                        Call COGOPointsToOctreeNodes(octreePointsCOGO, surveyPointsIDs)

                        'Перебираем точки
                        Dim designPointID As ObjectId
                        For Each designPointID In designPointsIDs
                            'Получаем координаты объекта текущей точки в параметрическом пространстве
                            designPtAC = GetCOGOPointCoordinatesByID(designPointID)
                            Dim surveyPointID As ObjectId
                            'Присваиваем выходные значения октодерева найденным объектам
                            surveyPointID = octreePointsCOGO.GetNode(designPtAC.X, designPtAC.Y, 0, radius)

                            If surveyPointID = ObjectId.Null Then
                                warningMsg = "Не для каждой проектной точки найдена фактическая пара в указанном радиусе поиска. "
                            Else
                                'Присваиваем координаты найденной точки в SCS
                                surveyPtAC = GetCOGOPointCoordinatesByID(surveyPointID)

                                'Расстановка обозначений отклонений
                                Dim dOfX As String
                                dOfX = GetDifference(designPtAC.X, surveyPtAC.X, units)
                                Dim dOfY As String
                                dOfY = GetDifference(designPtAC.Y, surveyPtAC.Y, units)
                                Dim dOfZ As String
                                dOfZ = GetDifference(designPtAC.Z, surveyPtAC.Z, units)

                                Dim dOfXSign As SByte
                                dOfXSign = GetSignOfPlaneDifference(designPtAC.X, surveyPtAC.X)
                                Dim dOfYSign As SByte
                                dOfYSign = GetSignOfPlaneDifference(designPtAC.Y, surveyPtAC.Y)
                                Dim dOfZSign As String
                                dOfZSign = GetSignOfZDifference(designPtAC.Z, surveyPtAC.Z, units)

                                'Опция цветового оформления плановых отклонений
                                Dim colordX As Integer
                                Dim colordY As Integer
                                If toleranceOnPlane = False Then
                                    colordX = CInt(Byte.MaxValue * 0.0275)
                                    colordY = CInt(Byte.MaxValue * 0.0275)
                                Else
                                    colordX = GetColorOfPlaneDifference(designPtAC.X, surveyPtAC.X, units, tolerancePlane)
                                    colordY = GetColorOfPlaneDifference(designPtAC.Y, surveyPtAC.Y, units, tolerancePlane)
                                End If

                                'Опция цветового оформления верхней и нижней отметки
                                Dim colordZ As Integer
                                If toleranceOnTop = False AndAlso toleranceOnBottom = False Then
                                    colordZ = CInt(Byte.MaxValue * 0.0275)
                                Else
                                    colordZ = GetColorOfZDifference(designPtAC.Z, surveyPtAC.Z, units, toleranceOnTop, toleranceTop, toleranceOnBottom, toleranceBottom)
                                End If

                                'Отрисовка проектных и фактических точек
                                Call DrawPlaneDifferences(designPtAC, xyLayer,
                                                          dOfX, dOfXSign, colordX,
                                                          dOfY, dOfYSign, colordY,
                                                          Offset, Scale)

                                'Отрисовка фактических точек и вертикальных отклонений
                                Call DrawZDifference(designPtAC, zLayer,
                                                     dOfXSign, dOfYSign,
                                                     dOfZ, dOfZSign, colordZ,
                                                     Offset, Scale)
                            End If
                        Next

                    Case "NA"
                        ed.WriteMessage(vbCrLf & "Невозможно определить хост-приложение. ")
                End Select

                'Выводим предупреждение, если условия цикла не выполнены
                If warningMsg IsNot Nothing Then ed.WriteMessage(vbCrLf & warningMsg)
            End Using
        Catch ex As System.Exception
            ed.WriteMessage(vbCrLf & "Во время выполнения произошла ошибка. ")
        End Try

        'Освобождаем элементы пользовательского интерфейса
        Call UnlockFormControls()
    End Sub

    ''' <summary>
    ''' Строит отклонения в плане без указания начальных точек.
    ''' </summary>
    <CommandMethod("AutoXYProcessing")>
    Public Sub Call_AXYDIFFS()
        'Устанавливаем ссылку на графическую область
        doc = Application.DocumentManager.MdiActiveDocument
        ed = doc.Editor
        db = doc.Database

        If octLoad = True Then
            Call AXYDIFFS()
        Else
            ed.WriteMessage(vbCrLf & "Модуль Octree Search не загружен. ")
        End If
    End Sub

    Sub AXYDIFFS()
        'Устанавливаем радиус поиска фактических точек
        Dim radius As Double = My.Settings.Radius
        'Устанавливаем смещение и масштаб
        Dim Offset As Double
        Offset = My.Settings.Offset
        Dim Scale As Double
        Scale = My.Settings.Scale
        'Устанавливаем единицы и наличие разброса отметок
        Dim units As Double
        units = My.Settings.Units
        Dim toleranceOnPlane As Boolean
        Dim tolerancePlane As Double
        toleranceOnPlane = My.Settings.PlaneToleranceOn
        tolerancePlane = My.Settings.PlaneTolerance

        'Определяем габариты рабочего пространства
        Dim xMax As Single = Convert.ToSingle(db.Extmax.X)
        Dim xMin As Single = Convert.ToSingle(db.Extmin.X)
        Dim yMax As Single = Convert.ToSingle(db.Extmax.Y)
        Dim yMin As Single = Convert.ToSingle(db.Extmin.Y)
        'Устанавливаем фрагменты и уровни сортировки
        Dim fragment As Single = 1
        Dim level As Single = -1

        'Присряоваем начальные значения сообщению и выбранным точкам
        Dim warningMsg As String = vbNullString
        Dim designPointsIDs As ObjectId() = Nothing
        Dim surveyPointsIDs As ObjectId() = Nothing
        Dim designPtAC As Point3d
        Dim surveyPtAC As Point3d

        'Устанавливаем ссылку на графическую область
        doc = Application.DocumentManager.MdiActiveDocument
        ed = doc.Editor
        db = doc.Database

        'Проверяем выполнение команд и разрешаем выполнение
        Call LockFormControls()
        Call Unselect()
        errMsg = vbNullString

        'Возвращаем фокус в область построения
        Call Utils.SetFocusToDwgView()

        'Выбираем точки
        exitThere = False
        Dim layerNames As New List(Of String)
        choice = vbNullString

        Try
            Using locker As DocumentLock = doc.LockDocument()

                Select Case Initialization.environment
                    Case "ACAD"
                        'Передаем содержимое коллекции слоев трехмерной точки
                        If LayerNamesToArray(layerNames, errMsg, False) = False Then
                            ed.WriteMessage(vbCrLf & errMsg)
                            Call UnlockFormControls()
                            Exit Sub
                        End If

                        'Находим, какой слой выбран пользователем и копируем точки
                        Call GetSelection(RequestType.DesignPoints, layerNames)
                        If exitThere = True Then
                            ed.WriteMessage(vbCrLf & errMsg)
                            Call UnlockFormControls()
                            Exit Sub
                        End If
                        If GetPointsFromLayer(choice, designPointsIDs, errMsg) = False Then
                            ed.WriteMessage(vbCrLf & errMsg)
                            Call UnlockFormControls()
                            Exit Sub
                        End If

                        'Находим, какой слой выбран пользователем и копируем точки
                        layerNames.Remove(choice)
                        Call GetSelection(RequestType.SurveyPoints, layerNames)
                        If exitThere = True Then
                            ed.WriteMessage(vbCrLf & errMsg)
                            Call UnlockFormControls()
                            Exit Sub
                        End If
                        If GetPointsFromLayer(choice, surveyPointsIDs, errMsg) = False Then
                            ed.WriteMessage(vbCrLf & errMsg)
                            Call UnlockFormControls()
                            Exit Sub
                        End If

                        'Проверяем наличие и заморозку слоя в текущем пространстве
                        Call LayerControl(xyLayer)

                        'Присваиваем значения октодереву
                        Dim octreePointsDB As Octree
                        octreePointsDB = New Octree(xMax, xMin, yMax, yMin, fragment, level, surveyPointsIDs.Count)
                        Call DBPointsToOctreeNodes(octreePointsDB, surveyPointsIDs)

                        'Перебираем точки
                        Dim designPointID As ObjectId
                        For Each designPointID In designPointsIDs
                            'Получаем координаты объекта текущей точки в параметрическом пространстве
                            designPtAC = GetDBPointCoordinatesByID(designPointID)
                            Dim surveyPointID As ObjectId
                            'Присваиваем выходные значения октодерева найденным объектам
                            surveyPointID = octreePointsDB.GetNode(designPtAC.X, designPtAC.Y, 0, radius)

                            If surveyPointID = ObjectId.Null Then
                                warningMsg = "Не для каждой проектной точки найдена фактическая пара в указанном радиусе поиска. "
                            Else
                                'Получаем координаты найденной точки в октодереве
                                surveyPtAC = GetDBPointCoordinatesByID(surveyPointID)

                                'Расстановка обозначений отклонений
                                Dim dOfX As String
                                dOfX = GetDifference(designPtAC.X, surveyPtAC.X, units)
                                Dim dOfY As String
                                dOfY = GetDifference(designPtAC.Y, surveyPtAC.Y, units)
                                'Знаки отклонений
                                Dim dOfXSign As SByte
                                dOfXSign = GetSignOfPlaneDifference(designPtAC.X, surveyPtAC.X)
                                Dim dOfYSign As SByte
                                dOfYSign = GetSignOfPlaneDifference(designPtAC.Y, surveyPtAC.Y)
                                'Цвета плановых отклонений
                                Dim colordX As Integer
                                Dim colordY As Integer
                                If toleranceOnPlane = False Then
                                    colordX = CInt(Byte.MaxValue * 0.0275)
                                    colordY = CInt(Byte.MaxValue * 0.0275)
                                Else
                                    colordX = GetColorOfPlaneDifference(designPtAC.X, surveyPtAC.X, units, tolerancePlane)
                                    colordY = GetColorOfPlaneDifference(designPtAC.Y, surveyPtAC.Y, units, tolerancePlane)
                                End If

                                'Отрисовка проектных и фактических точек
                                Call DrawPlaneDifferences(designPtAC, xyLayer,
                                                          dOfX, dOfXSign, colordX,
                                                          dOfY, dOfYSign, colordY,
                                                          Offset, Scale)
                            End If
                        Next

                    Case "C3D"
                        '***Требуется обновление коллекций***
                        Call UpdateExistPointGroups()

                        'Передаем содержимое в коллекцию название точечных групп
                        If GroupNamesToArray(layerNames, errMsg, False) = False Then
                            ed.WriteMessage(vbCrLf & errMsg)
                            Call UnlockFormControls()
                            Exit Sub
                        End If

                        'Находим, какая точечная группа выбрана пользователем и копируем точки
                        Call GetSelection(RequestType.DesignPoints, layerNames)
                        If exitThere = True Then
                            ed.WriteMessage(vbCrLf & errMsg)
                            Call UnlockFormControls()
                            Exit Sub
                        End If
                        If GetPointsFromGroup(choice, designPointsIDs, errMsg) = False Then
                            ed.WriteMessage(vbCrLf & errMsg)
                            Call UnlockFormControls()
                            Exit Sub
                        End If

                        'Находим, какая точечная группа выбрана пользователем и копируем точки
                        layerNames.Remove(choice)
                        Call GetSelection(RequestType.SurveyPoints, layerNames)
                        If exitThere = True Then
                            ed.WriteMessage(vbCrLf & errMsg)
                            Call UnlockFormControls()
                            Exit Sub
                        End If
                        If GetPointsFromGroup(choice, surveyPointsIDs, errMsg) = False Then
                            ed.WriteMessage(vbCrLf & errMsg)
                            Call UnlockFormControls()
                            Exit Sub
                        End If

                        'Проверяем наличие и заморозку слоя в текущем пространстве
                        Call LayerControl(xyLayer)

                        'Присваиваем значения октодереву
                        Dim octreePointsCOGO As Octree
                        octreePointsCOGO = New Octree(xMax, xMin, yMax, yMin, fragment, level, surveyPointsIDs.Count)
                        Call COGOPointsToOctreeNodes(octreePointsCOGO, surveyPointsIDs)

                        'Перебираем точки
                        Dim designPointID As ObjectId
                        For Each designPointID In designPointsIDs
                            'Получаем координаты объекта текущей точки в параметрическом пространстве
                            designPtAC = GetCOGOPointCoordinatesByID(designPointID)
                            Dim surveyPointID As ObjectId
                            'Присваиваем выходные значения октодерева найденным объектам
                            surveyPointID = octreePointsCOGO.GetNode(designPtAC.X, designPtAC.Y, 0, radius)

                            If surveyPointID = ObjectId.Null Then
                                warningMsg = "Не для каждой проектной точки найдена фактическая пара в указанном радиусе поиска. "
                            Else
                                'Присваиваем координаты найденной точки в SCS
                                surveyPtAC = GetCOGOPointCoordinatesByID(surveyPointID)

                                'Расстановка обозначений отклонений
                                Dim dOfX As String
                                dOfX = GetDifference(designPtAC.X, surveyPtAC.X, units)
                                Dim dOfY As String
                                dOfY = GetDifference(designPtAC.Y, surveyPtAC.Y, units)

                                Dim dOfXSign As SByte
                                dOfXSign = GetSignOfPlaneDifference(designPtAC.X, surveyPtAC.X)
                                Dim dOfYSign As SByte
                                dOfYSign = GetSignOfPlaneDifference(designPtAC.Y, surveyPtAC.Y)

                                'Опция цветового оформления плановых отклонений
                                Dim colordX As Integer
                                Dim colordY As Integer
                                If toleranceOnPlane = False Then
                                    colordX = CInt(Byte.MaxValue * 0.0275)
                                    colordY = CInt(Byte.MaxValue * 0.0275)
                                Else
                                    colordX = GetColorOfPlaneDifference(designPtAC.X, surveyPtAC.X, units, tolerancePlane)
                                    colordY = GetColorOfPlaneDifference(designPtAC.Y, surveyPtAC.Y, units, tolerancePlane)
                                End If

                                'Отрисовка проектных и фактических точек
                                Call DrawPlaneDifferences(designPtAC, xyLayer,
                                                          dOfX, dOfXSign, colordX,
                                                          dOfY, dOfYSign, colordY,
                                                          Offset, Scale)
                            End If
                        Next

                    Case "NA"
                        ed.WriteMessage(vbCrLf & "Невозможно определить хост-приложение. ")
                End Select

                'Выводим предупреждение, если условия цикла не выполнены
                If warningMsg IsNot Nothing Then ed.WriteMessage(vbCrLf & warningMsg)
            End Using
        Catch ex As System.Exception
            ed.WriteMessage(vbCrLf & "Во время выполнения произошла ошибка. ")
        End Try

        'Освобождаем элементы пользовательского интерфейса
        Call UnlockFormControls()
    End Sub

    ''' <summary>
    ''' Строит отклонения по выоте без указания начальных точек.
    ''' </summary>
    <CommandMethod("AutoZProcessing")>
    Public Sub Call_AZDIFFS()
        'Устанавливаем ссылку на графическую область
        doc = Application.DocumentManager.MdiActiveDocument
        ed = doc.Editor
        db = doc.Database

        If octLoad = True Then
            Call AZDIFFS()
        Else
            ed.WriteMessage(vbCrLf & "Модуль Octree Search не загружен. ")
        End If
    End Sub

    Sub AZDIFFS()
        'Устанавливаем радиус поиска фактических точек
        Dim radius As Double = My.Settings.Radius
        'Устанавливаем смещение, масштаб, единицы и допуски
        Dim Offset As Double
        Offset = My.Settings.Offset
        Dim Scale As Double
        Scale = My.Settings.Scale
        Dim units As Double
        units = My.Settings.Units
        Dim toleranceOnTop As Boolean
        Dim toleranceTop As Double
        toleranceOnTop = My.Settings.TopToleranceOn
        toleranceTop = My.Settings.TopTolerance
        Dim toleranceOnBottom As Boolean
        Dim toleranceBottom As Double
        toleranceOnBottom = My.Settings.BottomToleranceOn
        toleranceBottom = My.Settings.BottomTolerance
        ' The quarter setting is passed to the height annotation in place of the plan deviation
        ' signs that AXYZDIFFS passes.
        Dim quarter As Integer = My.Settings.Quarter

        'Определяем габариты рабочего пространства
        Dim xMax As Single = Convert.ToSingle(db.Extmax.X)
        Dim xMin As Single = Convert.ToSingle(db.Extmin.X)
        Dim yMax As Single = Convert.ToSingle(db.Extmax.Y)
        Dim yMin As Single = Convert.ToSingle(db.Extmin.Y)
        'Устанавливаем фрагменты и уровни сортировки
        Dim fragment As Single = 1
        Dim level As Single = -1

        'Присряоваем начальные значения сообщению и выбранным точкам
        Dim warningMsg As String = vbNullString
        Dim designPointsIDs As ObjectId() = Nothing
        Dim surveyPointsIDs As ObjectId() = Nothing
        Dim designPtAC As Point3d
        Dim surveyPtAC As Point3d

        'Устанавливаем ссылку на графическую область
        doc = Application.DocumentManager.MdiActiveDocument
        ed = doc.Editor
        db = doc.Database

        'Проверяем выполнение команд и разрешаем выполнение
        Call LockFormControls()
        Call Unselect()
        errMsg = vbNullString

        'Возвращаем фокус в область построения
        Call Utils.SetFocusToDwgView()

        'Выбираем точки
        exitThere = False
        Dim layerNames As New List(Of String)
        choice = vbNullString

        Try
            Using locker As DocumentLock = doc.LockDocument()

                Select Case Initialization.environment
                    Case "ACAD"
                        'Передаем содержимое коллекции слоев трехмерной точки
                        If LayerNamesToArray(layerNames, errMsg, False) = False Then
                            ed.WriteMessage(vbCrLf & errMsg)
                            Call UnlockFormControls()
                            Exit Sub
                        End If

                        'Находим, какой слой выбран пользователем и копируем точки
                        Call GetSelection(RequestType.DesignPoints, layerNames)
                        If exitThere = True Then
                            ed.WriteMessage(vbCrLf & errMsg)
                            Call UnlockFormControls()
                            Exit Sub
                        End If
                        If GetPointsFromLayer(choice, designPointsIDs, errMsg) = False Then
                            ed.WriteMessage(vbCrLf & errMsg)
                            Call UnlockFormControls()
                            Exit Sub
                        End If

                        'Находим, какой слой выбран пользователем и копируем точки
                        layerNames.Remove(choice)
                        Call GetSelection(RequestType.SurveyPoints, layerNames)
                        If exitThere = True Then
                            ed.WriteMessage(vbCrLf & errMsg)
                            Call UnlockFormControls()
                            Exit Sub
                        End If
                        If GetPointsFromLayer(choice, surveyPointsIDs, errMsg) = False Then
                            ed.WriteMessage(vbCrLf & errMsg)
                            Call UnlockFormControls()
                            Exit Sub
                        End If

                        'Проверяем наличие и заморозку слоя в текущем пространстве
                        Call LayerControl(zLayer)

                        'Присваиваем значения октодереву
                        Dim octreePointsDB As Octree
                        octreePointsDB = New Octree(xMax, xMin, yMax, yMin, fragment, level, surveyPointsIDs.Count)
                        Call DBPointsToOctreeNodes(octreePointsDB, surveyPointsIDs)

                        'Перебираем точки
                        Dim designPointID As ObjectId
                        For Each designPointID In designPointsIDs
                            'Получаем координаты объекта текущей точки в параметрическом пространстве
                            designPtAC = GetDBPointCoordinatesByID(designPointID)
                            Dim surveyPointID As ObjectId
                            'Присваиваем выходные значения октодерева найденным объектам
                            surveyPointID = octreePointsDB.GetNode(designPtAC.X, designPtAC.Y, 0, radius)

                            If surveyPointID = ObjectId.Null Then
                                warningMsg = "Не для каждой проектной точки найдена фактическая пара в указанном радиусе поиска. "
                            Else
                                'Получаем координаты найденной точки в октодереве
                                surveyPtAC = GetDBPointCoordinatesByID(surveyPointID)

                                'Расстановка обозначений отклонений
                                Dim dOfZ As String
                                dOfZ = GetDifference(designPtAC.Z, surveyPtAC.Z, units)
                                'Знаки отклонений
                                Dim dOfZSign As String
                                dOfZSign = GetSignOfZDifference(designPtAC.Z, surveyPtAC.Z, units)
                                'Опция цветового оформления вертикальных отклонений
                                Dim colordZ As Integer
                                If toleranceOnTop = False AndAlso toleranceOnBottom = False Then
                                    colordZ = CInt(Byte.MaxValue * 0.0275)
                                Else
                                    colordZ = GetColorOfZDifference(designPtAC.Z, surveyPtAC.Z, units, toleranceOnTop, toleranceTop, toleranceOnBottom, toleranceBottom)
                                End If

                                'Отрисовка фактических точек и вертикальных отклонений
                                Call DrawZDifference(designPtAC, zLayer,
                                                     quarter,
                                                     dOfZ, dOfZSign, colordZ,
                                                     Offset, Scale)
                            End If
                        Next

                    Case "C3D"
                        '***Требуется обновление коллекций***
                        Call UpdateExistPointGroups()

                        'Передаем содержимое в коллекцию название точечных групп
                        If GroupNamesToArray(layerNames, errMsg, False) = False Then
                            ed.WriteMessage(vbCrLf & errMsg)
                            Call UnlockFormControls()
                            Exit Sub
                        End If

                        'Находим, какая точечная группа выбрана пользователем и копируем точки
                        Call GetSelection(RequestType.DesignPoints, layerNames)
                        If exitThere = True Then
                            ed.WriteMessage(vbCrLf & errMsg)
                            Call UnlockFormControls()
                            Exit Sub
                        End If
                        If GetPointsFromGroup(choice, designPointsIDs, errMsg) = False Then
                            ed.WriteMessage(vbCrLf & errMsg)
                            Call UnlockFormControls()
                            Exit Sub
                        End If

                        'Находим, какая точечная группа выбрана пользователем и копируем точки
                        layerNames.Remove(choice)
                        Call GetSelection(RequestType.SurveyPoints, layerNames)
                        If exitThere = True Then
                            ed.WriteMessage(vbCrLf & errMsg)
                            Call UnlockFormControls()
                            Exit Sub
                        End If
                        If GetPointsFromGroup(choice, surveyPointsIDs, errMsg) = False Then
                            ed.WriteMessage(vbCrLf & errMsg)
                            Call UnlockFormControls()
                            Exit Sub
                        End If

                        'Проверяем наличие и заморозку слоя в текущем пространстве
                        Call LayerControl(zLayer)

                        'Присваиваем значения октодереву
                        Dim octreePointsCOGO As Octree
                        octreePointsCOGO = New Octree(xMax, xMin, yMax, yMin, fragment, level, surveyPointsIDs.Count)
                        Call COGOPointsToOctreeNodes(octreePointsCOGO, surveyPointsIDs)

                        'Перебираем точки
                        Dim designPointID As ObjectId
                        For Each designPointID In designPointsIDs
                            'Получаем координаты объекта текущей точки в параметрическом пространстве
                            designPtAC = GetCOGOPointCoordinatesByID(designPointID)
                            Dim surveyPointID As ObjectId
                            'Присваиваем выходные значения октодерева найденным объектам
                            surveyPointID = octreePointsCOGO.GetNode(designPtAC.X, designPtAC.Y, 0, radius)

                            If surveyPointID = ObjectId.Null Then
                                warningMsg = "Не для каждой проектной точки найдена фактическая пара в указанном радиусе поиска. "
                            Else
                                'Присваиваем координаты найденной точки в SCS
                                surveyPtAC = GetCOGOPointCoordinatesByID(surveyPointID)

                                'Расстановка обозначений отклонений
                                Dim dOfZ As String
                                dOfZ = GetDifference(designPtAC.Z, surveyPtAC.Z, units)

                                Dim dOfZSign As String
                                dOfZSign = GetSignOfZDifference(designPtAC.Z, surveyPtAC.Z, units)

                                'Опция цветового оформления верхней и нижней отметки
                                Dim colordZ As Integer
                                If toleranceOnTop = False AndAlso toleranceOnBottom = False Then
                                    colordZ = CInt(Byte.MaxValue * 0.0275)
                                Else
                                    colordZ = GetColorOfZDifference(designPtAC.Z, surveyPtAC.Z, units, toleranceOnTop, toleranceTop, toleranceOnBottom, toleranceBottom)
                                End If

                                'Отрисовка фактических точек и вертикальных отклонений
                                Call DrawZDifference(designPtAC, zLayer,
                                                     quarter,
                                                     dOfZ, dOfZSign, colordZ,
                                                     Offset, Scale)
                            End If
                        Next

                    Case "NA"
                        ed.WriteMessage(vbCrLf & "Невозможно определить хост-приложение. ")
                End Select

                'Выводим предупреждение, если условия цикла не выполнены
                If warningMsg IsNot Nothing Then ed.WriteMessage(vbCrLf & warningMsg)
            End Using
        Catch ex As System.Exception
            ed.WriteMessage(vbCrLf & "Во время выполнения произошла ошибка. ")
        End Try

        'Освобождаем элементы пользовательского интерфейса
        Call UnlockFormControls()
    End Sub
#End Region

#Region " Перпендикулярные проекции на базовую линию "
    ''' <summary>
    ''' Строит прямые отклонения по высоте и в плане относительно базовой линии и
    ''' динамически перемещает отклонение по высоте.
    ''' </summary>
    <CommandMethod("CustomPerpZProcessing")>
    Public Sub PZDIFFS()
        'Устанавливаем начальные значения для 
        Dim baseLineAPt As Point3d
        Dim baseLineBPt As Point3d
        Dim surveyPt As Point3d
        Dim perpPt As Point3d
        'Смещение отклонений по типам и масштаб текста
        Dim Offset As Double
        Offset = My.Settings.Offset
        Dim Scale As Double
        Scale = My.Settings.Scale
        'Устанавливаем единицы и разброс отметок
        Dim units As Double
        units = My.Settings.Units
        Dim toleranceOnPlane As Boolean
        Dim tolerancePlane As Double
        toleranceOnPlane = My.Settings.PlaneToleranceOn
        tolerancePlane = My.Settings.PlaneTolerance
        Dim toleranceOnTop As Boolean
        Dim toleranceTop As Double
        toleranceOnTop = My.Settings.TopToleranceOn
        toleranceTop = My.Settings.TopTolerance
        Dim toleranceOnBottom As Boolean
        Dim toleranceBottom As Double
        toleranceOnBottom = My.Settings.BottomToleranceOn
        toleranceBottom = My.Settings.BottomTolerance
        'Присваиваем начальные значения глобальным переменным
        Dim desDimStr As String = vbNullString
        Dim desSymbolSide As SByte
        Dim desDimRotation As Double = 0.0#

        'Устанавливаем ссылку на графическую область
        doc = Application.DocumentManager.MdiActiveDocument
        ed = doc.Editor
        db = doc.Database

        'Проверяем выполнение команд и разрешаем выполнение
        Call LockFormControls()
        Call Unselect()
        errMsg = vbNullString

        'Возвращаем фокус в область построения
        Call Utils.SetFocusToDwgView()

        Try
            Using locker As DocumentLock = doc.LockDocument()
                'Проверяем наличие и заморозку слоя в текущем пространстве
                Call LayerControl(xyLayer)
                Call LayerControl(zLayer)

                'Устанавливаем базовую линию
                If GetBaseline(GlobalOrLocal.Global, baseLineAPt, baseLineBPt, errMsg) = False Then
                    ed.WriteMessage(vbCrLf & errMsg)
                    Call UnlockFormControls()
                    Exit Sub
                End If
                'Устанавливаем сторону построения
                If GetDrawSide(GlobalOrLocal.Global, baseLineAPt, baseLineBPt, True, desSymbolSide, errMsg) = False Then
                    ed.WriteMessage(vbCrLf & errMsg)
                    Call UnlockFormControls()
                    Exit Sub
                End If

                Do
                    'Устанавливаем значение отклонения и динамически перемещаем отклонение по высоте
                    Dim requireNewLine As Boolean = False
                    ' A False return with requireNewLine True means the user asked for a new baseline
                    ' and a new drawing side; the loop then goes on with them. A False return
                    ' without it ends the loop.
                    If GetFirstPointOfPerpendicular(surveyPt, requireNewLine, errMsg) = False Then
                        If requireNewLine = False Then
                            ed.WriteMessage(vbCrLf & errMsg)
                            Exit Do
                        Else
                            'Устанавливаем базовую линию
                            If GetBaseline(GlobalOrLocal.Global, baseLineAPt, baseLineBPt, errMsg) = False Then
                                ed.WriteMessage(vbCrLf & errMsg)
                                Call UnlockFormControls()
                                Exit Do
                            End If
                            'Устанавливаем сторону построения
                            If GetDrawSide(GlobalOrLocal.Global, baseLineAPt, baseLineBPt, True, desSymbolSide, errMsg) = False Then
                                ed.WriteMessage(vbCrLf & errMsg)
                                Call UnlockFormControls()
                                Exit Do
                            End If
                        End If

                    Else
                        'Строим прямые отклонения
                        perpPt = GetBaseOfPerpendicular(baseLineAPt, baseLineBPt, surveyPt)

                        '*** Расчет проектного значения и фактического отклонения ***
                        'Плановое отклонение (в общем случае - только при наличии проекции)
                        desDimStr = GetDifference(perpPt, surveyPt, units)

                        'Цвет линейного отклонения
                        Dim desDimColor As Integer
                        If toleranceOnPlane = False Then
                            desDimColor = CInt(Byte.MaxValue * 0.0275)
                        Else
                            desDimColor = GetColorOfPlaneDifference(perpPt, surveyPt, units, tolerancePlane)
                        End If

                        'При расположении точки на базовой линии
                        'данные отклонения в плане не строятся
                        If Math.Round(Math.Sqrt((perpPt.X - surveyPt.X) ^ 2 + (perpPt.Y - surveyPt.Y) ^ 2), 3) = 0.0# Then
                            surveyPt = GetFakePerpendicularPoint(baseLineAPt, baseLineBPt, New Point3d(perpPt.X, perpPt.Y, surveyPt.Z))
                        End If

                        'Вертикальные отклонения
                        Dim dOfZ As String
                        ' The design elevation is the Z of the first baseline point. The second
                        ' point's Z is not used, so the baseline is treated as level. This is read
                        ' after the substitution above, whose point keeps the survey point's Z.
                        dOfZ = GetDifference(baseLineAPt.Z, surveyPt.Z, units)
                        'Знаки вертикальных отклонений
                        Dim dOfZSign As String
                        dOfZSign = GetSignOfZDifference(baseLineAPt.Z, surveyPt.Z, units)
                        'Опция цветового оформления верхней и нижней отметки
                        Dim colordZ As Integer
                        ' Here the tolerance switches are passed straight to
                        ' GetColorOfZDifference, without the colour 7 shortcut the point commands
                        ' use when both are off.
                        colordZ = GetColorOfZDifference(baseLineAPt.Z, surveyPt.Z, units, toleranceOnTop, toleranceTop, toleranceOnBottom, toleranceBottom)

                        'Отображение линейных отклонений
                        Call DrawPerpendicularDifference(baseLineAPt, baseLineBPt, surveyPt, perpPt,
                                                         xyLayer,
                                                         desSymbolSide, desDimStr, desDimColor,
                                                         Offset, Scale, desDimRotation)

                        'Динамическое перемещение отклонений по высоте
                        If DrawAndDragZDifference(perpPt, zLayer,
                                                  dOfZ, dOfZSign, colordZ,
                                                  desDimRotation,
                                                  Scale, errMsg) = False Then
                            ed.WriteMessage(vbCrLf & errMsg)
                            Exit Do
                        End If
                    End If
                Loop
            End Using
        Catch ex As System.Exception
            ed.WriteMessage(vbCrLf & "Во время выполнения произошла ошибка. ")
        End Try
        Call UnlockFormControls()
    End Sub

    ''' <summary>
    ''' Строит прямые отклонения в плане относительно базовой линии.
    ''' </summary>
    <CommandMethod("CustomPerpProcessing")>
    Public Sub PDIFFS()
        'Устанавливаем начальные значения для 
        Dim baseLineAPt As Point3d
        Dim baseLineBPt As Point3d
        Dim surveyPt As Point3d
        Dim perpPt As Point3d
        'Смещение отклонений по типам и масштаб текста
        Dim Offset As Double
        Offset = My.Settings.Offset
        Dim Scale As Double
        Scale = My.Settings.Scale
        'Устанавливаем единицы и разброс отметок
        Dim units As Double
        units = My.Settings.Units
        Dim toleranceOnPlane As Boolean
        Dim tolerancePlane As Double
        toleranceOnPlane = My.Settings.PlaneToleranceOn
        tolerancePlane = My.Settings.PlaneTolerance
        'Присваиваем начальные значения глобальным переменным
        Dim desDimStr As String = Nothing
        Dim desSymbolSide As SByte

        'Устанавливаем ссылку на графическую область
        doc = Application.DocumentManager.MdiActiveDocument
        ed = doc.Editor
        db = doc.Database

        'Проверяем выполнение команд и разрешаем выполнение
        Call LockFormControls()
        Call Unselect()
        errMsg = vbNullString

        'Возвращаем фокус в область построения
        Call Utils.SetFocusToDwgView()

        Try
            Using locker As DocumentLock = doc.LockDocument()
                'Проверяем наличие и заморозку слоя в текущем пространстве
                Call LayerControl(xyLayer)

                'Устанавливаем базовую линию
                If GetBaseline(GlobalOrLocal.Global, baseLineAPt, baseLineBPt, errMsg) = False Then
                    ed.WriteMessage(vbCrLf & errMsg)
                    Call UnlockFormControls()
                    Exit Sub
                End If
                'Устанавливаем сторону построения
                If GetDrawSide(GlobalOrLocal.Global, baseLineAPt, baseLineBPt, True, desSymbolSide, errMsg) = False Then
                    ed.WriteMessage(vbCrLf & errMsg)
                    Call UnlockFormControls()
                    Exit Sub
                End If

                Do
                    'Устанавливаем значение отклонения
                    Dim requireNewLine As Boolean = False
                    If GetFirstPointOfPerpendicular(surveyPt, requireNewLine, errMsg) = False Then
                        If requireNewLine = False Then
                            ed.WriteMessage(vbCrLf & errMsg)
                            Exit Do
                        Else
                            'Устанавливаем базовую линию
                            If GetBaseline(GlobalOrLocal.Global, baseLineAPt, baseLineBPt, errMsg) = False Then
                                ed.WriteMessage(vbCrLf & errMsg)
                                Call UnlockFormControls()
                                Exit Do
                            End If
                            'Устанавливаем сторону построения
                            If GetDrawSide(GlobalOrLocal.Global, baseLineAPt, baseLineBPt, True, desSymbolSide, errMsg) = False Then
                                ed.WriteMessage(vbCrLf & errMsg)
                                Call UnlockFormControls()
                                Exit Do
                            End If
                        End If
                    Else
                        'Строим прямые отклонения
                        perpPt = GetBaseOfPerpendicular(baseLineAPt, baseLineBPt, surveyPt)

                        '*** Расчет проектного значения и фактического отклонения ***
                        'Плановое отклонение (в общем случае - только при наличии проекции)
                        desDimStr = GetDifference(perpPt, surveyPt, units)

                        'Цвет линейного отклонения
                        Dim desDimColor As Integer
                        If toleranceOnPlane = False Then
                            desDimColor = CInt(Byte.MaxValue * 0.0275)
                        Else
                            desDimColor = GetColorOfPlaneDifference(perpPt, surveyPt, units, tolerancePlane)
                        End If

                        'При расположении точки на базовой линии
                        'данные отклонения в плане не строятся
                        If Math.Round(Math.Sqrt((perpPt.X - surveyPt.X) ^ 2 + (perpPt.Y - surveyPt.Y) ^ 2), 3) = 0.0# Then
                            surveyPt = GetFakePerpendicularPoint(baseLineAPt, baseLineBPt, perpPt)
                        End If

                        'Отображение линейных отклонений
                        Call DrawPerpendicularDifference(baseLineAPt, baseLineBPt, surveyPt, perpPt,
                                                         xyLayer,
                                                         desSymbolSide, desDimStr, desDimColor,
                                                         Offset, Scale, 0.0#)
                    End If
                Loop
            End Using
        Catch ex As System.Exception
            ed.WriteMessage(vbCrLf & "Во время выполнения произошла ошибка. ")
        End Try

        'Освобождаем элементы пользовательского интерфейса
        Call UnlockFormControls()
    End Sub

    ''' <summary>
    ''' Строит прямые отклонения по высоте и в плане относительно базовой линии для выбранных
    ''' фактических точек.
    ''' </summary>
    <CommandMethod("AutoPerpZProcessing")>
    Public Sub APZDIFFS()
        'Устанавливаем начальные значения для 
        Dim baseLineAPt As Point3d
        Dim baseLineBPt As Point3d
        Dim surveyPt As Point3d
        Dim perpPt As Point3d
        'смещение отклонений по типам
        Dim Offset As Double
        Offset = My.Settings.Offset
        'Масштаб текста отклонений
        Dim Scale As Double
        Scale = My.Settings.Scale
        'Устанавливаем единицы и разброс отметок
        Dim units As Double
        units = My.Settings.Units
        Dim toleranceOnPlane As Boolean
        Dim tolerancePlane As Double
        toleranceOnPlane = My.Settings.PlaneToleranceOn
        tolerancePlane = My.Settings.PlaneTolerance
        Dim toleranceOnTop As Boolean
        Dim toleranceTop As Double
        toleranceOnTop = My.Settings.TopToleranceOn
        toleranceTop = My.Settings.TopTolerance
        Dim toleranceOnBottom As Boolean
        Dim toleranceBottom As Double
        toleranceOnBottom = My.Settings.BottomToleranceOn
        toleranceBottom = My.Settings.BottomTolerance

        'Переопределяем выбор с клавиатуры
        Dim desDimStr As String = Nothing
        Dim desSymbolSide As SByte
        Dim pointIDs As ObjectId() = Nothing

        'Устанавливаем ссылку на графическую область
        doc = Application.DocumentManager.MdiActiveDocument
        ed = doc.Editor
        db = doc.Database

        'Проверяем выполнение команд и разрешаем выполнение
        Call LockFormControls()
        Call Unselect()
        errMsg = vbNullString

        'Возвращаем фокус в область построения
        Call Utils.SetFocusToDwgView()

        Try
            Using locker As DocumentLock = doc.LockDocument()
                'Выбираем точки
                Dim choice As String = Initialization.environment
                Select Case choice
                    Case "ACAD"
                        'Проверяем наличие и заморозку слоя в текущем пространстве
                        Call LayerControl(xyLayer)
                        Call LayerControl(zLayer)

                        'Получаем базовую линию
                        If GetBaseline(GlobalOrLocal.Global, baseLineAPt, baseLineBPt, errMsg) = False Then
                            ed.WriteMessage(vbCrLf & errMsg)
                            Call UnlockFormControls()
                            Exit Sub
                        End If
                        'Устанавливаем сторону построения
                        If GetDrawSide(GlobalOrLocal.Global, baseLineAPt, baseLineBPt, True, desSymbolSide, errMsg) = False Then
                            ed.WriteMessage(vbCrLf & errMsg)
                            Call UnlockFormControls()
                            Exit Sub
                        End If

                        'Выбираем точки для разбивки
                        If ObjectSelection("POINT", "фактические точки", pointIDs, errMsg) = False Then
                            ed.WriteMessage(vbCrLf & errMsg)
                            Call UnlockFormControls()
                            Exit Sub
                        End If

                        'Цикл перпендикуляров
                        Dim pointID As ObjectId
                        ' Every selected survey point is projected onto the same baseline. There
                        ' is no search radius or pairing here.
                        For Each pointID In pointIDs
                            surveyPt = GetDBPointCoordinatesByID(pointID)
                            'Вычисляем проекцию фактической точки
                            perpPt = GetBaseOfPerpendicular(baseLineAPt, baseLineBPt, surveyPt)
                            'Расчет проектного значения и фактического отклонения в плане
                            desDimStr = GetDifference(perpPt, surveyPt, units)

                            'Цвет линейного отклонения
                            Dim desDimColor As Integer
                            If toleranceOnPlane = False Then
                                desDimColor = CInt(Byte.MaxValue * 0.0275)
                            Else
                                desDimColor = GetColorOfPlaneDifference(perpPt, surveyPt, units, tolerancePlane)
                            End If

                            'При расположении точки на базовой линии
                            'данные отклонения в плане не строятся
                            If Math.Round(Math.Sqrt((perpPt.X - surveyPt.X) ^ 2 + (perpPt.Y - surveyPt.Y) ^ 2), 3) = 0.0# Then
                                surveyPt = GetFakePerpendicularPoint(baseLineAPt, baseLineBPt, New Point3d(perpPt.X, perpPt.Y, surveyPt.Z))
                            End If

                            'Отображение линейных отклонений
                            Call DrawPerpendicularDifference(baseLineAPt, baseLineBPt, surveyPt, perpPt,
                                                             xyLayer,
                                                             desSymbolSide, desDimStr, desDimColor,
                                                             Offset, Scale, 0.0#)

                            'Расчет проектного значения и фактического отклонения по высоте
                            Dim dOfZ As String
                            ' The height is taken after a point lying on the baseline has been
                            ' replaced; the substitute point keeps the survey point's Z.
                            dOfZ = GetDifference(baseLineAPt.Z, surveyPt.Z, units)
                            'Знаки вертикальных отклонений
                            Dim dOfZSign As String
                            dOfZSign = GetSignOfZDifference(baseLineAPt.Z, surveyPt.Z, units)

                            'Значение цвета отклонения по высоте
                            Dim colordZ As Integer
                            colordZ = GetColorOfZDifference(baseLineAPt.Z, surveyPt.Z, units, toleranceOnTop, toleranceTop, toleranceOnBottom, toleranceBottom)

                            'Отображение вертикальных отклонений
                            Call DrawPerpendicularZDifference(baseLineAPt, baseLineBPt, surveyPt, perpPt,
                                                              zLayer,
                                                              desSymbolSide, dOfZ, dOfZSign, colordZ,
                                                              Offset, Scale)
                        Next

                    Case "C3D"
                        'Проверяем наличие и заморозку слоя в текущем пространстве
                        Call LayerControl(xyLayer)
                        Call LayerControl(zLayer)

                        'Получаем базовую линию
                        If GetBaseline(GlobalOrLocal.Global, baseLineAPt, baseLineBPt, errMsg) = False Then
                            ed.WriteMessage(vbCrLf & errMsg)
                            Call UnlockFormControls()
                            Exit Sub
                        End If
                        'Устанавливаем сторону построения
                        If GetDrawSide(GlobalOrLocal.Global, baseLineAPt, baseLineBPt, True, desSymbolSide, errMsg) = False Then
                            ed.WriteMessage(vbCrLf & errMsg)
                            Call UnlockFormControls()
                            Exit Sub
                        End If

                        'Выбираем точки для разбивки
                        If ObjectSelection("AECC_COGO_POINT", "фактические точки COGO", pointIDs, errMsg) = False Then
                            ed.WriteMessage(vbCrLf & errMsg)
                            Call UnlockFormControls()
                            Exit Sub
                        End If

                        'Цикл проекций
                        Dim pointID As ObjectId
                        For Each pointID In pointIDs
                            surveyPt = GetCOGOPointCoordinatesByID(pointID)
                            '*** Расчет проектного значения и фактического отклонения ***
                            perpPt = GetBaseOfPerpendicular(baseLineAPt, baseLineBPt, surveyPt)
                            desDimStr = GetDifference(perpPt, surveyPt, units)

                            'Цвет отклонения в плане
                            Dim desDimColor As Integer
                            If toleranceOnPlane = False Then
                                desDimColor = CInt(Byte.MaxValue * 0.0275)
                            Else
                                desDimColor = GetColorOfPlaneDifference(perpPt, surveyPt, units, tolerancePlane)
                            End If

                            'При расположении точки на базовой линии
                            'проекцию не требуется строить
                            If Math.Round(Math.Sqrt((perpPt.X - surveyPt.X) ^ 2 + (perpPt.Y - surveyPt.Y) ^ 2), 3) = 0.0# Then
                                surveyPt = GetFakePerpendicularPoint(baseLineAPt, baseLineBPt, New Point3d(perpPt.X, perpPt.Y, surveyPt.Z))
                            End If

                            'Отображение линейных отклонений
                            Call DrawPerpendicularDifference(baseLineAPt, baseLineBPt, surveyPt, perpPt,
                                                             xyLayer,
                                                             desSymbolSide, desDimStr, desDimColor,
                                                             Offset, Scale, 0.0#)

                            'Расчет проектного значения и фактического отклонения по высоте
                            Dim dOfZ As String
                            dOfZ = GetDifference(baseLineAPt.Z, surveyPt.Z, units)

                            'Знаки вертикальных отклонений
                            Dim dOfZSign As String
                            dOfZSign = GetSignOfZDifference(baseLineAPt.Z, surveyPt.Z, units)

                            'Значение цвета отклонения по высоте
                            Dim colordZ As Integer
                            colordZ = GetColorOfZDifference(baseLineAPt.Z, surveyPt.Z, units, toleranceOnTop, toleranceTop, toleranceOnBottom, toleranceBottom)

                            'Отображение вертикальных отклонений
                            Call DrawPerpendicularZDifference(baseLineAPt, baseLineBPt, surveyPt, perpPt,
                                                              zLayer,
                                                              desSymbolSide, dOfZ, dOfZSign, colordZ,
                                                              Offset, Scale)
                        Next

                    Case "NA"
                        ed.WriteMessage(vbCrLf & "Невозможно определить хост-приложение. ")
                End Select
            End Using
        Catch ex As System.Exception
            ed.WriteMessage(vbCrLf & "Во время выполнения произошла ошибка. ")
        End Try
        Call UnlockFormControls()
    End Sub

    ''' <summary>
    ''' Строит прямые отклонения в плане относительно базовой линии для выбранных
    ''' фактических точек.
    ''' </summary>
    <CommandMethod("AutoPerpProcessing")>
    Public Sub APDIFFS()
        'Устанавливаем начальные значения для 
        Dim baseLineAPt As Point3d
        Dim baseLineBPt As Point3d
        Dim surveyPt As Point3d
        Dim perpPt As Point3d
        'смещение отклонений по типам
        Dim Offset As Double
        Offset = My.Settings.Offset
        'Масштаб текста отклонений
        Dim Scale As Double
        Scale = My.Settings.Scale
        'Устанавливаем единицы и разброс отметок
        Dim units As Double
        units = My.Settings.Units
        Dim toleranceOnPlane As Boolean
        Dim tolerancePlane As Double
        toleranceOnPlane = My.Settings.PlaneToleranceOn
        tolerancePlane = My.Settings.PlaneTolerance

        'Переопределяем выбор с клавиатуры
        Dim desDimStr As String = Nothing
        Dim desSymbolSide As SByte
        Dim pointIDs As ObjectId() = Nothing

        'Устанавливаем ссылку на графическую область
        doc = Application.DocumentManager.MdiActiveDocument
        ed = doc.Editor
        db = doc.Database

        'Проверяем выполнение команд и разрешаем выполнение
        Call LockFormControls()
        Call Unselect()
        errMsg = vbNullString

        'Возвращаем фокус в область построения
        Call Utils.SetFocusToDwgView()

        Try
            Using locker As DocumentLock = doc.LockDocument()
                'Выбираем точки
                Dim choice As String = Initialization.environment
                Select Case choice
                    Case "ACAD"
                        'Проверяем наличие и заморозку слоя в текущем пространстве
                        Call LayerControl(xyLayer)

                        'Получаем базовую линию
                        If GetBaseline(GlobalOrLocal.Global, baseLineAPt, baseLineBPt, errMsg) = False Then
                            ed.WriteMessage(vbCrLf & errMsg)
                            Call UnlockFormControls()
                            Exit Sub
                        End If
                        'Устанавливаем сторону построения
                        If GetDrawSide(GlobalOrLocal.Global, baseLineAPt, baseLineBPt, True, desSymbolSide, errMsg) = False Then
                            ed.WriteMessage(vbCrLf & errMsg)
                            Call UnlockFormControls()
                            Exit Sub
                        End If

                        'Выбираем точки для разбивки
                        If ObjectSelection("POINT", "фактические точки", pointIDs, errMsg) = False Then
                            ed.WriteMessage(vbCrLf & errMsg)
                            Call UnlockFormControls()
                            Exit Sub
                        End If

                        'Цикл перпендикуляров
                        Dim pointID As ObjectId
                        For Each pointID In pointIDs
                            surveyPt = GetDBPointCoordinatesByID(pointID)
                            'Вычисляем проекцию фактической точки
                            perpPt = GetBaseOfPerpendicular(baseLineAPt, baseLineBPt, surveyPt)
                            'Расчет проектного значения и фактического отклонения в плане
                            desDimStr = GetDifference(perpPt, surveyPt, units)

                            'Опция цветового оформления линейных отклонений
                            Dim desDimColor As Integer
                            If toleranceOnPlane = False Then
                                desDimColor = CInt(Byte.MaxValue * 0.0275)
                            Else
                                desDimColor = GetColorOfPlaneDifference(perpPt, surveyPt, units, tolerancePlane)
                            End If

                            'При расположении точки на базовой линии
                            'данные отклонения в плане не строятся
                            If Math.Round(Math.Sqrt((perpPt.X - surveyPt.X) ^ 2 + (perpPt.Y - surveyPt.Y) ^ 2), 3) = 0.0# Then
                                surveyPt = GetFakePerpendicularPoint(baseLineAPt, baseLineBPt, perpPt)
                            End If

                            'Отображение линейных отклонений
                            Call DrawPerpendicularDifference(baseLineAPt, baseLineBPt, surveyPt, perpPt,
                                                             xyLayer,
                                                             desSymbolSide, desDimStr, desDimColor,
                                                             Offset, Scale, 0.0#)
                        Next

                    Case "C3D"
                        'Проверяем наличие и заморозку слоя в текущем пространстве
                        Call LayerControl(xyLayer)

                        'Получаем базовую линию
                        If GetBaseline(GlobalOrLocal.Global, baseLineAPt, baseLineBPt, errMsg) = False Then
                            ed.WriteMessage(vbCrLf & errMsg)
                            Call UnlockFormControls()
                            Exit Sub
                        End If
                        'Устанавливаем сторону построения
                        If GetDrawSide(GlobalOrLocal.Global, baseLineAPt, baseLineBPt, True, desSymbolSide, errMsg) = False Then
                            ed.WriteMessage(vbCrLf & errMsg)
                            Call UnlockFormControls()
                            Exit Sub
                        End If

                        'Выбираем точки для разбивки
                        If ObjectSelection("AECC_COGO_POINT", "фактические точки COGO", pointIDs, errMsg) = False Then
                            ed.WriteMessage(vbCrLf & errMsg)
                            Call UnlockFormControls()
                            Exit Sub
                        End If

                        'Цикл проекций
                        Dim pointID As ObjectId
                        For Each pointID In pointIDs
                            surveyPt = GetCOGOPointCoordinatesByID(pointID)
                            '*** Расчет проектного значения и фактического отклонения ***
                            perpPt = GetBaseOfPerpendicular(baseLineAPt, baseLineBPt, surveyPt)
                            desDimStr = GetDifference(perpPt, surveyPt, units)

                            'Цвет отклонения в плане
                            Dim desDimColor As Integer
                            If toleranceOnPlane = False Then
                                desDimColor = CInt(Byte.MaxValue * 0.0275)
                            Else
                                desDimColor = GetColorOfPlaneDifference(perpPt, surveyPt, units, tolerancePlane)
                            End If

                            'При расположении точки на базовой линии
                            'проекцию не требуется строить
                            If Math.Round(Math.Sqrt((perpPt.X - surveyPt.X) ^ 2 + (perpPt.Y - surveyPt.Y) ^ 2), 3) = 0.0# Then
                                surveyPt = GetFakePerpendicularPoint(baseLineAPt, baseLineBPt, perpPt)
                            End If

                            'Отображение линейных отклонений
                            Call DrawPerpendicularDifference(baseLineAPt, baseLineBPt, surveyPt, perpPt,
                                                             xyLayer,
                                                             desSymbolSide, desDimStr, desDimColor,
                                                             Offset, Scale, 0.0#)
                        Next

                    Case "NA"
                        ed.WriteMessage(vbCrLf & "Невозможно определить хост-приложение. ")
                End Select
            End Using
        Catch ex As System.Exception
            ed.WriteMessage(vbCrLf & "Во время выполнения произошла ошибка. ")
        End Try
        Call UnlockFormControls()
    End Sub
#End Region

#Region " Ступенчатые проекции на базовую линию "
    ''' <summary>
    ''' Строит ступенчатые отклонения по высоте и в плане 
    ''' относительно базовой линии.
    ''' </summary>
    <CommandMethod("VertProcessing")>
    Public Sub VERTDIFFS()
        'Устанавливаем начальные значения для
        Dim baseLineAPt As Point3d
        Dim baseLineBPt As Point3d
        Dim vertSide As SByte
        Dim surveyBtPt As Point3d
        Dim perpBtPt As Point3d
        Dim surveyTpPt As Point3d
        Dim perpTpPt As Point3d
        'Смещение отклонений по типам и масштаб текста
        Dim Offset As Double
        Offset = My.Settings.Offset
        Dim Scale As Double
        Scale = My.Settings.Scale
        Dim units As Double
        units = My.Settings.Units
        'Устанавливаем единицы и разброс отметок
        Dim toleranceOnPlane As Boolean
        Dim tolerancePlane As Double
        toleranceOnPlane = My.Settings.PlaneToleranceOn
        tolerancePlane = My.Settings.PlaneTolerance

        'Устанавливаем ссылку на графическую область
        doc = Application.DocumentManager.MdiActiveDocument
        ed = doc.Editor
        db = doc.Database

        'Проверяем выполнение команд и разрешаем выполнение
        Call LockFormControls()
        Call Unselect()
        errMsg = vbNullString

        'Возвращаем фокус в область построения
        Call Utils.SetFocusToDwgView()
        exitThere = False

        Dim desDimTop As String = Nothing
        Dim desDimBottom As String = Nothing

        Try
            Using locker As DocumentLock = doc.LockDocument()
                'Проверяем наличие и заморозку слоя в текущем пространстве
                Call LayerControl(xyLayer)

                'Устанавливаем базовую линию
                If GetBaseline(GlobalOrLocal.Local, baseLineAPt, baseLineBPt, errMsg) = False Then
                    ed.WriteMessage(vbCrLf & errMsg)
                    Call UnlockFormControls()
                    Exit Sub
                End If
                'Устанавливаем сторону построения
                If GetDrawSide(GlobalOrLocal.Local, baseLineAPt, baseLineBPt, False, vertSide, errMsg) = False Then
                    ed.WriteMessage(vbCrLf & errMsg)
                    Call UnlockFormControls()
                    Exit Sub
                End If

                'Начинаем цикл по измерению точек сверху и снизу
                Do
                    'Устанавливаем значения отклонений
                    Dim requireNewEdge As Boolean = False
                    If GetUpperAndLowerSurveyPoints(surveyTpPt, surveyBtPt, requireNewEdge, errMsg) = False Then
                        If requireNewEdge = False Then
                            ed.WriteMessage(vbCrLf & errMsg)
                            Exit Do
                        Else
                            'Устанавливаем базовую линию
                            If GetBaseline(GlobalOrLocal.Local, baseLineAPt, baseLineBPt, errMsg) = False Then
                                ed.WriteMessage(vbCrLf & errMsg)
                                Call UnlockFormControls()
                                Exit Do
                            End If
                            'Устанавливаем сторону построения
                            If GetDrawSide(GlobalOrLocal.Local, baseLineAPt, baseLineBPt, False, vertSide, errMsg) = False Then
                                ed.WriteMessage(vbCrLf & errMsg)
                                Exit Do
                            End If
                        End If
                    Else
                        'Строим перпендикуляры
                        perpTpPt = GetBaseOfPerpendicular(baseLineAPt, baseLineBPt, surveyTpPt)
                        perpBtPt = GetBaseOfPerpendicular(baseLineAPt, baseLineBPt, surveyBtPt)
                        ' The prefixes mark the top and bottom readings. For example, a top offset
                        ' of "15" is shown as "В15".
                        desDimTop = "В" & GetDifference(perpTpPt, surveyTpPt, units)
                        desDimBottom = "Н" & GetDifference(perpBtPt, surveyBtPt, units)

                        'Цвет вертикальных отклонений
                        Dim desColorTop As Integer
                        Dim desColorBottom As Integer
                        If toleranceOnPlane = False Then
                            desColorTop = CInt(Byte.MaxValue * 0.0275)
                            desColorBottom = CInt(Byte.MaxValue * 0.0275)
                        Else
                            desColorTop = GetColorOfPlaneDifference(perpTpPt, surveyTpPt, units, tolerancePlane)
                            ' Top and bottom are checked against the same plan tolerance, each on
                            ' its own point.
                            desColorBottom = GetColorOfPlaneDifference(perpBtPt, surveyBtPt, units, tolerancePlane)
                        End If

                        ' Each point is checked separately, so one reading may get a substitute
                        ' point while the other is drawn as measured.
                        If Math.Round(Math.Sqrt((perpTpPt.X - surveyTpPt.X) ^ 2 + (perpTpPt.Y - surveyTpPt.Y) ^ 2), 3) = 0.0# Then
                            surveyTpPt = GetFakePerpendicularPoint(baseLineAPt, baseLineBPt, perpTpPt)
                        End If

                        If Math.Round(Math.Sqrt((perpBtPt.X - surveyBtPt.X) ^ 2 + (perpBtPt.Y - surveyBtPt.Y) ^ 2), 3) = 0.0# Then
                            surveyBtPt = GetFakePerpendicularPoint(baseLineAPt, baseLineBPt, perpBtPt)
                        End If

                        'Рисуем перпендикуляры и перемещаем высотные отклонения
                        If DrawAndDragVertDifferences(baseLineAPt, baseLineBPt,
                                                       surveyTpPt, perpTpPt,
                                                       surveyBtPt, perpBtPt,
                                                       xyLayer, vertSide, desDimTop, desColorTop, desDimBottom, desColorBottom, Offset, Scale, errMsg) = False Then
                            ed.WriteMessage(vbCrLf & errMsg)
                            Exit Do
                        End If
                    End If
                Loop
            End Using
        Catch ex As System.Exception
            ed.WriteMessage(vbCrLf & "Во время выполнения произошла ошибка. ")
        End Try
        Call UnlockFormControls()
    End Sub
#End Region

#Region " Отклонение от линейных данных "
    ''' <summary>
    ''' Строит динамический блок отклонения от линейных данных по проектной
    ''' и фактической точкам.
    ''' </summary>
    <CommandMethod("DimProcessing")>
    Public Sub DIMDIFFS()
        'Initialize base variables
        Dim blockName As String = "XYZDifferences - Линейное отклонение"
        Dim fileName As String = "blocks.dwg"
        Dim dimStyleName As String = "Метры@1.000"

        'Установка единиц и масштаба текста
        Dim units As Double
        units = My.Settings.Units
        Dim Scale As Double
        Scale = My.Settings.Scale
        'Устанавливаем единицы и разброс отметок
        Dim toleranceOnPlane As Boolean
        Dim tolerancePlane As Double
        toleranceOnPlane = My.Settings.PlaneToleranceOn
        tolerancePlane = My.Settings.PlaneTolerance
        'Общие настройки вывода данных отклонения
        Dim brackets As Boolean
        brackets = My.Settings.Brackets

        'Устанавливаем ссылку на графическую область AutoCAD
        'и проверяем выполненние цикла выбора
        doc = Application.DocumentManager.MdiActiveDocument
        ed = doc.Editor
        db = doc.Database

        ' The panel is disabled before any prompt; every Exit Sub below re-enables it first.
        Call LockFormControls()
        Call Unselect()
        errMsg = vbNullString

        'Возвращаем фокус в область построения
        Call Utils.SetFocusToDwgView()

        Try
            Using locker As DocumentLock = doc.LockDocument()
                'Проверяем наличие блока в чертеже
                If BlockControl(fileName, blockName, errMsg) = False Then
                    ed.WriteMessage(vbCrLf & errMsg)
                    Call UnlockFormControls()
                    Exit Sub
                End If

                'Устанавливаем базовую линию
                If GetBaseline(GlobalOrLocal.Local, baseLineAPt, baseLineBPt, errMsg) = False Then
                    ed.WriteMessage(vbCrLf & errMsg)
                    Call UnlockFormControls()
                    Exit Sub
                End If

                Do
                    'Сбрасываем переменные и сохраняем значение масштаба
                    Dim requireNewAxis As Boolean = False
                    ' params is reset at the start of every pass so that the height, rack use and
                    ' side of the previous block do not carry over into the next one.
                    params.State = InternalStructures.BlockParameters.BlockState.Init
                    params.Direction = InternalStructures.BlockParameters.Side.Right
                    params.Height = 0.0#
                    params.Scale = My.Settings.Scale
                    params.Width = 0.0#
                    ' The rack is off by default and is switched on only when the text is wider
                    ' than the offset.
                    params.UseRack = InternalStructures.BlockParameters.Rack.NotUse
                    params.VerticalPosition = InternalStructures.BlockParameters.Position.Top

                    ' A False return with requireNewAxis True means the user asked for a new
                    ' baseline instead of points. The loop then redefines the baseline and
                    ' continues. A False return without it ends the loop, and the dimension style
                    ' step after the loop still runs.
                    If GetLinearDimensionPoints(desDimPt, surDimPt, requireNewAxis, errMsg) = False Then
                        If requireNewAxis = False Then
                            ed.WriteMessage(vbCrLf & errMsg)
                            Exit Do
                        Else
                            'Устанавливаем базовую линию
                            If GetBaseline(GlobalOrLocal.Local, baseLineAPt, baseLineBPt, errMsg) = False Then
                                ed.WriteMessage(vbCrLf & errMsg)
                                Exit Do
                            End If
                        End If
                    Else
                        'Check if points are situated on one side
                        Dim desSide As SByte = GetPointSide(baseLineAPt, baseLineBPt, desDimPt)
                        ' A result of 0 means the design point lies on the baseline, so the design
                        ' offset would be zero. The whole command stops here rather than skipping
                        ' the point.
                        If desSide = 0 Then
                            ed.WriteMessage(vbCrLf & "Проектный размер не может быть равен 0. ")
                            Call UnlockFormControls()
                            Exit Sub
                        Else
                            Dim suSide As SByte = GetPointSide(baseLineAPt, baseLineBPt, surDimPt)
                            ' A survey point exactly on the baseline (side 0) passes this check,
                            ' and the direction chosen for the design point is kept.
                            If desSide <> 0 AndAlso suSide <> 0 Then
                                If desSide <> suSide Then
                                    ed.WriteMessage(vbCrLf & "Точки должны лежать с одной стороны от проектной оси. ")
                                    Call UnlockFormControls()
                                    Exit Sub
                                ElseIf desSide = -1 Then
                                    params.Direction = InternalStructures.BlockParameters.Side.Right
                                Else
                                    params.Direction = InternalStructures.BlockParameters.Side.Left
                                End If
                            End If
                        End If
                        ' Both offsets are measured perpendicular to the baseline, from the foot
                        ' of the perpendicular to the point.
                        desDimBasePt = GetBaseOfPerpendicular(baseLineAPt, baseLineBPt, desDimPt)
                        surDimBasePt = GetBaseOfPerpendicular(baseLineAPt, baseLineBPt, surDimPt)

                        'Get difference and determine the colour of survey dimension
                        desDimStr = GetDifference(desDimBasePt, desDimPt, units)
                        surDimStr = GetDifference(surDimBasePt, surDimPt, units)
                        Dim desDimColor As Integer
                        If toleranceOnPlane = False Then
                            ' 255 × 0.027549 = 7.025, which CInt turns into colour index 7, the
                            ' same colour the other commands get from 255 × 0.0275.
                            desDimColor = CInt(Byte.MaxValue * 0.027549)
                        Else
                            ' The colour compares the design offset with the survey offset, not
                            ' the survey point with the design point.
                            desDimColor = GetColorOfLinearDifference(desDimBasePt, desDimPt,
                                                                     surDimBasePt, surDimPt,
                                                                     units, tolerancePlane)
                        End If

                        'Control the parameters of block and results of reference attributes
                        Call LayerControl(dLayer)

                        'Starts the transaction and the dynamic construction loop
                        Using Tr As Transaction = db.TransactionManager.StartTransaction
                            Dim bTable As BlockTable = Tr.GetObject(db.BlockTableId, OpenMode.ForRead)
                            Dim bTableRecord As BlockTableRecord = Tr.GetObject(bTable(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
                            ' BlockControl has just checked blockName, so this lookup finds it.
                            Dim bTableRecordId As ObjectId = bTable(blockName)

                            Using blockRef As New BlockReference(desDimBasePt, bTableRecordId)
                                'Set the orientation of the block
                                Dim ang As Double = GetVectorAngle(baseLineAPt, baseLineBPt)
                                blockRef.Layer = dLayer
                                blockRef.Rotation = ang - (Math.PI / 2)
                                ' The insertion point and rotation were computed in UCS, so the
                                ' block is moved into WCS before it is appended.
                                blockRef.TransformBy(ed.CurrentUserCoordinateSystem)
                                bTableRecord.AppendEntity(blockRef)
                                Tr.AddNewlyCreatedDBObject(blockRef, True)

                                'Set the initial parameters of the block
                                For Each prop As DynamicBlockReferenceProperty In blockRef.DynamicBlockReferencePropertyCollection
                                    Select Case prop.PropertyName
                                        Case "Scale"
                                            prop.Value = params.Scale
                                    End Select
                                Next

                                For Each prop As DynamicBlockReferenceProperty In blockRef.DynamicBlockReferencePropertyCollection
                                    Select Case prop.PropertyName
                                        Case "InverseHorizontal"
                                            prop.Value = params.InverseHorizontal
                                    End Select
                                Next

                                For Each prop As DynamicBlockReferenceProperty In blockRef.DynamicBlockReferencePropertyCollection
                                    Select Case prop.PropertyName
                                        Case "Width"
                                            ' Width is the perpendicular distance from the
                                            ' baseline to the design point, in drawing units.
                                            params.Width = GetDistanceBetweenPoints(desDimBasePt, desDimPt)
                                            prop.Value = params.Width
                                        Case "Height"
                                            prop.Value = params.Height
                                    End Select
                                Next

                                'Get the attribute definitions from the block definition
                                Dim bDef As BlockTableRecord = Tr.GetObject(blockRef.BlockTableRecord, OpenMode.ForRead)
                                Dim id As ObjectId
                                Dim temp As Entity
                                Dim designAttWidth As Double = 0.0#
                                Dim aRef As AttributeReference
                                For Each id In bDef
                                    temp = Tr.GetObject(id, OpenMode.ForRead)
                                    If TypeOf (temp) Is AttributeDefinition Then

                                        'So we have an attribute definition, we need to
                                        'create an attribute reference from it
                                        Dim aDef As AttributeDefinition
                                        aDef = DirectCast(temp, AttributeDefinition)

                                        'We create the attribute reference
                                        aRef = New AttributeReference()
                                        ' The attribute takes its position from BlockTransform,
                                        ' which already includes the rotation and the UCS
                                        ' transform applied above. Creating attributes before
                                        ' those steps would place them at the untransformed
                                        ' position.
                                        aRef.SetAttributeFromBlock(aDef, blockRef.BlockTransform)

                                        blockRef.AttributeCollection.AppendAttribute(aRef)

                                        Select Case aRef.Tag
                                            Case "DESIGN"
                                                'Append the design attribute
                                                ' The design text keeps the colour from the
                                                ' attribute definition; only the survey text below
                                                ' is coloured by tolerance.
                                                aRef.TextString = desDimStr
                                                aRef.AdjustAlignment(db)
                                                Tr.AddNewlyCreatedDBObject(aRef, True)

                                                'Check the attribute real length
                                                Dim singleTextString As New DBText
                                                With singleTextString
                                                    .Normal = Vector3d.ZAxis
                                                    .Position = Point3d.Origin
                                                    .TextString = aRef.TextString
                                                    .Height = params.Scale
                                                    .HorizontalMode = TextHorizontalMode.TextLeft
                                                    .VerticalMode = TextVerticalMode.TextBase
                                                    .Layer = dLayer
                                                    .TextStyleId = aRef.TextStyleId
                                                End With
                                                bTableRecord.AppendEntity(singleTextString)
                                                Tr.AddNewlyCreatedDBObject(singleTextString, True)
                                                ' This width, together with the survey width,
                                                ' decides below whether the rack is needed.
                                                params.DesignAttributeWidth = Math.Abs(singleTextString.Bounds.Value.MaxPoint.X - singleTextString.Bounds.Value.MinPoint.X)
                                                Dim objDel As Entity = Tr.GetObject(singleTextString.ObjectId, OpenMode.ForWrite)
                                                objDel.Erase()
                                            Case "SURVEY"
                                                'Append the survey attribute
                                                Dim surveyStr As String
                                                ' The brackets setting changes only the survey text.
                                                ' USEBRACKETS switches it.
                                                If brackets = True Then
                                                    surveyStr = "(" & surDimStr & ")"
                                                Else
                                                    surveyStr = surDimStr
                                                End If
                                                aRef.TextString = surveyStr
                                                ' Colour index 7 when tolerances are off; otherwise
                                                ' the result of the linear tolerance check.
                                                aRef.ColorIndex = desDimColor
                                                aRef.AdjustAlignment(db)
                                                Tr.AddNewlyCreatedDBObject(aRef, True)

                                                'Check the attribute real length
                                                Dim singleTextString As New DBText
                                                With singleTextString
                                                    .Normal = Vector3d.ZAxis
                                                    .Position = Point3d.Origin
                                                    .TextString = aRef.TextString
                                                    .Height = params.Scale
                                                    .HorizontalMode = TextHorizontalMode.TextLeft
                                                    .VerticalMode = TextVerticalMode.TextBase
                                                    .Layer = dLayer
                                                    .TextStyleId = aRef.TextStyleId
                                                End With
                                                bTableRecord.AppendEntity(singleTextString)
                                                Tr.AddNewlyCreatedDBObject(singleTextString, True)

                                                params.SurveyAttributeWidth = Math.Abs(singleTextString.Bounds.Value.MinPoint.X - singleTextString.Bounds.Value.MaxPoint.X)
                                                Dim objDel As Entity = Tr.GetObject(singleTextString.ObjectId, OpenMode.ForWrite)
                                                objDel.Erase()
                                        End Select
                                    End If
                                Next

                                'Count the minimal width of rectangle as max width of attributes plus 1.5 scale
                                designAttWidth = Math.Max(params.DesignAttributeWidth, params.SurveyAttributeWidth) + (1.5 * params.Scale)
                                If params.Width < designAttWidth Then
                                    params.UseRack = InternalStructures.BlockParameters.Rack.Use
                                    params.RackWidth = designAttWidth
                                End If

                                'Set the initial parameters of the block
                                For Each prop As DynamicBlockReferenceProperty In blockRef.DynamicBlockReferencePropertyCollection
                                    Select Case prop.PropertyName
                                        Case "ViewMode"
                                            prop.Value = params.ViewMode
                                        Case "Design X"
                                            prop.Value = params.DesignAttributeX
                                        Case "Design Y"
                                            ' The design text sits 0.8 × Scale above the dimension
                                            ' line and the survey text 0.8 × Scale below it. For
                                            ' example, Height 0 and Scale 2 give +1.6 and -1.6.
                                            prop.Value = params.Height + 0.8 * params.Scale
                                        Case "Survey X"
                                            prop.Value = params.SurveyAttributeX
                                        Case "Survey Y"
                                            prop.Value = params.Height - 0.8 * params.Scale
                                        Case "RackWidth"
                                            prop.Value = params.RackWidth
                                    End Select
                                Next

                                'Select the blockReference
                                Dim blockReferenceIds As ObjectId() = Nothing
                                blockReferenceIds.Add(blockRef.ObjectId)
                                ' The new block is made the implied selection so that
                                ' SelectImplied returns a selection set that ed.Drag can move.
                                ed.SetImpliedSelection(blockReferenceIds)
                                Dim impliedSelection As SelectionSet = ed.SelectImplied().Value

                                'Drag the selected block
                                Dim blockRefCol As New List(Of Entity)
                                Dim id1 As ObjectId
                                For Each id1 In blockReferenceIds
                                    Dim temp1 As Entity
                                    temp1 = Tr.GetObject(id1, OpenMode.ForWrite)
                                    blockRefCol.Add(temp1)
                                Next
                                ' AllowNone is False, so pressing Enter does not end the drag;
                                ' only a point or a cancel does.
                                Dim drgOpts As New PromptDragOptions(impliedSelection, vbCrLf & "Укажите положение размерной линии: ", AddressOf BlockDragCallback)
                                With drgOpts
                                    .AllowNone = False
                                End With
                                Dim drgRes As PromptPointResult
                                drgRes = ed.Drag(drgOpts)
                                ' Height and side are worked out from endPt whatever the drag
                                ' status, because the cancel branch below leaves the method
                                ' anyway.
                                Dim ptOnLine As New Point2d(desDimBasePt.X, desDimBasePt.Y)
                                Dim ptPosit As New Point2d(endPt.X, endPt.Y)
                                ' Only X and Y are used, so the height is a plan distance. For
                                ' example, base (0,0) and endPt (3,4) give a height of 5.
                                params.Height = ptOnLine.GetDistanceTo(ptPosit)
                                ' A result of -1 or 0 puts the text block at the bottom; only 1
                                ' puts it at the top.
                                Select Case GetPointSide(desDimBasePt, desDimPt, endPt)
                                    Case -1, 0
                                        params.VerticalPosition = InternalStructures.BlockParameters.Position.Bottom
                                    Case 1
                                        params.VerticalPosition = InternalStructures.BlockParameters.Position.Top
                                End Select
                                params.State = InternalStructures.BlockParameters.BlockState.Drawn
                                ' With an accepted point, the final Y offsets, the vertical
                                ' inversion, the height and the view mode are written back into
                                ' the block. Any status other than OK or Cancel falls through and
                                ' the block is committed with its initial values.
                                If drgRes.Status = PromptStatus.OK Then
                                    Dim tempEntity As Entity
                                    For Each tempEntity In blockRefCol
                                        Dim [property] As DynamicBlockReferenceProperty
                                        For Each [property] In blockRef.DynamicBlockReferencePropertyCollection
                                            Select Case [property].PropertyName
                                                Case "Design Y"
                                                    [property].Value = params.DesignAttributeY
                                                Case "Survey Y"
                                                    [property].Value = params.SurveyAttributeY
                                            End Select
                                        Next
                                        For Each [property] In blockRef.DynamicBlockReferencePropertyCollection
                                            Select Case [property].PropertyName
                                                Case "InverseVertical"
                                                    [property].Value = params.InverseVertical
                                                Case "Height"
                                                    [property].Value = params.Height
                                                Case "ViewMode"
                                                    [property].Value = params.ViewMode
                                            End Select
                                        Next
                                    Next
                                    ed.WriteMessage(vbCrLf)
                                ElseIf drgRes.Status = PromptStatus.Cancel Then
                                    'Erase transient graphics
                                    Dim objDel As DBObject
                                    ' The inserted block and its attributes are erased here. The
                                    ' whole transaction is rolled back anyway when the method
                                    ' leaves without Commit.
                                    For Each objDel In blockRefCol
                                        objDel.Erase()
                                    Next
                                    'Erase rubber band
                                    Dim intCol As New IntegerCollection
                                    ' The rubber-band lines are transients, not database objects,
                                    ' so rolling back the transaction does not remove them. They
                                    ' have to be erased from the transient manager by hand.
                                    If Not transients Is Nothing Then
                                        For Each objDel In transients
                                            TransientManager.CurrentTransientManager.EraseTransient(objDel, intCol)
                                            objDel.Dispose()
                                        Next
                                        transients.Clear()
                                    End If
                                    ed.SetImpliedSelection(blockReferenceIds)
                                    ed.WriteMessage(vbCrLf & "Операция прервана пользователем. ")
                                    Call UnlockFormControls()
                                    ' This leaves the method inside the Using block of Tr without
                                    ' calling Commit, so the transaction is disposed uncommitted.
                                    ' The block reference and the attributes created in this pass
                                    ' are rolled back. Blocks committed in earlier passes of the
                                    ' loop stay in the drawing.
                                    Exit Sub
                                End If

                                'Clear the graphics and Select the blockReference
                                Call ClearTransientGraphics()
                                ' The finished block is left selected.
                                ed.SetImpliedSelection(blockReferenceIds)
                            End Using

                            ' Only a pass that did not cancel gets here. Each committed pass
                            ' leaves one finished block in model space.
                            Tr.Commit()
                        End Using
                    End If
                Loop

                ' The dimension style step runs only when the loop ends through Exit Do. Every
                ' Exit Sub path above skips it.
                If DimensionStyleControl(fileName, dimStyleName, errMsg) = False Then
                    ed.WriteMessage(vbCrLf & errMsg)
                    Call UnlockFormControls()
                    Exit Sub
                End If

                Dim newStyleName As String = Nothing
                Dim dimDecimals As Integer
                Dim dimUnits As Double
                Select Case units
                    Case 1000.0#
                        newStyleName = "Миллиметры@" & Scale.ToString("F3", Globalization.CultureInfo.InvariantCulture)
                        dimDecimals = 0
                        dimUnits = 1000.0
                    Case 100.0#
                        newStyleName = "Сантиметры@" & Scale.ToString("F3", Globalization.CultureInfo.InvariantCulture)
                        dimDecimals = 0
                        dimUnits = 100.0
                    Case 1.0#
                        newStyleName = "Метры@" & Scale.ToString("F3", Globalization.CultureInfo.InvariantCulture)
                        dimDecimals = 3
                        dimUnits = 1.0
                End Select
                Using trans As Transaction = db.TransactionManager.StartTransaction
                    Dim dimStyleTable As DimStyleTable = trans.GetObject(db.DimStyleTableId, OpenMode.ForRead)
                    Dim dimStyleId As ObjectId
                    Dim dimStyleTR As DimStyleTableRecord
                    dimStyleId = dimStyleTable.Item(dimStyleName)
                    Dim newDimStyleId As ObjectId = Nothing
                    dimStyleTR = trans.GetObject(dimStyleId, OpenMode.ForRead)
                    Dim newDimStyleTR As DimStyleTableRecord = Nothing
                    'If the style doesn't exist, we create it
                    If dimStyleTable.Has(newStyleName) = False Then
                        dimStyleTable.UpgradeOpen()
                        'Use the STANDARD style as a model
                        newDimStyleTR = New DimStyleTableRecord
                        newDimStyleTR.CopyFrom(dimStyleTR)
                        newDimStyleTR.Name = newStyleName
                        With newDimStyleTR
                            ' Sizes are taken from the template style and multiplied by Scale. For
                            ' example, a template text height of 2.5 with Scale 2 gives 5.
                            .Dimtxt = dimStyleTR.Dimtxt * Scale
                            .Dimasz = dimStyleTR.Dimasz * Scale
                            .Dimexe = dimStyleTR.Dimexe * Scale
                            .Dimexo = dimStyleTR.Dimexo * Scale
                            .Dimgap = dimStyleTR.Dimgap * Scale
                            .Dimdec = dimDecimals
                            ' Dimlfac converts drawing metres into the chosen units. For example,
                            ' a measured 0.125 with Dimlfac 1000 shows 125, and with Dimdec 0 no
                            ' decimals are shown.
                            .Dimlfac = dimUnits
                        End With
                        dimStyleTable.Add(newDimStyleTR)
                        trans.AddNewlyCreatedDBObject(newDimStyleTR, True)
                        ' The style is made current both as the Dimstyle reference and through
                        ' SetDimstyleData, so that new dimensions use its values straight away.
                        db.Dimstyle = newDimStyleTR.ObjectId
                        db.SetDimstyleData(newDimStyleTR)
                    Else
                        newDimStyleId = dimStyleTable.Item(newStyleName)
                        newDimStyleTR = trans.GetObject(newDimStyleId, OpenMode.ForRead)
                        db.Dimstyle = newDimStyleTR.ObjectId
                        db.SetDimstyleData(newDimStyleTR)
                    End If
                    trans.Commit()
                End Using
            End Using
        Catch ex As System.Exception
            ed.WriteMessage(vbCrLf & "Во время выполнения произошла ошибка. ")
        End Try
        Call UnlockFormControls()
    End Sub

#End Region

#Region " Горизонтальные проекции "
    ''' <summary>
    ''' Строит отклонения по высоте от горизонтальной плоскости.
    ''' </summary>
    <CommandMethod("FlatProcessing")>
    Public Sub FLATDIFFS()
        'Устанавливаем начальные значения для 
        Dim designZ As Double
        'Установка единиц, разброса отметок и масштаба
        Dim units As Double
        units = My.Settings.Units
        Dim toleranceOnTop As Boolean
        Dim toleranceTop As Double
        toleranceOnTop = My.Settings.TopToleranceOn
        toleranceTop = My.Settings.TopTolerance
        Dim toleranceOnBottom As Boolean
        Dim toleranceBottom As Double
        toleranceOnBottom = My.Settings.BottomToleranceOn
        toleranceBottom = My.Settings.BottomTolerance
        Dim Scale As Double
        Scale = My.Settings.Scale
        'Проверяем наличие настройки выбора из группы точек
        Dim explode As Boolean
        explode = My.Settings.ShowSelectWithOption

        Dim layerNames As New List(Of String)
        Dim subsetPointIDs As ObjectId() = Nothing

        'Устанавливаем ссылку на графическую область
        doc = Application.DocumentManager.MdiActiveDocument
        ed = doc.Editor
        db = doc.Database

        'Проверяем выполнение команд и разрешаем выполнение
        Call LockFormControls()
        Call Unselect()
        errMsg = vbNullString

        'Возвращаем фокус в область построения
        Call Utils.SetFocusToDwgView()
        exitThere = False

        'Значение по умолчанию
        choice = "#PICK_POINTS_IN_DRAWING"

        Try
            Using locker As DocumentLock = doc.LockDocument()
                'Ведем измерения в соотвествии с обстановкой
                Dim pt1 As Point3d
                Select Case Initialization.environment
                    Case "ACAD"
                        'Передаем содержимое коллекции слоев трехмерной точки
                        If LayerNamesToArray(layerNames, errMsg, True) = False Then
                            ed.WriteMessage(vbCrLf & errMsg)
                            Call UnlockFormControls()
                            Exit Sub
                        End If

                        'Значение проектного отклонения
                        If GetDesignZValue(designZ, errMsg) = False Then
                            ed.WriteMessage(vbCrLf & errMsg)
                            Call UnlockFormControls()
                            Exit Sub
                        End If

                        Do
                            'Находим, какой слой выбран пользователем и копируем точки
                            If explode = True Then
                                explode = False
                                Call GetSelection(RequestType.SurveyPointsForFlatOrTINProcessing, layerNames)
                                If exitThere = True Then
                                    ed.WriteMessage(vbCrLf & errMsg)
                                    Call UnlockFormControls()
                                    Exit Sub
                                End If
                            End If

                            'Операция с выбранными ранее точками
                            If choice = "#PICK_POINTS_IN_DRAWING" Then
                                ' ObjectSelection can return False with explode set to True. The
                                ' loop then shows the list dialog again instead of ending the
                                ' command. The loop ends only through Exit Do after points are
                                ' obtained, or through Exit Sub.
                                If ObjectSelection("POINT", "фактические точки", subsetPointIDs, explode, errMsg) = False Then
                                    'Потом к справочной модели по высоте
                                    If explode = True Then
                                        Continue Do
                                    Else
                                        ed.WriteMessage(vbCrLf & errMsg)
                                        Call UnlockFormControls()
                                        Exit Sub
                                    End If
                                End If
                            Else
                                If GetPointsFromLayer(choice, subsetPointIDs, errMsg) = False Then
                                    ed.WriteMessage(vbCrLf & errMsg)
                                    Call UnlockFormControls()
                                    Exit Sub
                                End If
                            End If
                            Exit Do
                        Loop

                        'Проверяем наличие и заморозку слоя в текущем пространстве
                        Call LayerControl(zLayer)

                        Dim id As ObjectId
                        For Each id In subsetPointIDs
                            'Создаем транзакцию для считывания 
                            'координат из объекта класса "DBPoint"
                            Using tr As Transaction = db.TransactionManager.StartTransaction
                                Dim pt As DBPoint = id.GetObject(OpenMode.ForRead)
                                pt1 = New Point3d(pt.Position.X, pt.Position.Y, pt.Position.Z)
                                ' The point is converted to the current UCS, so the entered design
                                ' elevation is compared with its UCS Z.
                                pt1 = pt1.TransformBy(ed.CurrentUserCoordinateSystem.Inverse())
                                pt.Dispose()
                                tr.Commit()
                            End Using

                            'Вертикальные отклонения
                            Dim dOfZ As String
                            ' Every point is compared with the single elevation entered once
                            ' before the loop.
                            dOfZ = GetDifference(designZ, pt1.Z, units)
                            Dim dOfZSign As String
                            dOfZSign = GetSignOfZDifference(designZ, pt1.Z, units)
                            Dim colordZ As Integer
                            colordZ = GetColorOfZDifference(designZ, pt1.Z, units, toleranceOnTop, toleranceTop, toleranceOnBottom, toleranceBottom)

                            'Отображение вертикальных отклонений
                            Call DrawZDifference(pt1, zLayer,
                                                 dOfZ, dOfZSign, colordZ,
                                                 Scale)
                        Next

                    Case "C3D"
                        '***Требуется обновление коллекций***
                        Call UpdateExistPointGroups()
                        'Передаем содержимое в коллекцию название точечных групп
                        If GroupNamesToArray(layerNames, errMsg, True) = False Then
                            ed.WriteMessage(vbCrLf & errMsg)
                            Call UnlockFormControls()
                            Exit Sub
                        End If

                        If GetDesignZValue(designZ, errMsg) = False Then
                            ed.WriteMessage(vbCrLf & errMsg)
                            Call UnlockFormControls()
                            Exit Sub
                        End If

                        Do
                            'Находим, какая точечная группа выбрана пользователем и копируем точки
                            If explode = True Then
                                explode = False
                                Call GetSelection(RequestType.SurveyPointsForFlatOrTINProcessing, layerNames)
                                If exitThere = True Then
                                    ed.WriteMessage(vbCrLf & errMsg)
                                    Call UnlockFormControls()
                                    Exit Sub
                                End If
                            End If

                            'Операция с выбранными ранее точками
                            If choice = "#PICK_POINTS_IN_DRAWING" Then
                                If ObjectSelection("AECC_COGO_POINT", "фактические точки COGO", subsetPointIDs, explode, errMsg) = False Then
                                    'Потом к справочной модели по высоте
                                    If explode = True Then
                                        Continue Do
                                    Else
                                        ed.WriteMessage(vbCrLf & errMsg)
                                        Call UnlockFormControls()
                                        Exit Sub
                                    End If
                                End If
                            Else
                                If GetPointsFromGroup(choice, subsetPointIDs, errMsg) = False Then
                                    ed.WriteMessage(vbCrLf & errMsg)
                                    Call UnlockFormControls()
                                    Exit Sub
                                End If
                            End If
                            Exit Do
                        Loop

                        'Проверяем наличие и заморозку слоя в текущем пространстве
                        Call LayerControl(zLayer)

                        Dim id As ObjectId
                        For Each id In subsetPointIDs

                            ' Unlike the drawing-point branch, the coordinates come from
                            ' GetCOGOPointCoordinatesByID, with no UCS step in this method.
                            pt1 = GetCOGOPointCoordinatesByID(id)

                            'Отклонение по высоте
                            Dim dOfZ As String
                            dOfZ = GetDifference(designZ, pt1.Z, units)
                            Dim dOfZSign As String
                            dOfZSign = GetSignOfZDifference(designZ, pt1.Z, units)
                            Dim colordZ As Integer
                            colordZ = GetColorOfZDifference(designZ, pt1.Z, units, toleranceOnTop, toleranceTop, toleranceOnBottom, toleranceBottom)

                            'Отображение вертикальных отклонений
                            Call DrawZDifference(pt1, zLayer,
                                                 dOfZ, dOfZSign, colordZ,
                                                 Scale)
                        Next

                    Case "NA"
                        ed.WriteMessage(vbCrLf & "Невозможно определить хост-приложение")
                End Select
            End Using
        Catch ex As System.Exception
            ed.WriteMessage(vbCrLf & "Во время выполнения произошла ошибка. ")
        End Try

        'Освобождаем элементы пользовательского интерфейса
        Call UnlockFormControls()
    End Sub
#End Region

#Region " Проекции на нерегулярные сети треугольников "
    ''' <summary>
    ''' Строит отклонения по высоте от TIN-поверхности.
    ''' </summary>
    <CommandMethod("TINProcessing")>
    Public Sub Call_TINDIFFS()
        'Устанавливаем ссылку на графическую область AutoCAD
        doc = Application.DocumentManager.MdiActiveDocument
        ed = doc.Editor

        ' Surfaces exist only in Civil 3D; in any other host only a message is written.
        Select Case Initialization.environment
            Case "C3D"
                Call TINDIFFS()
            Case Else
                ed.WriteMessage(vbCrLf & "Операция может быть выполнена только в среде Civil 3D. ")
        End Select
    End Sub

    Public Sub TINDIFFS()
        'Save variables
        Dim surfaceID As ObjectId
        Dim designZ As Double
        'Установка единиц, разброса отметок и масштаба
        Dim units As Double
        units = My.Settings.Units
        Dim toleranceOnTop As Boolean
        Dim toleranceTop As Double
        toleranceOnTop = My.Settings.TopToleranceOn
        toleranceTop = My.Settings.TopTolerance
        Dim toleranceOnBottom As Boolean
        Dim toleranceBottom As Double
        toleranceOnBottom = My.Settings.BottomToleranceOn
        toleranceBottom = My.Settings.BottomTolerance
        Dim Scale As Double
        Scale = My.Settings.Scale
        'Проверяем наличие настройки выбора из группы точек
        Dim explode As Boolean
        explode = My.Settings.ShowSelectWithOption

        'Set dynamic layer names array and reference point array
        Dim layerNames As New List(Of String)
        Dim subsetPointIDs As ObjectId() = Nothing

        'Устанавливаем ссылку на графическую область
        doc = Application.DocumentManager.MdiActiveDocument
        ed = doc.Editor
        db = doc.Database

        'Проверяем выполнение команд и разрешаем выполнение
        Call LockFormControls()
        Call Unselect()
        errMsg = vbNullString

        'Возвращаем фокус в область построения
        Call Utils.SetFocusToDwgView()
        exitThere = False

        'Значение по умолчанию
        choice = Nothing

        Try
            Using locker As DocumentLock = doc.LockDocument()
                'Передаем содержимое в коллекцию название поверхностей
                If SurfaceNamesToArray(layerNames, errMsg) = False Then
                    ed.WriteMessage(vbCrLf & errMsg)
                    Call UnlockFormControls()
                    Exit Sub
                End If

                'Находим, какая поверхность выбрана пользователем
                Call GetSelection(RequestType.Surface, layerNames)
                If exitThere = True Then
                    ed.WriteMessage(vbCrLf & errMsg)
                    Call UnlockFormControls()
                    Exit Sub
                End If
                If GetSurfaceIDByName(choice, surfaceID, errMsg) = False Then
                    ed.WriteMessage(vbCrLf & errMsg)
                    Call UnlockFormControls()
                    Exit Sub
                End If
                'Передаем содержимое в коллекцию название точечных групп
                layerNames.Clear()
                ' The point groups are refreshed before they are listed, so that the list and the
                ' group contents match the current drawing.
                Call UpdateExistPointGroups()
                If GroupNamesToArray(layerNames, errMsg, True) = False Then
                    ed.WriteMessage(vbCrLf & errMsg)
                    Call UnlockFormControls()
                    Exit Sub
                End If

                ' After the surface has been chosen, choice is reused for the point source and
                ' reset to the pick-in-drawing marker.
                choice = "#PICK_POINTS_IN_DRAWING"
                Do
                    'Находим, какая точечная группа выбрана пользователем и копируем точки
                    If explode = True Then
                        explode = False
                        Call GetSelection(RequestType.SurveyPointsForFlatOrTINProcessing, layerNames)
                        If exitThere = True Then
                            ed.WriteMessage(vbCrLf & errMsg)
                            Call UnlockFormControls()
                            Exit Sub
                        End If
                    End If

                    'Операция с выбранными ранее точками
                    If choice = "#PICK_POINTS_IN_DRAWING" Then
                        If ObjectSelection("AECC_COGO_POINT", "фактические точки COGO", subsetPointIDs, explode, errMsg) = False Then
                            'Потом к справочной TIN-поверхности
                            If explode = True Then
                                Continue Do
                            Else
                                ed.WriteMessage(vbCrLf & errMsg)
                                Call UnlockFormControls()
                                Exit Sub
                            End If
                        End If
                    Else
                        If GetPointsFromGroup(choice, subsetPointIDs, errMsg) = False Then
                            ed.WriteMessage(vbCrLf & errMsg)
                            Call UnlockFormControls()
                            Exit Sub
                        End If
                    End If
                    Exit Do
                Loop

                'Проверяем наличие и заморозку слоя в текущем пространстве
                Call LayerControl(zLayer)

                Dim id As ObjectId
                ' Every point of the chosen source is compared with the surface; there is no
                ' search radius.
                For Each id In subsetPointIDs
                    'Проектное значение высоты в выбранной точке
                    designZ = GetElevationInPoint(surfaceID, id)
                    ' Equals is used because any = comparison with NaN is always False, while
                    ' Double.NaN.Equals(Double.NaN) is True. Points with a NaN elevation are
                    ' skipped without an annotation or a message.
                    If designZ.Equals(Double.NaN) = True Then Continue For

                    'Фактическая точка
                    Dim surveyPtAC As Point3d = GetCOGOPointCoordinatesByID(id)

                    'Отклонение по высоте
                    Dim dOfZ As String
                    dOfZ = GetDifference(designZ, surveyPtAC.Z, units)
                    Dim dOfZSign As String
                    dOfZSign = GetSignOfZDifference(designZ, surveyPtAC.Z, units)
                    Dim colordZ As Integer
                    colordZ = GetColorOfZDifference(designZ, surveyPtAC.Z, units, toleranceOnTop, toleranceTop, toleranceOnBottom, toleranceBottom)

                    'Отображение вертикальных отклонений
                    Call DrawZDifference(surveyPtAC, zLayer,
                                         dOfZ, dOfZSign, colordZ,
                                         Scale)
                Next
            End Using
        Catch ex As System.Exception
            ed.WriteMessage(vbCrLf & "Во время выполнения произошла ошибка. ")
        End Try
        Call UnlockFormControls()
    End Sub
#End Region

#Region " Доступ в настройки через командную строку "
    <CommandMethod("USEBRACKETS")>
    Public Sub USEBRACKETS()
        doc = Application.DocumentManager.MdiActiveDocument
        ed = doc.Editor
        Using locker As DocumentLock = doc.LockDocument()
            Dim newKey As PromptKeywordOptions
            newKey = New PromptKeywordOptions("")
            Dim newKeyMess As PromptResult
            With newKey
                .AllowNone = False
                .Message = vbCrLf & "Использовать скобки для фактического линейного размера: "
                .Keywords.Add("Yes")
                .Keywords.Add("No")
                ' The default keyword follows the stored setting, so pressing Enter keeps the
                ' current choice.
                Select Case My.Settings.Brackets
                    Case False
                        .Keywords.Default = "No"
                    Case True
                        .Keywords.Default = "Yes"
                End Select
            End With
            newKeyMess = ed.GetKeywords(newKey)
            Select Case newKeyMess.Status
                Case PromptStatus.Cancel
                    ed.WriteMessage(vbCrLf & "Операция прервана пользователем. ")
                Case PromptStatus.OK
                    Select Case newKeyMess.StringResult
                        Case "Yes"
                            My.Settings.Brackets = True
                        Case "No"
                            My.Settings.Brackets = False
                    End Select
            End Select
            ' Save runs even after a cancel; the stored value is then unchanged.
            My.Settings.Save()
        End Using
    End Sub
#End Region

#End Region

#End Region

#Region " Вспомогательные подпрограммы "

#Region " Динамические зоны "
    ''' <summary>
    ''' Drag sampler for the linear deviation block. It reads the class fields baseLineAPt,
    ''' baseLineBPt, desDimPt and desDimBasePt, and writes endPt, so DIMDIFFS must fill those fields
    ''' before it calls ed.Drag. The cursor is projected onto the baseline, so the block can only
    ''' slide along the baseline and never off it.
    ''' </summary>
    Private Function BlockDragCallback(ByVal mousePosition As Point3d, ByRef newPositionMatrix As Matrix3d) As SamplerStatus
        ' When the projected cursor falls on the block's own base point there is no displacement.
        ' Returning NoChange keeps the previous preview and leaves endPt at its last value.
        If GetBaseOfPerpendicular(baseLineAPt, baseLineBPt, mousePosition).IsEqualTo(desDimBasePt) Then
            Return SamplerStatus.NoChange
        End If
        ' endPt is a class field, not a local. After the drag ends, DIMDIFFS reads it to work out
        ' the block height and which side the dimension line lies on. Whatever position the
        ' sampler last accepted is the one that counts.
        endPt = GetBaseOfPerpendicular(baseLineAPt, baseLineBPt, mousePosition)
        ' Points here are in UCS, but the drag matrix must be in WCS, so the displacement vector
        ' is transformed by the current UCS. For example, a move of 2 along UCS X in a UCS rotated
        ' 90° becomes a move of 2 along WCS Y.
        newPositionMatrix = Matrix3d.Displacement(desDimBasePt.GetVectorTo(endPt).TransformBy(ed.CurrentUserCoordinateSystem))
        Dim tmpLine As New Line(desDimBasePt.TransformBy(ed.CurrentUserCoordinateSystem),
                                endPt.TransformBy(ed.CurrentUserCoordinateSystem))
        With tmpLine
            .ColorIndex = 7
            .Linetype = "JIS_02_1.0"
            ' The dash pattern follows the text scale. For example, Scale 2.5 gives a linetype
            ' scale of 0.5.
            .LinetypeScale = params.Scale / 5.0#
            .LineWeight = LineWeight.LineWeight015
        End With

        Dim tmpLine1 As New Line(desDimPt.TransformBy(ed.CurrentUserCoordinateSystem),
                                 GetLastVertexOfRectangle(desDimPt, desDimBasePt, endPt).TransformBy(ed.CurrentUserCoordinateSystem))
        With tmpLine1
            .ColorIndex = 7
            .Linetype = "JIS_02_1.0"
            .LinetypeScale = params.Scale / 5.0#
            .LineWeight = LineWeight.LineWeight015
        End With

        ' Old preview lines must be erased before new ones are added, or every mouse move would
        ' leave two more lines on screen. On the first call this also creates the transients
        ' collection, so the Add calls below never see Nothing.
        Call ClearTransientGraphics()

        ' Both lines are kept in transients so that the next sample, a cancel or
        ' ClearTransientGraphics can erase and dispose exactly the objects shown.
        transients.Add(tmpLine)
        transients.Add(tmpLine1)
        Dim intCol As New IntegerCollection
        Dim transMan As TransientManager = TransientManager.CurrentTransientManager
        transMan.AddTransient(tmpLine, TransientDrawingMode.Contrast, 128, intCol)
        transMan.AddTransient(tmpLine1, TransientDrawingMode.Contrast, 128, intCol)

        Return SamplerStatus.OK
    End Function
#End Region

#Region " Очистка графики "
    ''' <summary>
    ''' Erases and disposes every transient preview line, then empties the collection. If the
    ''' collection does not exist yet, it is created empty instead, so callers can always Add to it
    ''' afterwards.
    ''' </summary>
    Private Sub ClearTransientGraphics()
        'Очищаем намеки
        Dim transMan As TransientManager = TransientManager.CurrentTransientManager
        Dim intCol As New IntegerCollection
        If Not transients Is Nothing Then
            For Each obj As DBObject In transients
                transMan.EraseTransient(obj, intCol)
                obj.Dispose()
            Next
            transients.Clear()
        Else
            transients = New DBObjectCollection
        End If
    End Sub
#End Region

#Region " Объявление отношения объекта к слою или точечной группе при запросах "
    ''' <summary>
    ''' Chooses which dialog GetSelection shows and the text of its prompt.
    ''' </summary>
    Public Enum RequestType
        DesignPoints
        SurveyPoints
        Surface
        SurveyPointsForFlatOrTINProcessing
    End Enum
    ''' <summary>
    ''' Задает начальные действия при выборе значения из коллекций, 
    ''' подготовленных для каждого типа запроса.
    ''' </summary>
    ''' <param name="reqType">Диалоговое окно, которое затем будет заполнено,
    ''' объявлено из перечисления «RequestType».</param>
    ''' <param name="items">Имя коллекции с элементами.</param>
    Public Sub GetSelection(ByVal reqType As RequestType, ByVal items As List(Of String))
        ' Shows a modal list dialog and returns nothing. Callers read the shared choice and
        ' exitThere once it closes. objItem names a layer under AutoCAD and a point group under
        ' Civil 3D.
        Dim objItem As String = Nothing
        Select Case reqType
            Case RequestType.DesignPoints
                Select Case Initialization.environment
                    Case "ACAD"
                        objItem = "слой"
                    Case "C3D"
                        objItem = "группу"
                End Select
                newSelectWithNoOption = New SelectWithNoOption
                With newSelectWithNoOption
                    .Text = "Выберите " & objItem & " с проектными точками"
                    For Each PointItem As String In items
                        .ArrayListBox.Items.Add(PointItem)
                    Next
                End With
                ' The dialog is modal and owned by the AutoCAD main window, so the command waits
                ' here until it closes.
                Application.ShowModalDialog(Autodesk.AutoCAD.ApplicationServices.Core.Application.MainWindow.Handle, newSelectWithNoOption, False)
                If exitThere = True Then
                    Exit Sub
                End If
            Case RequestType.SurveyPoints
                'Диалоговое окно выбора точки для определения фактических отклонений
                Select Case Initialization.environment
                    Case "ACAD"
                        objItem = "слой"
                    Case "C3D"
                        objItem = "группу"
                End Select
                newSelectWithNoOption = New SelectWithNoOption
                With newSelectWithNoOption
                    .Text = "Выберите " & objItem & " с фактическими точками"
                    For Each PointItem As String In items
                        .ArrayListBox.Items.Add(PointItem)
                    Next
                End With
                Application.ShowModalDialog(Autodesk.AutoCAD.ApplicationServices.Core.Application.MainWindow.Handle, newSelectWithNoOption, False)
                If exitThere = True Then
                    Exit Sub
                End If
            Case RequestType.Surface
                'Диалоговое окно выбора TIN-поверхности
                newSelectWithNoOption = New SelectWithNoOption
                With newSelectWithNoOption
                    .Text = "Выберите проектную поверхность"
                    For Each surfaceName As String In items
                        .ArrayListBox.Items.Add(surfaceName)
                    Next
                End With
                Application.ShowModalDialog(Autodesk.AutoCAD.ApplicationServices.Core.Application.MainWindow.Handle, newSelectWithNoOption, False)
                If exitThere = True Then
                    Exit Sub
                End If
            Case RequestType.SurveyPointsForFlatOrTINProcessing
                Select Case Initialization.environment
                    Case "ACAD"
                        objItem = "слой"
                    Case "C3D"
                        objItem = "группу"
                End Select
                ' The flat and TIN commands use the other dialog class, SelectWithOption; every
                ' other request uses SelectWithNoOption.
                newSelectWithOption = New SelectWithOption
                With newSelectWithOption
                    .Text = "Выберите " & objItem & " с фактическими точками"
                    For Each PointItem As String In items
                        .ArrayListBox.Items.Add(PointItem)
                    Next
                End With
                Application.ShowModalDialog(Autodesk.AutoCAD.ApplicationServices.Core.Application.MainWindow.Handle, newSelectWithOption, False)
                If exitThere = True Then
                    Exit Sub
                End If
        End Select
    End Sub
#End Region

#Region " Блокировка и разблокировка элементов интерфейса "

#Region " CountingReferencePattern "
    ''' <summary>
    ''' Вывод основной формы программы для общего управления.  
    ''' При сохранении ссылки на объект (в нашем случае, ссылки на форму
    ''' определённого радиуса) за пределами основного потока выполнения 
    ''' ее необходимо сохранить в статической или общей глобальной переменной.
    ''' В случае, если установка ссылки на объект происходит в нескольких подпрограммах,
    ''' освобождение переменных производится в общей подпрограмме в 
    ''' последнюю очередь. В обратном порядке ссылки на объект освобождаются 
    ''' в случае закрытия формы. Освобождение глобальных переменных
    ''' при нескольких установках ссылки на одно ядро освобождается в последнюю очередь.
    ''' </summary>
    ''' <remarks>
    ''' По данному принципу освобождения памяти переменная mainform объявляется
    ''' статической, а переменные docActivated, docDestroyed и formClosed, в свою 
    ''' очередь, - глобальными, причем последняя может быть исключена из 
    ''' реализации программы, так как механизм ее освобождения задан в начальном алгоритме. 
    ''' Данный принцип не позволяет программнисту забыть установить в ноль ссылку на 
    ''' объект выполнения глобальной процедуры, а также позволяет сборщику мусора без задержек
    ''' освободить выделенную под них память.
    ''' </remarks>
    Public Sub ShowForm()
        ' Only one panel exists at a time, because mainform is Shared. A second call while the
        ' panel is open does nothing.
        If mainform Is Nothing Then
            'Initiate the form
            mainform = New CommandsAndSettings
            ' The panel is modeless, so commands run while it stays open. This is why
            ' LockFormControls disables it during each command.
            Application.ShowModelessDialog(Autodesk.AutoCAD.ApplicationServices.Core.Application.MainWindow.Handle, mainform, False)
            'Get a reference to the form object
            formInstance = mainform
            'Hook up the FormClosed event so we know when the modeless dialog is dismissed
            If formClosed Is Nothing Then
                'If we haven't hooked it, hook up the FormClosed event so we know when the AutoCAD
                'window has closed and maybe it was the last window open!
                formClosed = AddressOf OnFormClosed
                ' FormClosed is hooked only once per instance; formClosed records that this has
                ' happened and is cleared in OnFormClosed.
                AddHandler formInstance.FormClosed, AddressOf OnFormClosed
            End If
            ' True means that closing the panel by hand also detaches the document events.
            permClosing = True
            'Привязываем события к жизненному циклу одной из форм
            docActivated = My.Settings.DocumentActivated
            If docActivated Is Nothing Then
                ' A delegate to the same method on the same object compares equal, so later
                ' RemoveHandler calls that use this value detach the handler added next.
                docActivated = AddressOf OnDocumentActivated
                AddHandler docCollection.DocumentActivated, AddressOf OnDocumentActivated
            End If
            ' The stored delegate must be the one actually attached, because OnFormClosed and
            ' OnDocumentDestroyed detach exactly what is stored.
            My.Settings.DocumentActivated = docActivated
            My.Settings.Save()

            docDestroyed = My.Settings.DocumentDestroyed
            If docDestroyed Is Nothing Then
                docDestroyed = AddressOf OnDocumentDestroyed
                AddHandler docCollection.DocumentDestroyed, AddressOf OnDocumentDestroyed
            End If
            My.Settings.DocumentDestroyed = docDestroyed
            My.Settings.Save()
        End If
    End Sub
#End Region

#Region " Блокирование графики "
    ''' <summary>
    ''' Disables every panel control for the whole command, so another command cannot be started
    ''' from the panel while this one runs. Each command re-enables them on every exit path.
    ''' </summary>
    Sub LockFormControls()
        If Not mainform Is Nothing Then
            For Each control As Windows.Forms.Control In mainform.Controls
                control.Enabled = False
            Next
        End If
    End Sub
#End Region

#Region " Разблокирование графики "
    Sub UnlockFormControls()
        If Not mainform Is Nothing Then
            For Each control As Windows.Forms.Control In mainform.Controls
                control.Enabled = True
            Next
        End If
    End Sub
#End Region

#Region " Деактивация текущего объекта выбора "
    ''' <summary>
    ''' Clears any pickfirst selection so that objects selected before the command do not get in the
    ''' way of the prompts. It uses the shared ed, so ed must be set first.
    ''' </summary>
    Sub Unselect()
        Dim selectionSet As SelectionSet = Nothing
        If IsNothing(ed.SelectImplied.Value) = False Then
            ed.SetImpliedSelection(selectionSet)
        End If
    End Sub
#End Region

#Region " ActiveX events "
    ''' <summary>
    ''' Обработчик событий, срабатывающии при обычном закрытии.
    ''' </summary>
    ''' <param name="sender">Ссылка на форму.</param>
    ''' <param name="e">Ссылка на экземпляр всех форм.</param>
    ''' <remarks>Для правильного закрытия панели
    ''' необходимо обнулить переменные удалить 
    ''' ссылку через переменные событий, а затем
    ''' обнулить сами переменные.</remarks>
    Sub OnDocumentActivated(ByVal sender As Object, _
                            ByVal e As DocumentCollectionEventArgs)
        ' No active document means the last drawing has lost focus or closed, so the panel is
        ' closed.
        If Application.DocumentManager.MdiActiveDocument Is Nothing Then
            'The last document was closed. We should close the panel!
            If Not mainform Is Nothing Then
                ' While documents remain, permClosing is False, so closing the panel keeps the
                ' document events attached. The panel can then be created again on the next
                ' activation.
                If docCollection.Count >= 1 Then
                    permClosing = False
                Else
                    permClosing = True
                End If
                'Closing the form will automatically set mainform to NOTHING
                'This is due to the formClosed event handler
                mainform.Close()
            End If
        Else
            'Create the form if it doesn't exist and the
            'active doc is the one we are linked with!
            If mainform Is Nothing Then
                ' The panel is created again when a document becomes active and no panel exists.
                Call ShowForm()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Обработчик событий, срабатывающих при обновлении чертежа.
    ''' </summary>
    ''' <param name="sender">Ссылка на форму.</param>
    ''' <param name="e">Ссылка на экземпляр всех форм.</param>
    Sub OnDocumentDestroyed(ByVal sender As Object, _
                            ByVal e As DocumentDestroyedEventArgs)
        ' When the collection count is 1, the panel is closed, both document handlers are detached
        ' and the stored delegates are cleared. The next ShowForm then attaches fresh handlers.
        If docCollection.Count = 1 Then
            If Not mainform Is Nothing Then mainform.Close()

            RemoveHandler docCollection.DocumentActivated, docActivated
            docActivated = Nothing
            RemoveHandler docCollection.DocumentDestroyed, docDestroyed
            docDestroyed = Nothing
            My.Settings.DocumentActivated = docActivated
            My.Settings.DocumentDestroyed = docDestroyed
            My.Settings.Save()
        End If
    End Sub

    ''' <summary>
    ''' Обработчик событий, срабатывающих при закрытии панели.
    ''' </summary>
    ''' <param name="sender">Ссылка на форму.</param>
    ''' <param name="e">Ссылка на экземпляр всех форм.</param>
    Sub OnFormClosed(ByVal sender As Object, _
                     ByVal e As FormClosedEventArgs)
        ' Only a full close detaches the document events. A close that OnDocumentActivated
        ' triggers while drawings remain keeps them.
        If permClosing = True Then
            'The window has closed, so we unhook the DocumentActivated 
            'event so we can no longer check the documents state
            'If no documents are open it will re-open the pallet set 
            'AGAIN without him to close it
            RemoveHandler docCollection.DocumentActivated, docActivated
            docActivated = Nothing
            RemoveHandler docCollection.DocumentDestroyed, docDestroyed
            docDestroyed = Nothing
            My.Settings.DocumentActivated = docActivated
            My.Settings.DocumentDestroyed = docDestroyed
            My.Settings.Save()
        End If
        'Unhook the FormClosed event and destroy the object
        RemoveHandler formInstance.FormClosed, formClosed
        ' Cleared so that the next ShowForm hooks FormClosed on the new panel.
        formClosed = Nothing
    End Sub
#End Region

#End Region

#End Region

End Class
