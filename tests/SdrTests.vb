Imports System.IO

''' <summary> SDRIMPORT, SDREXPORT and GetSerialPortNumber of NewSDR33C3D in Civil 3D mode. </summary>
Public Class SdrTests

    Private Shared Function F(s As String) As String
        ' Every SDR33 data field is 16 characters, left-aligned and space-filled.
        Return s.PadRight(16)
    End Function

    ''' <summary> An SDR33 file made by hand; flag is the header's character 44. </summary>
    Private Shared Function JobFile(home As String, flag As String) As String
        Dim file As String = Path.Combine(home, "job" & flag & ".sdr")
        ' A header, the job record, two 02TP stations (name, two coordinates, elevation, 1.500 and
        ' description), then two 08TP points and one each of 08KI and 08XD. One 08TP point has
        ' empty elevation and description.
        IO.File.WriteAllLines(file, {
            "00NMSDR33 V04-04.02     01-JAN-24 10:00 1111" & flag & "1",
            "10NM" & F("JOB") & "121111",
            "02TP" & F("ST1") & F("5000.000") & F("1000.000") & F("100.000") & F("1.500") & F("base"),
            "02TP" & F("ST2") & F("5010.000") & F("1010.000") & F("101.000") & F("1.500") & F(""),
            "08TP" & F("1") & F("5001.000") & F("1001.000") & F("99.500") & F("kerb"),
            "08TP" & F("2") & F("5002.000") & F("1002.000") & F("") & F(""),
            "08KI" & F("ki1") & F("5004.000") & F("1004.000") & F("98.000"),
            "08XD" & F("xd1") & F("5005.000") & F("1005.000") & F("97.000")})
        Return file
    End Function

    Private Shared Function Points(out As String) As String()
        ' One string per COGO point: its number, location and description.
        Return Records(out, "AECC_COGO_POINT").Select(Function(r) Field(r, "number") & ":" & Field(r, "location") & ":" & Field(r, "description")).ToArray()
    End Function

    Private Shared Function Groups(out As String) As String()
        ' Skips the first POINTGROUP record. Each remaining group becomes its name and its include
        ' list.
        Return Records(out, "POINTGROUP").Skip(1).Select(Function(r) Field(r, "name") & ":" & Field(r, "include")).ToArray()
    End Function

    ''' <summary> The drawing the host printed at the end, to load in a later run. </summary>
    Private Shared Function Drawing(out As String) As String
        ' Takes everything after the last drawing marker and keeps only the record lines, which
        ' contain "|". The result is in the form a later run accepts as its starting drawing.
        Return String.Join(vbLf, out.Substring(out.LastIndexOf("--- чертёж ---", StringComparison.Ordinal)).Split({vbLf}, StringSplitOptions.None).Where(Function(l) l.Contains("|")))
    End Function

    Private Shared Function Rec(name As String, north As String, east As String, elev As String) As String
        ' An exported 08XD record: the name right-aligned in 16 characters, then north, east and
        ' elevation left-aligned. The 68 characters are padded to 84, leaving one blank field.
        Return ("08XD" & name.PadLeft(16) & F(north) & F(east) & F(elev)).PadRight(84)
    End Function

    <Fact>
    Public Sub SdrImport_All_MakesPointsGroupsAndStyles()
        Dim home As String = NewHome()
        Dim out As String = RunHostIn(home, Sdr, True, Nothing, "SDRIMPORT", JobFile(home, "1"))
        Assert.Contains("Точек импортировано: 6.", out)
        ' With flag "1", the file's first coordinate 5000 lands second in the location. A
        ' description joins the name as DESCRIPTION_NAME in upper case, a missing one leaves just
        ' the name, and an empty elevation becomes NaN.
        Assert.Equal({"1:1000,5000,100:BASE_ST1", "2:1010,5010,101:ST2", "3:1001,5001,99.5:KERB_1",
                      "4:1002,5002,NaN:2", "5:1004,5004,98:KI1", "6:1005,5005,97:XD1"}, Points(out))
        ' Stations, 08XD, 08KI and 08TP points each get their own group named after the job.
        Assert.Equal({"JOB - Станции:1,2", "JOB - ПК:6", "JOB - Пользователь:5", "JOB - Съёмка:3,4"}, Groups(out))
        ' One point style per kind, with colours 1, 3, 2 and 7.
        Assert.Equal({"SDR33C3D - Станция:1", "SDR33C3D - ПК:3", "SDR33C3D - Пользователь:2", "SDR33C3D - Съёмка:7"},
                     Records(out, "POINTSTYLE").Select(Function(r) Field(r, "name") & ":" & Field(r, "color")).ToArray())
    End Sub

    <Fact>
    Public Sub SdrImport_ReadsDotDecimalsInACommaCulture()
        Dim home As String = NewHome()
        Dim out As String = RunHostInCommaCulture(home, Sdr, True, Nothing, "SDRIMPORT", JobFile(home, "1"))
        Assert.Contains("Точек импортировано: 6.", out)
        Assert.Equal("3:1001,5001,99.5:KERB_1", Points(out)(2))
    End Sub

    <Fact>
    Public Sub SdrExport_Group_WritesSdr33File()
        Dim home As String = NewHome()
        Dim file As String = Path.Combine(home, "g.sdr")
        Dim drawing As String = "AECC_COGO_POINT|number=1|location=10.5,20.25,5" & vbLf &
            "AECC_COGO_POINT|number=2|location=11,21,NaN|description=0042" & vbLf &
            "AECC_COGO_POINT|number=3|location=1,1,1|description=out" & vbLf &
            "AECC_COGO_POINT|number=4|location=12,22,7.125|description=kerb" & vbLf &
            "POINTGROUP|name=G|include=1-2,4"
        ' Group G includes "1-2,4", so point 3 is left out before counting.
        Dim out As String = RunHostIn(home, Sdr, True, drawing, "SDREXPORT", "GroupNamesComboBox=G", "OKButton", file)
        Assert.Contains("Точек: 3", out)
        Assert.Contains("Точек экспортировано: 3. Точек пропущено: 0.", out)
        Dim lines As String() = IO.File.ReadAllLines(file)
        Assert.Matches("^00NMSDR33 V04-04.02     \d\d-[A-Z]{3}-\d\d \d\d:\d\d 111111$", lines(0))
        ' North is the drawing's y and east its x: 10.5,20.25 gives 20.250 and 10.500. A
        ' description replaces the number as the name, "0042" loses its leading zeros, and a NaN
        ' elevation becomes an empty field.
        Assert.Equal({"10XDCivil3D         121111", "06NM1.00000000", Rec("1", "20.250", "10.500", "5.000"),
                      Rec("42", "21.000", "11.000", ""), Rec("kerb", "22.000", "12.000", "7.125")}, lines.Skip(1))
    End Sub

    <Fact>
    Public Sub SdrExport_AllSelectionCancel_AndReimport()
        Dim home As String = NewHome()
        Dim all As String = Path.Combine(home, "a.sdr"), picked As String = Path.Combine(home, "p.sdr")
        Dim drawing As String = "AECC_COGO_POINT|number=1|location=1,2,3|description=A" & vbLf &
            "AECC_COGO_POINT|number=5|location=8,9,NaN|description=B"
        ' The sequence exports all points to a.sdr, then a window containing only point 1 to
        ' p.sdr. It then tries an empty window, aborts a fourth dialog, and imports a.sdr back
        ' into the same drawing.
        Dim out As String = RunHostIn(home, Sdr, True, drawing,
            "SDREXPORT", "AllRadioButton", "OKButton", all,
            "SDREXPORT", "FromSelectionRadioButton", "OKButton", "0,0 5,5", "", picked,
            "SDREXPORT", "FromSelectionRadioButton", "OKButton", "50,50 60,60", "",
            "SDREXPORT", "AbortButton",
            "SDRIMPORT", all)
        ' Skip(3) passes over the header, job and 06NM lines.
        Assert.Equal({Rec("A", "2.000", "1.000", "3.000"), Rec("B", "9.000", "8.000", "")}, IO.File.ReadAllLines(all).Skip(3))
        Assert.Equal({Rec("A", "2.000", "1.000", "3.000")}, IO.File.ReadAllLines(picked).Skip(3))
        Assert.Contains("Точки COGO не выбраны.", out)
        Assert.Contains("Операция прервана пользователем.", out)
        ' Reimported points take the free numbers 2 and 3 beside the existing 1 and 5, and keep
        ' their location and description.
        Assert.Equal({"1:1,2,3:A", "5:8,9,NaN:B", "2:1,2,3:A", "3:8,9,NaN:B"}, Points(out))
        ' The exported job name names the group, and 08XD records fall into its ПК group.
        Assert.Equal({"Civil3D - ПК:2,3"}, Groups(out))
        Assert.Contains("В чертеже отсутствуют точки COGO?", RunHost(Sdr, True, Nothing, "SDREXPORT"))
    End Sub

    <Fact>
    Public Sub SdrImport_ColumnOrderSurveyNamingAndReimportInLaterRun()
        Dim home As String = NewHome()
        Dim file As String = JobFile(home, "0")
        ' Flag "0" keeps the file's order 5000,1000. The "Survey" choice drops the KI and XD
        ' records, and the survey group is named after the job alone.
        Dim first As String = RunHostIn(home, Sdr, True, Nothing, "IMPORTALLTYPESOFPOINTS", "Survey", "SDRIMPORT", file)
        Assert.Equal({"1:5000,1000,100:BASE_ST1", "2:5010,1010,101:ST2", "3:5001,1001,99.5:KERB_1", "4:5002,1002,NaN:2"}, Points(first))
        Assert.Equal({"JOB - Станции:1,2", "JOB:3,4"}, Groups(first))
        ' The second run starts from the first run's drawing and omits the Survey choice. Four
        ' points are still imported, so the choice was kept in the shared home.
        Dim second As String = RunHostIn(home, Sdr, True, Drawing(first), "SDRIMPORT", file)
        ' The new points take 5 to 8 and join the existing groups, whose include lists are
        ' rewritten as ranges.
        Assert.Equal({"JOB - Станции:1-2,5-6", "JOB:3-4,7-8"}, Groups(second))
        Assert.Contains("Точек импортировано: 4.", second)
        ' Each group's style equals a style's h field, in order, so the reimport adds no extra
        ' styles.
        Assert.Equal(Records(second, "POINTSTYLE").Select(Function(r) Field(r, "h")),
                     Records(second, "POINTGROUP").Skip(1).Select(Function(r) Field(r, "style")))
    End Sub

    <Fact>
    Public Sub SdrImport_HeaderAndJobErrors_MakeNoPoints()
        Dim home As String = NewHome()
        ' body begins with a line feed so it can follow a header; the headerless file drops it and
        ' starts at the job record.
        Dim body As String = vbLf & "10NM" & F("JOB") & "121111" & vbLf & "08TP" & F("1") & F("1") & F("2") & F("3") & F("")
        Dim noHeader As String = Path.Combine(home, "n.sdr"), notSdr33 As String = Path.Combine(home, "s.sdr"), noJob As String = Path.Combine(home, "j.sdr")
        IO.File.WriteAllText(noHeader, body.Substring(1))
        IO.File.WriteAllText(notSdr33, "00NMSDR2X V04-04.02     01-JAN-24 10:00 111111" & body)
        ' Replacing 10NM with 99NM leaves the file without a job record.
        IO.File.WriteAllText(noJob, "00NMSDR33 V04-04.02     01-JAN-24 10:00 111111" & body.Replace("10NM", "99NM"))
        Dim out As String = RunHostIn(home, Sdr, True, Nothing, "SDRIMPORT", noHeader, "SDRIMPORT", notSdr33, "SDRIMPORT", noJob)
        Assert.Contains("Строка #1: не удалось прочитать заголовок.", out)
        Assert.Contains("Строка #1: формат файла не SDR33.", out)
        Assert.Contains("Не удалось прочитать имя проекта.", out)
        Assert.Empty(Records(out, "AECC_COGO_POINT"))
    End Sub

    <Fact>
    Public Sub Ranges_ReadBackByGroup_AndSerialPortNumber()
        Dim c As New NewSDR33C3D.Commands()
        Assert.Equal("7", c.EnumerationToRanges(New List(Of UInteger) From {7}))
        Assert.Equal("4,5", c.EnumerationToRanges(New List(Of UInteger) From {5, 4}))
        ' Unordered input comes out ascending, with consecutive runs such as 1,2,3 collapsed to
        ' 1-3.
        Assert.Equal("1-3,5-6", c.EnumerationToRanges(New List(Of UInteger) From {6, 1, 5, 2, 3}))
        Dim ranges As String = c.EnumerationToRanges(New List(Of UInteger) From {8, 1, 7, 3, 6, 4})
        Assert.Equal("1,3-4,6-8", ranges)
        Dim home As String = NewHome()
        Dim drawing As String = String.Join(vbLf, Enumerable.Range(1, 9).Select(Function(i) "AECC_COGO_POINT|number=" & i & "|location=" & i & ",0,0")) &
            vbLf & "POINTGROUP|name=R|include=" & ranges
        ' The range string becomes a group's include list and is exported. Reading back the same
        ' six numbers shows the ranges survive group membership.
        RunHostIn(home, Sdr, True, drawing, "SDREXPORT", "GroupNamesComboBox=R", "OKButton", Path.Combine(home, "r.sdr"))
        ' Substring(4, 16) is the name field after the 4-character record code.
        Assert.Equal({"1", "3", "4", "6", "7", "8"}, IO.File.ReadAllLines(Path.Combine(home, "r.sdr")).Skip(3).Select(Function(l) l.Substring(4, 16).Trim()))
        ' The number after "COM" is parsed, and "COM" alone throws FormatException.
        Assert.Equal(12UI, c.GetSerialPortNumber("COM12"))
        Assert.Throws(Of FormatException)(Sub() c.GetSerialPortNumber("COM"))
    End Sub

    <Fact>
    Public Sub SdrExport_SkipsPointsThatDoNotFit()
        Dim home As String = NewHome()
        Dim file As String = Path.Combine(home, "s.sdr")
        Dim drawing As String = "AECC_COGO_POINT|number=1|location=1000000000000,1,1" & vbLf &
            "AECC_COGO_POINT|number=2|location=1,2,3|description=NAME_LONGER_THAN16" & vbLf &
            "AECC_COGO_POINT|number=3|location=1,1,-1000000000000" & vbLf &
            "AECC_COGO_POINT|number=4|location=4,5,6"
        Dim out As String = RunHostIn(home, Sdr, True, drawing, "SDREXPORT", "AllRadioButton", "OKButton", file)
        ' Written with three decimals, 1e12 and −1e12 need 17 and 18 characters, and the
        ' 18-character description is too long for a name. Only point 4 fits its 16-character
        ' fields.
        Assert.Contains("Точек экспортировано: 1. Точек пропущено: 3.", out)
        Assert.Equal({Rec("4", "5.000", "4.000", "6.000")}, IO.File.ReadAllLines(file).Skip(3))
    End Sub

End Class
