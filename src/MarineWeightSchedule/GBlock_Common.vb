' Lets the user choose block definitions that carry center-of-gravity data by their stored names.
' Names are collected from every readable definition and shown in a multi-select or single-select
' list. The chosen names are then matched back to definitions. Nothing is returned when no
' definition has data, the dialog is cancelled, or nothing matches.
Imports SelteRenCommons_RH7.SelteRen

Namespace MarineWeightSchedule
Public Class GBlock_Common
    Public Shared Function PickGBLockDefinitionFromList(ByVal doc As Rhino.RhinoDoc, Optional ByVal Multiple As Boolean = True) As List(Of Rhino.DocObjects.InstanceDefinition)

        Dim defNamesAll As New List(Of String)()
        For Each idef As Rhino.DocObjects.InstanceDefinition In doc.InstanceDefinitions
            Dim bloc As GCenterBlockDataClass = GCenterBlockDataClass.ReadFromGBlockDef(idef, doc)
            If bloc IsNot Nothing Then
                defNamesAll.Add(bloc.Name)
            End If
        Next

        ' Returns before any dialog opens when no definition in the document has readable block
        ' data.
        If defNamesAll.Count = 0 Then
            Return Nothing
        End If


        Dim defNames As String() = Nothing
        If Multiple Then

            defNames = Rhino.UI.Dialogs.ShowMultiListBox("GBlock", My.Resources.Gblock_Str_SelectGBlockInList, defNamesAll, Nothing)
        Else
            ' The single choice is wrapped in a one-element array so both modes share the matching
            ' loop below.
            defNames = {CStr(Rhino.UI.Dialogs.ShowListBox("GBlock", My.Resources.Gblock_Str_SelectOneGBlockInList, defNamesAll))}
        End If

        If defNames Is Nothing Then
            Return Nothing
        End If

        Dim output As New List(Of Rhino.DocObjects.InstanceDefinition)

        ' Matching uses the stored data name, not the definition name. Definitions that share a
        ' data name are all returned, in the order of the selected names.
        For Each gblockName As String In defNames
            For Each idef As Rhino.DocObjects.InstanceDefinition In doc.InstanceDefinitions
                Dim bloc As GCenterBlockDataClass = GCenterBlockDataClass.ReadFromGBlockDef(idef, doc)
                If bloc IsNot Nothing Then
                    If bloc.Name = gblockName Then


                        output.Add(idef)
                    End If
                End If
            Next

        Next


        ' An empty result is turned into Nothing, so callers only need to check for Nothing.
        If output.Count > 0 Then

            Return output
        Else
            Return Nothing
        End If


    End Function
End Class
End Namespace
