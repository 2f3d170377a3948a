' Registers the plugin's MWS_License and MWS_About commands as thin subclasses of shared
' templates, each supplying its command name, with About also handing over this assembly's
' information.
Imports Rhino
Imports Rhino.Commands
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports System.Windows.Forms
Imports SelteRenCommons_RH7.SelteRen

Namespace MarineWeightSchedule
Public Class Command_MWS_License
    Inherits SelteRenCommons_RH7.SelteRen.SelteRen_Command_Template_License

    Public Overrides ReadOnly Property EnglishName() As String
        Get
            Return "MWS_License"
        End Get
    End Property

End Class

Public Class Command_MWS_About
    Inherits SelteRenCommons_RH7.SelteRen.SelteRen_Command_Template_About

    Public Overrides ReadOnly Property EnglishName() As String
        Get
            Return "MWS_About"
        End Get
    End Property


    Protected Overrides ReadOnly Property MyApplicationInfo As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        Get
            ' My.Application.Info describes this plugin's own assembly, not the library that holds
            ' the template.
            Return My.Application.Info
        End Get
    End Property

End Class
End Namespace
