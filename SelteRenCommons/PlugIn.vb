Imports Rhino.PlugIns
Imports SelteRenCommons_License.SelteRen

Namespace SelteRenCommons_RH7.SelteRen
    ''' <summary>
    ''' Base of the maker's plug-ins: the licence settings, and OnLoad that validates the licence
    ''' after the plug-in has filled them.
    ''' </summary>
    Public MustInherit Class Selteren_PluginAbstractClass
        Inherits PlugIn

        Public Property Settings_ActivationEmail As String = ""
        Public Property Settings_ProductKey As String = ""
        Public Property Settings_EncryptedOfflineLicense As String = ""
        Public Property Settings_LastUpdateCheck As Date

        Public MustOverride ReadOnly Property ProductCommercialName As String
        Public MustOverride ReadOnly Property Logo As System.Drawing.Icon
        Public MustOverride ReadOnly Property ChangelogFileName As String

        ''' <summary>True only when the last validation confirmed the licence.</summary>
        Public ReadOnly Property LicenseIsValid As Boolean
        ''' <summary>What the last validation said.</summary>
        Public ReadOnly Property LicenseMessage As String = ""

        Public ReadOnly Property LicenseState As String
            Get
                Return If(LicenseIsValid, "Licence: valid", "Licence: not valid. " & LicenseMessage)
            End Get
        End Property

        Protected Overridable Sub OnLoadBeforeLicenseValidation()
        End Sub

        Protected Overrides Function OnLoad(ByRef errorMessage As String) As LoadReturnCode
            OnLoadBeforeLicenseValidation()
            ValidateLicense()
            Return LoadReturnCode.Success
        End Function

        Public Function ValidateLicense() As Boolean
            _LicenseIsValid = SelteRen_License.Validate(ProductCommercialName, Settings_ActivationEmail, Settings_ProductKey, Settings_EncryptedOfflineLicense, _LicenseMessage)
            Return _LicenseIsValid
        End Function
    End Class
End Namespace
