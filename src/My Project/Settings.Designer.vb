Option Strict On
Option Explicit On

Namespace My
    ''' <summary>
    ''' The application settings from the applicationSettings section of the .exe.config.
    ''' </summary>
    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()> _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property ConnectionString_AVQ() As String
            Get
                Return CType(Me("ConnectionString_AVQ"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property ConnectionString_EDOKA() As String
            Get
                Return CType(Me("ConnectionString_EDOKA"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property ConnectionString_EDOKAJournale() As String
            Get
                Return CType(Me("ConnectionString_EDOKAJournale"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property Check_Timerintervall() As Integer
            Get
                Return CType(Me("Check_Timerintervall"), Integer)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property DebugMode() As String
            Get
                Return CType(Me("DebugMode"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property DebugFile() As String
            Get
                Return CType(Me("DebugFile"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property MailEmpfaenger() As String
            Get
                Return CType(Me("MailEmpfaenger"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property UseORetvalue() As String
            Get
                Return CType(Me("UseORetvalue"), String)
            End Get
        End Property
    End Class
End Namespace

Namespace My
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings() As Global.EdokaAvaloqBridge.My.MySettings
            Get
                Return Global.EdokaAvaloqBridge.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
