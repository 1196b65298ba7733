Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports AcadApp = Autodesk.AutoCAD.ApplicationServices.Application
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.Civil.DatabaseServices.Styles
Imports Civil = Autodesk.Civil
Imports System.IO
Imports System.Globalization

''' <summary> Protocol SDR33 Specifications Pg. 53 </summary>
Partial Public Class Commands

    ''' <summary> Формат файла. </summary>
    Const header As String = "00NM"
    ''' <summary>
    ''' The importer compares characters 4-8 of the first line with this.
    ''' </summary>
    Const fileFormat As String = "SDR33"

    ''' <summary> Рабочие задания. </summary>
    Const tsJob As String = "10NM"
    ''' <summary>
    ''' Accepted as a job record on import, and written as the job line on export.
    ''' </summary>
    Const pcJob As String = "10XD"

    ' Начало строк записи с точками съемки.

    ''' <summary>  Станции - Pg. 76 </summary>
    Const stationPt As String = "02TP"
    ''' <summary>  Точки съёмки - Pg. 83 </summary>
    Const surveyPt As String = "08TP"
    ''' <summary>  Точки, введённые пользователем - Pg. 78 </summary>
    Const userPt As String = "08KI"
    ''' <summary>  Точки, созданные в программе расчёта - Pg. 79 </summary>
    Const filePt As String = "08XD"


    ' Позиции значений в записях PT (в байтах).

    ''' <summary> Номер и имя точки. </summary>
    Const namePos As Byte = 4
    ''' <summary> Восточная координата (East). </summary>
    Dim xPos As Byte
    ''' <summary> Северная координата (North). </summary>
    Dim yPos As Byte
    ''' <summary> Высотная отметка. </summary>
    Const zPos As Byte = 52
    ''' <summary> Код станции. </summary>
    Const stCodePos As Byte = 84
    ''' <summary> Код точки съемки.</summary>
    Const ptCodePos As Byte = 68

    ' Длина значений в записях (в байтах).

    ''' <summary> Имя, значение, код станции или точки съемки. </summary>
    Const length As Byte = 16


    ' AutoCAD.
    Friend Shared doc As Document
    Friend Shared ed As Editor
    Friend Shared db As Database

    ' COM-связь.
    Friend Shared app

    ' Civil 3D.
    Friend Shared civilDoc As Civil.ApplicationServices.CivilDocument

    ' Выгрузка в файл SDR.
    Friend Shared ptGroupNames As String()
    Friend Shared ptGroupName As String

#Region "Импорт. StationName > ptGroupName. Первое найденое значение KI становится именем группы."

    Friend Shared ptsDialog As GetPointsDialog = Nothing

    Friend Shared allPtsGrName As String = Nothing
    ''' <summary>
    ''' Reset to False by SDREXPORT. PickPoints runs only when it is True after GetPoints.
    ''' </summary>
    Friend Shared getCustom As Boolean = False

#End Region

#Region "Общее."

    ''' <summary>
    ''' In GetPointGroup, each value maps to its own group suffix, style and colour.
    ''' </summary>
    Enum PointType
        Station
        SurveyPoint
        UserInput
        FromFile
    End Enum

#End Region

    ''' <summary> Импортировать все типы точек или только съёмку. </summary>
    <CommandMethod("IMPORTALLTYPESOFPOINTS")>
    Public Sub IMPORTALLTYPESOFPOINTS()

        ' The active document can change between commands, so the Shared fields are set again each
        ' time.
        doc = AcadApp.DocumentManager.MdiActiveDocument
        ed = doc.Editor

        'Lock the document
        Using docLock As DocumentLock = doc.LockDocument()

            ' Настройка свойств диалоговой кнопки выбора.
            Dim opt As PromptKeywordOptions = New PromptKeywordOptions("")
            With opt
                .AllowNone = False
                .Message = vbNewLine & "Импортировать все типы точек: "
                .Keywords.Add("All")
                .Keywords.Add("Survey")
                ' The default keyword shows the current setting.
                Select Case My.Settings.ImportAllTypesOfPoints
                    Case False
                        .Keywords.Default = "Survey"
                    Case True
                        .Keywords.Default = "All"
                End Select
            End With

            Dim keywordResult As PromptResult = ed.GetKeywords(opt)

            ' Результаты выбора.
            Select Case keywordResult.Status
                ' Cancel leaves the setting unchanged. The Save below still runs.
                Case PromptStatus.Cancel
                    ed.WriteMessage(vbNewLine & "Операция прервана пользователем. ")
                Case PromptStatus.OK
                    Select Case keywordResult.StringResult
                        Case "All"
                            ' In SDRIMPORT, this setting decides whether 08XD and 08KI records are
                            ' imported and whether the survey group gets the " - Съёмка" suffix.
                            My.Settings.ImportAllTypesOfPoints = True
                        Case "Survey"
                            My.Settings.ImportAllTypesOfPoints = False
                    End Select
            End Select

            ' Сохраняем настройки.
            My.Settings.Save()
        End Using
    End Sub

    ''' <summary>
    ''' Команда импорта файла обмена тахеометра в Civil 3D.
    ''' Команда предназначена для тахеометров Sokkia SDR33 или совместимых.
    ''' Создаёт группы точек с соответствующими описаниями и стилями.
    ''' Имя задания тахеометра, передаваемое в индексе 10 записей, становится префиксом (PrefixName)
    ''' новых групп точек COGO.
    ''' </summary>
    ''' <remarks> 
    ''' ЕСЛИ ПОДЫМАЕТСЯ ВОПРОС ПО ИМЕНИ ЗАДАНИЯ/ГРУППЫ - ИСПОЛЬЗОВАТЬ ИМЯ ТАХЕОМЕТРА.
    ''' Чтобы имена значений задания не были пустыми на ПК - заполнить первую пустую строку названиями.
    ''' Например <ИМЯ_ОПОРЫ> <ИМЯ_ПРОЕКТА_AUTOCAD>.
    ''' Если в PT06 тахеометра в проекте не задано имя станции, то система подставляет имя (уникальное) по умолчанию, 
    ''' когда станция импортируется во внешнюю программу. Например, при импорте данных в Carlson Surveying,
    ''' точкам стояния, название которых не указано, присваивается уникальный номер 00000001.
    ''' </remarks>
    <CommandMethod("SDRIMPORT")>
    Public Sub SDRIMPORT()

        ' The Shared fields are refreshed for the document active when the command starts. app is
        ' late-bound, so ZoomExtents is resolved at run time.
        doc = AcadApp.DocumentManager.MdiActiveDocument
        ed = doc.Editor
        db = doc.Database
        app = AcadApp.AcadApplication
        civilDoc = CivilApplication.ActiveDocument

