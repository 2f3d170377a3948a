' Rhino commands that manage G-blocks, which are block definitions or instances carrying a mass, a
' gravity-center point and a name, and that build a weight report from them. Each command first
' sets the thread's UI culture, then prompts through RhinoCommon getters, dialogs or a picker from
' GBlock_Common. G-block data is read through GCenterBlockDataClass (ReadFromGBlockDef for a
' definition, GetGBlockData for an instance) and written back with SetGBlockData. The report
' command fills an NPOI workbook, opened from an xlsx template next to the plug-in assembly, via
' MarineWeightSchedule_Common. It then saves the workbook where the user chooses.
Imports Rhino
Imports Rhino.Commands
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports Rhino.Collections
Imports RhinoWindows
Imports System.Windows.Forms
Imports SelteRenCommons_RH7.SelteRen

Namespace MarineWeightSchedule
'''''''''''''''''''''''''''''''''''''''''''''''''''''''''GBlock related commands and Procedures'''''''''''''''''''''''''''''''''''''''

<System.Runtime.InteropServices.Guid("ce765157-0cf5-4359-ab9a-33b09363d983")>
Public Class TK_Command_Gblock_Select
    Inherits SelteRenCommand
    Protected Overrides ReadOnly Property CommandContextHelpUrl As String
        Get
            Return "https://wiki.selteren.example/doku.php?id=start:plugins:marineweightschedule:mws-usermanual#gblock_select"
        End Get
    End Property

    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return "Gblock_Select"
        End Get
    End Property

    Protected Overrides Function RunTkCommand(doc As RhinoDoc, mode As RunMode) As Result
        ' Setting the thread UI culture from Rhino's language id makes the My.Resources prompts
        ' and messages resolve in Rhino's display language; the same two lines open every command
        ' below.
        Dim languageIdentifier As Integer = ApplicationSettings.AppearanceSettings.LanguageIdentifier
        Threading.Thread.CurrentThread.CurrentUICulture = New Globalization.CultureInfo(languageIdentifier)
        ' Clears the selection without redrawing, so afterwards only instances of the picked
        ' definitions are selected; the single redraw comes at the end.
        doc.Objects.UnselectAll(False)

        ' Nothing means the picker was cancelled. An empty list passes this check, selects nothing
        ' and still returns Success.
        Dim list = GBlock_Common.PickGBLockDefinitionFromList(doc, True)
        If list Is Nothing Then
            Return Commands.Result.Cancel
        End If
        For Each B As InstanceDefinition In list
            ' Argument 0 asks only for top-level references, so instances nested inside other
            ' blocks are not visited.
            For Each instance As InstanceObject In B.GetReferences(0)
                ' Instances placed in layout space are skipped; only model-space ones get
                ' selected.
                If instance.Attributes.Space = ActiveSpace.ModelSpace Then
                    ' Selects persistently with highlight sync, and the last flags ignore grips
                    ' state, layer locking and layer visibility, so instances on locked or hidden
                    ' layers are selected too.
                    instance.Select(True, True, True, True, True, True)
                End If
            Next
        Next
        doc.Views.Redraw()
        Return Commands.Result.Success
    End Function
End Class
'''''''''''''''''''''''''''''''''''''''''''''''''''''''''Rename a GBlock ''''''''''''''''''''''''''''''''''
Public Class Command_GBlock_Rename
    Inherits SelteRenCommand
    Protected Overrides ReadOnly Property CommandContextHelpUrl As String
        Get
            Return "https://wiki.selteren.example/doku.php?id=start:plugins:marineweightschedule:mws-usermanual#gblock_rename"
        End Get
    End Property

    Public Overrides ReadOnly Property EnglishName() As String
        Get
            Return "GBlock_Rename"
        End Get
    End Property

    Protected Overrides Function RunTkCommand(ByVal doc As RhinoDoc, ByVal mode As RunMode) As Result
        Dim languageIdentifier As Integer = ApplicationSettings.AppearanceSettings.LanguageIdentifier
        Threading.Thread.CurrentThread.CurrentUICulture = New Globalization.CultureInfo(languageIdentifier)

        ' Only the first picked definition is renamed, even if the picker returns more.
        Dim list = GBlock_Common.PickGBLockDefinitionFromList(doc, False)
        If list Is Nothing OrElse list.Count = 0 Then
            Return Result.Cancel
        End If
        Dim GData As GCenterBlockDataClass
        ' Nothing comes back for a plain block without G-block data, so such a block fails here.
        ' Because the whole record is read and later written back, mass and center stay as they
        ' were and only Name changes.
        GData = GCenterBlockDataClass.ReadFromGBlockDef(list.Item(0), doc)
        If GData Is Nothing Then
            Return Result.Failure
        End If
        ' The edited text comes back through the last argument straight into GData.Name; a
        ' cancelled dialog writes nothing.
        If Not Rhino.UI.Dialogs.ShowEditBox("GBlock", "Enter the new GBlock's name", GData.Name, False, GData.Name) Then Return Result.Cancel

        'Set the data for pick GBlock Occurences
        GCenterBlockDataClass.SetGBlockData(list.Item(0), GData)
        Return Result.Success
    End Function
