' Runs when AutoCAD loads the extension. It records which host it is running in and tries to load
' the Octree Search assembly, reporting each outcome on the command line. The results are kept in
' two shared fields, environment and octLoad, which other code in the project can read once
' loading has finished.
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Colors
Imports System.Reflection

Public Class Initialization
    Implements IExtensionApplication
    ''' <summary>
    ''' Initialize sets this to "ACAD", "C3D" or "NA", and it stays Nothing if host detection
    ''' throws.
    ''' </summary>
    Friend Shared environment As String = Nothing
    ''' <summary>
    ''' This becomes True only after octc.dll loads without error.
    ''' </summary>
    Friend Shared octLoad As Boolean = False

    '--------------------------------------------------------------------------------------------
    '   при загрузке расширения определяем хост-приложение (AutoCAD / Civil 3D)
    '   и загружаем модуль Octree Search
    '--------------------------------------------------------------------------------------------
    Public Sub Initialize() Implements IExtensionApplication.Initialize
        Dim ed As Editor = Application.DocumentManager.MdiActiveDocument.Editor

        ' тип среды загрузки: Acad / C3D
        Try
            ' Detection uses the main window title. A Civil 3D title fails this first test because
            ' "Civil 3D" sits between "AutoCAD" and the following digits, so it reaches the second
            ' branch.
            If Application.MainWindow.Text.Contains("AutoCAD 20") Then
                environment = "ACAD"
                ed.WriteMessage(vbNewLine & "Среда: AutoCAD. " & vbNewLine & "XYZDifferences загружен. ")

            ElseIf Application.MainWindow.Text.Contains("AutoCAD Civil 3D 20") Then
                environment = "C3D"
                ed.WriteMessage(vbNewLine & "Среда: Civil 3D. " & vbNewLine & "XYZDifferences загружен. ")
            Else
                environment = "NA"
                ed.WriteMessage(vbNewLine & "Невозможно определить хост-приложение. " & vbNewLine & "XYZDifferences загружен. ")
            End If
        Catch
            ed.WriteMessage(vbNewLine & "Сбой загрузки XYZDifferences. ")
            ' Leaving here skips the module load, so octLoad stays False.
            Exit Sub
        End Try


        ' load module
        Try
            ' LoadFrom takes the DLL from the Extensions folder next to this assembly, and any
            ' load error is caught and only clears the flag.
            Assembly.LoadFrom(My.Application.Info.DirectoryPath & "\Extensions\octc.dll")
            octLoad = True
            ed.WriteMessage(vbNewLine & "Модуль Octree Search загружен. ")
        Catch
            octLoad = False
            ed.WriteMessage(vbNewLine & "Сбой загрузки модуля Octree Search. ")
        End Try

    End Sub

    Public Sub Terminate() Implements IExtensionApplication.Terminate
        ' This writes to the process console rather than to the editor.
        Console.WriteLine("XYZDifferences завершен. ")
    End Sub

End Class