#Region "Переменные."

        ' Имя точки.
        Dim stName As String
        ' Имя рабочего задания. TSJ В индексе 10. Сейчас присваивается имя группам точек.
        ' Используется, только как идентификатор. 
        Dim jobName As String = Nothing
        ' Первое найденное имя рабочего задания в файле.
        Dim isSurveyJobNameAssigned As Boolean
        ' Станции.
        Dim station As New List(Of UInteger)
        ' Точки, созданные в ПО.
        Dim fromPC As New List(Of UInteger)
        ' Точки, созданные пользователем.
        Dim userInput As New List(Of UInteger)
        ' Точки съёмки.
        Dim surveys As New List(Of UInteger)

        ' Координаты из файла SDR33.
        Dim e As Double            ' Восточная.
        Dim n As Double            ' Северная.
        Dim z As Double            ' Высотная.
        ' Used as a flag: -1 means the value was read and 0 means it was not. Only -1 is tested.
        ' Every record branch sets both flags before testing them, so no value carries over from
        ' the previous line.
        Dim hasCoordinates As Double ' Удалось ли прочитать восточную и северную координаты.
        Dim hasElevation As Double ' Удалось ли прочитать высотную отметку.
        Dim ptCode As String       ' Код точки.

#End Region

        ' Имя файла.
        Dim filename As String = Nothing

        ' Выбор файла
        Dim openFileDialog As New Autodesk.AutoCAD.Windows.OpenFileDialog("Открыть", filename, "sdr", "", 0)
        Dim result As System.Windows.Forms.DialogResult = openFileDialog.ShowDialog()

        ' Отобразить диалоговое окно.
        If result = System.Windows.Forms.DialogResult.OK Then
            filename = openFileDialog.Filename
        Else
            ed.WriteMessage(vbNewLine & "Прервано. ")
            Return
        End If

        ' Each point is committed in its own transaction while the file is read. An exception
        ' midway leaves the points already created in the drawing, and the grouping steps below do
        ' not run for them.
        Try
            ' Блокировка документа.
            Using docLock As DocumentLock = doc.LockDocument()

#Region "Чтение файла, разбор строк, создание точек COGO."

                ' Чтение файла. Обработка строк.
                Using sr As New IO.StreamReader(filename)

                    ' Номер строки.
                    Dim lineNumber As Integer = 0

                    Do While Not sr.EndOfStream

                        ' Указание номера строки.
                        lineNumber += 1

                        ' Чтение строки файла.
                        Dim line As String = sr.ReadLine()

#Region "Заголовок."

                        ' Проверка наличия заголовка в первой строке.
                        If lineNumber = 1 Then

#Region "Проверка, содержит ли строка заголовок."

                            ' Проверка, содержит ли строка заголовок.
                            ' Проверка коректности формата (SDR33).
                            ' Проверка положения координат Востока и Севера относительно друг-друга.

                            If line.Substring(0, 4) = header Then

                                ' Characters 4-8 must read SDR33, so the header needs at least 9
                                ' characters for this check.
                                If line.Substring(4, 5) <> fileFormat Then
                                    ed.WriteMessage(vbNewLine & "Прервано. " &
                                                    "Строка #{0}: формат файла не SDR33. ", lineNumber)
                                    Return
                                End If

                                ' Character 44 of the header sets the column order of the
                                ' coordinates in every record. "1" puts East at 36 and North at
                                ' 20; anything else puts East at 20 and North at 36. The header
                                ' must therefore be at least 45 characters long, or Substring
                                ' throws and the outer Catch ends the import.
                                If line.Substring(44, 1) = "1" Then
                                    xPos = 36
                                    yPos = 20
                                Else
                                    xPos = 20
                                    yPos = 36
                                End If

                                ' Первая строка не может не содержать заголовок,
                                ' если не содержит - значит в файле ошибка и изменена структура.
                            Else
                                ed.WriteMessage(vbNewLine & "Прервано. " &
                                                "Строка #{0}: не удалось прочитать заголовок. ", lineNumber)
                                Return
                            End If

#End Region

                            ' The header line carries no point data.
                            Continue Do
                        End If

#End Region

                        ' Проверка на соответствие длины строки.
                        If line.Length < 4 Then
                            ' Lines shorter than 4 characters cannot hold a record code. The label
                            ' sits just before Loop, so the jump moves on to the next line.
                            GoTo nextStringInFile
                        End If