End Class

'''''''''''''''''''''''''''''''''''''''''''''''''''''List All GBlock data Command''''''''''''''''''''''''''''''''''''''''''''''''''
<System.Runtime.InteropServices.Guid("128f6238-230c-4943-b0d8-f4579a397b53")>
Public Class TK_Command_GBlock_GetList
    Inherits SelteRenCommand
    Protected Overrides ReadOnly Property CommandContextHelpUrl As String
        Get
            Return "https://wiki.selteren.example/doku.php?id=start:plugins:marineweightschedule:mws-usermanual#gblock_getlist"
        End Get
    End Property

    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return "GBlock_GetList"
        End Get
    End Property

    Protected Overrides Function RunTkCommand(ByVal doc As RhinoDoc, ByVal mode As RunMode) As Result
        Dim languageIdentifier As Integer = ApplicationSettings.AppearanceSettings.LanguageIdentifier
        Threading.Thread.CurrentThread.CurrentUICulture = New Globalization.CultureInfo(languageIdentifier)

        ' Ends as the longest definition name, and at least 1. It serves as the padding width so
        ' the status text after each name lines up in one column.
        Dim Maxlengh As Integer = 1
        For Each InsDef In doc.InstanceDefinitions
            If InsDef.Name.Length > Maxlengh Then
                Maxlengh = InsDef.Name.Length
            End If
        Next
        Rhino.RhinoApp.WriteLine(My.Resources.Gblock_Title_ModelAnalysis)
        Dim Output As String = ""

        ' Every definition in the table is reported, including unused ones and ones without
        ' G-block data.
        For Each insDef In doc.InstanceDefinitions
            Dim blockdata = GCenterBlockDataClass.ReadFromGBlockDef(insDef, doc)
            ' The quotes are added before padding, so the width takes them too.
            Dim blockname As String = FixNameLength("""" & insDef.Name & """", Maxlengh + 2)
            Dim blockoutput As String
            ' A scripted run prints each line to the command line as it is built. An interactive
            ' run prints nothing here and shows all lines in one text dialog at the end.
            If blockdata Is Nothing Then
                blockoutput = $"{blockname}  {My.Resources.Gblock_Str_IsNotAGBlock}" 'is  not  a GBlock 
                If mode = RunMode.Scripted Then Rhino.RhinoApp.WriteLine(blockoutput)
            Else
                blockoutput = $"{blockname}  {My.Resources.Gblock_Str_IsAGBlock}      {My.Resources.STD_Mass}={blockdata.MassWithUnit}   {My.Resources.Gblock_Str_GBlockName}: ""{blockdata.Name}"""
                If mode = RunMode.Scripted Then Rhino.RhinoApp.WriteLine(blockoutput)
            End If
            Output &= blockoutput & vbNewLine
        Next
        If mode = RunMode.Interactive Then
            Rhino.UI.Dialogs.ShowTextDialog(Output, My.Resources.Gblock_Title_ModelAnalysis)
        End If
        Return Result.Success
    End Function
    ''' <summary>
    ''' Right-pads name with spaces up to MaxLength characters to make a fixed-width column.
    ''' </summary>
    Private Function FixNameLength(name As String, MaxLength As Integer) As String
        If name.Length < MaxLength Then
            Dim FixedName As String = name
            ' Pads with one space per missing character. For example, a quoted name of 6
            ' characters with MaxLength 10 loops i = 7 to 10, which adds 4 spaces for 10
            ' characters in all. Names at or over MaxLength come back unchanged.
            For i = name.Length + 1 To MaxLength
                FixedName = FixedName & " "
            Next
            Return FixedName
        Else
            Return name
        End If

    End Function
