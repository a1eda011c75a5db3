Namespace My

    ''' <summary>Exposes the settings of My Project\Settings.settings.</summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("False")> _
        Public Property SevenZipSupportedLocally() As Boolean
            Get
                Return CType(Me("SevenZipSupportedLocally"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("SevenZipSupportedLocally") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property SevenZipLibraryPath() As String
            Get
                Return CType(Me("SevenZipLibraryPath"), String)
            End Get
            Set(ByVal value As String)
                Me("SevenZipLibraryPath") = value
            End Set
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("C:\Program Files\7-Zip\7z.dll")> _
        Public ReadOnly Property SevenZipStandardDefaultPath() As String
            Get
                Return CType(Me("SevenZipStandardDefaultPath"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("C:\Program Files\PowerArchiver\7z.dll")> _
        Public ReadOnly Property SevenZipPowerArchiverDefaultPath() As String
            Get
                Return CType(Me("SevenZipPowerArchiverDefaultPath"), String)
            End Get
        End Property

    End Class

    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.CrossoverLibBELRETOR.My.MySettings
            Get
                Return Global.CrossoverLibBELRETOR.My.MySettings.Default
            End Get
        End Property

    End Module

End Namespace