#Region "Основной цикл обработки строки и создания точек."

                        ' Присвоение имени рабочего задания один раз.
                        If Not isSurveyJobNameAssigned Then

                            ' Имя рабочего задания в TSJ10.
                            If line.Substring(0, 4) = tsJob OrElse line.Substring(0, 4) = pcJob Then

                                ' Присвоение имени, первого найденного в файле рабочего задания.
                                jobName = Trim(line.Substring(4, 12))

                                ' Имя задания найдено и присвоено.
                                isSurveyJobNameAssigned = True
                            End If

                        Else

                            ' Строка по индексу.
                            Select Case line.Substring(0, 4)

                                ' Point records are dispatched only after the first 10NM or 10XD
                                ' line has set jobName, which takes the 12 characters from
                                ' position 4. Point lines before it are skipped, and any later job
                                ' line matches no case here.
                                Case stationPt

                                    ' Имя точки.
                                    stName = Trim(line.Substring(4, 16))

                                    ' Восточная и Северная координаты.
                                    Try
                                        ' e, n and z are read with a dot as the decimal separator,
                                        ' whatever the culture. A blank or non-numeric field throws
                                        ' FormatException, which only clears the flag. A
                                        ' field cut short by a short line throws
                                        ' ArgumentOutOfRangeException, which is not caught here
                                        ' and ends the whole import in the outer Catch.
                                        e = Double.Parse(Trim(line.Substring(xPos, length)), CultureInfo.InvariantCulture)
                                        n = Double.Parse(Trim(line.Substring(yPos, length)), CultureInfo.InvariantCulture)
                                        hasCoordinates = -1
                                    Catch ex As FormatException
                                        hasCoordinates = 0
                                    End Try

                                    ' Высотная координата.
                                    Try
                                        z = Double.Parse(Trim(line.Substring(zPos, length)), CultureInfo.InvariantCulture)
                                        hasElevation = -1
                                    Catch ex As FormatException
                                        hasElevation = 0
                                    End Try

                                    ' Код точки.
                                    ptCode = Trim(line.Substring(stCodePos, length))

                                    ' Создание точки
                                    If hasCoordinates = -1 Then

                                        Using trans As Transaction = db.TransactionManager.StartTransaction()

                                            ' Создание точки.
                                            Dim newCogoPt As Civil.DatabaseServices.CogoPoint
                                            Dim newCogoPtId As ObjectId
                                            Dim pts As Civil.DatabaseServices.CogoPointCollection

                                            pts = civilDoc.CogoPoints

                                            ' Z is 0 here and is set through Elevation below, so a
                                            ' missing elevation can be stored as NaN. The number
                                            ' the point receives is read back afterwards for the
                                            ' group query.
                                            newCogoPtId = pts.Add(New Point3d(e, n, 0), True)
                                            newCogoPt = newCogoPtId.GetObject(OpenMode.ForWrite)

                                            ' Высотная отметка.
                                            If hasElevation = -1 Then
                                                newCogoPt.Elevation = z
                                            Else
                                                ' Export writes a NaN elevation back as 16 blanks.
                                                newCogoPt.Elevation = Double.NaN
                                            End If

                                            ' Описание.
                                            If ptCode.Length = 0 Then
                                                ' The description is CODE_NAME in upper case, or
                                                ' just the name when the code field is blank. 08KI
                                                ' and 08XD points are always described by name only.
                                                newCogoPt.RawDescription = stName.ToUpper
                                            Else
                                                newCogoPt.RawDescription = (ptCode & "_" & stName).ToUpper
                                            End If

                                            ' Стиль точки.
                                            newCogoPt.LabelStyleId = Nothing

                                            ' Добавление точки к новой группе с индексом 1.
                                            station.Add(newCogoPt.PointNumber)

                                            trans.Commit()
                                        End Using

                                    End If

                                Case filePt

                                    ' 08XD and 08KI records are imported only when
                                    ' IMPORTALLTYPESOFPOINTS was last set to All. Stations and
                                    ' survey points are always imported.
                                    If My.Settings.ImportAllTypesOfPoints = True Then
                                        ' Имя точки.
                                        stName = Trim(line.Substring(4, 16))

                                        ' Восточная и Северная координаты.
                                        Try
                                            e = Double.Parse(Trim(line.Substring(xPos, length)), CultureInfo.InvariantCulture)
                                            n = Double.Parse(Trim(line.Substring(yPos, length)), CultureInfo.InvariantCulture)
                                            hasCoordinates = -1
                                        Catch ex As FormatException
                                            hasCoordinates = 0
                                        End Try

                                        ' Высотная координата.
                                        Try
                                            z = Double.Parse(Trim(line.Substring(zPos, length)), CultureInfo.InvariantCulture)
                                            hasElevation = -1
                                        Catch ex As FormatException
                                            hasElevation = 0
                                        End Try


                                        ' Создание точки
                                        If hasCoordinates = -1 Then

                                            Using trans As Transaction = db.TransactionManager.StartTransaction()

                                                ' Создание точки.
                                                Dim newCogoPt As Civil.DatabaseServices.CogoPoint
                                                Dim newCogoPtId As ObjectId
                                                Dim pts As Civil.DatabaseServices.CogoPointCollection

                                                pts = civilDoc.CogoPoints

                                                newCogoPtId = pts.Add(New Point3d(e, n, 0), True)
                                                newCogoPt = newCogoPtId.GetObject(OpenMode.ForWrite)

                                                ' Высотная отметка.
                                                If hasElevation = -1 Then
                                                    newCogoPt.Elevation = z
                                                Else
                                                    newCogoPt.Elevation = Double.NaN
                                                End If

                                                ' Описание.
                                                newCogoPt.RawDescription = stName.ToUpper

                                                ' Стиль точки.
                                                newCogoPt.LabelStyleId = Nothing

                                                ' Добавление точки к новой группе с индексом 3.
                                                fromPC.Add(newCogoPt.PointNumber)

                                                trans.Commit()
                                            End Using

                                        End If
                                    End If

                                Case userPt

                                    If My.Settings.ImportAllTypesOfPoints = True Then
                                        ' Имя точки.
                                        stName = Trim(line.Substring(4, 16))

                                        ' Восточная и Северная координаты.
                                        Try
                                            e = Double.Parse(Trim(line.Substring(xPos, length)), CultureInfo.InvariantCulture)
                                            n = Double.Parse(Trim(line.Substring(yPos, length)), CultureInfo.InvariantCulture)
                                            hasCoordinates = -1
                                        Catch ex As FormatException
                                            hasCoordinates = 0
                                        End Try

                                        ' Высотная координата.
                                        Try
                                            z = Double.Parse(Trim(line.Substring(zPos, length)), CultureInfo.InvariantCulture)
                                            hasElevation = -1
                                        Catch ex As FormatException
                                            hasElevation = 0
                                        End Try


                                        ' Создание точки
                                        If hasCoordinates = -1 Then

                                            Using trans As Transaction = db.TransactionManager.StartTransaction()

                                                ' Создание точки.
                                                Dim newCogoPt As Civil.DatabaseServices.CogoPoint
                                                Dim newCogoPtId As ObjectId
                                                Dim pts As Civil.DatabaseServices.CogoPointCollection

                                                pts = civilDoc.CogoPoints

                                                newCogoPtId = pts.Add(New Point3d(e, n, 0), True)
                                                newCogoPt = newCogoPtId.GetObject(OpenMode.ForWrite)

                                                ' Высотная отметка.
                                                If hasElevation = -1 Then
                                                    newCogoPt.Elevation = z
                                                Else
                                                    newCogoPt.Elevation = Double.NaN
                                                End If

                                                ' Описание.
                                                newCogoPt.RawDescription = stName.ToUpper

                                                ' Стиль точки.
                                                newCogoPt.LabelStyleId = Nothing

                                                ' Добавление точки к новой группе с индексом 2.
                                                userInput.Add(newCogoPt.PointNumber)

                                                trans.Commit()
                                            End Using

                                        End If
                                    End If

                                Case surveyPt

                                    ' Точки съёмки.

                                    ' Имя точки.
                                    stName = Trim(line.Substring(4, 16))

                                    ' Восточная и Северная координаты.
                                    Try
                                        e = Double.Parse(Trim(line.Substring(xPos, length)), CultureInfo.InvariantCulture)
                                        n = Double.Parse(Trim(line.Substring(yPos, length)), CultureInfo.InvariantCulture)
                                        hasCoordinates = -1
                                    Catch ex As FormatException
                                        hasCoordinates = 0
                                    End Try

                                    ' Высотная координата.
                                    Try
                                        z = Double.Parse(Trim(line.Substring(zPos, length)), CultureInfo.InvariantCulture)
                                        hasElevation = -1
                                    Catch ex As FormatException
                                        hasElevation = 0
                                    End Try

                                    ' Код точки.
                                    ptCode = Trim(line.Substring(ptCodePos, length))

                                    ' Создание точки
                                    If hasCoordinates = -1 Then

                                        Using trans As Transaction = db.TransactionManager.StartTransaction()

                                            ' Создание точки.
                                            Dim newCogoPt As Civil.DatabaseServices.CogoPoint
                                            Dim newCogoPtId As ObjectId
                                            Dim pts As Civil.DatabaseServices.CogoPointCollection

                                            pts = civilDoc.CogoPoints

                                            newCogoPtId = pts.Add(New Point3d(e, n, 0), True)
                                            newCogoPt = newCogoPtId.GetObject(OpenMode.ForWrite)

                                            ' Высотная отметка.
                                            If hasElevation = -1 Then
                                                newCogoPt.Elevation = z
                                            Else
                                                newCogoPt.Elevation = Double.NaN
                                            End If

                                            ' Описание.
                                            If ptCode.Length = 0 Then
                                                newCogoPt.RawDescription = stName.ToUpper
                                            Else
                                                newCogoPt.RawDescription = (ptCode & "_" & stName).ToUpper
                                            End If

                                            ' Стиль точки.
                                            newCogoPt.LabelStyleId = Nothing

                                            ' Добавление точки к новой группе с индексом 7.
                                            surveys.Add(newCogoPt.PointNumber)

                                            trans.Commit()
                                        End Using

                                    End If

                            End Select

                        End If

