Imports Autodesk.AutoCAD.Geometry
Imports XYZDifferences

''' <summary> The manual XYZDifferences commands draw their deviations (default settings: mm, scale 1, offset 0, tolerances off). </summary>
Public Class ManualCommandsTests

    ''' <summary>
    ''' Expected layer of every plan arrow in these tests. Arrows puts it at the start of each
    ''' polyline string, so a whole arrow compares as one value.
    ''' </summary>
    Const XyLayer As String = "0_ОТКЛОНЕНИЯ_В_ПЛАНЕ"
    ''' <summary>
    ''' Expected layer of the height texts. These are checked through their layer field rather than
    ''' through Arrows.
    ''' </summary>
    Const ZLayer As String = "0_ОТКЛОНЕНИЯ_ПО_ВЫСОТЕ"

    ''' <summary> Numbers of a drawing field rounded to 3 decimals, so turned geometry compares plainly. </summary>
    Private Shared Function R(value As String) As String
        ' Each number is parsed and printed with the invariant culture, so the result does not
        ' depend on the machine's decimal separator. Adding 0.0 turns a rounded negative zero into
        ' plain zero: "-0.0001,3.14159" gives "0,3.142".
        Dim inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        Return String.Join(";", value.Split(";"c).Select(Function(part) String.Join(",",
            part.Split(","c).Select(Function(n) (Math.Round(Double.Parse(n, inv), 3) + 0.0).ToString(inv)))))
    End Function

    Private Shared Function Text(out As String, s As String) As String
        ' Single both finds the text and asserts that exactly one text carries that string, so a
        ' second match or none fails the test.
        Return Records(out, "TEXT").Single(Function(t) Field(t, "text") = s)
    End Function

    Private Shared Function Arrows(out As String) As List(Of String)
        ' Gives one string per polyline, in drawing order: layer, colour and the rounded vertex
        ' list. A whole set of arrows then compares in one Assert.Equal.
        Return Records(out, "LWPOLYLINE").Select(Function(p) Field(p, "layer") & " " & Field(p, "color") & " " & R(Field(p, "vertices"))).ToList()
    End Function

    Private Shared Function Count(out As String, s As String) As Integer
        ' Counts non-overlapping matches, because splitting yields one more piece than there are
        ' matches: "a-b-c" split on "-" gives 3 pieces and 2 matches.
        Return out.Split({s}, StringSplitOptions.None).Length - 1
    End Function

    <Fact>
    Public Sub CustomXYZ_DrawsPlanArrowsAndTheDraggedHeightUntilCancelled()
        ' Design point 10,10,5 against survey 10.012,9.995,5.02 gives dx = +12 mm, dy = −5 mm and
        ' dz = +20 mm. "12,12" is where the height text is dragged, and ^C answers the second
        ' design-point request.
        Dim out As String = RunHost(Xyz, False, Nothing, "CustomXYZProcessing", "10,10,5", "10.012,9.995,5.02", "12,12", "^C")
        ' Each arrow follows the sign of its difference: X runs from 10 toward 12 and Y from 10
        ' toward 8. Both are colour 7 because tolerances are off.
        Assert.Equal({XyLayer & " 7 10,10,0,0,0;11,10,0,0.4,0;12,10,0,0,0", XyLayer & " 7 10,10,0,0,0;10,9,0,0.4,0;10,8,0,0,0"}, Arrows(out))
        Assert.Equal("11.05,11,0", R(Field(Text(out, "12"), "alignment")))
        ' Plan texts carry only the size of a difference: dy is −5 mm, yet the text is "5".
        Assert.Equal("9,9,0", R(Field(Text(out, "5"), "alignment")))
        Dim z As String = Text(out, "+20")
        Assert.Equal({ZLayer, "7", "12,12,0"}, {Field(z, "layer"), Field(z, "color"), R(Field(z, "position"))})
        Assert.Equal(3, Records(out, "TEXT").Count)
        ' The design-point prompt appears a second time after the first pass is drawn, so the
        ' command loops until cancelled.
        Assert.Equal(2, Count(out, "Укажите проектную точку"))
        Assert.Contains("Операция прервана пользователем.", out)
    End Sub

    <Fact>
    Public Sub CustomXY_DrawsOnlyThePlanPart()
        ' Survey 9.99,10.007 against 10,10 gives dx = −10 mm and dy = +7 mm, so the arrows end at
        ' 8,10 and 10,12. The 1 m height change draws nothing.
        Dim out As String = RunHost(Xyz, True, Nothing, "CustomXYProcessing", "10,10,5", "9.99,10.007,6", "^C")
        Assert.Equal({XyLayer & " 7 10,10,0,0,0;9,10,0,0.4,0;8,10,0,0,0", XyLayer & " 7 10,10,0,0,0;10,11,0,0.4,0;10,12,0,0,0"}, Arrows(out))
        Assert.Equal({"10", "7"}, Records(out, "TEXT").Select(Function(t) Field(t, "text")))
        Assert.DoesNotContain("отклонения по высоте", out)
    End Sub

    <Fact>
    Public Sub CustomZ_DrawsOnlyTheDraggedHeightText()
        ' Only z counts here: the 0.5 m shift in x draws no arrow. 4.99 against 5 gives −10 mm,
        ' placed at the dragged 20,20.
        Dim out As String = RunHost(Xyz, True, Nothing, "CustomZProcessing", "10,10,5", "10.5,10,4.99", "20,20", "^C")
        Assert.Empty(Records(out, "LWPOLYLINE"))
        Dim z As String = Records(out, "TEXT").Single()
        Assert.Equal({"-10", ZLayer, "20,20,0"}, {Field(z, "text"), Field(z, "layer"), R(Field(z, "position"))})
    End Sub

    <Fact>
    Public Sub CustomPerpZ_DrawsThePerpendicularArrowAndTheHeightAgainstTheBaselineStart()
        ' Baseline 0,0,10 to 10,0,10 with side point 5,5, then two survey points, each followed by
        ' its drag point. 5,0.015,10.02 lies 15 mm off the line and 20 mm above; 8,0,10.03 lies on
        ' the line and 30 mm above.
        Dim out As String = RunHost(Xyz, False, Nothing, "CustomPerpZProcessing", "0,0,10", "10,0,10", "5,5", "5,0.015,10.02", "3,3", "8,0,10.03", "4,4", "^C")
        ' Both arrows start at the perpendicular foot (x = 5 and x = 8) and extend toward the side
        ' point's +y side. The point lying on the line still gets a full arrow.
        Assert.Equal({XyLayer & " 7 5,0,0,0,0;5,1,0,0.4,0;5,2,0,0,0", XyLayer & " 7 8,0,0,0,0;8,1,0,0.4,0;8,2,0,0,0"}, Arrows(out))
        ' A point on the baseline keeps its own height.
        Assert.Equal("4,4,0", R(Field(Text(out, "+30"), "position")))
        ' "15" is the 15 mm perpendicular distance, written beside the first arrow.
        Assert.Equal("6,1.05,0", R(Field(Text(out, "15"), "alignment")))
        Dim z As String = Text(out, "+20")
        Assert.Equal({ZLayer, "3,3,0", "4.712"}, {Field(z, "layer"), R(Field(z, "position")), R(Field(z, "rotation"))})
    End Sub

    <Fact>
    Public Sub CustomPerp_PointsTheArrowAtTheLineFromTheChosenSide()
        ' Side left of the line, survey point to its right: the arrow sits on the left and points at the line.
        Dim out As String = RunHost(Xyz, True, Nothing, "CustomPerpProcessing", "0,0", "0,10", "-5,5", "0.004,5", "^C")
        ' A perpendicular deviation draws a single arrow, not separate X and Y parts. It starts at
        ' 0,5, the foot of the survey point on the line x = 0.
        Assert.Equal({XyLayer & " 7 0,5,0,0,0.4;-1,5,0,0,0;-2,5,0,0,0"}, Arrows(out))
        Dim t As String = Records(out, "TEXT").Single()
        ' "4" is the 0.004 offset from x = 0 in millimetres.
        Assert.Equal({"4", "-1,6,0"}, {Field(t, "text"), R(Field(t, "alignment"))})
    End Sub

    <Fact>
    Public Sub Vert_DrawsUpperAndLowerArrowsDraggedAlongTheBaseline()
        ' Baseline 0,0 to 0,10 with the side at −3,5. The upper point lies 10 mm right of the line
        ' and the lower one 5 mm left, on the side point's side; 0,8 is where the pair is dragged.
        Dim out As String = RunHost(Xyz, False, Nothing, "VertProcessing", "0,0", "0,10", "-3,5", "0.01,4,12", "-0.005,4,10", "0,8", "^C")
        ' The pair sits 0.3 either side of the dragged y = 8, upper above. The arrows differ in
        ' which vertex carries 0.4, because the two points lie on opposite sides of the line.
        Assert.Equal({XyLayer & " 7 0,8.3,0,0,0.4;-1,8.3,0,0,0;-2,8.3,0,0,0", XyLayer & " 7 0,7.7,0,0,0;-1,7.7,0,0.4,0;-2,7.7,0,0,0"}, Arrows(out))
        Assert.Equal("-1.45,9.3,0", R(Field(Text(out, "В10"), "alignment")))
        Assert.Equal("-1.05,6.7,0", R(Field(Text(out, "Н5"), "alignment")))
    End Sub

    <Fact>
    Public Sub Differences_AndSigns_PerUnit()
        ' GetDifference returns the unsigned size in the unit set by the factor: 0.02 m is "20" at
        ' 1000, and 0.0234 m is "2" at 100 and "0.023" at 1. Factor 7 formats like 1 here, and the
        ' negative difference gives the same text.
        Assert.Equal({"20", "2", "0.023", "0.023"}, {Calculations.GetDifference(5, 5.02, 1000), Calculations.GetDifference(5, 5.0234, 100),
                     Calculations.GetDifference(5, 5.0234, 1), Calculations.GetDifference(5, 4.9766, 7)})
        ' The point overload measures only in plan. Offsets 0.003 and 0.004 form a 3-4-5 triangle,
        ' giving 5 mm, and the 9 m height change is ignored.
        Assert.Equal("5", Calculations.GetDifference(New Point3d(0, 0, 0), New Point3d(0.003, 0.004, 9), 1000))
        ' "~" is expected where the difference rounds to zero in the unit: 0.4 mm and 0.4 cm. At
        ' factor 1, 0.0006 m rounds to 0.001 and keeps "+".
        Assert.Equal({"+", "-", "~", "~", "+"}, {Calculations.GetSignOfZDifference(5, 5.02, 1000), Calculations.GetSignOfZDifference(5, 4.99, 1000),
                     Calculations.GetSignOfZDifference(5, 5.0004, 1000), Calculations.GetSignOfZDifference(5, 5.004, 100),
                     Calculations.GetSignOfZDifference(5, 5.0006, 1)})
        ' A plan difference of zero counts as positive.
        Assert.Equal(New SByte() {1, -1, 1}, {Calculations.GetSignOfPlaneDifference(10, 10.012), Calculations.GetSignOfPlaneDifference(10, 9.995),
                     Calculations.GetSignOfPlaneDifference(10, 10)})
    End Sub

    ''' <summary>
    ''' Tolerances are in metres. The 0.57 cases matter because, in doubles, 10.57 − 10 comes out
    ''' slightly above 0.57, and an exact match must still stay colour 7.
    ''' </summary>
    <Fact>
    Public Sub ToleranceColours_RedOnlyBeyondTheTolerance()
        ' Plan tolerance 0.01 m: 12 mm is red (1), 5 mm and exactly 10 mm stay 7.
        Assert.Equal({1, 7, 7}, {Calculations.GetColorOfPlaneDifference(10, 10.012, 1000, 0.01), Calculations.GetColorOfPlaneDifference(10, 9.995, 1000, 0.01),
                     Calculations.GetColorOfPlaneDifference(10, 10.01, 1000, 0.01)})
        ' The plan distance here is 15 mm. That is over 0.01 m when working in millimetres, but
        ' 1.5 cm is within 0.02 m when working in centimetres.
        Assert.Equal({1, 7}, {Calculations.GetColorOfPlaneDifference(New Point3d(5, 0, 0), New Point3d(5, 0.015, 3), 1000, 0.01),
                     Calculations.GetColorOfPlaneDifference(New Point3d(5, 0, 0), New Point3d(5, 0.015, 3), 100, 0.02)})
        ' In centimetres a difference equal to the tolerance stays 7 too.
        Assert.Equal({7, 7}, {Calculations.GetColorOfPlaneDifference(10, 10.57, 100, 0.57),
                     Calculations.GetColorOfPlaneDifference(New Point3d(5, 0, 0), New Point3d(5, 0.57, 3), 100, 0.57)})
        ' Top tolerance judges only points above, bottom only points below.
        Assert.Equal({1, 7, 7, 1}, {Calculations.GetColorOfZDifference(5, 5.02, 1000, True, 0.01, False, 0),
                     Calculations.GetColorOfZDifference(5, 4.98, 1000, True, 0.01, False, 0),
                     Calculations.GetColorOfZDifference(5, 4.98, 1000, False, 0, True, 0.03),
                     Calculations.GetColorOfZDifference(5, 4.98, 1000, False, 0, True, 0.01)})
    End Sub

    <Fact>
    Public Sub PerpendicularFoot_SubstitutePoint_AndPointSide()
        ' P prints a Point3d without its parentheses and rounds it through R, so feet and
        ' substitute points compare as plain strings.
        Dim P = Function(pt As Point3d) R(pt.ToString().Trim("("c, ")"c))
        ' The foot of 5,0.015 on the x axis is 5,0, and its z is 0 even though the line and the
        ' point lie near z = 10.
        Assert.Equal("5,0,0", P(Calculations.GetBaseOfPerpendicular(New Point3d(0, 0, 10), New Point3d(10, 0, 10), New Point3d(5, 0.015, 10.02))))
        ' On the diagonal from 0,0 to 2,2, the point 0,2 drops to the midpoint 1,1.
        Assert.Equal("1,1,0", P(Calculations.GetBaseOfPerpendicular(New Point3d(0, 0, 0), New Point3d(2, 2, 0), New Point3d(0, 2, 0))))
        ' A survey point on the line is replaced by one a unit off it, square to the line.
        Dim fake = Function(ax As Double, ay As Double, bx As Double, by As Double) P(Calculations.GetFakePerpendicularPoint(
            New Point3d(ax, ay, 0), New Point3d(bx, by, 0), New Point3d(4, 3, 2)))
        ' The substitute lies one unit left of the direction from the first line point to the
        ' second, keeping z. From 4,3 it moves to 4,4 along +x, to 4,2 along −x and to 3,3 along
        ' +y.
        Assert.Equal({"4,4,2", "4,2,2", "3,3,2"}, {fake(0, 0, 10, 0), fake(10, 0, 0, 0), fake(0, 0, 0, 10)})
        ' The result is 1 for left, −1 for right and 0 on the line. 5,0,9 counts as on the line
        ' because height is not considered.
        Assert.Equal(New SByte() {1, -1, 0}, {Calculations.GetPointSide(New Point3d(0, 0, 0), New Point3d(1, 0, 0), New Point3d(0, 1, 0)),
                     Calculations.GetPointSide(New Point3d(0, 0, 0), New Point3d(1, 0, 0), New Point3d(0, -1, 0)),
                     Calculations.GetPointSide(New Point3d(0, 0, 0), New Point3d(1, 0, 0), New Point3d(5, 0, 9))})
    End Sub

    <Fact>
    Public Sub KeywordBranches_DefaultSide_NewLine_NewEdge_AndTheirMessages()
        ' The side answer is Enter, then a survey point on the line, then L with two points that
        ' differ only in z. Vert follows with a side point on its baseline, then E for a new edge,
        ' Enter at the drag, and two points at equal height.
        Dim out As String = RunHost(Xyz, True, Nothing,
            "CustomPerpProcessing", "0,0", "0,10", "", "0,3", "L", "1,1,0", "1,1,5",
            "VertProcessing", "0,0", "10,0", "5,0", "5,-1", "E", "0,0", "0,10", "-3,5", "0.01,4,12", "-0.005,4,10", "", "1,1,1", "2,2,1")
        Assert.Contains("Стрелки отклонений рисуются с двух сторон.", out)
        Assert.Contains("Совпадение начала и конца проектной прямой.", out)
        Assert.Contains("Указанные точки находятся на одной высоте.", out)
        ' The point on the baseline gets its arrow toward the substitute point; Vert's Enter puts the group at the baseline's midpoint.
        Dim drawn As List(Of String) = Arrows(out)
        Assert.Equal(XyLayer & " 7 0,3,0,0,0;-1,3,0,0.4,0;-2,3,0,0,0", drawn(0))
        Assert.Equal(XyLayer & " 7 0,5.3,0,0,0.4;-1,5.3,0,0,0;-2,5.3,0,0,0", drawn(1))
        ' The side point on the line is asked again; Edge asks for a new edge and side.
        Assert.Equal(3, Count(out, "рисовать стрелки отклонений:"))
        Assert.Equal(2, Count(out, "Укажите начало проектной грани"))
    End Sub

    <Fact>
    Public Sub CancelAtTheDrag_RollsBackWhatThatPassDrew()
        Dim out As String = RunHost(Xyz, False, Nothing,
            "CustomZProcessing", "10,10,5", "10,10,4.99", "20,20", "10,10,5", "10,10,5", "^C",
            "VertProcessing", "0,0", "0,10", "-3,5", "0.01,4,12", "-0.005,4,10", "^C")
        ' Only the first CustomZ pass's "-10" remains. The second pass, cancelled at its drag,
        ' leaves no text, and Vert, cancelled at its drag, leaves no arrows.
        Assert.Equal({"-10"}, Records(out, "TEXT").Select(Function(t) Field(t, "text")))
        Assert.Empty(Records(out, "LWPOLYLINE"))
        Assert.Equal(2, Count(out, "Операция прервана пользователем."))
    End Sub

End Class
