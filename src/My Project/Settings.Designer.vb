' The project's user settings (My.Settings): the licence settings, empty by default.
Imports System.Configuration

Namespace My
    Partial Friend NotInheritable Class MySettings
        Inherits ApplicationSettingsBase

        Public Shared ReadOnly Property [Default] As MySettings = CType(Synchronized(New MySettings()), MySettings)

        <UserScopedSetting(), DefaultSettingValue("")>
        Public Property ActivationEmail As String
            Get
                Return CStr(Me("ActivationEmail"))
            End Get
            Set(value As String)
                Me("ActivationEmail") = value
            End Set
        End Property

        <UserScopedSetting(), DefaultSettingValue("")>
        Public Property ProductKey As String
            Get
                Return CStr(Me("ProductKey"))
            End Get
            Set(value As String)
                Me("ProductKey") = value
            End Set
        End Property

        <UserScopedSetting(), DefaultSettingValue("")>
        Public Property EncryptedOfflineLicense As String
            Get
                Return CStr(Me("EncryptedOfflineLicense"))
            End Get
            Set(value As String)
                Me("EncryptedOfflineLicense") = value
            End Set
        End Property

        <UserScopedSetting()>
        Public Property LastUpdateCheck As Date
            Get
                Return CDate(Me("LastUpdateCheck"))
            End Get
            Set(value As Date)
                Me("LastUpdateCheck") = value
            End Set
        End Property
    End Class

    <HideModuleName()>
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings As MySettings
            Get
                Return MySettings.Default
            End Get
        End Property
    End Module
End Namespace
