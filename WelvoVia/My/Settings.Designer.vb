' The dashboard's settings: the address of the report upload service (the stand-in on this machine).
Option Strict On
Option Explicit On

Namespace My

    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),
         Global.System.Configuration.DefaultSettingValueAttribute("http://127.0.0.1:8731/ReportService.asmx")>
        Public ReadOnly Property Dashboard_ReportService_ReportUploader() As String
            Get
                Return CType(Me("Dashboard_ReportService_ReportUploader"), String)
            End Get
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings() As Global.WelvoVia.My.MySettings
            Get
                Return Global.WelvoVia.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
