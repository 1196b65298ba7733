'------------------------------------------------------------------------------
' My.Settings of this plug-in (the user-scoped values its code reads and saves).
'------------------------------------------------------------------------------

Option Strict On
Option Explicit On

Namespace My

    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "16.0.0.0"),
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("1000")>
        Public Property Units() As Double
            Get
                Return CType(Me("Units"), Double)
            End Get
            Set
                Me("Units") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("1")>
        Public Property Scale() As Double
            Get
                Return CType(Me("Scale"), Double)
            End Get
            Set
                Me("Scale") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property Offset() As Double
            Get
                Return CType(Me("Offset"), Double)
            End Get
            Set
                Me("Offset") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0.01")>
        Public Property PlaneTolerance() As Double
            Get
                Return CType(Me("PlaneTolerance"), Double)
            End Get
            Set
                Me("PlaneTolerance") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0.01")>
        Public Property TopTolerance() As Double
            Get
                Return CType(Me("TopTolerance"), Double)
            End Get
            Set
                Me("TopTolerance") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0.01")>
        Public Property BottomTolerance() As Double
            Get
                Return CType(Me("BottomTolerance"), Double)
            End Get
            Set
                Me("BottomTolerance") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0.5")>
        Public Property Radius() As Double
            Get
                Return CType(Me("Radius"), Double)
            End Get
            Set
                Me("Radius") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property FlatLevel() As Double
            Get
                Return CType(Me("FlatLevel"), Double)
            End Get
            Set
                Me("FlatLevel") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property PlaneToleranceOn() As Boolean
            Get
                Return CType(Me("PlaneToleranceOn"), Boolean)
            End Get
            Set
                Me("PlaneToleranceOn") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property TopToleranceOn() As Boolean
            Get
                Return CType(Me("TopToleranceOn"), Boolean)
            End Get
            Set
                Me("TopToleranceOn") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property BottomToleranceOn() As Boolean
            Get
                Return CType(Me("BottomToleranceOn"), Boolean)
            End Get
            Set
                Me("BottomToleranceOn") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property Brackets() As Boolean
            Get
                Return CType(Me("Brackets"), Boolean)
            End Get
            Set
                Me("Brackets") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property ShowSelectWithOption() As Boolean
            Get
                Return CType(Me("ShowSelectWithOption"), Boolean)
            End Get
            Set
                Me("ShowSelectWithOption") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property Quarter() As Integer
            Get
                Return CType(Me("Quarter"), Integer)
            End Get
            Set
                Me("Quarter") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>
        Public Property DocumentActivated() As Global.Autodesk.AutoCAD.ApplicationServices.DocumentCollectionEventHandler
            Get
                Return CType(Me("DocumentActivated"), Global.Autodesk.AutoCAD.ApplicationServices.DocumentCollectionEventHandler)
            End Get
            Set
                Me("DocumentActivated") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>
        Public Property DocumentDestroyed() As Global.Autodesk.AutoCAD.ApplicationServices.DocumentDestroyedEventHandler
            Get
                Return CType(Me("DocumentDestroyed"), Global.Autodesk.AutoCAD.ApplicationServices.DocumentDestroyedEventHandler)
            End Get
            Set
                Me("DocumentDestroyed") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0, 0")>
        Public Property FormLocation() As Global.System.Drawing.Point
            Get
                Return CType(Me("FormLocation"), Global.System.Drawing.Point)
            End Get
            Set
                Me("FormLocation") = value
            End Set
        End Property
    End Class
End Namespace

Namespace My

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>
        Friend ReadOnly Property Settings() As Global.XYZDifferences.My.MySettings
            Get
                Return Global.XYZDifferences.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
