Imports System.Text.RegularExpressions

''' <summary> Automatic pairing, point selection, flat level and TIN commands of XYZDifferences. </summary>
Public Class AutoCommandsTests

    ' Three design points; the third has no survey point within the default Radius 0.5.
    Const Acad As String = "POINT|layer=DESIGN|position=10,10,5" & vbLf & "POINT|layer=DESIGN|position=20,10,5" & vbLf &
        "POINT|layer=DESIGN|position=30,10,5" & vbLf & "POINT|layer=SURVEY|position=10.012,9.995,5.02" & vbLf &
        "POINT|layer=SURVEY|position=19.99,10.008,4.985" & vbLf & "POINT|layer=SURVEY|position=31,11,5"

    ''' <summary>
    ''' Civil 3D variant of the same layout, as COGO points in groups DESIGN (1-3) and SURVEY
    ''' (11-13). Point 13 at 50,10 is 20 away from point 3, so point 3 stays unpaired. Both GROUND
    ''' triangles lie on the plane z = 5 + 0.01·y (5.1 at y 10) and cover X 0 to 40 only.
    ''' </summary>
    Const Civil As String = "AECC_COGO_POINT|number=1|location=10,10,5" & vbLf & "AECC_COGO_POINT|number=2|location=20,10,5" & vbLf &
        "AECC_COGO_POINT|number=3|location=30,10,5" & vbLf & "AECC_COGO_POINT|number=11|location=10.012,9.995,5.02" & vbLf &
        "AECC_COGO_POINT|number=12|location=19.99,10.008,4.985" & vbLf & "AECC_COGO_POINT|number=13|location=50,10,5" & vbLf &
        "POINTGROUP|name=DESIGN|include=1-3" & vbLf & "POINTGROUP|name=SURVEY|include=11-13" & vbLf &
        "TINSURFACE|name=GROUND|triangles=0,0,5;40,0,5;40,20,5.2/0,0,5;40,20,5.2;0,20,5.2"

    ''' <summary>
    ''' Layers that receive the XY and the Z deviation texts; the tests read each command's results
    ''' back from them.
    ''' </summary>
    Const XyLayer As String = "0_ОТКЛОНЕНИЯ_В_ПЛАНЕ", ZLayer As String = "0_ОТКЛОНЕНИЯ_ПО_ВЫСОТЕ"
    Const Cancelled As String = "Операция прервана пользователем."
    ''' <summary>
    ''' Start of the warning printed in these scenarios whenever a design point is left without a
    ''' survey point within the radius.
    ''' </summary>
    Const Unpaired As String = "Не для каждой проектной точки найдена фактическая пара"

    ''' <summary> The TEXT records the drawing holds on the layer. </summary>
    Private Shared Function Texts(out As String, layer As String) As List(Of String)
        ' Records reads only the drawing the host wrote last, so in a multi-command run this holds
        ' the texts of every run, in the order the dump lists them.
        Return Records(out, "TEXT").Where(Function(r) Field(r, "layer") = layer).ToList()
    End Function

    ''' <summary>
    ''' Joins the text values with single spaces, so a whole session compares as one string such as
    ''' "+20 -15"; an empty layer gives an empty string.
    ''' </summary>
    Private Shared Function Values(out As String, layer As String) As String
        Return String.Join(" ", Texts(out, layer).Select(Function(r) Field(r, "text")))
    End Function

    <Fact>
    Public Sub AutoXYZ_ListsLayersAnnotatesPairsAndWarnsOfTheUnpaired()
        ' Picks DESIGN as the design layer and confirms, then SURVEY as the survey layer and
        ' confirms. Pair 10,10 / 10.012,9.995 gives 12 and 5 mm, and pair 20,10 / 19.99,10.008
        ' gives 10 and 8 mm, shown without sign. Heights give +20 and -15 mm. The third design
        ' point's nearest survey point, 31,11, is 1.41 away, beyond 0.5.
        Dim out As String = RunHost(Xyz, False, Acad, "AutoXYZProcessing", "ArrayListBox=DESIGN", "OKButton", "ArrayListBox=SURVEY", "OKButton")
        Assert.Contains("[ArrayListBox: 0; DESIGN; SURVEY]", out)
        ' The second list no longer offers the layer already chosen for design.
        Assert.Contains("[ArrayListBox: 0; SURVEY]", out)
        Assert.Contains(Unpaired, out)
        ' Two pairs give four polylines.
        Assert.Equal(4, Records(out, "LWPOLYLINE").Count)
        Assert.Equal("12 5 10 8", Values(out, XyLayer))
        Assert.Equal("+20 -15", Values(out, ZLayer))
    End Sub

    <Fact>
    Public Sub AutoXY_OffersPointGroupsWithoutTheAllPointsGroup()
        ' With --civil the lists offer point groups instead of layers.
        Dim out As String = RunHost(Xyz, True, Civil, "AutoXYProcessing", "ArrayListBox=DESIGN", "OKButton", "ArrayListBox=SURVEY", "ArrayListBox!")
        Assert.Contains("[ArrayListBox: DESIGN; SURVEY]", out)
        Assert.Contains("[ArrayListBox: SURVEY]", out)
        Assert.Contains(Unpaired, out)
        Assert.Equal("12 5 10 8", Values(out, XyLayer))
        ' The XY-only command writes nothing on the Z layer.
        Assert.Empty(Texts(out, ZLayer))
    End Sub

    <Fact>
    Public Sub AutoZ_PlacesHeightTextsByQuarterAndCancels()
        ' Quarter "up-left" and Offset 2 set in the palette first.
        Dim out As String = RunHost(Xyz, False, Acad, "AutoZProcessing", "ArrayListBox=DESIGN", "OKButton", "AbortButton",
                                    "XYZDIFFERENCES", "@paramDataGridView[1,10]=Вверху слева", "@paramDataGridView[1,2]=2",
                                    "AutoZProcessing", "ArrayListBox=DESIGN", "OKButton", "ArrayListBox=SURVEY", "OKButton")
        ' The first run is aborted at the survey dialog and leaves no output; the Z-only mode
        ' draws no polylines.
        Assert.Contains(Cancelled, out)
        Assert.Empty(Records(out, "LWPOLYLINE"))
        Dim z As List(Of String) = Texts(out, ZLayer)
        Assert.Equal("+20 -15", Values(out, ZLayer))
        ' The text is offset 2 along the up-left diagonal from design point 10,10: 10 - 2/√2 =
        ' 8.585786 in X and 10 + 1.41421 = 11.41421 in Y.
        Assert.StartsWith("8.58578", Field(z(0), "position"))
        Assert.Contains(",11.41421", Field(z(0), "position"))
        ' Up-left placement right-aligns the text on its baseline.
        Assert.Equal("TextRight TextBase", Field(z(1), "hmode") & " " & Field(z(1), "vmode"))
    End Sub

    <Fact>
    Public Sub AutoPerpZ_AnnotatesEverySelectedPointOrEndsOnCancel()
        ' Run 1 sets the axis 0,12,5 to 40,12,5 and windows all six points, giving six
        ' annotations. Run 2 cancels with ^C before any selection. Run 3's window, 19 to 21 by
        ' 10.005 to 10.01, catches only the survey point 19.99,10.008. Its 4.985 against height 5
        ' gives -15, so the total is 6 + 1 = 7.
        Dim out As String = RunHost(Xyz, False, Acad, "AutoPerpZProcessing", "0,12,5", "40,12,5", "0,0", "0,0 100,100", "",
                                    "AutoPerpZProcessing", "0,12,5", "40,12,5", "", "^C",
                                    "AutoPerpZProcessing", "0,10.008,5", "40,10.008,5", "0,0", "19,10.005 21,10.01", "")
        Assert.Equal(7, Records(out, "LWPOLYLINE").Count)
        Assert.Equal(7, Texts(out, ZLayer).Count)
        ' The last point lies on the baseline and keeps its own height.
        Assert.EndsWith("+20 -15 ~0 -15", Values(out, ZLayer))
        Assert.Contains(Cancelled, out)
    End Sub

    <Fact>
    Public Sub AutoPerp_AnnotatesEverySelectedCogoPoint()
        ' The axis is at Y 12 and "ALL" selects all six COGO points. Each XY value is the distance
        ' to the axis in millimetres, in point-number order: 12 - 10 = 2000 for points 1-3 and 13,
        ' 12 - 9.995 = 2005 for point 11, and 12 - 10.008 = 1992 for point 12.
        Dim out As String = RunHost(Xyz, True, Civil, "AutoPerpProcessing", "0,12", "40,12", "", "ALL", "")
        Assert.Contains("Выберите фактические точки COGO:", out)
        Assert.Equal(6, Records(out, "LWPOLYLINE").Count)
        Assert.Equal("2000 2000 2000 2005 1992 2000", Values(out, XyLayer))
        Assert.Empty(Texts(out, ZLayer))
    End Sub

    <Fact>
    Public Sub Flat_TypedLevelIsTheNextDefaultAndPickTakesAPointHeight()
        ' Run 1 types 5.01 and windows the two points near 10,10: 5 - 5.01 = -10 and 5.02 - 5.01 =
        ' +10. Run 2 accepts the remembered 5.010 for the two points near 30,10: -10 and -10. Run
        ' 3 picks height 4.99: 5 gives +10 and 5.02 gives +30.
        Dim out As String = RunHost(Xyz, False, Acad, "FlatProcessing", "5.01", "0,0 15,15", "",
                                    "FlatProcessing", "", "25,5 35,15", "",
                                    "FlatProcessing", "P", "0,0,4.99", "0,0 15,15", "")
        Assert.Contains("Введите проектную отметку или [5.010/Pick] <5.010>:", out)
        Assert.Contains("Проектная отметка: 4.990", out)
        Assert.Equal("-10 +10 -10 -10 +10 +30", Values(out, ZLayer))
    End Sub

    <Fact>
    Public Sub Flat_ListChoosesALayerIsRememberedAndGoesBackToPicking()
        ' Run 1 lists layers with picking off and annotates SURVEY's three points against level 5:
        ' +20, -15, ~0. Run 2 opens the dialog at once, turns picking on, reopens the list with L
        ' and aborts. Run 3 goes straight to selection; window 20 to 40 holds 20,10, 30,10 and
        ' 31,11, all at 5.
        Dim out As String = RunHost(Xyz, False, Acad, "FlatProcessing", "5", "List", "PickCheckBox=False", "ArrayListBox=SURVEY", "OKButton",
                                    "FlatProcessing", "", "PickCheckBox=True", "OKButton", "L", "AbortButton",
                                    "FlatProcessing", "", "20,0 40,20", "")
        Assert.Contains("[ArrayListBox: 0; DESIGN; SURVEY]", out)
        Assert.Contains("Точек: 3.", out)
        Assert.Contains(Cancelled, out)
        ' The second and third runs start at the dialog, then at the selection, as last chosen.
        Assert.Equal(3, Regex.Matches(out, "\[Диалог: Выберите слой с фактическими точками\]").Count)
        Assert.Equal("+20 -15 ~0 ~0 ~0 ~0", Values(out, ZLayer))
    End Sub

    <Fact>
    Public Sub TIN_AnnotatesPointsOverTheSurfaceOnly()
        ' On the plane z = 5 + 0.01·y, point 11 at y 9.995 has surface 5.09995, so 5.02 - 5.09995
        ' gives -80 mm. Point 12 at y 10.008 has 5.10008, so 4.985 - 5.10008 gives -115 mm.
        Dim out As String = RunHost(Xyz, True, Civil, "TINProcessing", "ArrayListBox=GROUND", "OKButton", "L", "PickCheckBox=False", "ArrayListBox=SURVEY", "OKButton")
        Assert.Contains("[ArrayListBox: GROUND]", out)
        Assert.Contains("[ArrayListBox: _All Points; DESIGN; SURVEY]", out)
        ' The surface is at about 5.100 under the first two points; the third, at 50,10, is off it.
        Assert.Equal("-80 -115", Values(out, ZLayer))
    End Sub

    <Fact>
    Public Sub TIN_NeedsCivilAndASurface()
        ' Without --civil the command refuses at once; with Civil but no drawing it reports that
        ' there is no TIN surface.
        Assert.Contains("Операция может быть выполнена только в среде Civil 3D.", RunHost(Xyz, False, Civil, "TINProcessing"))
        Assert.Contains("В чертеже отсутствуют поверхности TIN?", RunHost(Xyz, True, Nothing, "TINProcessing"))
    End Sub

    <Fact>
    Public Sub Auto_RefusesADrawingOfOneLayer()
        ' A single point with no layer field leaves the drawing with one layer, so there is
        ' nothing to pair.
        Assert.Contains("В чертеже содержится всего один слой.", RunHost(Xyz, False, "POINT|position=1,1,1", "AutoXYZProcessing"))
    End Sub

    <Fact>
    Public Sub Pairing_TakesTheNearestWithinRadiusEvenBeyondTheOctreeBounds()
        ' Survey coordinates in the millions: the bounds the commands pass are Singles (2345678.5),
        ' so the survey point at X 2345678.512 lies outside them.
        Dim dwg As String = "POINT|layer=D|position=2345670,6543200,100" & vbLf & "POINT|layer=D|position=2345678.1,6543210,100" & vbLf &
            "POINT|layer=D|position=2345660,6543200,100" & vbLf & "POINT|layer=S|position=2345670.3,6543200,100.03" & vbLf &
            "POINT|layer=S|position=2345670,6543200.1,100.01" & vbLf & "POINT|layer=S|position=2345678.512,6543210,99.98" & vbLf &
            "POINT|layer=S|position=2345660,6543200.6,100.05"
        ' Design 2345670 has two survey points in range, 0.3 and about 0.1 away; the nearer one
        ' (100.01) gives +10, not +30. Design 2345678.1 pairs with 2345678.512, 0.412 away, giving
        ' -20. Design 2345660's only candidate is 0.6 away, so it stays unpaired.
        Dim out As String = RunHost(Xyz, False, dwg, "AutoZProcessing", "ArrayListBox=D", "OKButton", "ArrayListBox=S", "OKButton")
        Assert.Equal("+10 -20", Values(out, ZLayer))
        Assert.Contains(Unpaired, out)
    End Sub

    <Fact>
    Public Sub PointSources_AreCappedAt10000Points()
        ' 10001 survey points, one over the cap. X = i Mod 100 and Y = i \ 100 give every point
        ' its own grid position.
        Dim pts As New Text.StringBuilder("POINT|layer=D|position=0,0,0")
        Dim cogo As New Text.StringBuilder("POINTGROUP|name=BIG|include=1-10001")
        For i As Integer = 1 To 10001
            pts.Append(vbLf & "POINT|layer=S|position=" & (i Mod 100) & "," & (i \ 100) & ",1")
            cogo.Append(vbLf & "AECC_COGO_POINT|number=" & i & "|location=" & (i Mod 100) & "," & (i \ 100) & ",1")
        Next
        Assert.Contains("Максимальное количество точек в слое = 10000.",
                        RunHost(Xyz, False, pts.ToString(), "AutoXYZProcessing", "ArrayListBox=D", "OKButton", "ArrayListBox=S", "OKButton"))
        Assert.Contains("Максимальное количество точек в группе = 10000.",
                        RunHost(Xyz, True, cogo.ToString(), "FlatProcessing", "1", "List", "PickCheckBox=False", "ArrayListBox=BIG", "OKButton"))
    End Sub

End Class
