Imports System.IO
Imports System.Text.RegularExpressions

''' <summary> DimProcessing inserts and drags the linear deviation block; USEBRACKETS. </summary>
Public Class DimTests

    ''' <summary>
    ''' Layer the deviation block references are inserted on.
    ''' </summary>
    Const Layer As String = "0_ОТКЛОНЕНИЯ_ОТ_ЛИНЕЙНЫХ_РАЗМЕРОВ"

    ''' <summary> A settings folder whose saved settings hold the given values ("Units=100"). </summary>
    Private Shared Function HomeWith(ParamArray settings As String()) As String
        ' One host run that only answers USEBRACKETS with Enter makes the host save its settings
        ' file, which is then edited in place.
        Dim home As String = NewHome()
        RunHostIn(home, Xyz, False, Nothing, "USEBRACKETS", "")
        Dim file As String = SettingsFile(home)
        Dim text As String = IO.File.ReadAllText(file)
        For Each s As String In settings
            Dim kv As String() = s.Split("="c)
            ' Replaces the content of the <value> element after name="Key", using the text between
            ' the first and any second '=' as the value. "${1}" keeps group 1 apart from the new
            ' value's digits, since "$1" followed by "100" would read as group 1100.
            text = Regex.Replace(text, "(name=""" & kv(0) & """[^>]*>\s*<value>)[^<]*(</value>)", "${1}" & kv(1) & "$2")
        Next
        IO.File.WriteAllText(file, text)
        Return home
    End Function

    ''' <summary> The dynamic properties of a block reference record. </summary>
    Private Shared Function Dyn(record As String) As Dictionary(Of String, Double)
        ' Splits text such as "Width=2;Height=2" into names and numbers. Numbers are parsed
        ' invariantly and rounded to six places, so values such as 4.7 compare exactly despite
        ' float noise.
        Return Field(record, "dynamic").Split(";"c).Select(Function(p) p.Split("="c)).ToDictionary(
            Function(p) p(0), Function(p) Math.Round(Double.Parse(p(1), Globalization.CultureInfo.InvariantCulture), 6))
    End Function

    Private Shared Function Attributes(out As String, tag As String) As List(Of String)
        Return Records(out, "ATTRIB").Where(Function(r) Field(r, "tag") = tag).ToList()
    End Function

    Private Shared Function Style(out As String, name As String) As List(Of String)
        Return Records(out, "DIMSTYLE").Where(Function(r) Field(r, "name") = name).ToList()
    End Function

    <Fact>
    Public Sub DimProcessing_InsertsTheBlockAtTheFootAndMakesTheStyleCurrent()
        ' The axis runs 0,0 to 10,0, with design point 5,-2 and survey point 5.01,-2.015; 7,-3
        ' places the block and ^C ends the loop. The foot of 5,-2 on the axis is 5,0. The design
        ' distance of 2 m reads 2000 and the survey distance of 2.015 m reads 2015.
        Dim out As String = RunHost(Xyz, False, Nothing, "DimProcessing", "0,0", "10,0", "5,-2", "5.01,-2.015", "7,-3", "^C")
        Dim insert As String = Records(out, "INSERT").Single()
        Assert.Equal(Layer, Field(insert, "layer"))
        Assert.Equal("XYZDifferences - Линейное отклонение", Field(insert, "block"))
        Assert.Equal("5,0,0", Field(insert, "position"))
        Assert.Equal(1.5 * Math.PI, Double.Parse(Field(insert, "rotation"), Globalization.CultureInfo.InvariantCulture), 9)
        Assert.Equal(2, Dyn(insert)("Width"))
        Assert.Equal(2, Dyn(insert)("Height"))
        Assert.Equal("2000", Field(Attributes(out, "DESIGN").Single(), "text"))
        Dim survey As String = Attributes(out, "SURVEY").Single()
        Assert.Equal("2015", Field(survey, "text"))
        ' Colour 7 when no plane tolerance is set.
        Assert.Equal("7", Field(survey, "color"))
        ' The style name carries units and scale; millimetres use factor 1000 and no decimals, and
        ' the database's current style handle must be this style's.
        Dim mm As String = Style(out, "Миллиметры@1.000").Single()
        Assert.Equal("1000", Field(mm, "dimlfac"))
        Assert.Equal("0", Field(mm, "dimdec"))
        Assert.Equal(Field(mm, "h"), Field(Records(out, "DATABASE").Single(), "dimstyle"))
    End Sub

    <Fact>
    Public Sub Survey_GetsBracketsAndTheToleranceColour()
        ' With tolerance 0.01 m, the first survey point is 2.015 against design 2, 15 mm off, so
        ' colour 1. The second is 3.005 against 3, 5 mm off, so colour 7. With brackets on, survey
        ' texts are wrapped.
        Dim out As String = RunHostIn(HomeWith("PlaneToleranceOn=True", "PlaneTolerance=0.01"), Xyz, False, Nothing,
                                      "USEBRACKETS", "Yes", "DimProcessing", "0,0", "10,0",
                                      "5,-2", "5,-2.015", "7,-3", "3,-3", "3,-3.005", "1,-4", "^C")
        Dim survey As List(Of String) = Attributes(out, "SURVEY")
        Assert.Equal({"(2015)", "(3005)"}, survey.Select(Function(r) Field(r, "text")))
        Assert.Equal({"1", "7"}, survey.Select(Function(r) Field(r, "color")))
    End Sub

    <Fact>
    Public Sub BlockParameters_FollowOffsetSideAndDrag()
        ' Far design point on the right, dragged to the top: texts fit on the dimension line.
        ' Near design point, dragged to the bottom: the texts go on the rack. Left side: mirrored.
        Dim out As String = RunHost(Xyz, False, Nothing, "DimProcessing", "0,0", "100,0",
                                    "50,-20", "50,-20.01", "55,-1",
                                    "20,-1", "20,-1.2", "15,-1",
                                    "80,3", "80,3.1", "75,5", "^C")
        ' Width equals each design point's distance from the axis: 20, 1 and 3.
        Dim blocks As List(Of Dictionary(Of String, Double)) = Records(out, "INSERT").Select(Function(r) Dyn(r)).ToList()
        Dim keys As String() = {"InverseHorizontal", "InverseVertical", "ViewMode", "RackWidth", "Width", "Height", "Design X", "Design Y", "Survey X", "Survey Y"}
        Assert.Equal({0, 0, 0, 0, 20, 5, 10, 5.8, 10, 4.2}, keys.Select(Function(k) blocks(0)(k)))
        Assert.Equal({0, 1, 1, 4.7, 1, 5, 3.35, 5.8, 3.35, 4.2}, keys.Select(Function(k) blocks(1)(k)))
        Assert.Equal({1, 1, 1, 4.7, 3, 5, 5.35, 5.8, 5.35, 4.2}, keys.Select(Function(k) blocks(2)(k)))
    End Sub

    <Fact>
    Public Sub Loop_AxisAsksANewBaselineAndCancelAtTheDragRollsBackThatPassOnly()
        ' The first pass inserts one block; A then asks for a new axis, and there are three axis
        ' prompts in all. The last pass is cancelled while dragging, so only the first block and
        ' its two attributes remain, with no loose text.
        Dim out As String = RunHost(Xyz, False, Nothing, "DimProcessing", "0,0", "10,0", "5,-2", "5,-2.01", "7,-3",
                                    "A", "0,0", "0,10", "", "0,0", "0,10", "2,3", "2.5,3", "^C")
        Assert.Equal(3, Regex.Matches(out, "Укажите начало проектной грани").Count)
        Assert.Equal("5,0,0", Field(Records(out, "INSERT").Single(), "position"))
        Assert.Equal(2, Records(out, "ATTRIB").Count)
        Assert.Empty(Records(out, "TEXT"))
        Assert.Contains("Операция прервана пользователем.", out)
        Assert.Empty(Style(out, "Миллиметры@1.000"))
    End Sub

    <Fact>
    Public Sub DimensionStyle_PerUnitsAndScale_MadeOnceAndCurrent()
        ' Two command runs per home; Single then shows the style is made once and reused.
        Dim twice As String() = {"DimProcessing", "0,0", "10,0", "^C", "DimProcessing", "0,0", "10,0", "^C"}
        ' Units 100 with scale 2: text height equals the scale, 2, with arrow size 1, factor 100
        ' and no decimals.
        Dim cm As String = RunHostIn(HomeWith("Units=100", "Scale=2"), Xyz, False, Nothing, twice)
        Dim rec As String = Style(cm, "Сантиметры@2.000").Single()
        Assert.Equal({"2", "1", "100", "0"}, {"dimtxt", "dimasz", "dimlfac", "dimdec"}.Select(Function(k) Field(rec, k)))
        Assert.Equal(Field(rec, "h"), Field(Records(cm, "DATABASE").Single(), "dimstyle"))
        ' Units 1 with scale 0.5: text height 0.5, factor 1, three decimals.
        Dim m As String = RunHostIn(HomeWith("Units=1", "Scale=0.5"), Xyz, False, Nothing, twice)
        rec = Style(m, "Метры@0.500").Single()
        Assert.Equal({"0.5", "1", "3"}, {"dimtxt", "dimlfac", "dimdec"}.Select(Function(k) Field(rec, k)))
        Assert.Equal(Field(rec, "h"), Field(Records(m, "DATABASE").Single(), "dimstyle"))
    End Sub

    <Fact>
    Public Sub DimProcessing_ImportsTheStyleIntoADrawingThatHasTheBlock()
        ' Starts from the block file's records minus its DIMSTYLE lines, so the drawing has the
        ' block but no dimension styles.
        Dim block As String = String.Join(vbLf, File.ReadAllLines(Path.Combine(BinFolder, "Extensions", "blocks.dwg")).Where(Function(l) Not l.StartsWith("DIMSTYLE|")))
        Dim out As String = RunHost(Xyz, False, block, "DimProcessing", "0,0", "10,0", "5,-2", "5.01,-2.015", "7,-3", "^C")
        Assert.DoesNotContain("Сбой загрузки", out)
        Assert.Single(Style(out, "Метры@1.000"))
        Assert.Equal(Field(Style(out, "Миллиметры@1.000").Single(), "h"), Field(Records(out, "DATABASE").Single(), "dimstyle"))
    End Sub

    <Fact>
    Public Sub DimProcessing_StopsOnSidesZeroDesignAndUnreadableBlocks()
        ' In the first run, design 5,2 and survey 5,-2 lie on opposite sides of the axis. In the
        ' second, design 5,0 lies on the axis, so its design size is 0. Neither run inserts a
        ' block or makes a style.
        Dim out As String = RunHost(Xyz, False, Nothing, "DimProcessing", "0,0", "10,0", "5,2", "5,-2",
                                    "DimProcessing", "0,0", "10,0", "5,0", "5,1")
        Assert.Contains("Точки должны лежать с одной стороны от проектной оси.", out)
        Assert.Contains("Проектный размер не может быть равен 0.", out)
        Assert.Empty(Records(out, "INSERT"))
        Assert.Empty(Style(out, "Миллиметры@1.000"))
        Dim blocks As String = Path.Combine(BinFolder, "Extensions", "blocks.dwg")
        Dim kept As Byte() = File.ReadAllBytes(blocks)
        ' The block file is restored in Finally, so later tests, which run one at a time, find it
        ' intact even if the run throws.
        Try
            File.WriteAllText(blocks, "NOT A DRAWING|x=1")
            out = RunHost(Xyz, False, Nothing, "DimProcessing", "0,0")
        Finally
            File.WriteAllBytes(blocks, kept)
        End Try
        Assert.Contains("Сбой загрузки блока в активный чертёж.", out)
        ' The load fails before the first axis prompt is reached.
        Assert.DoesNotContain("Укажите начало", out)
    End Sub

End Class