End Class

'''''''''''''''''''''''''''''''''''''''''''''''''''''''''Add/Modify GBlock related information to selec Block''''''''''''''''''''''''''''''''''

<System.Runtime.InteropServices.Guid("ba9c717b-6075-404c-942b-3f210566b10e")>
Public Class TK_Command_GBlock_SetData
    Inherits SelteRenCommand

    Protected Overrides ReadOnly Property CommandContextHelpUrl As String
        Get
            Return "https://wiki.selteren.example/doku.php?id=start:plugins:marineweightschedule:mws-usermanual#gblock_setdata"
        End Get
    End Property

    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return "GBlock_SetData"
        End Get
    End Property

    Protected Overrides Function RunTkCommand(ByVal doc As RhinoDoc, ByVal mode As RunMode) As Result
        Dim languageIdentifier As Integer = ApplicationSettings.AppearanceSettings.LanguageIdentifier
        Threading.Thread.CurrentThread.CurrentUICulture = New Globalization.CultureInfo(languageIdentifier)

        Dim go As New GetInstanceRef   'This class make it easier to pick block instance
        go.SetCommandPrompt(My.Resources.Gblock_Str_SelectABlockInst)
        ' Lets an instance that is already selected be used without a new pick, and ignores
        ' preselected objects the getter would not accept.
        go.EnablePreSelect(True, True)
        go.Get()
        ' Cancelling the pick ends the command with Result.Nothing, not Cancel.
        If go.CommandResult() <> Result.Success Then
            Return Result.Nothing
        End If
        If go.Object(0) Is Nothing Then Return Result.Failure
        Dim InstanceObj = go.Object(0).Object

        Dim GBlockCenter As New Point3d
        Dim Mass As Double = 0.0
        Dim GBlockName = ""
        Dim tempGBlockData As New GCenterBlockDataClass 'This class contain the GBlock data
        Dim gPt1 As New Point3d
        ' When the instance already carries data, tempGBlockData and gPt1 are filled and become
        ' the defaults for the prompts below. Otherwise the center stays at the origin and the
        ' mass stays 0.
        Dim HasExistingData As Boolean = GCenterBlockDataClass.GetGBlockData(InstanceObj, tempGBlockData, gPt1)

        If HasExistingData Then
            GBlockCenter = gPt1
            Mass = tempGBlockData.Mass
            GBlockName = tempGBlockData.Name
        Else
            ' A new G-block defaults its name to the block definition name. If the geometry is not
            ' an instance reference or the lookup fails, the exception is swallowed and the name
            ' stays empty.
            Try
                Dim instanceg = TryCast(InstanceObj.Geometry, InstanceReferenceGeometry)
                GBlockName = doc.InstanceDefinitions.Find(instanceg.ParentIdefId, True).Name
            Catch ex As Exception
            End Try
        End If
        Dim rc As Rhino.Commands.Result

        'Update the GBlock related identity  information start
        rc = RhinoGet.GetPoint(My.Resources.Gblock_Str_SelectBlockGravityCenter, True, GBlockCenter) ' Select the gravity center point of the GBlock
        ' Any result other than Success from the point prompt, including a plain cancel, ends the
        ' command as Failure.
        If rc <> Result.Success Then Return Result.Failure

        ' Enter is accepted as keeping the shown mass only when the instance already had data; a
        ' new G-block must get a typed value.
        rc = RhinoGet.GetNumber(My.Resources.Gblock_Str_BlockMass & " (kg)", HasExistingData, Mass) ' The mass of the selected GBlock
        If rc <> Result.Success Then Return Result.Failure

        ' A scripted run reads the name from the command line so a script can supply it. An
        ' interactive run uses a dialog. Cancelling either writes nothing.
        If mode = RunMode.Scripted Then ' RunMode is invoked in script call
            rc = RhinoGet.GetString(My.Resources.Gblock_Str_GBlockName, True, GBlockName) ' Name of the selcted GBlock
        ElseIf Not Rhino.UI.Dialogs.ShowEditBox(My.Resources.STD_Name, My.Resources.Gblock_Str_GBlockName, GBlockName, False, GBlockName) Then
            rc = Result.Cancel
        End If
        ' Nothing is written unless all three inputs succeed, so cancelling at any prompt leaves
        ' the instance's data unchanged.
        If rc <> Result.Success Then Return Result.Cancel
        'END of Update the GBlock related information

        'Set the data for pick GBlock Occurences
        GCenterBlockDataClass.SetGBlockData(InstanceObj, Mass, GBlockCenter, GBlockName)
        Return Result.Success
    End Function
