Namespace My

    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property ManifestConnection() As String
            Get
                Return CType(Me("ManifestConnection"), String)
            End Get
            Set(value As String)
                Me("ManifestConnection") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property MideDexShipConnection() As String
            Get
                Return CType(Me("MideDexShipConnection"), String)
            End Get
            Set(value As String)
                Me("MideDexShipConnection") = value
            End Set
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("https://azure.status.microsoft/en-us/status")>
        Public ReadOnly Property AzureStatusURL() As String
            Get
                Return CType(Me("AzureStatusURL"), String)
            End Get
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>
        Friend ReadOnly Property Settings() As Global.ElectronicManifest.My.MySettings
            Get
                Return Global.ElectronicManifest.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
