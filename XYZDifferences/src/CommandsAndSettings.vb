' Runs a settings-and-commands form: an 11-row, two-column grid edits processing parameters kept
' in My.Settings, and a strip of buttons starts drawing commands in the active document. Load
' builds the grid, with labels in column 0 and combo or text editors in column 1 filled from
' My.Settings. Typed values return through textCell_Validating, which parses, rounds and saves
' them. Combo picks are saved at once in comboCell_SelectedIndexChanged, where the three tolerance
' switches also lock or unlock the value row below through ApplyCellState. Load and both handlers
' depend on the same fixed row numbers 0–10, so moving or adding a row means changing all three
' together.
Imports Microsoft.Win32
Imports acadApp = Autodesk.AutoCAD.ApplicationServices.Core.Application

Public Class CommandsAndSettings

    ''' <summary>
    ''' Colour palette shared by Load, ApplyCellState and the hover handlers. cellColor is used both
    ''' as the normal and the selection back colour, so the grid's own selection highlight never
    ''' shows and only the hover colouring marks a row.
    ''' </summary>
    Private headerColor As Color = ColorTranslator.FromHtml("#F0F0F0")
    Private cellColor As Color = ColorTranslator.FromHtml("#FFFFEB")
    Private cellTextColor As Color = ColorTranslator.FromHtml("#000000")
    Private activeCellColor As Color = ColorTranslator.FromHtml("#E5F1FB")
    Private activeROnlyCellColor As Color = ColorTranslator.FromHtml("#F7F7F7")
    ''' <summary>
    ''' Grey text given to both cells of a tolerance value row while its switch is "Нет";
    ''' ApplyCellState swaps it back to the grid defaults when the switch is "Да".
    ''' </summary>
    Private lockedCellTextColor As Color = ColorTranslator.FromHtml("#BDBDBD")
    Private sidesBorderColor As Color = ColorTranslator.FromHtml("#FFC0C0")
    Private topBottomColor As Color = ColorTranslator.FromHtml("#C0C0FF")

    ''' <summary>
    ''' Keeps the form pinned to the top-left corner of the primary screen whenever resolution or
    ''' monitor layout changes. The handler is attached at Load and detached in FormClosed.
    ''' </summary>
    Public Sub OnDisplaySettingsChanged(ByVal sender As Object, ByVal e As EventArgs)
        Me.Location = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Location
    End Sub
    Private Sub CommandsAndSettings_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load

        ' SystemEvents events are static and keep a reference to the form, so this subscription
        ' must be paired with the RemoveHandler in FormClosed. Without that pairing a closed form
        ' would stay reachable and still be moved.
        AddHandler Microsoft.Win32.SystemEvents.DisplaySettingsChanged, AddressOf OnDisplaySettingsChanged

        ' octLoad alone decides whether the automatic XYZ drop-down can be used; its text is still
        ' set below either way.
        If octLoad = False Then
            AutoXYZDropDownButton.Enabled = False
        Else
            AutoXYZDropDownButton.Enabled = True
        End If

        ' Hover handling restyles cells on every mouse move, so the grid is double buffered
        ' through reflection to cut flicker.
        SetDoubleBuffered(paramDataGridView, True)

        CustomXYZDropDownButton.Text = "Обработка отклонений в плане и по высоте," & _
        vbCrLf & "с указанием точек вручную."

        ' Only "ACAD" and "C3D" are handled. With any other value, the three automatic buttons
        ' keep their designer text and TINButton keeps its designer enabled state.
        Select Case Initialization.environment
            Case "ACAD"
                AutoXYZDropDownButton.Text = "Автоматическая обработка отклонений в плане и по высоте," _
                    & vbCrLf & "с указанием слоёв с проектными и фактическими точками."
                AutoPerpZDropDownButton.Text = "Автоматическая обработка отклонений от прямой," _
                    & vbCrLf & "с выбором фактических точек в чертеже."
                FlatButton.Text = "Обработка отклонений от заданной отметки," _
                    & vbCrLf & "с указанием слоя с фактическими точками."
                ' TIN processing is offered only under "C3D"; under "ACAD" the button is disabled
                ' and its text explains why.
                TINButton.Enabled = False
                TINButton.Text = "Функция доступна только в среде Civil 3D."
            Case "C3D"
                AutoXYZDropDownButton.Text = "Автоматическая обработка отклонений в плане и по высоте," _
                    & vbCrLf & "с указанием групп с проектными и фактическими точками COGO."
                AutoPerpZDropDownButton.Text = "Автоматическая обработка отклонений от прямой," _
                    & vbCrLf & "с выбором фактических точек COGO в чертеже."
                FlatButton.Text = "Обработка отклонений от заданной отметки," _
                    & vbCrLf & "с указанием группы с фактическими точками."
                TINButton.Enabled = True
                TINButton.Text = "Обработка высотных отклонений от поверхности TIN," _
                    & vbCrLf & "с указанием группы с фактическими точками. "
        End Select

        CustomPerpZDropDownButton.Text = "Обработка отклонений от прямой, " _
                & vbCrLf & "с указанием точек вручную."
        VertButton.Text = "Обработка отклонений от вертикальности."
        DimButton.Text = "Обработка отклонений от линейных размеров."

        Me.Font = New Font("Segoe UI", 8)

        'Определение ячеек таблицы
        Dim unitsCell As New DataGridViewComboBoxCell
        Dim scaleCell As New DataGridViewTextBoxCell
        Dim offsetCell As New DataGridViewTextBoxCell
        Dim planeToleranceOnCell As New DataGridViewComboBoxCell
        Dim planeToleranceCell As New DataGridViewTextBoxCell
        Dim topToleranceOnCell As New DataGridViewComboBoxCell
        Dim topToleranceCell As New DataGridViewTextBoxCell
        Dim bottomToleranceOnCell As New DataGridViewComboBoxCell
        Dim bottomToleranceCell As New DataGridViewTextBoxCell
        Dim radiusCell As New DataGridViewTextBoxCell
        Dim quarterCell As New DataGridViewComboBoxCell

        ' Item order is a contract with comboCell_SelectedIndexChanged, which maps list positions
        ' to stored values: units index 0→1000, 1→100, 2→1, and quarter index n→n. Reordering
        ' these lists changes what gets saved.
        Dim unitsColl As New List(Of String)
        Dim toleranceOnColl As New List(Of String)
        Dim quadrantColl As New List(Of String)

        unitsColl.Add("Миллиметры")
        unitsColl.Add("Сантиметры")
        unitsColl.Add("Метры")

        toleranceOnColl.Add("Нет")
        toleranceOnColl.Add("Да")

        quadrantColl.Add("Вверху справа")
        quadrantColl.Add("Вверху слева")
        quadrantColl.Add("Внизу справа")
        quadrantColl.Add("Внизу слева")

        ButtonStrip.Renderer = New ButtonStripRenderer

        'Параметры datagridview'а
        With paramDataGridView
            ' The rows are fixed by code, so the user may not add, delete, reorder or resize
            ' anything. No new-row placeholder appears, which keeps the row indices stable.
            .AllowUserToAddRows = False
            .AllowUserToDeleteRows = False
            .AllowUserToOrderColumns = False
            .AllowUserToResizeColumns = False
            .AllowUserToResizeRows = False
            ' With scroll bars off, every row must fit, so the grid height is computed from the
            ' rows below.
            .ScrollBars = ScrollBars.None
            ' EditOnEnter opens an editor as soon as a cell becomes current. That editor is what
            ' brings in the EditingControlShowing wiring.
            .EditMode = DataGridViewEditMode.EditOnEnter

            .ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
            ' Headers are made exactly one row tall, so the height sum below uses a single uniform
            ' row height.
            .ColumnHeadersHeight = .RowTemplate.Height
            .ColumnHeadersDefaultCellStyle.BackColor = headerColor
            .ColumnHeadersDefaultCellStyle.SelectionBackColor = headerColor

            ' Visual styles must be disabled for the custom header BackColor to take effect.
            .EnableHeadersVisualStyles = False

            .DefaultCellStyle.BackColor = cellColor
            .DefaultCellStyle.ForeColor = cellTextColor
            .DefaultCellStyle.SelectionBackColor = cellColor
            .DefaultCellStyle.SelectionForeColor = cellTextColor

            .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft

            ' Adds exactly 11 rows, indices 0–10, the positions every handler in this class
            ' switches on.
            .Rows.Add(11)

            Dim tableHeight As Integer = 0
            ' Starts with the header height plus two pixels. For example, with a 22-pixel row
            ' template the total is 22 + 2 + 11 × 22 = 266 pixels.
            tableHeight = tableHeight + (.ColumnHeadersHeight + 2)

            For Each row As DataGridViewRow In paramDataGridView.Rows
                tableHeight = tableHeight + row.Height
            Next

            .Height = tableHeight
        End With

        'Юниты
        With unitsCell
            ' DisplayStyle.Nothing hides the drop-down arrow, so a combo cell looks like plain
            ' text until it is edited.
            .DisplayStyle = DataGridViewComboBoxDisplayStyle.Nothing
            .FlatStyle = Windows.Forms.FlatStyle.Flat
            .Items.AddRange(unitsColl.ToArray)
            ' Units is stored as a divisor: 1000 for millimetres, 100 for centimetres, 1 for
            ' metres. Any other stored value leaves the cell empty, and SelectedIndexChanged will
            ' overwrite it only when the user picks an item.
            Select Case My.Settings.Units
                Case 1000
                    .Value = .Items(0)
                Case 100
                    .Value = .Items(1)
                Case 1
                    .Value = .Items(2)
            End Select
        End With

        paramDataGridView.Item(0, 0).Value = "Единицы"
        ' Assigning a cell object replaces the row's column-1 cell, so styles or ReadOnly set on
        ' the old cell are lost. That is why ApplyCellState runs only after each replacement.
        paramDataGridView.Item(1, 0) = unitsCell

        'Масштаб
        scaleCell.Value = My.Settings.Scale
        paramDataGridView.Item(0, 1).Value = "Масштаб"
        paramDataGridView.Item(1, 1) = scaleCell

        'Зазор
        offsetCell.Value = My.Settings.Offset
        paramDataGridView.Item(0, 2).Value = "Отступ графики от проекта"
        paramDataGridView.Item(1, 2) = offsetCell

        'Состояние допуска в плане
        With planeToleranceOnCell
            .DisplayStyle = DataGridViewComboBoxDisplayStyle.Nothing
            .FlatStyle = FlatStyle.Flat
            .Items.AddRange(toleranceOnColl.ToArray)
            ' A Boolean has only two values, so the cell always gets an item here: "Нет" for
            ' False, "Да" for True.
            Select Case My.Settings.PlaneToleranceOn
                Case False
                    .Value = .Items(0)
                Case True
                    .Value = .Items(1)
            End Select
        End With
        paramDataGridView.Item(0, 3).Value = "Использовать допуск в плане"
        paramDataGridView.Item(1, 3) = planeToleranceOnCell

        'Допуск в плане
        planeToleranceCell.Value = My.Settings.PlaneTolerance
        paramDataGridView.Item(0, 4).Value = "Значение допуска в плане"
        paramDataGridView.Item(1, 4) = planeToleranceCell

        'Установка состояния ячеек
        ApplyCellState(4, My.Settings.PlaneToleranceOn)

        'Состояние допуска вверх
        With topToleranceOnCell
            .DisplayStyle = DataGridViewComboBoxDisplayStyle.Nothing
            .FlatStyle = FlatStyle.Flat
            .Items.AddRange(toleranceOnColl.ToArray)
            Select Case My.Settings.TopToleranceOn
                Case False
                    .Value = .Items(0)
                Case True
                    .Value = .Items(1)
            End Select
        End With
        paramDataGridView.Item(0, 5).Value = "Использовать допуск вверх"
        paramDataGridView.Item(1, 5) = topToleranceOnCell

        'Допуск вверх
        topToleranceCell.Value = My.Settings.TopTolerance
        paramDataGridView.Item(0, 6).Value = "Значение допуска вверх"
        paramDataGridView.Item(1, 6) = topToleranceCell

        'Установка состояния ячеек
        ApplyCellState(6, My.Settings.TopToleranceOn)

        'Состояние допуска вниз
        With bottomToleranceOnCell
            .DisplayStyle = DataGridViewComboBoxDisplayStyle.Nothing
            .FlatStyle = FlatStyle.Flat
            .Items.AddRange(toleranceOnColl.ToArray)
            Select Case My.Settings.BottomToleranceOn
                Case False
                    .Value = .Items(0)
                Case True
                    .Value = .Items(1)
            End Select
        End With
        paramDataGridView.Item(0, 7).Value = "Использовать допуск вниз"
        paramDataGridView.Item(1, 7) = bottomToleranceOnCell

        'Допуск вниз
        bottomToleranceCell.Value = My.Settings.BottomTolerance
        paramDataGridView.Item(0, 8).Value = "Значение допуска вниз"
        paramDataGridView.Item(1, 8) = bottomToleranceCell

        'Установка состояния ячеек
        ApplyCellState(8, My.Settings.BottomToleranceOn)

        'Радиус
        radiusCell.Value = My.Settings.Radius
        paramDataGridView.Item(0, 9).Value = "Радиус поиска"
        paramDataGridView.Item(1, 9) = radiusCell

        'Четверть
        With quarterCell
            .DisplayStyle = DataGridViewComboBoxDisplayStyle.Nothing
            .FlatStyle = FlatStyle.Flat
            .Items.AddRange(quadrantColl.ToArray)
            ' Quarter is stored as the list index 0–3. A value outside that range leaves the cell
            ' empty.
            Select Case My.Settings.Quarter
                Case 0
                    .Value = .Items(0)
                Case 1
                    .Value = .Items(1)
                Case 2
                    .Value = .Items(2)
                Case 3
                    .Value = .Items(3)
            End Select
        End With
        paramDataGridView.Item(0, 10).Value = "Автоматически по высоте"
        paramDataGridView.Item(1, 10) = quarterCell

    End Sub

    ''' <summary>
    ''' The grid reuses one editing control per cell type across all cells and edits. Each handler
    ''' is removed before it is added, so repeated edits do not stack duplicate subscriptions that
    ''' would save or validate several times.
    ''' </summary>
    Private Sub ParamDataGridView_EditingControlShowing(ByVal sender As Object, ByVal e As DataGridViewEditingControlShowingEventArgs) Handles paramDataGridView.EditingControlShowing
        Dim comboCell = TryCast(e.Control, DataGridViewComboBoxEditingControl)
        If comboCell IsNot Nothing Then
            RemoveHandler comboCell.SelectedIndexChanged, AddressOf comboCell_SelectedIndexChanged
            AddHandler comboCell.SelectedIndexChanged, AddressOf comboCell_SelectedIndexChanged

            RemoveHandler comboCell.GotFocus, AddressOf comboCell_GotFocus
            AddHandler comboCell.GotFocus, AddressOf comboCell_GotFocus
        End If

        ' Only text editors are validated; combo editors are handled through SelectedIndexChanged
        ' above.
        Dim textCell = TryCast(e.Control, DataGridViewTextBoxEditingControl)
        If textCell IsNot Nothing Then
            RemoveHandler textCell.Validating, AddressOf textCell_Validating
            AddHandler textCell.Validating, AddressOf textCell_Validating
        End If
    End Sub

    Private Sub paramDataGridView_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles paramDataGridView.MouseLeave
        Me.Select(True, False)
    End Sub

    ''' <summary>
    ''' One click both starts editing with all text selected and, for a combo row, opens its list
    ''' immediately instead of requiring a second click.
    ''' </summary>
    Private Sub ParamDataGridView_CellClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles paramDataGridView.CellClick
        paramDataGridView.BeginEdit(True)
        If TypeOf paramDataGridView.EditingControl Is DataGridViewComboBoxEditingControl Then
            CType(paramDataGridView.EditingControl, DataGridViewComboBoxEditingControl).DroppedDown = True
        End If
    End Sub

    ''' <summary>
    ''' The list is widened to match the editor, and the editor is painted white so the cell being
    ''' edited stands out from the pale-yellow cells.
    ''' </summary>
    Private Sub comboCell_GotFocus(ByVal sender As Object, ByVal e As EventArgs)
        Dim ctrl As DataGridViewComboBoxEditingControl = CType(sender, DataGridViewComboBoxEditingControl)
        ctrl.DropDownWidth = ctrl.Width
        ctrl.BackColor = Color.White
    End Sub

    ''' <summary>
    ''' e.Cancel is never set, so focus can always leave the cell. Bad input is not kept in the
    ''' editor; it is replaced by the last saved setting after an alert. Each branch writes both the
    ''' cell Value and the editor Text so that the value the grid commits on leaving agrees with
    ''' what was saved. Rows 0, 3, 5, 7 and 10 hold combo cells and fall through the Select Case
    ''' untouched.
    ''' </summary>
    Private Sub textCell_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)

        Dim editingControl As DataGridViewTextBoxEditingControl = CType(sender, DataGridViewTextBoxEditingControl)
        Dim cellValue As Double
        Dim columnIndex As Integer = 1
        Dim rowIndex As Integer = editingControl.EditingControlRowIndex

        ' The branch is chosen by the current cell's row, while writes go to the editing control's
        ' row. Both point at the same row while an edit is active.
        Select Case paramDataGridView.CurrentCell.RowIndex

            Case 1  'Проверка на масштаб
                Try
                    ' NumberStyles.AllowDecimalPoint alone rejects signs, spaces and group
                    ' separators, so a negative entry throws and ends up in the Catch. A dot is
                    ' read as the culture's decimal separator, as the value is shown with a dot
                    ' whatever the culture: "2.3456" becomes 2.346 and is shown as "2.346".
                    cellValue = Math.Round(Double.Parse(editingControl.Text.Replace(".", Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator), Globalization.NumberStyles.AllowDecimalPoint), 3)
                    ' The value is tested after rounding. For example, "0.0004" rounds to 0.000
                    ' and is rejected with the "greater than zero" alert, while "0.0005" rounds to
                    ' 0.001 (MidpointRounding.ToEven keeps the odd digit 1) and is accepted.
                    If cellValue > 0 Then
                        paramDataGridView.Item(columnIndex, rowIndex).Value = cellValue.ToString("F3", Globalization.CultureInfo.InvariantCulture)
                        editingControl.Text = cellValue.ToString("F3", Globalization.CultureInfo.InvariantCulture)
                        My.Settings.Scale = cellValue
                        My.Settings.Save()
                    Else
                        acadApp.ShowAlertDialog("Масштаб должен быть больше нуля")
                        paramDataGridView.Item(columnIndex, rowIndex).Value = My.Settings.Scale.ToString("F3", Globalization.CultureInfo.InvariantCulture)
                        editingControl.Text = My.Settings.Scale.ToString("F3", Globalization.CultureInfo.InvariantCulture)
                    End If
                Catch ex As Exception
                    acadApp.ShowAlertDialog("Неверный ввод")
                    paramDataGridView.Item(columnIndex, rowIndex).Value = My.Settings.Scale.ToString("F3", Globalization.CultureInfo.InvariantCulture)
                    editingControl.Text = My.Settings.Scale.ToString("F3", Globalization.CultureInfo.InvariantCulture)
                End Try

            ' No positivity check here, so 0 is a valid offset. Negative entries still fail in
            ' Parse and end in the Catch.
            Case 2  'Проверка на отступ графики от проекта
                Try
                    cellValue = Math.Round(Double.Parse(editingControl.Text.Replace(".", Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator), Globalization.NumberStyles.AllowDecimalPoint), 3)
                    paramDataGridView.Item(columnIndex, rowIndex).Value = cellValue.ToString("F3", Globalization.CultureInfo.InvariantCulture)
                    editingControl.Text = cellValue.ToString("F3", Globalization.CultureInfo.InvariantCulture)
                    My.Settings.Offset = cellValue
                    My.Settings.Save()
                Catch ex As Exception
                    acadApp.ShowAlertDialog("Неверный ввод")
                    paramDataGridView.Item(columnIndex, rowIndex).Value = My.Settings.Offset.ToString("F3", Globalization.CultureInfo.InvariantCulture)
                    editingControl.Text = My.Settings.Offset.ToString("F3", Globalization.CultureInfo.InvariantCulture)
                End Try

            ' Row 4 is ReadOnly while the plane tolerance switch is "Нет", so this branch runs
            ' only when the tolerance is enabled. The same holds for rows 6 and 8 below.
            Case 4  'Проверка на допуск в плане
                Try
                    cellValue = Math.Round(Double.Parse(editingControl.Text.Replace(".", Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator), Globalization.NumberStyles.AllowDecimalPoint), 3)
                    paramDataGridView.Item(columnIndex, rowIndex).Value = cellValue.ToString("F3", Globalization.CultureInfo.InvariantCulture)
                    editingControl.Text = cellValue.ToString("F3", Globalization.CultureInfo.InvariantCulture)
                    My.Settings.PlaneTolerance = cellValue
                    My.Settings.Save()
                Catch ex As Exception
                    acadApp.ShowAlertDialog("Неверный ввод")
                    paramDataGridView.Item(columnIndex, rowIndex).Value = My.Settings.PlaneTolerance.ToString("F3", Globalization.CultureInfo.InvariantCulture)
                    editingControl.Text = My.Settings.PlaneTolerance.ToString("F3", Globalization.CultureInfo.InvariantCulture)
                End Try

            Case 6  'Проверка на допуск вверх
                Try
                    cellValue = Math.Round(Double.Parse(editingControl.Text.Replace(".", Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator), Globalization.NumberStyles.AllowDecimalPoint), 3)
                    paramDataGridView.Item(columnIndex, rowIndex).Value = cellValue.ToString("F3", Globalization.CultureInfo.InvariantCulture)
                    editingControl.Text = cellValue.ToString("F3", Globalization.CultureInfo.InvariantCulture)
                    My.Settings.TopTolerance = cellValue
                    My.Settings.Save()
                Catch ex As Exception
                    acadApp.ShowAlertDialog("Неверный ввод")
                    paramDataGridView.Item(columnIndex, rowIndex).Value = My.Settings.TopTolerance.ToString("F3", Globalization.CultureInfo.InvariantCulture)
                    editingControl.Text = My.Settings.TopTolerance.ToString("F3", Globalization.CultureInfo.InvariantCulture)
                End Try

            ' Bottom tolerance, row 8. Same parse-round-save path as the other tolerances; zero is
            ' accepted.
            Case 8
                Try
                    cellValue = Math.Round(Double.Parse(editingControl.Text.Replace(".", Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator), Globalization.NumberStyles.AllowDecimalPoint), 3)
                    paramDataGridView.Item(columnIndex, rowIndex).Value = cellValue.ToString("F3", Globalization.CultureInfo.InvariantCulture)
                    editingControl.Text = cellValue.ToString("F3", Globalization.CultureInfo.InvariantCulture)
                    My.Settings.BottomTolerance = cellValue
                    My.Settings.Save()
                Catch ex As Exception
                    acadApp.ShowAlertDialog("Неверный ввод")
                    paramDataGridView.Item(columnIndex, rowIndex).Value = My.Settings.BottomTolerance.ToString("F3", Globalization.CultureInfo.InvariantCulture)
                    editingControl.Text = My.Settings.BottomTolerance.ToString("F3", Globalization.CultureInfo.InvariantCulture)
                End Try

            ' Search radius, row 9. Like scale, it must be strictly positive after rounding to
            ' three decimals.
            Case 9
                Try
                    cellValue = Math.Round(Double.Parse(editingControl.Text.Replace(".", Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator), Globalization.NumberStyles.AllowDecimalPoint), 3)
                    If cellValue > 0 Then
                        paramDataGridView.Item(columnIndex, rowIndex).Value = cellValue.ToString("F3", Globalization.CultureInfo.InvariantCulture)
                        editingControl.Text = cellValue.ToString("F3", Globalization.CultureInfo.InvariantCulture)
                        My.Settings.Radius = cellValue
                        My.Settings.Save()
                    Else
                        acadApp.ShowAlertDialog("Радиус поиска должен быть больше нуля")
                        paramDataGridView.Item(columnIndex, rowIndex).Value = My.Settings.Radius.ToString("F3", Globalization.CultureInfo.InvariantCulture)
                        editingControl.Text = My.Settings.Radius.ToString("F3", Globalization.CultureInfo.InvariantCulture)
                    End If
                Catch ex As Exception
                    acadApp.ShowAlertDialog("Неверный ввод")
                    paramDataGridView.Item(columnIndex, rowIndex).Value = My.Settings.Radius.ToString("F3", Globalization.CultureInfo.InvariantCulture)
                    editingControl.Text = My.Settings.Radius.ToString("F3", Globalization.CultureInfo.InvariantCulture)
                End Try
        End Select
    End Sub

    ''' <summary>
    ''' Each pick is saved as soon as it happens rather than when the cell is committed. A
    ''' SelectedIndex matching no case, such as −1, changes nothing, but Save still runs.
    ''' </summary>
    Private Sub comboCell_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        Select Case paramDataGridView.CurrentCell.RowIndex
            Case 0
                Select Case CType(sender, DataGridViewComboBoxEditingControl).SelectedIndex
                    Case 0
                        ' Index-to-divisor mapping, the reverse of the Select Case in Load:
                        ' "Миллиметры" saves 1000, "Сантиметры" 100, "Метры" 1.
                        My.Settings.Units = 1000
                    Case 1
                        My.Settings.Units = 100
                    Case 2
                        My.Settings.Units = 1
                End Select
                My.Settings.Save()

            Case 3
                Select Case CType(sender, DataGridViewComboBoxEditingControl).SelectedIndex
                    Case 0
                        My.Settings.PlaneToleranceOn = False
                    Case 1
                        My.Settings.PlaneToleranceOn = True
                End Select
                My.Settings.Save()
                ' Row 4 is locked or unlocked immediately, so switching plane tolerance to "Нет"
                ' greys its value row and makes it ReadOnly without closing the form.
                ApplyCellState(4, My.Settings.PlaneToleranceOn)

            Case 5
                Select Case CType(sender, DataGridViewComboBoxEditingControl).SelectedIndex
                    Case 0
                        My.Settings.TopToleranceOn = False
                    Case 1
                        My.Settings.TopToleranceOn = True
                End Select
                My.Settings.Save()
                ' Same immediate lock or unlock for the upper tolerance value in row 6.
                ApplyCellState(6, My.Settings.TopToleranceOn)


            Case 7
                Select Case CType(sender, DataGridViewComboBoxEditingControl).SelectedIndex
                    Case 0
                        My.Settings.BottomToleranceOn = False
                    Case 1
                        My.Settings.BottomToleranceOn = True
                End Select
                My.Settings.Save()
                ' Same immediate lock or unlock for the lower tolerance value in row 8.
                ApplyCellState(8, My.Settings.BottomToleranceOn)

            Case 10
                ' The list index is saved directly as Quarter 0–3, matching the order of
                ' quadrantColl.
                Select Case CType(sender, DataGridViewComboBoxEditingControl).SelectedIndex
                    Case 0
                        My.Settings.Quarter = 0
                    Case 1
                        My.Settings.Quarter = 1
                    Case 2
                        My.Settings.Quarter = 2
                    Case 3
                        My.Settings.Quarter = 3
                End Select
                My.Settings.Save()
        End Select
    End Sub

    ''' <summary>
    ''' Greys or restores the text of both the label and the value cell in the row. Only the value
    ''' cell in column 1 changes ReadOnly; it is set once per loop pass, which gives the same
    ''' result. SelectionForeColor is changed too because the current cell uses selection colours,
    ''' and otherwise it would show the grid default.
    ''' </summary>
    Sub ApplyCellState(ByVal rowIndex As Integer, ByVal state As Boolean)
        For Each cell As DataGridViewCell In paramDataGridView.Rows(rowIndex).Cells
            If state = False Then
                cell.Style.ForeColor = lockedCellTextColor
                cell.Style.SelectionForeColor = lockedCellTextColor
                paramDataGridView.Item(1, rowIndex).ReadOnly = True
            Else
                cell.Style.ForeColor = paramDataGridView.DefaultCellStyle.ForeColor
                cell.Style.SelectionForeColor = paramDataGridView.DefaultCellStyle.SelectionForeColor
                paramDataGridView.Item(1, rowIndex).ReadOnly = False
            End If
        Next
    End Sub

    ''' <summary>
    ''' Hover highlight. Over a label, only the label is tinted. Over a value, the label gets the
    ''' read-only tint and the value gets activeCellColor. Every other row's BackColor is then reset
    ''' to cellColor, so moving quickly between rows never leaves a stale highlight. Header cells,
    ''' with index −1, are ignored.
    ''' </summary>
    Private Sub CellMouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) _
        Handles paramDataGridView.CellMouseMove

        Dim columnIndex As Integer = 0
        Dim rowIndex As Integer = 0

        If e.ColumnIndex >= 0 AndAlso e.RowIndex >= 0 Then
            columnIndex = e.ColumnIndex
            rowIndex = e.RowIndex
            If columnIndex = 0 Then
                paramDataGridView.Item(columnIndex, rowIndex).Style.BackColor = activeROnlyCellColor
                paramDataGridView.Item(columnIndex, rowIndex).Style.SelectionBackColor = activeROnlyCellColor
            ElseIf columnIndex = 1 Then
                paramDataGridView.Item(0, rowIndex).Style.BackColor = activeROnlyCellColor
                paramDataGridView.Item(0, rowIndex).Style.SelectionBackColor = activeROnlyCellColor
                paramDataGridView.Item(columnIndex, rowIndex).Style.BackColor = activeCellColor
                paramDataGridView.Item(columnIndex, rowIndex).Style.SelectionBackColor = activeCellColor
            End If

            ' Loops over all 11 rows on every mouse move. Only BackColor is reset here;
            ' SelectionBackColor is reset per row in CellMouseLeave.
            For Each row As DataGridViewRow In paramDataGridView.Rows
                If row.Index <> e.RowIndex Then
                    For Each cell As DataGridViewCell In row.Cells
                        cell.Style.BackColor = cellColor
                    Next
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Clears both cells of the row being left, including selection colours. Moving from the value
    ''' to the label in the same row clears the row first, and CellMouseMove then tints the label
    ''' again.
    ''' </summary>
    Private Sub CellMouseLeave(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) _
        Handles paramDataGridView.CellMouseLeave

        If e.RowIndex >= 0 Then
            paramDataGridView.Item(0, e.RowIndex).Style.BackColor = cellColor
            paramDataGridView.Item(0, e.RowIndex).Style.SelectionBackColor = cellColor
            paramDataGridView.Item(1, e.RowIndex).Style.BackColor = cellColor
            paramDataGridView.Item(1, e.RowIndex).Style.SelectionBackColor = cellColor
        End If

    End Sub

    ''' <summary>
    ''' Saves settings again whenever the form loses focus, although each edit handler has already
    ''' saved its own change.
    ''' </summary>
    Private Sub CommandsAndSettings_LostFocus(ByVal sender As Object, ByVal e As EventArgs) Handles Me.LostFocus
        My.Settings.Save()
    End Sub

    ''' <summary>
    ''' Final save and detachment of the static display-settings handler. Without the RemoveHandler,
    ''' SystemEvents would keep calling OnDisplaySettingsChanged on a closed form.
    ''' </summary>
    Private Sub CommandsAndSettings_Closed(ByVal sender As Object, ByVal e As EventArgs) Handles Me.FormClosed
        mainform = Nothing
        My.Settings.Save()

        RemoveHandler Microsoft.Win32.SystemEvents.DisplaySettingsChanged, AddressOf OnDisplaySettingsChanged
    End Sub

    'Кнопки Режимов
    Private Sub CustomXYZ_Click(ByVal sender As Object, ByVal e As EventArgs) Handles CustomXYZ.Click
        ' The trailing space acts as Enter and runs the command. The arguments activate the
        ' document, do not wrap up an inactive document, and echo the command. The string runs
        ' only when the application is idle again, after this click handler returns. An open
        ' drawing is assumed, since MdiActiveDocument is dereferenced directly.
        acadApp.DocumentManager.MdiActiveDocument.SendStringToExecute("CustomXYZProcessing ", True, False, True)
    End Sub

    Private Sub CustomXY_Click(ByVal sender As Object, ByVal e As EventArgs) Handles CustomXY.Click
        acadApp.DocumentManager.MdiActiveDocument.SendStringToExecute("CustomXYProcessing ", True, False, True)
    End Sub

    Private Sub CustomZ_Click(ByVal sender As Object, ByVal e As EventArgs) Handles CustomZ.Click
        ' Same dispatch pattern as the other mode items; only the command string differs.
        acadApp.DocumentManager.MdiActiveDocument.SendStringToExecute("CustomZProcessing ", True, False, True)
    End Sub

    Private Sub AutoXYZ_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AutoXYZ.Click
        acadApp.DocumentManager.MdiActiveDocument.SendStringToExecute("AutoXYZProcessing ", True, False, True)
    End Sub

    Private Sub AutoXY_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AutoXY.Click
        acadApp.DocumentManager.MdiActiveDocument.SendStringToExecute("AutoXYProcessing ", True, False, True)
    End Sub

    Private Sub AutoZ_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AutoZ.Click
        acadApp.DocumentManager.MdiActiveDocument.SendStringToExecute("AutoZProcessing ", True, False, True)
    End Sub

    Private Sub CustomPerpZ_Click(ByVal sender As Object, ByVal e As EventArgs) Handles CustomPerpZ.Click
        ' The perpendicular-deviation items follow the same pattern, each sending its own command
        ' name with a trailing space.
        acadApp.DocumentManager.MdiActiveDocument.SendStringToExecute("CustomPerpZProcessing ", True, False, True)
    End Sub

    Private Sub CustomPerp_Click(ByVal sender As Object, ByVal e As EventArgs) Handles CustomPerp.Click
        acadApp.DocumentManager.MdiActiveDocument.SendStringToExecute("CustomPerpProcessing ", True, False, True)
    End Sub

    Private Sub AutoPerpZ_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AutoPerpZ.Click
        acadApp.DocumentManager.MdiActiveDocument.SendStringToExecute("AutoPerpZProcessing ", True, False, True)
    End Sub

    Private Sub AutoPerp_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AutoPerp.Click
        acadApp.DocumentManager.MdiActiveDocument.SendStringToExecute("AutoPerpProcessing ", True, False, True)
    End Sub

    Private Sub VertButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles VertButton.Click
        ' Plain toolstrip buttons such as this one use the same SendStringToExecute call as the
        ' drop-down items.
        acadApp.DocumentManager.MdiActiveDocument.SendStringToExecute("VertProcessing ", True, False, True)
    End Sub

    Private Sub FlatButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles FlatButton.Click
        acadApp.DocumentManager.MdiActiveDocument.SendStringToExecute("FlatProcessing ", True, False, True)
    End Sub

    Private Sub DimButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles DimButton.Click
        acadApp.DocumentManager.MdiActiveDocument.SendStringToExecute("DimProcessing ", True, False, True)
    End Sub

    Private Sub TINButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles TINButton.Click
        ' Reached only when TINButton is enabled, which Load allows only under "C3D".
        acadApp.DocumentManager.MdiActiveDocument.SendStringToExecute("TINProcessing ", True, False, True)
    End Sub

    ''' <summary>
    ''' Restores the normal text colour when the pointer leaves one of the ten drop-down items. The
    ''' colour is resolved by its known system colour name.
    ''' </summary>
    Private Sub ButtonStripMenuItem_MouseLeave(sender As Object, e As EventArgs) Handles CustomXY.MouseLeave, CustomXYZ.MouseLeave, CustomZ.MouseLeave, AutoXY.MouseLeave, AutoXYZ.MouseLeave, AutoZ.MouseLeave, CustomPerpZ.MouseLeave, CustomPerp.MouseLeave, AutoPerpZ.MouseLeave, AutoPerp.MouseLeave
        Dim menuItem As ToolStripMenuItem = DirectCast(sender, ToolStripMenuItem)
        menuItem.ForeColor = Color.FromName("ControlText")
    End Sub

    ''' <summary>
    ''' Turns item text white on every mouse move over one of the ten drop-down items, to contrast
    ''' with the highlight drawn by ButtonStripRenderer. The standalone buttons are not wired here.
    ''' </summary>
    Private Sub ButtonStripMenuItem_MouseMove(sender As Object, e As MouseEventArgs) Handles CustomXY.MouseMove, CustomXYZ.MouseMove, CustomZ.MouseMove, AutoXY.MouseMove, AutoXYZ.MouseMove, AutoZ.MouseMove, CustomPerpZ.MouseMove, CustomPerp.MouseMove, AutoPerpZ.MouseMove, AutoPerp.MouseMove
        Dim menuItem As ToolStripMenuItem = DirectCast(sender, ToolStripMenuItem)
        menuItem.ForeColor = Color.White
    End Sub

    ''' <summary>
    ''' DoubleBuffered is a protected property of Control, so it can be set on an existing control
    ''' only through reflection with NonPublic and Instance flags. If the property is not found, the
    ''' call does nothing.
    ''' </summary>
    Public Sub SetDoubleBuffered(ByVal c As Control, ByVal value As Boolean)
        Dim pi As Reflection.PropertyInfo = GetType(Control).GetProperty("DoubleBuffered", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.SetProperty)
        If pi IsNot Nothing Then
            pi.SetValue(c, value, Nothing)
        End If
    End Sub

End Class