End Class

'''''''''''''''''''''''''''''''''''Select next block that has a missing data ''''''''''''''''''''''''''''

<System.Runtime.InteropServices.Guid("b8298887-85d8-4a30-b0b1-3031f021c304")>
Public Class TK_Command_GBlock_SelectNextMissingData
    Inherits SelteRenCommand
    Protected Overrides ReadOnly Property CommandContextHelpUrl As String
        Get
            Return "https://wiki.selteren.example/doku.php?id=start:plugins:marineweightschedule:mws-usermanual#gblock_selectnextmissingdata"
        End Get
    End Property

    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return "GBlock_SelectNextMissingData"
        End Get
    End Property

    Protected Overrides Function RunTkCommand(ByVal doc As RhinoDoc, ByVal mode As RunMode) As Result
        Dim languageIdentifier As Integer = ApplicationSettings.AppearanceSettings.LanguageIdentifier
        Threading.Thread.CurrentThread.CurrentUICulture = New Globalization.CultureInfo(languageIdentifier)

        Dim Instanceobjectlist As New List(Of InstanceObject)
        For Each InsDef In Rhino.RhinoDoc.ActiveDoc.InstanceDefinitions
            ' Definitions with no references are skipped before their instances are examined.
            If InsDef.InUse(0) Then
                For Each instance In InsDef.GetReferences(0)
                    ' Hidden instances and instances in layout space are never offered, even when
                    ' they lack data.
                    If instance.Attributes.Space = ActiveSpace.ModelSpace AndAlso
                           instance.Visible Then
                        Dim bData As GCenterBlockDataClass = Nothing
                        Dim bgrpt As Point3d = Nothing
                        Dim HasData As Boolean = GCenterBlockDataClass.GetGBlockData(instance, bData, bgrpt)
                        ' Exit For stops at the first instance without data, so the list holds at
                        ' most one candidate per definition.
                        If Not HasData Then
                            Instanceobjectlist.Add(instance)
                            Exit For
                        End If
                    End If
                Next
            End If
        Next
        If Instanceobjectlist.Count = 0 Then
            Rhino.RhinoApp.WriteLine(My.Resources.Gblock_Str_ModelEveryGBlocValid)
            Return Result.Success
        End If
        ' The position is stored in the plug-in settings, so each run advances to the next
        ' candidate. For example, with a stored 0 and 3 candidates, the runs select index 1, then
        ' 2, then 0. With a single candidate the wrap gives 0 every time. A stored index left over
        ' from a longer list also wraps to 0.
        Dim iIndex As Integer = PlugIn.Settings.GetInteger("Ext_GBlock_MissingIndex", 0)
        iIndex = iIndex + 1
        If iIndex > Instanceobjectlist.Count - 1 Then iIndex = 0
        PlugIn.Settings.SetInteger("Ext_GBlock_MissingIndex", iIndex)
        Dim ins = Instanceobjectlist(iIndex)
        doc.Objects.UnselectAll(False)
        ' Selects the instance and syncs its highlight; no other arguments are passed, so the
        ' object's own selectability rules apply.
        ins.Select(True, True)
        ' Frames the chosen instance by zooming the active viewport to its quick, not exact,
        ' bounding box.
        doc.Views.ActiveView.ActiveViewport.ZoomBoundingBox(ins.Geometry.GetBoundingBox(False))
        Return Result.Success
    End Function
End Class

