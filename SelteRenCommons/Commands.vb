Imports Rhino
Imports Rhino.Commands
Imports Rhino.DocObjects
Imports Rhino.Input

Namespace SelteRenCommons_RH7.SelteRen
    ''' <summary>Base of the licensed commands: RunTkCommand runs only while the plug-in's licence is valid.</summary>
    Public MustInherit Class SelteRenCommand
        Inherits Command

        ''' <summary>
        ''' Derived commands put their work here instead of in RunCommand, which calls it only when
        ''' the owning plug-in reports a valid licence.
        ''' </summary>
        Protected MustOverride Function RunTkCommand(doc As RhinoDoc, mode As RunMode) As Result

        ''' <summary>
        ''' TryCast means a command whose plug-in does not derive from Selteren_PluginAbstractClass
        ''' is refused like an unlicensed one instead of throwing. LicenseIsValid is not recomputed
        ''' here: it holds the outcome of the last ValidateLicense call, made at load or by the
        ''' licence command.
        ''' </summary>
        Protected Overrides Function RunCommand(doc As RhinoDoc, mode As RunMode) As Result
            Dim owner = TryCast(PlugIn, Selteren_PluginAbstractClass)
            If owner Is Nothing OrElse Not owner.LicenseIsValid Then
                RhinoApp.WriteLine(EnglishName & ": no valid licence. Activate it with the plug-in's licence command, giving your activation e-mail and product key.")
                Return Result.Failure
            End If
            Return RunTkCommand(doc, mode)
        End Function
    End Class

    ''' <summary>Shows the licence state, takes the activation e-mail and product key, and validates again. Runs without a licence.</summary>
    Public MustInherit Class SelteRen_Command_Template_License
        Inherits Command

        Protected Overrides Function RunCommand(doc As RhinoDoc, mode As RunMode) As Result
            ' CType throws InvalidCastException when the owning plug-in does not derive from
            ' Selteren_PluginAbstractClass, unlike the TryCast in SelteRenCommand.
            Dim owner = CType(PlugIn, Selteren_PluginAbstractClass)
            RhinoApp.WriteLine(owner.ProductCommercialName & " - " & owner.LicenseState)
            ' The stored values are offered as defaults, so accepting a prompt unchanged keeps the
            ' current e-mail or key.
            Dim email = owner.Settings_ActivationEmail, key = owner.Settings_ProductKey
            ' Scripted runs read both values from the command line so that scripts can supply
            ' them; interactive runs use two edit boxes. Cancelling either prompt returns before
            ' the settings change.
            If mode = RunMode.Scripted Then
                If RhinoGet.GetString("Activation e-mail", True, email) <> Result.Success Then Return Result.Cancel
                If RhinoGet.GetString("Product key", True, key) <> Result.Success Then Return Result.Cancel
            Else
                If Not Rhino.UI.Dialogs.ShowEditBox("Licence", "Activation e-mail", email, False, email) Then Return Result.Cancel
                If Not Rhino.UI.Dialogs.ShowEditBox("Licence", "Product key", key, False, key) Then Return Result.Cancel
            End If
            ' The new values stay on the plug-in even when the validation below fails.
            owner.Settings_ActivationEmail = email
            owner.Settings_ProductKey = key
            ' ValidateLicense replaces LicenseIsValid and LicenseMessage, and LicenseState is
            ' built from those two values.
            owner.ValidateLicense()
            RhinoApp.WriteLine(owner.LicenseState)
            Return If(owner.LicenseIsValid, Result.Success, Result.Failure)
        End Function
    End Class

    ''' <summary>Shows the product, the assembly's title, version and copyright, and the licence state. Runs without a licence.</summary>
    Public MustInherit Class SelteRen_Command_Template_About
        Inherits Command

        ''' <summary>
        ''' My.Application.Info describes the assembly this class is compiled into, so a derived
        ''' command overrides this property to report its own assembly instead.
        ''' </summary>
        Protected Overridable ReadOnly Property MyApplicationInfo As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
            Get
                Return My.Application.Info
            End Get
        End Property

        Protected Overrides Function RunCommand(doc As RhinoDoc, mode As RunMode) As Result
            Dim owner = CType(PlugIn, Selteren_PluginAbstractClass)
            RhinoApp.WriteLine(owner.ProductCommercialName)
            RhinoApp.WriteLine(MyApplicationInfo.Title & " " & MyApplicationInfo.Version.ToString())
            RhinoApp.WriteLine(MyApplicationInfo.Copyright)
            RhinoApp.WriteLine(owner.LicenseState)
            Return Result.Success
        End Function
    End Class

    ''' <summary>Picks one block instance.</summary>
    Public Class GetInstanceRef
        Inherits Rhino.Input.Custom.GetObject
        Public Sub New()
            ' Restricting the filter to instance references means only block instances can be
            ' picked. How many are picked depends on the Get call the caller makes.
            GeometryFilter = ObjectType.InstanceReference
        End Sub
    End Class
End Namespace