#End Region

nextStringInFile:
                    Loop

                    ' Если имя не было присвоено.
                    If isSurveyJobNameAssigned = False Then
                        ' No point record is processed before a job record. When none was found,
                        ' nothing has been added to the drawing.
                        ed.WriteMessage(vbNewLine & "Не удалось прочитать имя проекта. ")
                        Return
                    End If

                End Using

#End Region

#Region "Создание, модификация запросов, присвоение групп точек."

                ' Число точек, прочитанных из файла (списки ниже дополняются номерами точек групп).
                Dim importedCount As Integer = station.Count + fromPC.Count + userInput.Count + surveys.Count

                Dim groupStationId As ObjectId
                Dim groupFromPCId As ObjectId
                Dim groupUserInputId As ObjectId
                Dim groupSurveysId As ObjectId

                ' Станции.
                If station.Count > 0 Then
                    ' GetPointGroup opens and commits its own transaction, so it runs before this
                    ' one starts. A group with the same name is reused, so a second import with
                    ' the same job name adds to the same groups.
                    groupStationId = GetPointGroup(jobName, PointType.Station)

                    Using trans As Transaction = db.TransactionManager.StartTransaction()
                        Dim groupStation As Civil.DatabaseServices.PointGroup = groupStationId.GetObject(OpenMode.ForRead)

                        ' The group's current members are appended so that the new query, which
                        ' replaces the old one, still includes them. EnumerationToRanges then
                        ' sorts this combined list.
                        station.AddRange(groupStation.GetPointNumbers.ToList)

                        Dim numbers As String = EnumerationToRanges(station)
                        Dim q As New Civil.DatabaseServices.StandardPointGroupQuery

                        ' The range text has the form "1-3,5-6".
                        q.IncludeNumbers = numbers

                        With groupStation
                            ' The group was opened ForRead, so UpgradeOpen is needed before
                            ' SetQuery. Update then applies the new query to the group.
                            .UpgradeOpen()
                            .SetQuery(q)
                            .Update()
                        End With

                        trans.Commit()
                    End Using
                End If


                ' Точки, созданные на компьютере.
                If fromPC.Count > 0 Then
                    groupFromPCId = GetPointGroup(jobName, PointType.FromFile)

                    Using trans As Transaction = db.TransactionManager.StartTransaction()
                        Dim groupFromPC As Civil.DatabaseServices.PointGroup = groupFromPCId.GetObject(OpenMode.ForRead)

                        fromPC.AddRange(groupFromPC.GetPointNumbers.ToList)

                        Dim numbers As String = EnumerationToRanges(fromPC)
                        Dim q As New Civil.DatabaseServices.StandardPointGroupQuery

                        q.IncludeNumbers = numbers

                        With groupFromPC
                            .UpgradeOpen()
                            .SetQuery(q)
                            .Update()
                        End With

                        trans.Commit()
                    End Using
                End If

                ' Точки, созданные пользователем.
                If userInput.Count > 0 Then
                    groupUserInputId = GetPointGroup(jobName, PointType.UserInput)

                    Using trans As Transaction = db.TransactionManager.StartTransaction()
                        Dim groupUserInput As Civil.DatabaseServices.PointGroup = groupUserInputId.GetObject(OpenMode.ForRead)

                        userInput.AddRange(groupUserInput.GetPointNumbers.ToList)

                        Dim numbers As String = EnumerationToRanges(userInput)
                        Dim q As New Civil.DatabaseServices.StandardPointGroupQuery

                        q.IncludeNumbers = numbers

                        With groupUserInput
                            .UpgradeOpen()
                            .SetQuery(q)
                            .Update()
                        End With

                        trans.Commit()
                    End Using
                End If

                ' Точки измерений.
                If surveys.Count > 0 Then
                    groupSurveysId = GetPointGroup(jobName, PointType.SurveyPoint)

                    Using trans As Transaction = db.TransactionManager.StartTransaction()
                        Dim groupSurveys As Civil.DatabaseServices.PointGroup = groupSurveysId.GetObject(OpenMode.ForRead)

                        surveys.AddRange(groupSurveys.GetPointNumbers.ToList)

                        Dim numbers As String = EnumerationToRanges(surveys)
                        Dim q As New Civil.DatabaseServices.StandardPointGroupQuery

                        q.IncludeNumbers = numbers

                        With groupSurveys
                            .UpgradeOpen()
                            .SetQuery(q)
                            .Update()
                        End With

                        trans.Commit()

                    End Using
                End If

