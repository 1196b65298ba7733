' Collects geometry and values from the user through AutoCAD editor prompts: baseline endpoints,
' design and survey points, a side for drawing arrows, a design elevation and filtered object
' selections. Every public function follows one contract: outputs come back through ByRef
' parameters, and the Boolean result is True only when the input is complete. A False caused by
' cancellation or invalid input carries an explanation in msg. Keyword replies such as Axis, Line,
' Edge or List also return False, but they leave msg untouched and raise a ByRef flag instead, so
' callers must check that flag before treating False as an error. GetDrawSide measures the side
' against a line given by two points, such as the pair GetBaseline returns, and GetDesignZValue
' keeps the last elevation in application settings between calls.
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput

''' <summary>
''' The flags requireNewAxis, requireNewLine, requireNewEdge and explode are only ever set to True
''' here and never reset, so a caller must clear them before each call to read them reliably.
''' </summary>
Public Class UserInput

    Public Shared Function GetBaseline(ByVal lineType As Integer, ByRef aPt As Point3d, ByRef bPt As Point3d, _
                                        ByRef msg As String) As Boolean

        'Запросить пользователя об указании проектной прямой/оси
        Dim aPt2d As Point2d
        Dim bPt2d As Point2d

        Dim names() As String = {"прямой", "грани", "оси"}
        ' Only the upper bound is checked, so an index of 5 becomes 0 and the first noun is used
        ' in every prompt and message that follows.
        If lineType > names.GetUpperBound(0) Then
            'защита от учителя математики
            lineType = 0
        End If


        '1) Точка начала проектной прямой / оси
        Dim ppo As New PromptPointOptions("")
        ppo.Message = vbLf & "Укажите начало проектной " & names(lineType) & ": "
        ppo.AllowNone = False
        ' Cancel is the only status handled before the result's Value is stored into aPt.
        Dim ppr As PromptPointResult = ed.GetPoint(ppo)
        If ppr.Status = PromptStatus.Cancel Then
            msg = "Операция прервана пользователем. "
            Return False
        Else
            aPt = ppr.Value
        End If

        '2) Точка конца проектной прямой / оси
        ppo = New PromptPointOptions("")
        ppo.Message = vbLf & "Укажите конец проектной " & names(lineType) & ": "
        ppo.AllowNone = False
        ppr = ed.GetPoint(ppo)
        If ppr.Status = PromptStatus.Cancel Then
            msg = "Операция прервана пользователем. "
            Return False
        Else
            bPt = ppr.Value
        End If

        ' Coincidence is tested in plan only: because Z is dropped, (1,1,0) and (1,1,5) count as
        ' the same point and are rejected. IsEqualTo compares within the global geometric
        ' tolerance.
        aPt2d = New Point2d(aPt.X, aPt.Y)
        bPt2d = New Point2d(bPt.X, bPt.Y)

        'выяснить, не совпадают ли начало и конец выбранной проектной прямой
        If aPt2d.IsEqualTo(bPt2d) Then
            ' aPt and bPt have already been written when this branch returns False.
            msg = "Совпадение начала и конца проектной " & names(lineType) & ". "
            Return False
        End If

        'Все нормально
        Return True

    End Function
    ''' <summary>
    ''' Two plain point prompts with no keywords. designPt is filled before the second prompt, so it
    ''' holds a value even when cancelling the survey point returns False.
    ''' </summary>
    Public Shared Function GetDesignAndSurveyPoints(ByRef designPt As Point3d, ByRef surveyPt As Point3d, _
                                                    ByRef msg As String) As Boolean

        'Точка проектной и точка фактической точки

        '1) Точка проектной точки
        Dim ppo As New PromptPointOptions("")
        ppo.Message = vbLf & "Укажите проектную точку: "
        ppo.AllowNone = False
        Dim ppr As PromptPointResult = ed.GetPoint(ppo)
        If ppr.Status = PromptStatus.Cancel Then
            msg = "Операция прервана пользователем. "
            Return False
        Else
            designPt = ppr.Value
        End If

        '2) Точка фактической точки
        ppo = New PromptPointOptions("")
        ppo.Message = vbLf & "Укажите фактическую точку: "
        ppo.AllowNone = False
        ppr = ed.GetPoint(ppo)
        If ppr.Status = PromptStatus.Cancel Then
            msg = "Операция прервана пользователем. "
            Return False
        Else
            surveyPt = ppr.Value
        End If

        Return True

    End Function

    Public Shared Function GetLinearDimensionPoints( _
                                        ByRef designPt As Point3d, _
                                        ByRef surveyPt As Point3d, _
                                        ByRef requireNewAxis As Boolean, _
                                        ByRef msg As String) As Boolean

        Dim ppo As New PromptPointOptions("")
        Dim ppr As PromptPointResult
        ppo.Message = vbLf & "Укажите проектную точку, или: "
        ppo.AllowNone = False
        ppo.AppendKeywordsToMessage = True
        ' Axis is both listed and made the default keyword, so choosing it yields a Keyword status
        ' rather than a point.
        ppo.Keywords.Add("Axis")
        ppo.Keywords.Default = "Axis"
        ppr = ed.GetPoint(ppo)
        If ppr.Status = PromptStatus.Cancel Then
            msg = "Операция прервана пользователем. "
            Return False
        ElseIf ppr.Status = PromptStatus.Keyword Then
            'не нужно указывать проектную точку на оси
            requireNewAxis = True
            ' msg stays unchanged here and designPt is not written. The True flag is the only sign
            ' that this False means the user asked for a new axis rather than a failure.
            Return False
        Else
            designPt = ppr.Value
        End If

        '2) Точка фактической точки
        ppo = New PromptPointOptions("")
        ppo.Message = vbLf & "Укажите фактическую точку: "
        ppo.AllowNone = False
        ppr = ed.GetPoint(ppo)
        If ppr.Status = PromptStatus.Cancel Then
            msg = "Операция прервана пользователем. "
            Return False
        Else
            surveyPt = ppr.Value
        End If

        Return True

    End Function

    Public Shared Function GetSurveyPoint(ByRef pPt As Point3d, _
                                        ByRef msg As String) As Boolean

        'Точка фактической точки
        Dim ppo As New PromptPointOptions("")
        ppo.Message = vbLf & "Укажите фактическую точку: "
        ppo.AllowNone = False
        Dim ppr As PromptPointResult = ed.GetPoint(ppo)
        If ppr.Status = PromptStatus.Cancel Then
            msg = "Операция прервана пользователем. "
            Return False
        Else
            pPt = ppr.Value
        End If

        Return True

    End Function

    ''' <summary>
    ''' Same shape as the first step of GetLinearDimensionPoints but for a single survey point, with
    ''' the Line keyword setting requireNewLine instead of supplying a point.
    ''' </summary>
    Public Shared Function GetFirstPointOfPerpendicular( _
                        ByRef pPt As Point3d, _
                        ByRef requireNewLine As Boolean, _
                        ByRef msg As String) As Boolean

        'Точка фактической точки
        Dim ppo As New PromptPointOptions("")
        Dim ppr As PromptPointResult
        ppo.Message = vbLf & "Укажите фактическую точку, или: "
        ppo.AppendKeywordsToMessage = True
        ppo.Keywords.Add("Line")
        ppo.Keywords.Default = "Line"
        ppo.AllowNone = False
        ppr = ed.GetPoint(ppo)
        If ppr.Status = PromptStatus.Cancel Then
            msg = "Операция прервана пользователем. "
            Return False
        ElseIf ppr.Status = PromptStatus.Keyword Then
            requireNewLine = True
            Return False
        Else
            pPt = ppr.Value
        End If

        Return True

    End Function


    Public Shared Function GetUpperAndLowerSurveyPoints(ByRef upperPt As Point3d, _
                                        ByRef lowerPt As Point3d, _
                                        ByRef requireNewEdge As Boolean, _
                                        ByRef msg As String) As Boolean

        'Точка фактической точки
        Dim ppo As New PromptPointOptions("")
        Dim ppr As PromptPointResult
        ppo.Message = vbLf & "Укажите фактическую точку в верхнем или нижнем сечении, или: "
        ppo.AppendKeywordsToMessage = True
        ppo.Keywords.Add("Edge")
        ppo.Keywords.Default = "Edge"
        ppo.AllowNone = False
        ppr = ed.GetPoint(ppo)
        If ppr.Status = PromptStatus.Cancel Then
            msg = "Операция прервана пользователем. "
            Return False
        ElseIf ppr.Status = PromptStatus.Keyword Then
            requireNewEdge = True
            Return False
        Else
            ' The first pick is held without deciding its role; the second pick decides which
            ' section it belongs to.
            Dim tempPt As Point3d = ppr.Value
            'Вторая точка
            ppo = New PromptPointOptions("")
            ppo.Message = vbLf & "Укажите точку в другом сечении: "
            ppo.AllowNone = False
            ppr = ed.GetPoint(ppo)
            If ppr.Status = PromptStatus.Cancel Then
                msg = "Операция прервана пользователем. "
                Return False
            Else
                Dim anotherPt As Point3d = ppr.Value
                ' The order of the two picks does not matter; the sign of the Z difference
                ' decides. With Z values 10.5 and then 10.2 the sign is 1, so the first pick
                ' becomes upperPt. Exactly equal Z values give 0 and reject the pair with no
                ' tolerance.
                Select Case Math.Sign(tempPt.Z - anotherPt.Z)
                    Case 0
                        'Указанные точки находятся на одной высоте
                        msg = "Указанные точки находятся на одной высоте. "
                        Return False
                    Case 1
                        'Найдено верхнее сечение
                        upperPt = tempPt
                        lowerPt = anotherPt
                    Case -1
                        'найдено верхнее сечение
                        upperPt = anotherPt
                        lowerPt = tempPt
                End Select

                Return True

            End If
        End If

    End Function

    ''' <summary>
    ''' The side is whatever Calculations.GetPointSide returns for the picked point against the line
    ''' from aPt to bPt. No other geometry is computed here.
    ''' </summary>
    Public Shared Function GetDrawSide(ByVal lineType As Integer, ByVal aPt As Point3d, ByVal bPt As Point3d, _
                                        ByVal allowLine As Boolean, ByRef side As SByte, _
                                        ByRef msg As String) As Boolean

        ' 3) получить сторону рисования стрелок: слева или справа
        ' На входе вместе с точками линии 
        ' На выходе side = 1 для левой стороны, side = -1 для правой стороны, side = 0 только для принадлежащей линии точке
        Dim px As PromptPointOptions
        Dim pxr As PromptPointResult

        Dim names() As String = {"прямой", "грани", "оси"}
        If lineType > names.GetUpperBound(0) Then
            'защита от учителя математики
            lineType = 0
        End If

        ' With allowLine, a zero side is accepted, coming either from the Default keyword or from
        ' a point lying on the line, and it means arrows on both sides. Without allowLine, the
        ' loop below re-prompts until a nonzero side arrives.
        If allowLine Then
            px = New PromptPointOptions("")
            px.Message = vbLf & "Укажите, с какой стороны от проектной " & names(lineType) & " рисовать стрелки отклонений, или "
            px.AppendKeywordsToMessage = True
            px.Keywords.Add("Default")
            px.Keywords.Default = "Default"
            px.AllowNone = False
            pxr = ed.GetPoint(px)
            If pxr.Status = PromptStatus.Cancel Then
                msg = "Операция прервана пользователем. "
                Return False
            ElseIf pxr.Status = PromptStatus.Keyword Then
                side = 0
                ed.WriteMessage(vbLf & "Стрелки отклонений рисуются с двух сторон. ")
            Else
                side = Calculations.GetPointSide(aPt, bPt, pxr.Value)
                If side = 0 Then
                    ed.WriteMessage(vbLf & "Указана точка на проектной " & names(lineType) & ". Стрелки отклонений рисуются с двух сторон. ")
                End If
            End If
        Else
            'цикл, пока точка не будет указана правильно
            Do
                ' Only Cancel leaves the loop early; each pick lying on the line itself gives side
                ' 0 and repeats the prompt.
                px = New PromptPointOptions("")
                px.Message = vbLf & "Укажите, с какой стороны от проектной " & names(lineType) & " рисовать стрелки отклонений: "
                px.AllowNone = False
                pxr = ed.GetPoint(px)

                If pxr.Status = PromptStatus.Cancel Then
                    msg = "Операция прервана пользователем. "
                    Return False
                Else
                    side = Calculations.GetPointSide(aPt, bPt, pxr.Value)
                End If

            Loop While side = 0
        End If

        Return True

    End Function

    Public Shared Function GetDesignZValue(ByRef z As Double, _
                            ByRef msg As String) As Boolean

        '1) значение проектной z
        Dim pdo As New PromptDoubleOptions("")
        Dim pdr As PromptDoubleResult
        ' The last used elevation is kept in My.Settings.FlatLevel and offered back as a keyword,
        ' so it can be reused without retyping.
        Dim lastFlatLevel As Double = My.Settings.FlatLevel
        ' The keyword is the stored value formatted with three decimals in invariant culture, so
        ' 12.5 becomes 12.500 and the separator is a point whatever the system locale.
        Dim keyword = lastFlatLevel.ToString("F3", Globalization.CultureInfo.InvariantCulture)
        With pdo
            .Message = vbLf & "Введите проектную отметку или: "
            .AllowNone = False
            .Keywords.Add(keyword)
            .Keywords.Add("Pick")
            .Keywords.Default = keyword
        End With
        pdr = ed.GetDouble(pdo)
        Select Case pdr.Status
            Case PromptStatus.Cancel
                msg = "Операция прервана пользователем. "
                Return False
            Case PromptStatus.OK
                z = pdr.Value
                ' A typed value replaces the stored one and is saved at once, so the next call
                ' offers it as the keyword.
                My.Settings.FlatLevel = pdr.Value
                My.Settings.Save()
                ed.WriteMessage(vbLf & "Проектная отметка: " & z.ToString("F3", Globalization.CultureInfo.InvariantCulture))
            Case PromptStatus.Keyword
                Select Case pdr.StringResult
                    Case keyword
                        ' z takes the stored Double itself, not the rounded keyword text, so a
                        ' stored 12.34567 gives z = 12.34567 while the message shows 12.346.
                        z = My.Settings.FlatLevel
                        ed.WriteMessage(vbLf & "Проектная отметка: " & keyword)
                    Case "Pick"
                        Dim ppo As New PromptPointOptions("")
                        With ppo
                            .Message = vbLf & "Укажите точку с проектной высотой: "
                            .AllowNone = False
                        End With
                        Dim ppr As PromptPointResult = ed.GetPoint(ppo)
                        Select Case ppr.Status
                            Case PromptStatus.Cancel
                                msg = "Операция прервана пользователем. "
                                Return False
                            Case PromptStatus.OK
                                ' Only the Z of the picked point is used; X and Y are discarded.
                                ' It is stored and saved like a typed value.
                                z = ppr.Value.Z
                                My.Settings.FlatLevel = ppr.Value.Z
                                My.Settings.Save()
                                ed.WriteMessage(vbLf & "Проектная отметка: " & z.ToString("F3", Globalization.CultureInfo.InvariantCulture))
                        End Select
                End Select
        End Select

        ' Reached after a typed value, the stored-value keyword or a successful pick.
        Return True

    End Function

    ''' <summary>
    ''' Asks to select items of one DXF type in the drawing. Returns False with msg on a cancelled or
    ''' empty selection.
    ''' </summary>
    Public Shared Function ObjectSelection(ByVal dxfName As String, ByVal itemsName As String, ByRef ids As ObjectId(), _
                                           ByRef msg As String) As Boolean
        ' Passes allowList False, so no List keyword or handler is set up. The Nothing given for
        ' explode is a literal, so nothing written to it reaches the caller.
        Return ObjectSelection(dxfName, itemsName, ids, False, Nothing, msg)
    End Function

    ''' <summary>
    ''' The same selection, also offering the List keyword: typing it returns False with explode = True.
    ''' </summary>
    Public Shared Function ObjectSelection(ByVal dxfName As String, ByVal itemsName As String, ByRef ids As ObjectId(), _
                                           ByRef explode As Boolean, ByRef msg As String) As Boolean
        ' allowList True makes the private overload install the List keyword and its input
        ' handler.
        Return ObjectSelection(dxfName, itemsName, ids, True, explode, msg)
    End Function

    ''' <summary>
    ''' A typed List is caught through the SelectionTextInput event. GetKeyword throws an AutoCAD
    ''' runtime exception carrying ErrorStatus.OK, which unwinds out of GetSelection and is picked
    ''' up by the filtered Catch below.
    ''' </summary>
    Private Shared Function ObjectSelection(ByVal dxfName As String, ByVal itemsName As String, ByRef ids As ObjectId(), _
                                            ByVal allowList As Boolean, ByRef explode As Boolean, ByRef msg As String) As Boolean
        Dim pso As New PromptSelectionOptions()
        pso.MessageForAdding = vbLf & "Выберите " & itemsName & ": "
        If allowList Then
            pso.Keywords.Add("List")
            pso.MessageForAdding = vbLf & "Выберите " & itemsName & " или [List]: "
            AddHandler ed.SelectionTextInput, AddressOf GetKeyword
        End If
        ' DxfCode.Start filters by entity type name, so only objects whose DXF name equals
        ' dxfName, for example LINE, can be selected.
        Dim filter As New SelectionFilter(New TypedValue() {New TypedValue(DxfCode.Start, dxfName)})
        Try
            Dim psr As PromptSelectionResult = ed.GetSelection(pso, filter)
            Select Case psr.Status
                Case PromptStatus.OK
                    ids = psr.Value.GetObjectIds()
                    Return True
                Case PromptStatus.Cancel
                    msg = "Операция прервана пользователем. "
                Case Else
                    ' Any status other than OK and Cancel reports that nothing was chosen; ids
                    ' keeps whatever it held before.
                    msg = "Не выбраны " & itemsName & ". "
            End Select
            Return False
        Catch ex As Autodesk.AutoCAD.Runtime.Exception When ex.ErrorStatus = Autodesk.AutoCAD.Runtime.ErrorStatus.OK
            'введено ключевое слово List
            explode = True
            ' The When clause matches only the ErrorStatus.OK exception thrown by GetKeyword, so
            ' other runtime exceptions propagate. ids is left unchanged on this path.
            Return False
        Finally
            ' This pairs with the AddHandler above and runs on every exit, whether by result,
            ' cancel or exception. Without it, each List-enabled call would leave one more
            ' subscription behind.
            If allowList Then RemoveHandler ed.SelectionTextInput, AddressOf GetKeyword
        End Try
    End Function

    ''' <summary>
    ''' Reacts only to the exact, case-sensitive text List; any other typed text passes through
    ''' without an exception.
    ''' </summary>
    Private Shared Sub GetKeyword(ByVal sender As Object, ByVal e As SelectionTextInputEventArgs)
        'обработчик клавиатурного ввода
        If e.Input = "List" Then
            'прервать выполнение
            Throw New Autodesk.AutoCAD.Runtime.Exception(Autodesk.AutoCAD.Runtime.ErrorStatus.OK, e.Input)
        End If
    End Sub

End Class
