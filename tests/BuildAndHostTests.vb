''' <summary> Both plug-ins load into the host and run their first commands. </summary>
Public Class BuildAndHostTests

    <Fact>
    Public Sub ImportAllTypesOfPoints_KeepsDefaultSwitchesAndCancels()
        ' Five runs. "All" comes first, then "S", which becomes the default. Enter keeps it, and
        ' ^C cancels without changing it, so prompts three to five all offer <Survey>.
        Dim out As String = RunHost(Sdr, True, Nothing,
                                    "IMPORTALLTYPESOFPOINTS", "All",
                                    "IMPORTALLTYPESOFPOINTS", "S",
                                    "IMPORTALLTYPESOFPOINTS", "",
                                    "IMPORTALLTYPESOFPOINTS", "^C",
                                    "IMPORTALLTYPESOFPOINTS", "All")
        ' Keeps only the prompt lines, one per run, in run order.
        Dim prompts As String() = out.Split({vbLf}, StringSplitOptions.None).Where(Function(l) l.StartsWith("Импортировать все типы точек")).ToArray()
        Assert.Equal(5, prompts.Length)
        Assert.Contains("<Survey>", prompts(2))
        Assert.Contains("<Survey>", prompts(3))
        Assert.Contains("<Survey>", prompts(4))
        Assert.Contains("Операция прервана пользователем.", out)
    End Sub

    <Fact>
    Public Sub XyzDifferences_NamesTheHostAndLoadsOctree()
        ' With no drawing and no commands, startup alone prints the host kind and whether the
        ' Octree module loaded.
        Dim acad As String = RunHost(Xyz, False, Nothing)
        Assert.Contains("Среда: AutoCAD.", acad)
        Assert.Contains("Модуль Octree Search загружен.", acad)
        Dim civil As String = RunHost(Xyz, True, Nothing)
        Assert.Contains("Среда: Civil 3D.", civil)
    End Sub

    <Fact>
    Public Sub UseBrackets_SwitchesTheDefault()
        ' Each answer becomes the next default: No, then y sets Yes, and Enter keeps Yes for the
        ' fourth prompt.
        Dim out As String = RunHost(Xyz, False, Nothing, "USEBRACKETS", "No", "USEBRACKETS", "y", "USEBRACKETS", "", "USEBRACKETS", "N")
        Dim prompts As String() = out.Split({vbLf}, StringSplitOptions.None).Where(Function(l) l.StartsWith("Использовать скобки")).ToArray()
        Assert.Contains("<No>", prompts(1))
        Assert.Contains("<Yes>", prompts(2))
        Assert.Contains("<Yes>", prompts(3))
    End Sub

End Class