''''''''''''''''''''''''''''''''''''' Weight Estimate Report'''''''''''''''''''''''''''''''''''''''''''''''''''''
Public Class TK_Command_ProjectWeightReport
    Inherits SelteRenCommand

    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return "ProjectWeightReport"
        End Get
    End Property
    Protected Overrides ReadOnly Property CommandContextHelpUrl As String
        Get
            Return "https://wiki.selteren.example/doku.php?id=start:plugins:marineweightschedule:mws-usermanual#projectweightreport"
        End Get
    End Property

    Protected Overrides Function RunTkCommand(doc As RhinoDoc, mode As RunMode) As Result
        ' The template is looked for in the folder that holds the plug-in assembly.
        Dim TemplateFilePathName = IO.Path.Combine(My.Computer.FileSystem.GetFileInfo(PlugIn.Assembly.Location).DirectoryName, "PWE_Model.xlsx")
        Dim workbook As NPOI.SS.UserModel.IWorkbook
        Try
            ' Open file: template
            Using fs = New IO.FileStream(TemplateFilePathName, IO.FileMode.Open, IO.FileAccess.Read)
                workbook = New NPOI.XSSF.UserModel.XSSFWorkbook(fs)
            End Using
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "MSW-Error")
            workbook = New NPOI.XSSF.UserModel.XSSFWorkbook
        End Try

        ' Obtain axis Length value
        Dim axislength As Double = 1
        If mode = RunMode.Scripted Then
            RhinoGet.GetNumber("AxisLengthInMeters", True, axislength)
        End If

        ' Make weight report 
        Dim GeometryWithObjIDlist As List(Of MarineWeightSchedule_Common.GeometryWithObjID) = Nothing
        ' Any result other than Success stops the command before the save dialog is shown, and
        ' nothing is written.
        Dim rc As Result = MarineWeightSchedule_Common.WeigthEstimateReportToWorkBook2(workbook, doc, BoundingBox.Unset, axislength, "", GeometryWithObjIDlist)
        If rc <> Result.Success Then Return Result.Failure

        'Recalculate the formulas
        For Each sheet As NPOI.SS.UserModel.ISheet In workbook
            sheet.ForceFormulaRecalculation = True
        Next

        'Save the created excel sheet
        Dim saveFileDialog1 As New SaveFileDialog With {
            .Filter = "Excel file (*.xlsx)|*.xlsx",
            .FilterIndex = 0,
            .RestoreDirectory = True,
            .AddExtension = True,
            .DefaultExt = ".xlsx"
        }
        ' The default file name comes from the worksession file when there is one, otherwise from
        ' the document name. For example, "Hull.3dm" becomes "hull_WeightEstimate.xlsx", since the
        ' name is lower-cased before the extension is replaced, and a worksession "Ship.rws"
        ' becomes "ship_WeightEstimate.xlsx".
        If String.IsNullOrEmpty(doc.Worksession.FileName) Then

            If Not String.IsNullOrEmpty(doc.Name) Then
                saveFileDialog1.FileName = doc.Name.ToLower.Replace(".3dm", "_WeightEstimate.xlsx")
            End If
            If Not String.IsNullOrEmpty(doc.Path) Then
                saveFileDialog1.InitialDirectory = My.Computer.FileSystem.GetFileInfo(doc.Path).DirectoryName
            End If
        Else
            saveFileDialog1.FileName = My.Computer.FileSystem.GetFileInfo(doc.Worksession.FileName).Name.ToLower.Replace(".rws", "_WeightEstimate.xlsx")
            saveFileDialog1.InitialDirectory = My.Computer.FileSystem.GetFileInfo(doc.Worksession.FileName).DirectoryName
        End If
        ' The dialog is parented to Rhino's main window so it stays modal over Rhino.
        If saveFileDialog1.ShowDialog(RhinoWinApp.MainWindow) = DialogResult.OK Then
            ' Export the new workbook to a new file
            Try
                Using fs = New IO.FileStream(saveFileDialog1.FileName, IO.FileMode.Create, IO.FileAccess.Write)
                    workbook.Write(fs)
                End Using
                ' Opens the saved file with the program associated with .xlsx. An error here is
                ' reported as Failure even though the file has already been written.
                System.Diagnostics.Process.Start(saveFileDialog1.FileName)

            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "MSW-Error")
                Return Result.Failure
            End Try
            Return Result.Success
        End If
        ' Dismissing the save dialog discards the built workbook and returns Cancel.
        Return Result.Cancel
    End Function
End Class

End Namespace
