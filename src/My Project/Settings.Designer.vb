Namespace My

    ''' <summary>
    ''' The program's settings, read from the applicationSettings section of VLAN.exe.config
    ''' (src/App.config).
    ''' </summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.ConnectionString)>
        Public ReadOnly Property CadenaConexionEscritura() As String
            Get
                Return CType(Me("CadenaConexionEscritura"), String)
            End Get
        End Property
    End Class

    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.VLAN.My.MySettings
            Get
                Return Global.VLAN.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
