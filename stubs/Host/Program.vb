' Stand-in host program: does the CAD host's part for the plug-ins, which can't be run in the real
' host here. It loads a drawing in the stand-in's text format, loads the plug-in dll(s) and calls
' their IExtensionApplication.Initialize, then runs the commands typed on standard input (the
' lines after a command answer its prompts). At the end of input it calls Terminate, closes the
' document and writes the drawing out.
'
'   mono AcadHost.exe [--civil] [--drawing FILE] [--out FILE] PLUGIN.dll [PLUGIN.dll ...]
'
' A line "@Name", "@Name=value" or "@Grid[col,row]=value" at the command prompt, or at a prompt of
' a running command, acts on the open palette (see StandIn.HostConsole.ApplyToPalette), as a click
' or an entry would; "@Grid[col,row]" prints what the cell shows.
Imports System.IO
Imports System.Reflection
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime
Imports StandIn

Public Module Program
    Public Function Main(args As String()) As Integer
        ' Typed lines and output are UTF-8 whatever the locale, as the host's own text is Unicode.
        Console.InputEncoding = New Text.UTF8Encoding(False)
        Console.OutputEncoding = New Text.UTF8Encoding(False)
        Return Host.Run(args, Console.In, Console.Out)
    End Function
End Module

Public NotInheritable Class Host

    ''' <summary> Runs a whole session: returns 0, or 2 for bad arguments. </summary>
    Public Shared Function Run(args As String(), input As TextReader, output As TextWriter) As Integer
        Dim civil As Boolean = False
        Dim drawing As String = Nothing
        Dim outFile As String = Nothing
        Dim plugins As New List(Of String)
        Dim i As Integer = 0
        Do While i < args.Length
            Select Case args(i)
                Case "--civil" : civil = True
                Case "--drawing" : i += 1 : drawing = args(i)
                Case "--out" : i += 1 : outFile = args(i)
                Case Else : plugins.Add(args(i))
            End Select
            i += 1
        Loop
        If plugins.Count = 0 Then
            output.WriteLine("usage: AcadHost.exe [--civil] [--drawing FILE] [--out FILE] PLUGIN.dll [...]")
            Return 2
        End If

        HostConsole.Output = output
        HostConsole.Attach(input)
        Core.Application.MainWindow.Text = If(civil, "AutoCAD Civil 3D 2020 - [Drawing1.dwg]", "AutoCAD 2020 - [Drawing1.dwg]")

        Dim db As Database
        If drawing IsNot Nothing Then
            db = New Database(False, True)
            db.ReadDwgFile(drawing, FileOpenMode.OpenForReadAndReadShare, True, Nothing)
        Else
            db = New Database()
        End If
        Dim doc As New Document(db, If(drawing, "Drawing1.dwg"))
        Core.Application.DocumentManager.Add(doc)

        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf ResolveLoaded
        Dim apps As New List(Of IExtensionApplication)
        Dim commands As New Dictionary(Of String, MethodInfo)(StringComparer.OrdinalIgnoreCase)
        For Each path As String In plugins
            Dim asm As Assembly = Assembly.LoadFrom(path)
            pluginFolders.Add(IO.Path.GetDirectoryName(IO.Path.GetFullPath(path)))
            Dim types As Type() = asm.GetTypes()
            For Each t As Type In types
                If GetType(IExtensionApplication).IsAssignableFrom(t) AndAlso Not t.IsAbstract Then
                    Dim app As IExtensionApplication = DirectCast(Activator.CreateInstance(t), IExtensionApplication)
                    app.Initialize()
                    apps.Add(app)
                End If
            Next
            For Each t As Type In types
                For Each m As MethodInfo In t.GetMethods(BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public)
                    Try
                        For Each a As CommandMethodAttribute In m.GetCustomAttributes(GetType(CommandMethodAttribute), False)
                            commands(a.GlobalName) = m
                        Next
                    Catch ex As FileNotFoundException
                        ' A method whose signature names a module that is not there is no command.
                    End Try
                Next
            Next
        Next

        ' One instance of a command class per document, kept between commands.
        Dim instances As New Dictionary(Of Type, Object)
        Do
            Dim line As String = HostConsole.NextCommand(vbLf & "Команда: ")
            If line Is Nothing Then Exit Do
            Dim name As String = line.Trim()
            If name.Length = 0 Then Continue Do
            If name.StartsWith("@") Then
                HostConsole.ApplyToPalette(name.Substring(1))
                Continue Do
            End If
            Dim method As MethodInfo = Nothing
            If Not commands.TryGetValue(name, method) Then
                output.WriteLine("Неизвестная команда """ & name & """.")
                Continue Do
            End If
            Dim target As Object = Nothing
            If Not method.IsStatic AndAlso Not instances.TryGetValue(method.DeclaringType, target) Then
                target = Activator.CreateInstance(method.DeclaringType)
                instances(method.DeclaringType) = target
            End If
            Try
                method.Invoke(target, Nothing)
            Catch ex As TargetInvocationException
                output.WriteLine()
                output.WriteLine("Ошибка в команде " & name & ": " & ex.InnerException.ToString())
            End Try
            output.Flush()
        Loop

        For Each app As IExtensionApplication In apps
            app.Terminate()
        Next
        Core.Application.DocumentManager.Close(doc)
        HostConsole.Pump()
        Core.Application.MainWindow.Close()
        output.WriteLine()
        If outFile IsNot Nothing Then
            db.SaveAs(outFile, 0)
            output.WriteLine("Чертёж записан: " & outFile)
        Else
            output.WriteLine("--- чертёж ---")
            DrawingFile.Write(db, output)
        End If
        output.Flush()
        RemoveHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf ResolveLoaded
        Return 0
    End Function

    Private Shared ReadOnly pluginFolders As New List(Of String)

    ' An assembly already loaded (as octc.dll from Extensions) answers for its name; else it is
    ' looked for beside the plug-ins and in their Extensions folders.
    Private Shared Function ResolveLoaded(sender As Object, e As ResolveEventArgs) As Assembly
        Dim wanted As String = New AssemblyName(e.Name).Name
        Dim loaded As Assembly = AppDomain.CurrentDomain.GetAssemblies().FirstOrDefault(Function(x) x.GetName().Name = wanted)
        If loaded IsNot Nothing Then Return loaded
        For Each folder As String In pluginFolders
            For Each candidate As String In {IO.Path.Combine(folder, wanted & ".dll"), IO.Path.Combine(folder, "Extensions", wanted & ".dll")}
                If File.Exists(candidate) Then Return Assembly.LoadFrom(candidate)
            Next
        Next
        Return Nothing
    End Function

End Class