#End Region

                ' Обновление вида.
                app.ZoomExtents()

                ' Информация о завершении.
                ' Сообщение выводится после регенерации, контролируется вызовом app.ZoomExtents().
                ed.WriteMessage(vbNewLine & "Завершено. " & "Точек импортировано: " &
                               importedCount.ToString & ". ")

            End Using

        Catch ex As System.Exception
            ed.WriteMessage(vbNewLine & "Во время выполнения произошла ошибка. ")
            ed.WriteMessage(vbNewLine & ex.ToString())
        End Try

    End Sub

    <CommandMethod("SDREXPORT")>
    Public Sub SDREXPORT()

        doc = AcadApp.DocumentManager.MdiActiveDocument
        ed = doc.Editor
        db = doc.Database
        civilDoc = CivilApplication.ActiveDocument
        ' These Shared fields keep their values between commands, so they are reset before
        ' GetPoints. exitThere, getCustom and ptGroupName are read only after the dialog closes.
        exitThere = False
        getCustom = False
        ' PointGroupsToArray fills this array through ByRef, starting from Nothing.
        ptGroupNames = Nothing
        ptGroupName = Nothing

        ' Список групп точек.
        Dim msg As String = Nothing

        Dim ptNumbers As List(Of UInteger) = Nothing

        Try
            ' Блокировка документа.
            Using docLock As DocumentLock = doc.LockDocument()

                ' Проверка наличия точек COGO в чертеже.
                If civilDoc.CogoPoints.Count = 0 Then
                    ' Export needs at least one COGO point in the drawing.
                    ed.WriteMessage(vbNewLine & "В чертеже отсутствуют точки COGO? ")
                    Return
                End If

                ' Проверка наличия групп точек в чертеже.
                If Not PointGroupsToArray(ptGroupNames, msg) Then
                    ed.WriteMessage(vbNewLine & msg)
                    Return
                End If

                ' Получение названия группы _ALLPOINTS.
                Using trans As Transaction = db.TransactionManager.StartTransaction

                    ' The name of the all-points group is stored in a Shared field before
                    ' GetPoints runs.
                    Dim pg As Civil.DatabaseServices.PointGroup = civilDoc.PointGroups.AllPointsPointGroupId.GetObject(OpenMode.ForRead)
                    allPtsGrName = pg.Name

                    ' Сброс транзакции.
                    trans.Commit()
                End Using

                ' Диалог получения точек.
                GetPoints()

                ' Проверка на прерывание.
                If exitThere = True Then
                    ed.WriteMessage(vbNewLine & "Операция прервана пользователем. ")
                    Return
                End If

                ' Выбор точек через диалог блоков.
                If getCustom = True Then
                    PickPoints()
                End If


                ' Сохранение точек в файл.
                If IsNothing(ptGroupName) = False Then

                    Using trans As Transaction = db.TransactionManager.StartTransaction

                        ' Получение номеров точек выбранной группы.
                        For Each id As ObjectId In civilDoc.PointGroups
                            Dim pg As Civil.DatabaseServices.PointGroup = trans.GetObject(id, OpenMode.ForRead)

                            ' The loop does not stop at the first match. ptGroupName has to equal
                            ' the name of a group in the drawing, otherwise ptNumbers stays
                            ' Nothing when it reaches SavePointsToFile.
                            If ptGroupName = pg.Name Then
                                ptNumbers = pg.GetPointNumbers.ToList
                            End If
                        Next

                        ' Сброс транзакции.
                        trans.Commit()
                    End Using

                    SavePointsToFile(ptNumbers)
                End If

            End Using

        Catch ex As System.Exception
            ed.WriteMessage(vbNewLine & "Во время выполнения произошла ошибка. ")
            ed.WriteMessage(vbNewLine & ex.ToString())
        End Try
    End Sub

    ''' <summary> Создание и присвоение группы и запроса точек. </summary>
    ''' <param name="jobName"> Имя рабочего задания. </param>
    ''' <param name="ptType"> Тип точки. </param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Имя группы формируется на основе имени задания. Большинство пользователей
    ''' называют задания по мере съёмки. Замер в N-е точки. Точки распределяются
    ''' на отдельные группы COGO.
    ''' </remarks>
    Function GetPointGroup(jobName As String, ptType As PointType) As ObjectId

        ' Описания групп точек.
        Dim grName As String = Nothing
        Dim grDesc As String = Nothing
        Dim grStyleName As String = Nothing
        ' Цвет точки.
        Dim colorIndex As Integer

        Select Case ptType

            Case PointType.Station
                grName = jobName & " - Станции"
                grDesc = "Точки стояния."
                grStyleName = "SDR33C3D - Станция"
                colorIndex = 1

            Case PointType.FromFile
                grName = jobName & " - ПК"
                grDesc = "Точки, созданные на компьютере."
                grStyleName = "SDR33C3D - ПК"
                colorIndex = 3

            Case PointType.UserInput
                grName = jobName & " - Пользователь"
                grDesc = "Точки, введённые вручную."
                grStyleName = "SDR33C3D - Пользователь"
                colorIndex = 2

            Case PointType.SurveyPoint
                ' When only survey points are imported, the group is named just the job name.
                ' Changing the setting between imports therefore sends the same job's survey
                ' points to a different group.
                If My.Settings.ImportAllTypesOfPoints = True Then
                    grName = jobName & " - Съёмка"
                Else
                    grName = jobName
                End If

                grDesc = "Измеренные точки."
                grStyleName = "SDR33C3D - Съёмка"
                colorIndex = 7

        End Select

        ' An existing group is returned unchanged, and its description and style are not reset.
        Using tr As Transaction = db.TransactionManager.StartTransaction

            ' В первую очередь требуется создать группы точек.
            ' Это избавит от конфликта имён при автоматическом и ручном создании. 
            ' В начале нужно проверить наличие группы в чертеже.
            If civilDoc.PointGroups.Contains(grName) Then

                ' Находим идентификатор группы.
                For Each id As ObjectId In civilDoc.PointGroups
                    ' ObjectId.GetObject opens through the top transaction, which is tr here.
                    Dim pg As Civil.DatabaseServices.PointGroup = id.GetObject(OpenMode.ForRead)
                    If pg.Name = grName Then

                        ' Сброс транзакции.
                        tr.Commit()

                        ' Присвоение идентификатора.
                        Return id
                    End If
                Next

            Else

                ' Добавление группы.
                Dim pgId As ObjectId = civilDoc.PointGroups.Add(grName)

                ' Объявление объекта.
                Dim pg As Civil.DatabaseServices.PointGroup = pgId.GetObject(OpenMode.ForWrite)

                ' Получение идентификатора стиля. Получение стиля или создание.
                Dim styleId As ObjectId
                Dim ptStyle As Civil.DatabaseServices.Styles.PointStyle

                ' A style with this name is reused as it is. Only a newly created style gets the X
                ' marker and the colour below, so changing colorIndex does not alter a style
                ' already in the drawing.
                If civilDoc.Styles.PointStyles.Contains(grStyleName) Then

                    For Each id As ObjectId In civilDoc.Styles.PointStyles
                        ptStyle = id.GetObject(OpenMode.ForRead)

                        If ptStyle.Name = grStyleName Then
                            styleId = id
                        End If
                    Next
                Else
                    styleId = civilDoc.Styles.PointStyles.Add(grStyleName)
                    ptStyle = styleId.GetObject(OpenMode.ForWrite)

                    ' Задание стилей маркеров.
                    With ptStyle
                        .MarkerType = Civil.DatabaseServices.Styles.PointMarkerDisplayType.UseCustomMarker
                        .CustomMarkerStyle = Civil.DatabaseServices.Styles.CustomMarkerType.CustomMarkerX
                        .CustomMarkerSuperimposeStyle = Civil.DatabaseServices.Styles.CustomMarkerSuperimposeType.None
                        ' AutoCAD colour index 1 is red, 2 yellow, 3 green, and 7 white or black
                        ' depending on the background.
                        .GetMarkerDisplayStylePlan.Color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByAci, CShort(colorIndex))
                        .GetMarkerDisplayStylePlan.Visible = True
                        .GetMarkerDisplayStyleModel.Visible = True
                    End With
                End If

                ' Присвоение группе свойств.
                With pg
                    .Description = grDesc
                    .PointStyleId = styleId
                    .PointLabelStyleId = Nothing
                End With

                ' Сброс транзакции.
                tr.Commit()

                ' Присвоение идентификатора.
                Return pgId
            End If

            ' Сброс транзакции.
            tr.Commit()
        End Using

        ' Reached only when Contains finds the name but no group in the loop carries it.
        Return ObjectId.Null
    End Function

    ''' <summary> Преобразование значений в диапазоны. </summary>
    ''' <param name="numbers"> Перечисление (список). </param>
    ''' <returns name="new List"> Новый список чисел, разделённый запятыми и дефисами. </returns>
    ''' <remarks> v1.3 - 1, 2, 3, 5, 6 >> 1-3, 5-6. </remarks>
    Function EnumerationToRanges(numbers As List(Of UInteger)) As String

        ' Сортировка от меньшего к большему.
        numbers.Sort()

        ' Новый список чисел, разделённый запятой и дефисом.
        Dim newValue As String = Nothing

        ' Предыдущее значение.
        Dim previousValue As UInteger

        ' Предыдущее действие. "-" или ",".
        Dim previousAction As String

        ' Новый список.
        newValue &= numbers(0).ToString()
        ' The list must hold at least one number, because an empty list throws here. Callers call
        ' this only when their list is non-empty. The Sort above reorders the caller's own list.
        previousValue = numbers(0)
        previousAction = Nothing

        ' Обработка с учётом, что, первый элемент не обрабатывается.
        Select Case numbers.Count
            ' Two numbers are always joined by a comma, even when consecutive: 5,6 gives "5,6". A
            ' single number gives just that number.
            Case 2

                previousAction = ","
                newValue &= previousAction & numbers(1).ToString()

            ' Worked example for 1,2,3,5,6. 1 starts the text, and 2 and 3 continue a run. 5
            ' breaks it, so "-3" closes the run and ",5" opens a new one. 6 is consecutive and
            ' last, so "-6" is added, giving "1-3,5-6" with no spaces.
            Case Is > 2 ' 3 и более элементов.

                Dim m As Integer

                For m = 1 To numbers.Count - 1

                    ' Если разница между значениями равна 1. Это продолжения интервала.
                    ' Иначе начало нового.
                    If numbers(m) - 1 = previousValue Then

                        ' Формируем интервал.
                        previousAction = "-"
                        ' A run that reaches the last number has no later element to close it, so
                        ' it is closed here.
                        If m = numbers.Count - 1 Then
                            newValue &= previousAction & numbers(m).ToString()
                        End If

                    Else

                        ' previousAction is "-" only while a run is open. It becomes "," as soon
                        ' as a new value starts, so each run is closed once, with the last value
                        ' seen before the gap.
                        If previousAction = "-" Then
                            ' Закрытие предыдущего интервала.
                            newValue &= previousAction & previousValue.ToString()
                        End If

                        ' Начало нового интервала.
                        previousAction = ","
                        newValue &= previousAction & numbers(m).ToString()

                    End If

                    ' Обновление значения.
                    previousValue = numbers(m)
                Next

        End Select

        Return newValue
    End Function

    ''' <summary> Получение значений групп точек COGO в чертеже. Вывод ошибок при возникновении. </summary>
    ''' <param name="ptsGroupNames"> Массив имён групп точек COGO в чертеже. </param>
    ''' <returns> Возвращает признак наличия групп точек COGO в чертеже. </returns>
    Function PointGroupsToArray(ByRef ptsGroupNames As String(), ByRef msg As String) As Boolean

        ' Открытие транзакции.
        Using tr As Transaction = db.TransactionManager.StartTransaction

            ' Проверка наличия групп точек.
            If CivilApplication.ActiveDocument.PointGroups.Count = 0 Then

                ' Нет групп - выход.
                msg = "В чертеже отсутствуют точки COGO? "
                Return False
            End If

            Try

                ' Список всех групп.
                For Each n As ObjectId In CivilApplication.ActiveDocument.PointGroups

                    ' Группа точек.
                    Dim pg As Civil.DatabaseServices.PointGroup = tr.GetObject(n, OpenMode.ForRead)

                    ' Добавление значения в массив.
                    ArrayExtension.Add(ptsGroupNames, pg.Name)
                Next

            Catch
                msg = "Ошибка получения списка групп точек COGO. "
                Return False
            End Try

            ' Проверка наличия хотя бы одной группы точек COGO в чертеже.
            If ptsGroupNames.Length < 1 Then
                msg = "В чертеже должна быть минимум 1 группа точек. "
                Return False
            End If
        End Using

        Return True
    End Function

#Region "Диалоги."

    ''' <summary>
    ''' Reset to False by SDREXPORT and checked after GetPoints. When True, the command ends before
    ''' any file is written.
    ''' </summary>
    Friend Shared exitThere As Boolean

    ''' <summary> Диалог получения точек. </summary>
    Sub GetPoints()
        ptsDialog = New GetPointsDialog()
        ' The dialog is modal, so SDREXPORT continues only after it closes.
        AcadApp.ShowModalDialog(AcadApp.MainWindow.Handle, ptsDialog, False)

    End Sub

