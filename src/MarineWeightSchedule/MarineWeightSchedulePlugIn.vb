' Plugin class that exposes the most recently constructed instance through a shared property.
' Before license validation it fills empty license and update settings from application settings.
' It also supplies the product name, logo icon and changelog file name to its base class.
Imports SelteRenCommons_RH7.SelteRen

Namespace MarineWeightSchedule
Public Class MarineWeightSchedulePlugIn
    Inherits Selteren_PluginAbstractClass


    ' Returns the instance of the PlugIn
    Private Shared _instance As MarineWeightSchedulePlugIn
    Public Sub New()
        ' Each construction overwrites the shared reference, so Instance returns Nothing until the
        ' constructor has run.
        _instance = Me
    End Sub

    Public Overloads Shared ReadOnly Property Instance() As MarineWeightSchedulePlugIn
        Get
            Return _instance
        End Get
    End Property

    Protected Overrides Sub OnLoadBeforeLicenseValidation()
        ' Each value is copied from application settings only when still empty or at its default,
        ' so values already set are not overwritten.
        If String.IsNullOrEmpty(Settings_ActivationEmail) Then
            Settings_ActivationEmail = My.Settings.ActivationEmail
        End If
        If Settings_LastUpdateCheck = Nothing Then
            Settings_LastUpdateCheck = My.Settings.LastUpdateCheck
        End If
        If String.IsNullOrEmpty(Settings_ProductKey) Then
            Settings_ProductKey = My.Settings.ProductKey
        End If
        If String.IsNullOrEmpty(Settings_EncryptedOfflineLicense) Then
            Settings_EncryptedOfflineLicense = My.Settings.EncryptedOfflineLicense
        End If
    End Sub

    Public Overrides ReadOnly Property ProductCommercialName() As String
        Get
            Return "Marine Weigth Schedule 1.x"
        End Get
    End Property

    Public Overrides ReadOnly Property Logo() As System.Drawing.Icon
        Get
            Return My.Resources.Logo_Plugin_Report
        End Get
    End Property

    Public Overrides ReadOnly Property ChangelogFileName() As String
        Get
            Return "MarineWeightSchedule-ChangeLog.txt"
        End Get
    End Property

End Class
End Namespace
