Option Strict On
Option Explicit On


Namespace My

    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "11.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property sUserName() As String
            Get
                Return CType(Me("sUserName"),String)
            End Get
            Set
                Me("sUserName") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property sPassword() As String
            Get
                Return CType(Me("sPassword"),String)
            End Get
            Set
                Me("sPassword") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("Element")>  _
        Public Property sIsElementMode() As String
            Get
                Return CType(Me("sIsElementMode"),String)
            End Get
            Set
                Me("sIsElementMode") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property bFamFiXwarningForm() As Boolean
            Get
                Return CType(Me("bFamFiXwarningForm"),Boolean)
            End Get
            Set
                Me("bFamFiXwarningForm") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("30")>  _
        Public Property iRefreshFocus4() As Integer
            Get
                Return CType(Me("iRefreshFocus4"),Integer)
            End Get
            Set
                Me("iRefreshFocus4") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("120")>  _
        Public Property iRefreshOutFocus4() As Integer
            Get
                Return CType(Me("iRefreshOutFocus4"),Integer)
            End Get
            Set
                Me("iRefreshOutFocus4") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property bAutoReloadKNTable4() As Boolean
            Get
                Return CType(Me("bAutoReloadKNTable4"),Boolean)
            End Get
            Set
                Me("bAutoReloadKNTable4") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("C:\Program Files\Dortedex\Masterkey\")>  _
        Public Property sInstallFolder() As String
            Get
                Return CType(Me("sInstallFolder"),String)
            End Get
            Set
                Me("sInstallFolder") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("http://online.keynote-service.example/")>  _
        Public Property sConnectionProbeUrl() As String
            Get
                Return CType(Me("sConnectionProbeUrl"),String)
            End Get
            Set
                Me("sConnectionProbeUrl") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("smtp.gmail.com")>  _
        Public Property sMailHost() As String
            Get
                Return CType(Me("sMailHost"),String)
            End Get
            Set
                Me("sMailHost") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("587")>  _
        Public Property iMailPort() As Integer
            Get
                Return CType(Me("iMailPort"),Integer)
            End Get
            Set
                Me("iMailPort") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("errorreports@mail.example")>  _
        Public Property sMailUser() As String
            Get
                Return CType(Me("sMailUser"),String)
            End Get
            Set
                Me("sMailUser") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("<SMTP_PASSWORD>")>  _
        Public Property sMailPassword() As String
            Get
                Return CType(Me("sMailPassword"),String)
            End Get
            Set
                Me("sMailPassword") = value
            End Set
        End Property
    End Class
End Namespace
