Option Strict On
Option Explicit On

Namespace My

    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "17.0.0.0"),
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
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property Altitude() As String
            Get
                Return CType(Me("Altitude"), String)
            End Get
            Set(value As String)
                Me("Altitude") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property Temperature() As String
            Get
                Return CType(Me("Temperature"), String)
            End Get
            Set(value As String)
                Me("Temperature") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property MapView() As String
            Get
                Return CType(Me("MapView"), String)
            End Get
            Set(value As String)
                Me("MapView") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property SpeedUnit() As String
            Get
                Return CType(Me("SpeedUnit"), String)
            End Get
            Set(value As String)
                Me("SpeedUnit") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property LastSelectedSerialNumber() As String
            Get
                Return CType(Me("LastSelectedSerialNumber"), String)
            End Get
            Set(value As String)
                Me("LastSelectedSerialNumber") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property TrialStartDate() As String
            Get
                Return CType(Me("TrialStartDate"), String)
            End Get
            Set(value As String)
                Me("TrialStartDate") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property KmlViewerWindowBounds() As String
            Get
                Return CType(Me("KmlViewerWindowBounds"), String)
            End Get
            Set(value As String)
                Me("KmlViewerWindowBounds") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property KmlViewerUseEsri() As Boolean
            Get
                Return CType(Me("KmlViewerUseEsri"), Boolean)
            End Get
            Set(value As Boolean)
                Me("KmlViewerUseEsri") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property KmlViewerFullColourTrack() As Boolean
            Get
                Return CType(Me("KmlViewerFullColourTrack"), Boolean)
            End Get
            Set(value As Boolean)
                Me("KmlViewerFullColourTrack") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property KmlViewerWindowMaximized() As Boolean
            Get
                Return CType(Me("KmlViewerWindowMaximized"), Boolean)
            End Get
            Set(value As Boolean)
                Me("KmlViewerWindowMaximized") = value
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
        Friend ReadOnly Property Settings() As Global.SelneTo.My.MySettings
            Get
                Return Global.SelneTo.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
