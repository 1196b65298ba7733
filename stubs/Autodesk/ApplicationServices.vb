' Stand-in for the CAD host's application API (Autodesk.AutoCAD.ApplicationServices): documents,
' the main window, dialogs and command queueing, run by the stand-in host program.
Imports System.Windows.Forms
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput

Namespace Autodesk.AutoCAD.ApplicationServices

    Public Class Document
        Public ReadOnly Property Database As Database
        Public ReadOnly Property Editor As Editor
        Public Property Name As String

        Public Sub New(db As Database, name As String)
            Database = db
            Me.Name = name
            Editor = New Editor(Me)
        End Sub

        Public Function LockDocument() As DocumentLock
            Return New DocumentLock()
        End Function

        ''' <summary> Queues the text as the host's next command (a trailing space or newline ends it). </summary>
        Public Sub SendStringToExecute(command As String, activate As Boolean, wrapUpInactiveDoc As Boolean, echoCommand As Boolean)
            Dim text As String = command.Trim()
            If text.Length > 0 Then StandIn.HostConsole.PendingCommands.Enqueue(text)
        End Sub
    End Class

    Public NotInheritable Class DocumentLock
        Implements IDisposable

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class DocumentCollectionEventArgs
        Inherits EventArgs

        Public ReadOnly Property Document As Document

        Public Sub New(doc As Document)
            Document = doc
        End Sub
    End Class

    Public Class DocumentDestroyedEventArgs
        Inherits EventArgs

        Public ReadOnly Property FileName As String

        Public Sub New(fileName As String)
            Me.FileName = fileName
        End Sub
    End Class

    <Global.System.ComponentModel.TypeConverter(GetType(StandIn.SessionOnlyConverter))>
    Public Delegate Sub DocumentCollectionEventHandler(sender As Object, e As DocumentCollectionEventArgs)
    <Global.System.ComponentModel.TypeConverter(GetType(StandIn.SessionOnlyConverter))>
    Public Delegate Sub DocumentDestroyedEventHandler(sender As Object, e As DocumentDestroyedEventArgs)

    Public Class DocumentCollection
        Implements IEnumerable

        Private ReadOnly docs As New List(Of Document)

        Public Event DocumentActivated As DocumentCollectionEventHandler
        Public Event DocumentDestroyed As DocumentDestroyedEventHandler

        Public Property MdiActiveDocument As Document

        Public ReadOnly Property Count As Integer
            Get
                Return docs.Count
            End Get
        End Property

        ''' <summary> Host side: opens a document and makes it active. </summary>
        Public Sub Add(doc As Document)
            docs.Add(doc)
            MdiActiveDocument = doc
            RaiseEvent DocumentActivated(Me, New DocumentCollectionEventArgs(doc))
        End Sub

        ''' <summary> Host side: closes a document; DocumentDestroyed sees it still counted. </summary>
        Public Sub Close(doc As Document)
            RaiseEvent DocumentDestroyed(Me, New DocumentDestroyedEventArgs(doc.Name))
            docs.Remove(doc)
            If MdiActiveDocument Is doc Then
                MdiActiveDocument = docs.LastOrDefault()
            End If
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return docs.GetEnumerator()
        End Function
    End Class

    ''' <summary> The host's main window; the form is made when a dialog first needs an owner. </summary>
    Public Class Window
        Implements IWin32Window

        Private form As Form
        Private caption As String = "AutoCAD"

        Public Property Text As String
            Get
                Return caption
            End Get
            Set(value As String)
                caption = value
                If form IsNot Nothing Then form.Text = value
            End Set
        End Property

        Friend ReadOnly Property Form1 As Form
            Get
                If form Is Nothing Then
                    form = New Form With {.Text = caption, .Width = 900, .Height = 600}
                    form.Show()
                End If
                Return form
            End Get
        End Property

        Public ReadOnly Property Handle As IntPtr Implements IWin32Window.Handle
            Get
                Return Form1.Handle
            End Get
        End Property

        ''' <summary> Host side: closes the window, if it was made. </summary>
        Public Sub Close()
            If form IsNot Nothing Then form.Close()
            form = Nothing
        End Sub
    End Class

    ''' <summary> The host application (the same members as Core.Application). </summary>
    Public NotInheritable Class Application

        Public Shared ReadOnly Property DocumentManager As DocumentCollection
            Get
                Return Core.Application.DocumentManager
            End Get
        End Property

        Public Shared ReadOnly Property MainWindow As Window
            Get
                Return Core.Application.MainWindow
            End Get
        End Property

        Public Shared ReadOnly Property AcadApplication As Object
            Get
                Return Core.Application.AcadApplication
            End Get
        End Property

        Public Shared Function ShowModalDialog(owner As IntPtr, form As Form, persist As Boolean) As DialogResult
            Return Core.Application.ShowModalDialog(owner, form, persist)
        End Function

        Public Shared Function ShowModalDialog(form As Form) As DialogResult
            Return Core.Application.ShowModalDialog(form)
        End Function

        Public Shared Sub ShowModelessDialog(owner As IntPtr, form As Form, persist As Boolean)
            Core.Application.ShowModelessDialog(owner, form, persist)
        End Sub

        Public Shared Sub ShowAlertDialog(message As String)
            Core.Application.ShowAlertDialog(message)
        End Sub
    End Class

