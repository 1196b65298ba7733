' Stand-in for small parts of the CAD host's API: colours, transient (preview) graphics, the
' drawing-view focus and the host's file dialogs, which ask for the file name on the command line.
Imports Autodesk.AutoCAD.DatabaseServices

Namespace Autodesk.AutoCAD.Colors

    Public Enum ColorMethod
        ByBlock = 192
        ByLayer = 193
        ByColor = 194
        ByAci = 195
        None = 200
    End Enum

    Public Class Color
        Public ReadOnly Property ColorMethod As ColorMethod
        Public ReadOnly Property ColorIndex As Short

        Private Sub New(method As ColorMethod, index As Short)
            ColorMethod = method
            ColorIndex = index
        End Sub

        Public Shared Function FromColorIndex(colorMethod As ColorMethod, colorIndex As Short) As Color
            Return New Color(colorMethod, colorIndex)
        End Function
    End Class

End Namespace

Namespace Autodesk.AutoCAD.GraphicsInterface

    Public Enum TransientDrawingMode
        DirectShortTerm = 0
        Highlight = 1
        DirectTopmost = 2
        Main = 3
        Contrast = 4
    End Enum

    ''' <summary> Keeps the preview objects shown over the drawing; they are never part of it. </summary>
    Public Class TransientManager
        Private ReadOnly shown As New List(Of DBObject)

        Public Shared ReadOnly Property CurrentTransientManager As New TransientManager()

        Public Function AddTransient(obj As DBObject, mode As TransientDrawingMode, subDrawingMode As Integer, viewportNumbers As IntegerCollection) As Boolean
            shown.Add(obj)
            Return True
        End Function

        Public Function EraseTransient(obj As DBObject, viewportNumbers As IntegerCollection) As Boolean
            Return shown.Remove(obj)
        End Function
    End Class

End Namespace

Namespace Autodesk.AutoCAD.Internal

    Public NotInheritable Class Utils
        ''' <summary> Gives the keyboard focus back to the drawing; the stand-in's input is the command line. </summary>
        Public Shared Sub SetFocusToDwgView()
        End Sub
    End Class

End Namespace

Namespace Autodesk.AutoCAD.Windows

    ''' <summary> The host's file dialog: asks for the file name on the command line; an empty answer or ^C cancels. </summary>
    Public MustInherit Class FileDialogBase
        Private ReadOnly title As String
        Private ReadOnly defaultName As String
        Private ReadOnly extension As String
        Public Property Filename As String

        Protected Sub New(title As String, defaultName As String, extension As String)
            Me.title = title
            Me.defaultName = defaultName
            Me.extension = extension
        End Sub

        Public Function ShowDialog() As System.Windows.Forms.DialogResult
            Dim prompt As String = vbLf & title & " (*." & extension & ")" & If(String.IsNullOrEmpty(defaultName), "", " <" & defaultName & ">") & ": "
            Dim answer As String = StandIn.HostConsole.Ask(prompt)
            If answer Is Nothing OrElse answer.Trim().Length = 0 OrElse answer.Trim() = StandIn.HostConsole.CancelWord Then
                Return System.Windows.Forms.DialogResult.Cancel
            End If
            Filename = answer.Trim()
            Return System.Windows.Forms.DialogResult.OK
        End Function
    End Class

    Public Class OpenFileDialog
        Inherits FileDialogBase

        Public Sub New(title As String, defaultName As String, extension As String, dialogName As String, flags As Integer)
            MyBase.New(title, defaultName, extension)
        End Sub
    End Class

    Public Class SaveFileDialog
        Inherits FileDialogBase

        Public Sub New(title As String, defaultName As String, extension As String, dialogName As String, flags As Integer)
            MyBase.New(title, defaultName, extension)
        End Sub
    End Class

End Namespace
