Namespace My

    ''' <summary>
    ''' The application's settings, read from the applicationSettings section of EvleMex.exe.config.
    ''' </summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSetting(),
         Global.System.Configuration.SpecialSetting(Global.System.Configuration.SpecialSetting.WebServiceUrl),
         Global.System.Configuration.DefaultSettingValue("http://localhost/Tracker_Service.asmx")>
        Public ReadOnly Property EvleMex_com_ralratodownloads_Tracker_Service() As String
            Get
                Return CType(Me("EvleMex_com_ralratodownloads_Tracker_Service"), String)
            End Get
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings() As Global.EvleMex.My.MySettings
            Get
                Return Global.EvleMex.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