End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices.Core

    Public NotInheritable Class Application

        Public Shared ReadOnly Property DocumentManager As New DocumentCollection()

        Public Shared ReadOnly Property MainWindow As New Window()

        ''' <summary> The host's automation object, reached late-bound (ZoomExtents). </summary>
        Public Shared ReadOnly Property AcadApplication As Object = New StandIn.AcadApplicationObject()

        Public Shared Function ShowModalDialog(owner As IntPtr, form As Form, persist As Boolean) As DialogResult
            Return StandIn.HostConsole.ShowModal(form, MainWindow.Form1)
        End Function

        Public Shared Function ShowModalDialog(form As Form) As DialogResult
            Return StandIn.HostConsole.ShowModal(form, MainWindow.Form1)
        End Function

        ''' <summary> Shows the form over the main window and says so on the command line, and again when it closes. </summary>
        Public Shared Sub ShowModelessDialog(owner As IntPtr, form As Form, persist As Boolean)
            StandIn.HostConsole.Output.WriteLine("[Палитра: " & form.Text & "]")
            AddHandler form.FormClosed, Sub() StandIn.HostConsole.Output.WriteLine("[Палитра закрыта: " & form.Text & "]")
            form.Show(MainWindow.Form1)
        End Sub

        ''' <summary> Shows the text to the user on the command line (a scripted run has no one to close a message box). </summary>
        Public Shared Sub ShowAlertDialog(message As String)
            StandIn.HostConsole.Output.WriteLine("[Предупреждение: " & message & "]")
            StandIn.HostConsole.Output.Flush()
        End Sub
    End Class

End Namespace

Namespace StandIn

    ''' <summary>
    ''' Lets My.Settings hold an event handler for the session: the settings file keeps nothing for
    ''' it (written empty, read back as Nothing), as the desktop runtime, which cannot serialize a
    ''' delegate either, leaves it out, where Mono would throw from Save.
    ''' </summary>
    Public Class SessionOnlyConverter
        Inherits Global.System.ComponentModel.TypeConverter

        Public Overrides Function CanConvertFrom(context As Global.System.ComponentModel.ITypeDescriptorContext, sourceType As Type) As Boolean
            Return sourceType Is GetType(String) OrElse MyBase.CanConvertFrom(context, sourceType)
        End Function

        Public Overrides Function ConvertFrom(context As Global.System.ComponentModel.ITypeDescriptorContext, culture As Globalization.CultureInfo, value As Object) As Object
            If TypeOf value Is String Then Return Nothing
            Return MyBase.ConvertFrom(context, culture, value)
        End Function

        Public Overrides Function ConvertTo(context As Global.System.ComponentModel.ITypeDescriptorContext, culture As Globalization.CultureInfo, value As Object, destinationType As Type) As Object
            If destinationType Is GetType(String) Then Return ""
            Return MyBase.ConvertTo(context, culture, value, destinationType)
        End Function
    End Class

    ''' <summary> Late-bound automation object of the host; ZoomExtents fits the view to the drawing. </summary>
    Public Class AcadApplicationObject
        Public Sub ZoomExtents()
            Dim doc As Autodesk.AutoCAD.ApplicationServices.Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
            If doc Is Nothing Then Return
            Dim db As Autodesk.AutoCAD.DatabaseServices.Database = doc.Database
            HostConsole.Output.WriteLine(String.Format(Globalization.CultureInfo.InvariantCulture,
                "[Вид: {0:F3},{1:F3} - {2:F3},{3:F3}]", db.Extmin.X, db.Extmin.Y, db.Extmax.X, db.Extmax.Y))
        End Sub
    End Class

End Namespace
