Imports System.IO
Imports System.Diagnostics

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary> Runs the stand-in host the way a user does: plug-in, drawing, and typed lines. </summary>
Public Module HostRun

    Public ReadOnly Property BinFolder As String
        Get
            Return AppDomain.CurrentDomain.BaseDirectory
        End Get
    End Property

    Public ReadOnly Property Sdr As String
        Get
            Return Path.Combine(BinFolder, "NewSDR33C3D.dll")
        End Get
    End Property

    Public ReadOnly Property Xyz As String
        Get
            Return Path.Combine(BinFolder, "XYZDifferences.dll")
        End Get
    End Property

    ''' <summary>
    ''' Runs the host program under Mono as a user does, with its own settings folder (home), the
    ''' drawing text given and the typed lines; returns what it printed, the drawing it wrote last.
    ''' </summary>
    Public Function RunHostIn(home As String, plugin As String, civil As Boolean, drawing As String, ParamArray lines As String()) As String
        Return RunHostFrom(BinFolder, home, plugin, civil, drawing, lines)
    End Function

    ''' <summary> The same with the host program of another folder (a copy of the build output). </summary>
    Public Function RunHostFrom(folder As String, home As String, plugin As String, civil As Boolean, drawing As String, ParamArray lines As String()) As String
        Dim args As New List(Of String) From {"""" & Path.Combine(folder, "AcadHost.exe") & """"}
        If civil Then args.Add("--civil")
        If drawing IsNot Nothing Then
            Dim file As String = Path.Combine(home, "drawing.txt")
            IO.File.WriteAllText(file, drawing)
            args.Add("--drawing")
            args.Add("""" & file & """")
        End If
        args.Add("""" & plugin & """")
        Dim info As New ProcessStartInfo("mono", String.Join(" ", args)) With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True,
            .RedirectStandardError = True, .WorkingDirectory = home,
            .StandardOutputEncoding = Text.Encoding.UTF8, .StandardErrorEncoding = Text.Encoding.UTF8}
        info.EnvironmentVariables("HOME") = home
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p As Process = Process.Start(info)
            Dim errors As Threading.Tasks.Task(Of String) = p.StandardError.ReadToEndAsync()
            Dim stdin As New StreamWriter(p.StandardInput.BaseStream, New Text.UTF8Encoding(False))
            For Each line As String In lines
                stdin.Write(line & vbLf)
            Next
            stdin.Close()
            Dim out As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return out & errors.Result
        End Using
    End Function

    ''' <summary> The same in a comma-decimal culture (ru-RU), as on a Russian machine. </summary>
    Public Function RunHostInCommaCulture(home As String, plugin As String, civil As Boolean, drawing As String, ParamArray lines As String()) As String
        Dim before As String = Environment.GetEnvironmentVariable("LC_ALL")
        Environment.SetEnvironmentVariable("LC_ALL", "ru_RU.UTF-8")
        Try
            Return RunHostIn(home, plugin, civil, drawing, lines)
        Finally
            Environment.SetEnvironmentVariable("LC_ALL", before)
        End Try
    End Function

    ''' <summary> A fresh settings folder: the plug-ins start from their default settings. </summary>
    Public Function NewHome() As String
        Dim home As String = Path.Combine(Path.GetTempPath(), "xyzhost-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(home)
        Return home
    End Function

    ''' <summary> The file where the host run in that home saved the plug-ins' settings. </summary>
    Public Function SettingsFile(home As String) As String
        Return Directory.GetFiles(home, "user.config", SearchOption.AllDirectories).Single()
    End Function

    Public Function RunHost(plugin As String, civil As Boolean, drawing As String, ParamArray lines As String()) As String
        Return RunHostIn(NewHome(), plugin, civil, drawing, lines)
    End Function

    ''' <summary> The lines of the drawing that the host wrote at the end, of one record kind. </summary>
    Public Function Records(output As String, kind As String) As List(Of String)
        Dim drawing As String = output.Substring(output.LastIndexOf("--- чертёж ---", StringComparison.Ordinal))
        Return drawing.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Where(Function(l) l.StartsWith(kind & "|")).ToList()
    End Function

    ''' <summary> One field of a drawing record line. </summary>
    Public Function Field(record As String, key As String) As String
        For Each f As String In record.Split("|"c)
            If f.StartsWith(key & "=") Then Return f.Substring(key.Length + 1)
        Next
        Return Nothing
    End Function

End Module
