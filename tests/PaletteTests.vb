Imports System.IO

''' <summary> The XYZDIFFERENCES palette starts the commands and edits the settings. </summary>
Public Class PaletteTests

    ''' <summary>
    ''' Reads the settings file of the given home, where grid edits are stored.
    ''' </summary>
    Private Shared Function Saved(home As String) As String
        Return File.ReadAllText(SettingsFile(home))
    End Function

    <Fact>
    Public Sub Palette_StartsCommandsAndSavesTheGridSettings()
        Dim home As String = NewHome()
        ' Rows 1 and 0 are set to 2.5 and centimetres before any command runs. "@CustomXY", typed
        ' while CustomXYZProcessing waits for a point, is refused, and the next point goes to the
        ' running command.
        Dim out As String = RunHostIn(home, Xyz, False, Nothing,
                                      "XYZDIFFERENCES", "XYZDIFFERENCES",
                                      "@paramDataGridView[1,1]=2.5", "@paramDataGridView[1,0]=Сантиметры",
                                      "@CustomXYZ", "10,10,5", "@CustomXY", "10.012,9.995,5.02", "12,12", "^C",
                                      "@CustomXY", "^C")
        ' The palette banner appears exactly once, although XYZDIFFERENCES is issued twice.
        Assert.Single(out.Split({"[Палитра: XYZDifferences 8]"}, StringSplitOptions.None).Skip(1))
        Assert.Contains("Команда: CustomXYZProcessing" & vbLf & vbLf & "Укажите проектную точку: 10,10,5", out)
        Assert.Contains("[Недоступно: CustomXY (", out)
        Assert.Contains("Команда: CustomXYProcessing", out)
        Assert.Contains("[Палитра закрыта: XYZDifferences 8]", out)
        Dim texts As List(Of String) = Records(out, "TEXT")
        ' In centimetres, the 12 mm and 5 mm differences print as "1" and "1", and 20 mm prints as
        ' "+2". Every text takes the 2.5 height from row 1.
        Assert.Equal({"1", "1", "+2"}, texts.Select(Function(t) Field(t, "text")))
        Assert.All(texts, Sub(t) Assert.Equal("2.5", Field(t, "height")))

        ' A new run on the same home shows both edits, so they were saved; row 1 prints with three
        ' decimals.
        Dim again As String = RunHostIn(home, Xyz, False, Nothing, "XYZDIFFERENCES", "@paramDataGridView[1,1]", "@paramDataGridView[1,0]")
        Assert.Contains("[paramDataGridView[1,1]: 2.500]", again)
        Assert.Contains("[paramDataGridView[1,0]: Сантиметры]", again)
    End Sub

    <Fact>
    Public Sub Grid_RejectsBadEntriesAndLocksToleranceRows()
        Dim home As String = NewHome()
        Dim out As String = RunHostIn(home, Xyz, False, Nothing, "XYZDIFFERENCES",
                                      "@paramDataGridView[1,1]=0", "@paramDataGridView[1,1]",
                                      "@paramDataGridView[1,2]=abc", "@paramDataGridView[1,9]=0",
                                      "@paramDataGridView[1,6]=0.5",
                                      "@paramDataGridView[1,3]=Да", "@paramDataGridView[1,4]=0.5",
                                      "@paramDataGridView[1,7]=Да", "@paramDataGridView[1,7]=Нет", "@paramDataGridView[1,8]=0.5",
                                      "@paramDataGridView[1,10]=Внизу справа")
        ' A zero scale is refused and the cell keeps 1.000.
        Assert.Contains("[Предупреждение: Масштаб должен быть больше нуля]" & vbLf & vbLf & "Команда: @paramDataGridView[1,1]" & vbLf & "[paramDataGridView[1,1]: 1.000]", out)
        ' This warning comes from "abc" in row 2 and is printed just before the next grid command.
        Assert.Contains("[Предупреждение: Неверный ввод]" & vbLf & vbLf & "Команда: @paramDataGridView[1,9]", out)
        Assert.Contains("[Предупреждение: Радиус поиска должен быть больше нуля]", out)
        ' Row 4 opens once row 3 is set to "Да", and row 8 locks again after row 7 returns to
        ' "Нет"; row 6 stays refused in this run.
        Assert.Contains("[Ячейка закрыта для правки: paramDataGridView[1,6]]", out)
        Assert.DoesNotContain("[Ячейка закрыта для правки: paramDataGridView[1,4]]", out)
        Assert.Contains("[Ячейка закрыта для правки: paramDataGridView[1,8]]", out)
        Dim config As String = Saved(home)
        ' Each pattern finds a setting by name, then its value, allowing attributes and whitespace
        ' between them.
        For Each setting As String In {"PlaneToleranceOn""[^>]*>\s*<value>True<", "PlaneTolerance""[^>]*>\s*<value>0.5<",
                                       "BottomToleranceOn""[^>]*>\s*<value>False<", "Quarter""[^>]*>\s*<value>2<"}
            Assert.Matches("name=""" & setting, config)
        Next
    End Sub

    <Fact>
    Public Sub Grid_TakesDotAndCommaInACommaCulture()
        Dim home As String = NewHome()
        ' Under a comma culture, row 4 shows its default as 0,010 while row 1 shows 2.500. "0,25"
        ' in row 2 is accepted and saved as 0.25.
        Dim out As String = RunHostInCommaCulture(home, Xyz, False, Nothing, "XYZDIFFERENCES", "@paramDataGridView[1,4]",
                                                  "@paramDataGridView[1,1]=2.5", "@paramDataGridView[1,2]=0,25", "@paramDataGridView[1,1]")
        Assert.Contains("[paramDataGridView[1,4]: 0,010]", out)
        Assert.DoesNotContain("Неверный ввод", out)
        Assert.Contains("[paramDataGridView[1,1]: 2.500]", out)
        Assert.Matches("name=""Offset""[^>]*>\s*<value>0.25<", Saved(home))
    End Sub

    <Fact>
    Public Sub Palette_DisablesWhatTheHostCannotRun()
        Dim copy As String = NewHome()
        ' The build output is copied to a separate folder, and the plugin is loaded from there.
        ' The asserts expect the Octree Search module to fail to load in that setup.
        For Each f As String In Directory.GetFiles(BinFolder)
            File.Copy(f, Path.Combine(copy, Path.GetFileName(f)))
        Next
        Dim out As String = RunHostFrom(copy, NewHome(), Path.Combine(copy, "XYZDifferences.dll"), False, Nothing,
                                        "XYZDIFFERENCES", "@AutoXYZ", "@TINButton", "AutoXYZProcessing")
        Assert.Contains("Сбой загрузки модуля Octree Search.", out)
        Assert.Contains("[Недоступно: AutoXYZ (Автоматическая обработка отклонений в плане и по высоте," & vbLf, out)
        Assert.Contains("[Недоступно: TINButton (Функция доступна только в среде Civil 3D.)]", out)
        Assert.Contains("Модуль Octree Search не загружен.", out)
    End Sub

End Class
