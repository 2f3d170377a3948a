' Splits the model along X into consecutive slabs at user-given X values and writes a
' weight-estimate report for each slab, then for the whole model, into one Excel workbook. The
' workbook starts from a template next to the plugin assembly; if it can't be read, a blank
' workbook is used. Each section report returns the pieces it measured, and their source object
' IDs are collected so visible objects that no section took can be printed as missing. Pieces can
' also be drawn on per-section child layers. The workbook is then saved through a save dialog and
' opened.
Imports Rhino
Imports Rhino.Commands
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports Rhino.Collections

Imports System
Imports System.Collections.Generic
Imports Rhino.Input
Imports Rhino.Input.Custom

Public Class Command_ProjectWeightReportByHullSection
    Inherits SelteRenCommons_RH7.SelteRen.SelteRenCommand

    Public Overrides ReadOnly Property EnglishName() As String
        Get
            Return "ProjectWeightReportByHullSection"
        End Get
    End Property

    Protected Overrides ReadOnly Property CommandContextHelpUrl() As String
        Get
            Return "https://docs.example/doku.php?id=start:plugins:marineweightschedule:mws-usermanual#projectweightreportbyhullsection"
        End Get
    End Property

    Protected Overrides Function RunTkCommand(ByVal doc As Rhino.RhinoDoc, mode As Rhino.Commands.RunMode) As Rhino.Commands.Result

        ' The axis length defaults to 1 and is only asked for when run interactively, so scripted
        ' runs keep 1; it is passed to every report call.
        Dim AxisLengthInMeters As Double = 1
        If mode = RunMode.Interactive Then
            RhinoGet.GetNumber("AxisLengthInMeters", True, AxisLengthInMeters)
        End If

        ' Off by default, and also off in scripted runs, so no layers or objects are added unless
        ' the user chooses Yes.
        Dim DrawSplittedGeometries As Boolean = False
        If mode = RunMode.Interactive Then
            RhinoGet.GetBool("DrawSplittedGeometries", True, "No", "Yes", DrawSplittedGeometries)
        End If

        Dim alreadyDisplayedVisibleGeometryIDs As New List(Of Guid)


        'Pick splitting locations, on X - Axis
        Dim XSplits As New List(Of Double)

        ' Points contribute only their X; typed numbers are taken as X values directly. Values are
        ' kept in entry order and are not sorted. The loop ends at the first non-success command
        ' result.
        Dim gPt As New Rhino.Input.Custom.GetPoint()
        gPt.SetCommandPrompt("Pick the splitting locations, or enter the x values")
        gPt.AcceptNothing(False)
        gPt.AcceptNumber(True, True)
        Do
            gPt.[Get]()
            If gPt.CommandResult() <> Rhino.Commands.Result.Success Then
                Exit Do
            End If
            If gPt.Result() = Rhino.Input.GetResult.Number Then
                XSplits.Add(gPt.Number)
            ElseIf gPt.Result() = Rhino.Input.GetResult.Point Then
                XSplits.Add(gPt.Point.X)
            End If
        Loop
        ' Two values are needed to bound one slab, so fewer ends the command with no report.
        If XSplits.Count < 2 Then
            Return Rhino.Commands.Result.[Nothing]
        End If

        Rhino.RhinoApp.WriteLine("Sections splitting x location: " & String.Join(",", XSplits))

        Dim RPBoxes As New List(Of BoundingBox)
        ' Each adjacent pair of values makes one box spanning ±99999 in Y and Z; e.g. splits 0,
        ' 10, 25 give two boxes, X 0–10 and X 10–25, so N values give N−1 sections.
        For i As Integer = 0 To XSplits.Count - 2
            RPBoxes.Add(New BoundingBox(XSplits(i), -99999, -99999,
                                        XSplits(i + 1), 99999, 99999))
        Next

        ' The template is looked up as PWE_Model.xlsx in the folder of the plugin assembly.
        Dim WorkBookModelFilePath As String = IO.Path.Combine(My.Computer.FileSystem.GetFileInfo(Me.PlugIn.Assembly.Location).DirectoryName, "PWE_Model.xlsx")
        Dim workbook As NPOI.SS.UserModel.IWorkbook
        Try

            Using file = New IO.FileStream(WorkBookModelFilePath, IO.FileMode.Open, IO.FileAccess.Read)
                workbook = New NPOI.XSSF.UserModel.XSSFWorkbook(file)
            End Using
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "MSW-Error")
            workbook = New NPOI.XSSF.UserModel.XSSFWorkbook()
        End Try


        ' The parent layer exists only when drawing. It is reused by name or created in blue, then
        ' hidden, and its child layers are deleted so section layers from an earlier run don't
        ' pile up.
        Dim LayerPOV As Layer = If(DrawSplittedGeometries,
        If(doc.Layers.FindName(EnglishName), doc.Layers(doc.Layers.Add(EnglishName, System.Drawing.Color.Blue))),
        Nothing)
        If LayerPOV IsNot Nothing Then
            LayerPOV.IsVisible = False
        End If
        If LayerPOV IsNot Nothing AndAlso LayerPOV.GetChildren IsNot Nothing Then
            For Each l In LayerPOV.GetChildren()
                doc.Layers.Delete(l, True)
            Next
        End If

        Dim step_ As Integer = 0


        For Each mb In RPBoxes
            step_ += 1
            ' Sections are numbered from 1 with three digits, e.g. the second box gives "S002",
            ' and "S002_" is passed as the prefix for that section's report.
            Dim sectionString As String = "S" & (step_).ToString("000")

            Dim listOfGeometry As New List(Of MarineWeightSchedule.MarineWeightSchedule_Common.GeometryWithObjID)

            ' The report call fills listOfGeometry with the pieces found inside this box. Any
            ' failure aborts the whole command, with nothing saved.
            Dim res As Rhino.Commands.Result = MarineWeightSchedule.MarineWeightSchedule_Common.WeigthEstimateReportToWorkBook2(workbook, doc, mb, AxisLengthInMeters, sectionString & "_", listOfGeometry)

            If res <> Rhino.Commands.Result.Success Then
                Return Rhino.Commands.Result.Failure
            End If
            ' Source object IDs are recorded so the pass below can list visible objects outside
            ' every section.
            alreadyDisplayedVisibleGeometryIDs.AddRange(listOfGeometry.Select(Function(g) g.ID))

            If DrawSplittedGeometries Then

                ' Each section gets its own blue child layer named after the section, and the
                ' returned pieces are added to it as new objects.
                Dim layerForSplit As New Rhino.DocObjects.Layer
                layerForSplit.Name = sectionString
                layerForSplit.ParentLayerId = LayerPOV.Id
                layerForSplit.Color = System.Drawing.Color.Blue

                Dim att As Rhino.DocObjects.ObjectAttributes = doc.CreateDefaultAttributes
                att.LayerIndex = doc.Layers.Add(layerForSplit)
                For Each obj As MarineWeightSchedule.MarineWeightSchedule_Common.GeometryWithObjID In listOfGeometry
                    doc.Objects.Add(obj.geometry, att)
                Next


            End If

        Next

        ' Any object that is visible, sits on a visible layer, and whose ID was not returned by
        ' any section is listed as missing. Layers with no name and an empty full path are
        ' skipped.
        Dim visibleGeometryNotPartOfAnySection As New List(Of Guid)

        For Each l In doc.Layers
            If l.IsVisible Then

                If l.Name Is Nothing AndAlso String.IsNullOrEmpty(l.FullPath) Then
                Else
                    Dim objs As RhinoObject() = doc.Objects.FindByLayer(l)
                    For Each obj In objs
                        If obj.Visible Then

                            If Not alreadyDisplayedVisibleGeometryIDs.Contains(obj.Id) Then

                                visibleGeometryNotPartOfAnySection.Add(obj.Id)
                            End If
                        End If
                    Next

                End If
            End If
        Next
        If visibleGeometryNotPartOfAnySection.Count > 0 Then
            Rhino.RhinoApp.WriteLine(vbCrLf & "Project Weight Estimate: ERROR - missing objects:" & vbCrLf & String.Join(vbCrLf, visibleGeometryNotPartOfAnySection) & vbCrLf)
        End If
        'Whole ship

        Dim res2 As Rhino.Commands.Result = MarineWeightSchedule.MarineWeightSchedule_Common.WeigthEstimateReportToWorkBook2(workbook, doc, Rhino.Geometry.BoundingBox.Unset, AxisLengthInMeters, "", Nothing)
        If res2 <> Rhino.Commands.Result.Success Then
            Return Rhino.Commands.Result.Failure
        End If

        For Each Sheet In workbook
            ' This flag makes the template's formulas recompute when the saved file is opened, so
            ' totals reflect the newly written values.
            Sheet.ForceFormulaRecalculation = True
        Next

        Dim dlgSave As New System.Windows.Forms.SaveFileDialog()
        dlgSave.Filter = "Excel file (*.xlsx)|*.xlsx"
        dlgSave.FilterIndex = 0
        dlgSave.RestoreDirectory = True
        dlgSave.AddExtension = True
        dlgSave.DefaultExt = ".xlsx"
        ' Without a worksession, the suggested name comes from the document name: "Hull.3dm" is
        ' lowercased to "hull.3dm" and becomes "hull_WeightEstimate.xlsx". With a worksession, its
        ' ".rws" file name is used the same way.
        If String.IsNullOrEmpty(doc.Worksession.FileName) Then
            If Not String.IsNullOrEmpty(doc.Name) Then
                dlgSave.FileName = doc.Name.ToLower.Replace(".3dm", "_WeightEstimate.xlsx")
            End If
            If Not String.IsNullOrEmpty(doc.Path) Then
                dlgSave.InitialDirectory = My.Computer.FileSystem.GetFileInfo(doc.Path).DirectoryName
            End If
        Else
            dlgSave.FileName = My.Computer.FileSystem.GetFileInfo(doc.Worksession.FileName).Name.ToLower.Replace(".rws", "_WeightEstimate.xlsx")
            dlgSave.InitialDirectory = My.Computer.FileSystem.GetFileInfo(doc.Worksession.FileName).DirectoryName
        End If

        If dlgSave.ShowDialog(RhinoWindows.RhinoWinApp.MainWindow) = System.Windows.Forms.DialogResult.OK Then
            Try
                ' FileMode.Create overwrites an existing file. After a successful write, the file
                ' is opened with its associated application. Any write or open error is shown and
                ' returns Failure.
                Using FS As New IO.FileStream(dlgSave.FileName, IO.FileMode.Create, IO.FileAccess.Write)
                    workbook.Write(FS)
                End Using
                Process.Start(dlgSave.FileName)
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "MSW-Error")
                Return Rhino.Commands.Result.Failure
            End Try

            Return Rhino.Commands.Result.Success
        Else

            ' Closing the dialog without OK discards the built workbook.
            Return Rhino.Commands.Result.Cancel
        End If

    End Function

End Class
