' Stand-in for the CAD host's runtime API (Autodesk.AutoCAD.Runtime): the command attribute, the
' plug-in entry interface and the host's exception type, as the plug-ins use them.
Namespace Autodesk.AutoCAD.Runtime

    <AttributeUsage(AttributeTargets.Method, AllowMultiple:=True)>
    Public NotInheritable Class CommandMethodAttribute
        Inherits Attribute

        Public ReadOnly Property GlobalName As String

        Public Sub New(globalName As String)
            Me.GlobalName = globalName
        End Sub
    End Class

    ''' <summary> Implemented by a plug-in; the host calls Initialize after loading it and Terminate at exit. </summary>
    Public Interface IExtensionApplication
        Sub Initialize()
        Sub Terminate()
    End Interface

    Public Enum ErrorStatus
        OK = 0
        NotApplicable = 3
        InvalidInput = 5
        KeyNotFound = 53
        FileNotFound = 72
        BadDwgFile = 80
        NotInDatabase = 91
        WasErased = 92
        PointNotOnEntity = 169
        UserBreak = 1000
    End Enum

    ''' <summary> The host's exception: carries an ErrorStatus. </summary>
    Public Class Exception
        Inherits System.Exception

        Public ReadOnly Property ErrorStatus As ErrorStatus

        Public Sub New(status As ErrorStatus)
            MyBase.New(status.ToString())
            ErrorStatus = status
        End Sub

        Public Sub New(status As ErrorStatus, message As String)
            MyBase.New(message)
            ErrorStatus = status
        End Sub
    End Class

End Namespace
