' Prints the center-of-gravity data stored on one selected block instance, as name, mass with unit
' and point, then prints the grouped center of gravity computed from that instance's block
' definition. The thread's UI culture is first set from Rhino's language setting so the resource
' strings appear in that language.
Imports System
Imports System.Globalization
Imports System.Threading
Imports SelteRenCommons_RH7.SelteRen

Namespace Ext_BlocMassesUtilities
<System.Runtime.InteropServices.Guid("365b2eee-3415-4053-b7cc-15df0d563ea2")> _
Public Class TK_Command_GBlock_ReadData
    Inherits SelteRenCommand

    Protected Overrides ReadOnly Property CommandContextHelpUrl As String
        Get
            Return "https://docs.example/doku.php?id=start:plugins:marineweightschedule:mws-usermanual#gblock_readdata"
        End Get
    End Property
    ' The name of the command as it will appear on the Rhino command line.
    ' The command name can contain any character except: space, quote, number sign, and question
    ' mark. If you want a localized command name, then override the Rhino command LocalName property.

    Public Overrides ReadOnly Property EnglishName() As String
        Get

            Return "GBlock_ReadData"
        End Get
    End Property


    Protected Overrides Function RunTkCommand(doc As Rhino.RhinoDoc, mode As Rhino.Commands.RunMode) As Rhino.Commands.Result
        Dim languageIdentifier As Integer = Rhino.ApplicationSettings.AppearanceSettings.LanguageIdentifier

        ' Only the UI culture changes. Number formatting in the printed text still follows the
        ' thread's current culture.
        Thread.CurrentThread.CurrentUICulture = New CultureInfo(languageIdentifier)
        Dim go = New GetInstanceRef()


        go.SetCommandPrompt(My.Resources.Gblock_Str_SelectABlockInst)

        ' Block instances selected before the command starts are accepted.
        go.EnablePreSelect(True, True)
        go.[Get]()
        If Not go.CommandResult() = Rhino.Commands.Result.Success Then
            Return Rhino.Commands.Result.[Nothing]
        End If
        If go.[Object](0) Is Nothing Then
            Return Rhino.Commands.Result.Failure
        End If
        Dim rhobj = go.[Object](0).Object
        Dim data As GCenterBlockDataClass = Nothing
        Dim pt As New Rhino.Geometry.Point3d()
        ' GetGBlockData fills data and pt through its arguments. It returns False when the
        ' instance carries no such data, which prints a message and ends the command with Failure
        ' before the grouped calculation runs.
        If GCenterBlockDataClass.GetGBlockData(rhobj, data, pt) Then
            Rhino.RhinoApp.WriteLine(data.Name & ": " & data.MassWithUnit & "  (" & Pt3DToStr(pt) & ")")
        Else
            Rhino.RhinoApp.WriteLine(My.Resources.Gblock_Str_MissingGCenterData)
            Return Rhino.Commands.Result.Failure
        End If
        ' Only the GCenter of the grouped result is used, computed with an unset bounding box and
        ' -1.
        Dim ptG = GCenterBlockDataClass.GetGblockDefinitionGroupedData2(CType(rhobj.Geometry, Rhino.Geometry.InstanceReferenceGeometry), Rhino.Geometry.BoundingBox.Unset, -1).GCenter
        Rhino.RhinoApp.WriteLine(My.Resources.Gblock_Str_GroupGLocation & ": " & Pt3DToStr(ptG))
        Return Rhino.Commands.Result.Success
    End Function

    Private Function Pt3DToStr(ByVal obj As Rhino.Geometry.Point3d) As String
        ' Each coordinate is rounded to three decimals; e.g. (1.23456, 0, -2.5) prints as
        ' "1.235,0,-2.5".
        Return Math.Round(obj.X, 3) & "," & Math.Round(obj.Y, 3) & "," & Math.Round(obj.Z, 3)
    End Function
End Class
End Namespace