#End Region

#Region "Сохранение точек в файл SDR33C3D."

    ''' <summary> Сохранение точек в файл тахеометра. </summary>
    ''' <param name="ptNumbers"> Список номеров точек COGO Civil 3D. </param>
    Friend Shared Sub SavePointsToFile(ptNumbers As List(Of UInteger))

        ' This is the number of points in the group before any are skipped.
        ed.WriteMessage(vbNewLine & "Точек: " & ptNumbers.Count.ToString)

        Dim ptsGroup As New Dictionary(Of UInteger, UInteger)
        Dim ptsUser As New Dictionary(Of UInteger, String)

        ' Считывание точек из чертежа AutoCAD. Сортировка на номера и описания. 
        For Each number As UInteger In ptNumbers

            ' Each point is read in its own transaction. GetPointByPointNumber expects numbers
            ' taken from the group, which exist in the drawing.
            Using trans As Transaction = db.TransactionManager.StartTransaction

                ' Получение точки по номеру.
                Dim pId As ObjectId = civilDoc.CogoPoints.GetPointByPointNumber(number)
                Dim pt As Civil.DatabaseServices.CogoPoint = pId.GetObject(OpenMode.ForRead)


                ' In VB, comparing with Nothing is true for an empty string as well. A point with
                ' no description is therefore exported under its own point number.
                If pt.RawDescription = Nothing Then
                    ptsGroup.Add(pt.PointNumber, pt.PointNumber)
                ElseIf OnlyDigits(pt.RawDescription) Then
                    ' An all-digit description becomes the exported number, and leading zeros are
                    ' lost: "0042" becomes 42. A value above 4294967295 makes CUInt throw
                    ' OverflowException, which ends the export in SDREXPORT's Catch. Two points
                    ' whose descriptions give the same number are both written under it.
                    ptsGroup.Add(pt.PointNumber, CUInt(pt.RawDescription))
                Else
                    ' Any other description is written as a text name.
                    ptsUser.Add(pt.PointNumber, pt.RawDescription)
                End If

                ' Сброс транзакции.
                trans.Commit()
            End Using
        Next


        ' Сортировка по номерам.
        Dim ptsSortedGroup As List(Of KeyValuePair(Of UInteger, UInteger)) = ptsGroup.OrderBy(Function(p) p.Value).ToList
        ' Numeric names are ordered by value and text names by the default string comparison.
        Dim ptsSortedUser As List(Of KeyValuePair(Of UInteger, String)) = ptsUser.OrderBy(Function(p) p.Value).ToList


        Dim ptsSorted As New Dictionary(Of UInteger, String)()

        ' Изменить тип на строку.
        For Each pt In ptsSortedGroup
            ' The file is written by enumerating ptsSorted.Keys after these adds, so every numeric
            ' name comes before every text name.
            ptsSorted.Add(pt.Key, pt.Value.ToString())
        Next
        For Each pt In ptsSortedUser
            ptsSorted.Add(pt.Key, pt.Value)
        Next
        ' Сохранение данных файла.
        Dim filename As String = My.Settings.ExportFromCivil3DPath
        ' The dialog opens on the path of the last export.
        Dim saveFileDialog As New Autodesk.AutoCAD.Windows.SaveFileDialog("Сохранить", filename, "sdr", "", 0)
        Dim result As System.Windows.Forms.DialogResult = saveFileDialog.ShowDialog()

        ' Форматирование даты.
        ' Устанновка культуры.
        Dim culture As CultureInfo = CultureInfo.CreateSpecificCulture("en-US")
        ' CreateSpecificCulture gives a new writable culture, so changing its month names affects
        ' only this formatting.
        Dim dtfi As DateTimeFormatInfo = culture.DateTimeFormat

        ' Настройка свойств культуры - имён месяцев.
        dtfi.AbbreviatedMonthNames = New String(12) {"JAN", "FEB", "MAR", "APR", "MAY", "JUN", "JUL", "AUG", "SEP", "OCT", "NOV", "DEC", ""}
        ' Month-name arrays must have 13 entries, the last one empty for 12-month calendars. The
        ' genitive names get the same array, so "MMM" after "dd" gives the upper-case name
        ' whichever list is used.
        dtfi.AbbreviatedMonthGenitiveNames = dtfi.AbbreviatedMonthNames


        ' Отобразить диалоговое окно.
        If result = System.Windows.Forms.DialogResult.OK Then

            ' Сохранение пути к файлу в настройках.
            filename = saveFileDialog.Filename
            ' The path is remembered only after OK. Cancel returns after the points were already
            ' read, and no file is written.
            My.Settings.ExportFromCivil3DPath = filename
            My.Settings.Save()
        Else

            ' Выход из приложения.
            ed.WriteMessage(vbNewLine & "Операция прервана пользователем. ")
            Return
        End If

        ' Счётчики.
        Dim counter As UInteger = 0
        Dim notExported As UInteger = 0

        ' Переменные.
        Dim ptNumber As String = Nothing

        Dim ptEast As String = Nothing
        Dim ptNorth As String = Nothing
        Dim ptElev As String = Nothing

        ' Запись в файл.
        Using sw As StreamWriter = New StreamWriter(filename)

            ' Заголовоки.
            sw.WriteLine(header & "SDR33 V04-04.02     " & DateTime.Now.ToString("dd-MMM-yy HH:mm", dtfi) & " 111111")
            ' The header written before this line is 4 + 20 fixed characters, a 15-character
            ' "dd-MMM-yy HH:mm" date, a space and "111111", 46 characters in all, and its
            ' character 44 is "1". A file written here is therefore read back with North at 20 and
            ' East at 36, matching the records below. The job field is "Civil3D" padded to 16, so
            ' a re-import trims the 12 characters at 4 to "Civil3D" and names its groups from
            ' that.
            sw.WriteLine(pcJob & "Civil3D         121111")
            sw.WriteLine("06NM1.00000000")

            ' Добавление данных по группе точек.
            For Each k As UInteger In ptsSorted.Keys
                Using trans As Transaction = db.TransactionManager.StartTransaction
                    Dim ptId As ObjectId = civilDoc.CogoPoints.GetPointByPointNumber(k)
                    Dim pt As Civil.DatabaseServices.CogoPoint = ptId.GetObject(OpenMode.ForRead)

                    ' Проверка координат, записываемых в PT. Фиксированная длина - 16 символов каждое значение. 
                    ' Если длина значения больше 16 символов - точка не записывается.
                    ' Координаты в десятичном виде с тремя знаками после запятой.

                    ' Формирование координаты Востока.
                    ptEast = pt.Location.X.ToString("F3", CultureInfo.InvariantCulture)
                    ' F3 with the invariant culture always gives a point and three decimals:
                    ' 1234567.891 is 11 characters. Values of 1e12 or more, or -1e11 or less, need
                    ' 17 characters, so the point is skipped.
                    If Len(ptEast) > 16 Then
                        notExported += 1
                        ' Continue For leaves the Using, so the read-only transaction is disposed
                        ' without Commit. Nothing was changed.
                        Continue For
                    End If
                    ptEast = ptEast.PadRight(16)

                    ' Формирование координаты Севера.
                    ptNorth = pt.Location.Y.ToString("F3", CultureInfo.InvariantCulture)
                    If Len(ptNorth) > 16 Then
                        notExported += 1
                        Continue For
                    End If
                    ptNorth = ptNorth.PadRight(16)

                    ' Формирование высотной координаты.
                    If Double.IsNaN(pt.Location.Z) Then
                        ' NaN is how the importer stores a missing elevation.
                        ptElev = " "
                        ptElev = ptElev.PadRight(16)
                    Else
                        ptElev = pt.Location.Z.ToString("F3", CultureInfo.InvariantCulture)
                        If Len(ptElev) > 16 Then
                            notExported += 1
                            Continue For
                        End If
                        ptElev = ptElev.PadRight(16)
                    End If

                    ' Номер точки.
                    If Len(ptsSorted(k)) > 16 Then
                        ' A name longer than 16 characters does not fit the name field, so the
                        ' point is skipped.
                        notExported += 1
                        Continue For
                    End If

                    ' The name is right-aligned in its 16 characters. Each record is 08XD, then
                    ' the name (4-19), North (20-35), East (36-51) and elevation (52-67), padded
                    ' to 84 characters. These are the positions the importer reads for 08XD when
                    ' header character 44 is "1".
                    ptNumber = ptsSorted(k).PadLeft(16)

                    ' Запись значений в строку файла.
                    sw.WriteLine((filePt & ptNumber & ptNorth & ptEast & ptElev).PadRight(84))

                    counter += 1

                    trans.Commit()
                End Using
            Next

        End Using

        ' Every point ends in exactly one counter, so the two numbers add up to the count printed
        ' at the start.
        ed.WriteMessage(vbNewLine & "Завершено. " &
                        "Точек экспортировано: " & counter.ToString() & ". " &
                        "Точек пропущено: " & notExported.ToString() & ". ")
    End Sub

    ''' <summary> Получение номера последовательного порта. </summary>
    ''' <param name="portName"> Имя порта. </param>
    ''' <returns name="portNumber"> Номер порта COM. </returns>
    Function GetSerialPortNumber(portName As String) As UInteger

        ' Выделение цифр из имени порта.
        Dim str As String = New String(portName.Where(AddressOf Char.IsDigit).ToArray())

        ' Извлечение номера и конвертация в UInteger.
        Dim portNumber = UInteger.Parse(str)

        ' Every digit in portName is kept, in order: "COM12" gives 12. A name without digits makes
        ' Parse throw FormatException, and more than 10 digits or a value above 4294967295 throws
        ' OverflowException.
        Return portNumber
    End Function

    Friend Enum ExportType As UInteger

        FromSelection
        All
        FromGroup
    End Enum

#End Region

#Region "Прочее."

    ''' <summary> Проверка, состоит ли строка только из цифр. </summary>
    ''' <param name="str"> Строка проверки. </param>
    ''' <returns> True, если строка не пустая и содержит только цифры. </returns>
    Friend Shared Function OnlyDigits(str As String) As Boolean

        ' Проверка на пустоту.
        If str = "" Then
            ' In VB, "=" treats Nothing as an empty string, so Nothing also returns False.
            Return False
        End If

        ' Проверка, состоит ли значение только из цифр.
        For i = 1 To str.Length()

            ' Only the ASCII digits 0-9 pass. Mid is 1-based, hence the loop from 1 to Length. A
            ' string accepted here may still be too large for CUInt.
            If InStr(1, "0123456789", Mid(str, i, 1)) = 0 Then
                Return False
            End If
        Next

        Return True
    End Function

#End Region
End Class
