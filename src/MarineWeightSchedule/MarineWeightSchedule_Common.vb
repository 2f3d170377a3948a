' Turns the weight estimate of a Rhino document into an NPOI workbook.
' WeigthEstimateReportToWorkBook2 prepares the Points, Curves, Surfaces, Volumes, Results and
' BillOfMaterials sheets, then hands each visible layer to EstimateLayerWeight2, grouped by the
' document the layer comes from, while collecting the returned geometry and a BoM. Item rows from
' WriteItemToIRow hold raw values plus spreadsheet formulas, so mass, centre of gravity and
' inertia are worked out by the formulas rather than in .NET. FillResultsRows appends a totals row
' and one row per partial-result category under each geometry sheet's data, and records their
' addresses in RsltCellReferences. FillResultSheet and FillResultSheet_Partial then link those
' addresses into the Results sheet and the partial summary. Last, the centre of gravity is read
' back, drawn by ProjectWeightEstimatePreview in a new view, captured into two pictures, and text
' placeholders are filled in.
Imports Rhino
Imports Rhino.Commands
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports System.Linq
Imports System.IO
Imports System.Drawing
Imports SelteRenCommons_RH7.SelteRen
Imports SelteRenCommons_NPOI
Imports SelteRenCommons_License.SelteRen
Imports NPOI
Imports NPOI.SS.Util
Imports NPOI.XSSF.UserModel
Imports NPOI.SS.UserModel

Namespace MarineWeightSchedule
    Partial Public Class MarineWeightSchedule_Common


        ''' <summary>
        ''' Builds the whole report in one pass. It returns Failure only when some layer's estimate
        ''' fails, and that check comes before any totals, partial rows, pictures or BoM rows are
        ''' written. RsltGeom is replaced by a new list, so any list the caller passes in is not
        ''' appended to.
        ''' </summary>
        Public Shared Function WeigthEstimateReportToWorkBook2(ByRef Workbook As NPOI.SS.UserModel.IWorkbook, doc As RhinoDoc, bb As BoundingBox, Optional AxisLengthMeters As Double = 1, Optional Prefix As String = "", Optional ByRef RsltGeom As List(Of GeometryWithObjID) = Nothing) As Result

            'Sheets Preparation
            Dim sheet_Points As NPOI.SS.UserModel.ISheet
            Dim sheet_Curves As NPOI.SS.UserModel.ISheet
            Dim sheet_Surfaces As NPOI.SS.UserModel.ISheet
            Dim sheet_Volumes As NPOI.SS.UserModel.ISheet
            Dim sheet_Results As NPOI.SS.UserModel.ISheet
            Dim sheet_BoM As NPOI.SS.UserModel.ISheet

            ' With no Prefix, the template sheets are filled directly, and each is created empty
            ' when the workbook lacks it. With a Prefix, each template sheet is cloned under the
            ' prefixed name, so a prefixed run writes into its own copies.
            If String.IsNullOrEmpty(Prefix) Then
                sheet_Points = Workbook.GetSheet("Points")
                If sheet_Points Is Nothing Then sheet_Points = Workbook.CreateSheet("Points")
                sheet_Curves = Workbook.GetSheet("Curves")
                If sheet_Curves Is Nothing Then sheet_Curves = Workbook.CreateSheet("Curves")
                sheet_Surfaces = Workbook.GetSheet("Surfaces")
                If sheet_Surfaces Is Nothing Then sheet_Surfaces = Workbook.CreateSheet("Surfaces")
                sheet_Volumes = Workbook.GetSheet("Volumes")
                If sheet_Volumes Is Nothing Then sheet_Volumes = Workbook.CreateSheet("Volumes")
                sheet_Results = Workbook.GetSheet("Results")
                If sheet_Results Is Nothing Then sheet_Results = Workbook.CreateSheet("Results")
                sheet_BoM = Workbook.GetSheet("BillOfMaterials")
                If sheet_BoM Is Nothing Then sheet_BoM = Workbook.CreateSheet("BillOfMaterials")
            Else
                sheet_Results = NPOI_Tools.CloneSheet(Workbook, "Results", Prefix & "Results", SheetState.Visible)
                sheet_Points = NPOI_Tools.CloneSheet(Workbook, "Points", Prefix & "Points", SheetState.Visible)
                sheet_Curves = NPOI_Tools.CloneSheet(Workbook, "Curves", Prefix & "Curves", SheetState.Visible)
                sheet_Surfaces = NPOI_Tools.CloneSheet(Workbook, "Surfaces", Prefix & "Surfaces", SheetState.Visible)
                sheet_Volumes = NPOI_Tools.CloneSheet(Workbook, "Volumes", Prefix & "Volumes", SheetState.Visible)
                sheet_BoM = NPOI_Tools.CloneSheet(Workbook, "BillOfMaterials", Prefix & "BillOfMaterials", SheetState.Visible)
            End If

            'Resolve Title and First Data Rows
            Dim PointsNamedRange As New NPOI_Tools.NamedRangeinfo
            ' Title rows are zero-based row indexes, so the default 11 is spreadsheet row 12. A
            ' workbook named range such as TitleRowPoints overrides it with the first row of that
            ' range, and data rows begin on the next row.
            Dim WeightTitleRow_Points As Integer = 11
            If NPOI_Tools.GetNamedRangeInfo(Workbook, "TitleRowPoints", PointsNamedRange, "") Then
                WeightTitleRow_Points = PointsNamedRange.FirstRow.RowNum
            End If

            Dim CurvesNamedRange As New NPOI_Tools.NamedRangeinfo
            Dim WeightTitleRow_Curves As Integer = 11
            If NPOI_Tools.GetNamedRangeInfo(Workbook, "TitleRowCurves", CurvesNamedRange, "") Then
                WeightTitleRow_Curves = CurvesNamedRange.FirstRow.RowNum
            End If

            Dim SurfacesNamedRange As New NPOI_Tools.NamedRangeinfo
            Dim WeightTitleRow_Surfaces As Integer = 11
            If NPOI_Tools.GetNamedRangeInfo(Workbook, "TitleRowSurfaces", SurfacesNamedRange, "") Then
                WeightTitleRow_Surfaces = SurfacesNamedRange.FirstRow.RowNum
            End If

            Dim VolumesNamedRange As New NPOI_Tools.NamedRangeinfo
            Dim WeightTitleRow_Volumes As Integer = 11
            If NPOI_Tools.GetNamedRangeInfo(Workbook, "TitleRowVolumes", VolumesNamedRange, "") Then
                WeightTitleRow_Volumes = VolumesNamedRange.FirstRow.RowNum
            End If

            'Units & PrincipalAxis Prepare
            Dim UnitSystem As String = doc.GetUnitSystemName(True, False, True, True)
            'Fill the WeightEstimate Sheets
            Dim pref(3) As String
            ' The four empty entries of pref shift the titles right by SublayersCount - 1 = 4
            ' columns. This puts "Item" in column 4, where WriteItemToIRow writes the last part of
            ' the layer path, while columns 0 to 3 hold the leading path levels. The "{0}" tokens
            ' are handed to FillRow together with UnitSystem.
            NPOI_Tools.FillRow(If(sheet_Points.GetRow(WeightTitleRow_Points), sheet_Points.CreateRow(WeightTitleRow_Points)), pref.Concat(New List(Of String)({"Item", "Qty", "Unitary Mass (kg)", "Margin", "Mass(kg)", "Xg ({0})", "Yg ({0})", "Zg ({0})", "Ixx ({0}²)", "Iyy ({0}²)", "Izz ({0}²)", "Ixx (kg.{0}²)", "Iyy(kg.{0}²)", "Izz (kg.{0}²)"})).ToList, UnitSystem, True)
            NPOI_Tools.FillRow(If(sheet_Curves.GetRow(WeightTitleRow_Curves), sheet_Curves.CreateRow(WeightTitleRow_Curves)), pref.Concat(New List(Of String)({"Item", "Length ({0})", "Linear Mass (kg.m)", "Margin", "Mass(kg)", "Xg ({0})", "Yg ({0})", "Zg ({0})", "Ixx ({0}³)", "Iyy ({0}³)", "Izz ({0}³)", "Ixx (kg.{0}²)", "Iyy(kg.{0}²)", "Izz (kg.{0}²)"})).ToList, UnitSystem, True)

            ' The unit powers in the geometric inertia titles rise with the element dimension (³
            ' for curves, ⁴ for surfaces, ⁵ for volumes). Those columns hold inertia before it is
            ' multiplied by the linear, surfacic or volumic mass in the kg columns.
            NPOI_Tools.FillRow(If(sheet_Surfaces.GetRow(WeightTitleRow_Surfaces), sheet_Surfaces.CreateRow(WeightTitleRow_Surfaces)), pref.Concat(New List(Of String)({"Item", "Surface ({0}²)", "Surfacic Mass (kg.m²)", "Margin", "Mass(kg)", "Xg ({0})", "Yg ({0})", "Zg ({0})", "Ixx ({0}⁴)", "Iyy ({0}⁴)", "Izz ({0}⁴)", "Ixx (kg.{0}²)", "Iyy(kg.{0}²)", "Izz (kg.{0}²)"})).ToList, UnitSystem, True)
            NPOI_Tools.FillRow(If(sheet_Volumes.GetRow(WeightTitleRow_Volumes), sheet_Volumes.CreateRow(WeightTitleRow_Volumes)), pref.Concat(New List(Of String)({"Item", "Volume ({0}³)", "Volumic Mass (kg.m³)", "Margin", "Mass(kg)", "Xg ({0})", "Yg ({0})", "Zg ({0})", "Ixx ({0}⁵)", "Iyy ({0}⁵)", "Izz ({0}⁵)", "Ixx (kg.{0}²)", "Iyy(kg.{0}²)", "Izz (kg.{0}²)"})).ToList, UnitSystem, True)

            ' Each worksession model is identified by its file name alone, and "ActiveDoc" is
            ' added last. The outer loop below walks these titles in order, so the layers of each
            ' referenced model are processed together, with those of the active document after
            ' them.
            Dim PartialResultsTitles As New List(Of String)
            For Each File As String In doc.Worksession.ModelPaths
                PartialResultsTitles.Add(My.Computer.FileSystem.GetFileInfo(File).Name)
            Next
            PartialResultsTitles.Add("ActiveDoc")

            Dim firstDataRow_Points As Integer = WeightTitleRow_Points + 1
            Dim firstDataRow_Curves As Integer = WeightTitleRow_Curves + 1
            Dim firstDataRow_Surfaces As Integer = WeightTitleRow_Surfaces + 1
            Dim firstDataRow_Volumes As Integer = WeightTitleRow_Volumes + 1

            'Instanciate BoM
            Dim myBoM As New BoM
            ' CloseEvent turns False at the first failed layer and stays False. LayerMessage
            ' concatenates every error text, so all failures are shown in one dialog.
            Dim CloseEvent As Boolean = True
            Dim LayerMessage As String = ""

            'Progress Bar STANDBY =======================================================================
            Rhino.UI.StatusBar.ShowProgressMeter(0, doc.Layers.Count + 5, "Computing..", False, True)
            'Progress Bar STANDBY =======================================================================

            'Initialisation
            RsltGeom = New List(Of GeometryWithObjID)
            ' Number of layer-path levels that get their own columns. Column SublayersCount - 1
            ' receives the remaining path, and every later column is offset by SublayersCount - 1.
            Const SublayersCount As Integer = 5

            For Each DocFilePath As String In PartialResultsTitles
                ' Each visible layer is visited once per document title but handled only in the
                ' pass whose title equals its ParentDocumentID. The progress meter, sized to the
                ' layer count plus 5, advances once per handled layer.
                For Each Lyr As Layer In doc.Layers
                    'Check If Layer is visible
                    If Lyr.IsVisible Then
                        ' With OrElse, a layer passes when it has either a name or a non-empty
                        ' full path.
                        If Not Lyr.Name Is Nothing OrElse Not String.IsNullOrEmpty(Lyr.FullPath) Then
                            Dim ParentDocumentID As String = ""
                            ' For a reference layer, the owning document is the text before the
                            ' first ':' of its full path, which is compared with the model file
                            ' names collected above. If splitting throws, the ID stays empty,
                            ' matches no title, and the layer is skipped.
                            If Lyr.IsReference Then
                                Try
                                    ParentDocumentID = Lyr.FullPath.Split(":"c)(0)
                                Catch ex As Exception
                                    ParentDocumentID = ""
                                End Try
                            Else
                                ParentDocumentID = "ActiveDoc"
                            End If

                            If ParentDocumentID = DocFilePath Then
                                ' Each layer's estimate receives the four geometry sheets, myBoM,
                                ' the bounding box and the firstDataRow_ variables. Those same
                                ' variables later give the row where each sheet's totals row is
                                ' created.
                                Dim LayerWeight As ELW_Result = EstimateLayerWeight2(doc, Lyr, Workbook, sheet_Points, sheet_Curves, sheet_Surfaces, sheet_Volumes, myBoM, bb,
                                                                                 SublayersCount,
                                                                                 firstDataRow_Points,
                                                                                 firstDataRow_Curves,
                                                                                 firstDataRow_Surfaces,
                                                                                 firstDataRow_Volumes)
                                'If not all layers succesfully calculated then dialog message + CloseEvent = false
                                If Not LayerWeight.Success Then
                                    CloseEvent = False
                                    LayerMessage &= LayerWeight.ErrMessage
                                End If
                                ' Geometry from every handled layer, failed ones included, is
                                ' appended to RsltGeom.
                                RsltGeom.AddRange(LayerWeight.GeometryList)
                                'Progress Bar STEP ===============
                                Rhino.UI.StatusBar.UpdateProgressMeter(1, False)
                                'Progress Bar STEP ===============
                                LayerWeight = Nothing
                            End If

                        End If
                    End If
                Next

            Next

            'Progress Bar STOP ==============
            Rhino.UI.StatusBar.HideProgressMeter()
            'Progress Bar STOP ==============

            If Not CloseEvent Then
                ' On failure the view is redrawn, the collected errors are shown, and the method
                ' returns before any totals, partial results, pictures or bill of materials are
                ' written.
                doc.Views.Redraw()
                Rhino.UI.Dialogs.ShowMessage(LayerMessage, "Project Weight Estimate - ERROR")
                Return Rhino.Commands.Result.Failure
            End If

            ' Partial-result categories are the names of visible layers exactly two levels under a
            ' visible root layer, reached through a visible parent. Equal names under different
            ' roots share one key. The dictionary's enumeration order sets the order of partial
            ' rows on every sheet and in the summary.
            Dim PartialResults As New Dictionary(Of String, List(Of RsltCellReferences))
            For Each root As Rhino.DocObjects.Layer In doc.Layers
                If root.IsVisible Then
                    If root.ParentLayerId = Guid.Empty Then
                        'if Is RootLayer
                        If Not root.GetChildren Is Nothing Then
                            For Each LvL1Layer As Rhino.DocObjects.Layer In root.GetChildren
                                If LvL1Layer.IsVisible = True Then
                                    If Not LvL1Layer.GetChildren Is Nothing Then
                                        For Each LvL2Layer As Rhino.DocObjects.Layer In LvL1Layer.GetChildren
                                            If LvL2Layer.IsVisible = True Then
                                                If Not PartialResults.Keys.Contains(LvL2Layer.Name) Then
                                                    PartialResults.Add(LvL2Layer.Name, New List(Of RsltCellReferences))
                                                End If
                                            End If
                                        Next
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
            Next

            ' FillResultsRows resets and refills this value for each sheet, and FillResultSheet
            ' copies it into the Results row for that category. Rows 12, 11, 10 and 9 (spreadsheet
            ' rows 13 to 10) receive points, curves, surfaces and volumes, matching the labels
            ' written in column 0 below.
            Dim rsltCell As New RsltCellReferences

            'Points Results
            FillResultsRows(sheet_Points.CreateRow(firstDataRow_Points), If(sheet_Points.GetRow(WeightTitleRow_Points), sheet_Points.CreateRow(WeightTitleRow_Points)), rsltCell, SublayersCount, PartialResults)
            'Transfer the Results into Results Sheet
            FillResultSheet(sheet_Results, 12, rsltCell)

            rsltCell = New RsltCellReferences
            'Curves Results
            FillResultsRows(sheet_Curves.CreateRow(firstDataRow_Curves), If(sheet_Curves.GetRow(WeightTitleRow_Curves), sheet_Curves.CreateRow(WeightTitleRow_Curves)), rsltCell, SublayersCount, PartialResults)
            'Transfer the Results into Results Sheet
            FillResultSheet(sheet_Results, 11, rsltCell)

            rsltCell = New RsltCellReferences
            'Surfaces Results
            FillResultsRows(sheet_Surfaces.CreateRow(firstDataRow_Surfaces), If(sheet_Surfaces.GetRow(WeightTitleRow_Surfaces), sheet_Surfaces.CreateRow(WeightTitleRow_Surfaces)), rsltCell, SublayersCount, PartialResults)
            'Transfer the Results into Results Sheet
            FillResultSheet(sheet_Results, 10, rsltCell)

            ' After this fourth call, every category list in PartialResults holds four reference
            ' sets, one per geometry sheet, in the order points, curves, surfaces, volumes.
            rsltCell = New RsltCellReferences
            'Volumes Results
            FillResultsRows(sheet_Volumes.CreateRow(firstDataRow_Volumes), If(sheet_Volumes.GetRow(WeightTitleRow_Volumes), sheet_Volumes.CreateRow(WeightTitleRow_Volumes)), rsltCell, SublayersCount, PartialResults)
            'Transfer the Results into Results Sheet
            FillResultSheet(sheet_Results, 9, rsltCell)

            '(Generic)
            'Sum Results and Transfer the Total Results into Results Sheet
            Dim RowTotal As IRow = sheet_Results.GetRow(14)
            ' Row 14 is spreadsheet row 15, the total line. Its 10:14 ranges cover the four
            ' category rows plus the empty row between them and the total.
            If RowTotal Is Nothing Then RowTotal = sheet_Results.CreateRow(14)
            Dim MassSumCell As ICell = RowTotal.GetCell(1)
            If MassSumCell Is Nothing Then MassSumCell = RowTotal.CreateCell(1)
            With MassSumCell
                .SetCellType(CellType.Formula)
                .SetCellFormula("SUM(B10:B14)")
            End With
            Dim XgSumCell As ICell = RowTotal.GetCell(2)
            If XgSumCell Is Nothing Then XgSumCell = RowTotal.CreateCell(2)
            With XgSumCell
                .SetCellType(CellType.Formula)
                ' Global centre coordinates are mass-weighted means of the category centres, and
                ' the formula returns 0 instead of a division error when the total mass in B15 is
                ' 0. Example: 100 kg at X=2 and 300 kg at X=6 give (200+1800)/400 = 5.
                .SetCellFormula("IF($B$15=0,0,SUMPRODUCT($B10:$B14,C10:C14)/$B15)")
            End With
            Dim YgSumCell As ICell = RowTotal.GetCell(3)
            If YgSumCell Is Nothing Then YgSumCell = RowTotal.CreateCell(3)
            With YgSumCell
                .SetCellType(CellType.Formula)
                .SetCellFormula("IF($B$15=0,0,SUMPRODUCT($B10:$B14,D10:D14)/$B15)")
            End With
            Dim ZgSumCell As ICell = RowTotal.GetCell(4)
            If ZgSumCell Is Nothing Then ZgSumCell = RowTotal.CreateCell(4)
            With ZgSumCell
                .SetCellType(CellType.Formula)
                .SetCellFormula("IF($B$15=0,0,SUMPRODUCT($B10:$B14,E10:E14)/$B15)")
            End With
            Dim IxxSumCell As ICell = RowTotal.GetCell(5)
            If IxxSumCell Is Nothing Then IxxSumCell = RowTotal.CreateCell(5)
            With IxxSumCell
                .SetCellType(CellType.Formula)
                ' Each global inertia is the sum of the category inertias plus a parallel-axis
                ' transfer. Each category mass moves from its own centre to the global centre,
                ' using the two coordinates perpendicular to the axis: Y and Z for Ixx, X and Z
                ' for Iyy, Y and X for Izz. Example: two 10 kg categories at Y=0 and Y=2 with
                ' equal Z give Yg=1 and add 10·1²+10·1² = 20 to Ixx.
                .SetCellFormula("SUM(F10:F14)+SUMPRODUCT($B10:$B14,($D10:$D14-$D15)^2+($E10:$E14-$E15)^2)")
            End With
            Dim IyySumCell As ICell = RowTotal.GetCell(6)
            If IyySumCell Is Nothing Then IyySumCell = RowTotal.CreateCell(6)
            With IyySumCell
                .SetCellType(CellType.Formula)
                .SetCellFormula("SUM(G10:G14)+SUMPRODUCT($B10:$B14,($C10:$C14-$C15)^2+($E10:$E14-$E15)^2)")
            End With
            Dim IzzSumCell As ICell = RowTotal.GetCell(7)
            If IzzSumCell Is Nothing Then IzzSumCell = RowTotal.CreateCell(7)
            With IzzSumCell
                .SetCellType(CellType.Formula)
                .SetCellFormula("SUM(H10:H14)+SUMPRODUCT($B10:$B14,($D10:$D14-$D15)^2+($C10:$C14-$C15)^2)")
            End With

            'Huygens Translation
            NPOI_Tools.SetCellFormula(sheet_Results, 19, 4, "$F$15+$B$15*(($D$15-$B21)^2+($E$15-$B22)^2)")
            ' These three formulas move the global inertia from the centre of gravity to the point
            ' whose coordinates sit in B20:B22, next to the X=, Y=, Z= labels. Each adds total
            ' mass times the squared distance perpendicular to the axis, e.g. Iy = G15 +
            ' B15·((Xg−X)²+(Zg−Z)²). B20:B22 are not written here.
            NPOI_Tools.SetCellFormula(sheet_Results, 20, 4, "$G$15+$B$15*(($C$15-$B20)^2+($E$15-$B22)^2)")
            NPOI_Tools.SetCellFormula(sheet_Results, 21, 4, "$H$15+$B$15*(($D$15-$B21)^2+($C$15-$B20)^2)")

            'Fill in Summary Title Row
            Dim TitlesSummary As List(Of String)
            TitlesSummary = New List(Of String)({"Item", "Mass(kg)", "Xg ({0})", "Yg ({0})", "Zg ({0})"})
            ' Results title rows 7 and 8 are spreadsheet rows 8 and 9. Row 8 starts with five
            ' empty entries, so the inertia titles fall over columns 5 to 7, which FillResultSheet
            ' fills.
            NPOI_Tools.FillRow(If(sheet_Results.GetRow(7), sheet_Results.CreateRow(7)), TitlesSummary, UnitSystem, True)
            TitlesSummary = New List(Of String)({"", "", "", "", "", "Ixx (kg.{0}2)", "Iyy (kg.{0}2)", "Izz (kg.{0}2)"})
            NPOI_Tools.FillRow(If(sheet_Results.GetRow(8), sheet_Results.CreateRow(8)), TitlesSummary, UnitSystem, True)
            'Fill in Summary Category Volumic Masses/Surfacic Masses / Linear Masses / Point Masses / Total
            NPOI_Tools.SetCellText(sheet_Results, 9, 0, "Volumic Masses", True)
            NPOI_Tools.SetCellText(sheet_Results, 10, 0, "Surfacic Masses", True)
            NPOI_Tools.SetCellText(sheet_Results, 11, 0, "Linear Masses", True)
            NPOI_Tools.SetCellText(sheet_Results, 12, 0, "Point Masses", True)
            NPOI_Tools.SetCellText(sheet_Results, 14, 0, "Total", True)

            ' The labels sit in column A and column D (index 3) of rows 19 to 21. This places them
            ' beside the coordinate inputs in column B and the Huygens formulas in column E.
            NPOI_Tools.SetCellText(sheet_Results, 17, 0, "Huygens theorem", True)
            NPOI_Tools.SetCellText(sheet_Results, 18, 0, "New Point Coordinates", True)
            NPOI_Tools.SetCellText(sheet_Results, 19, 0, "X=", True)
            NPOI_Tools.SetCellText(sheet_Results, 20, 0, "Y=", True)
            NPOI_Tools.SetCellText(sheet_Results, 21, 0, "Z=", True)
            NPOI_Tools.SetCellText(sheet_Results, 18, 3, "New Inertia", True)
            NPOI_Tools.SetCellText(sheet_Results, 19, 3, "Ix=", True)
            NPOI_Tools.SetCellText(sheet_Results, 20, 3, "Iy=", True)
            NPOI_Tools.SetCellText(sheet_Results, 21, 3, "Iz=", True)

            'Set PartialResults
            Dim PartialRsltDef As New NPOI_Tools.NamedRangeinfo
            Dim PartialRsltFirstCell As ICell = Nothing
            ' The partial summary starts at the first cell of the workbook's PartialResults named
            ' range. Without that name, it falls back to cell A27 (row 26, column 0) of the Points
            ' sheet.
            Dim PartialRsltNamedRecovered As Boolean = NPOI_Tools.GetNamedRangeInfo(Workbook, "PartialResults", PartialRsltDef, "")
            If PartialRsltNamedRecovered Then
                PartialRsltFirstCell = PartialRsltDef.FirstCell
            Else
                Dim AR As IRow = sheet_Points.GetRow(26)
                If AR Is Nothing Then AR = sheet_Points.CreateRow(26)
                PartialRsltFirstCell = AR.GetCell(0)
                If PartialRsltFirstCell Is Nothing Then PartialRsltFirstCell = AR.CreateCell(0)
            End If
            FillResultSheet_Partial(PartialRsltFirstCell, PartialResults)

            'Transfer the Results into Results Sheet
            'Fill in the GravityCenter Coordinates and Trigger Gravity Center Preview
            Dim GravityCenterCoordinate As New Point3d(NPOI_Tools.GetCellNumericValue(sheet_Results, 14, 2), NPOI_Tools.GetCellNumericValue(sheet_Results, 14, 3), NPOI_Tools.GetCellNumericValue(sheet_Results, 14, 4))

            ' The coordinates come from C15:E15 of Results, the global Xg, Yg and Zg formulas. A
            ' NaN in any of them skips the preview and the pictures, but the BoM and placeholder
            ' steps still run and the method still returns Success.
            If Double.IsNaN(GravityCenterCoordinate.X) OrElse Double.IsNaN(GravityCenterCoordinate.Y) OrElse Double.IsNaN(GravityCenterCoordinate.Z) Then
                MsgBox("Gravity center is Null!" & vbCrLf & GravityCenterCoordinate.ToString(), MsgBoxStyle.Exclamation, "MSW Error")
            Else

                'Make Field Preview
                Dim AxisLength As Double = AxisLengthMeters / RhinoMath.UnitScale(doc.ModelUnitSystem, Rhino.UnitSystem.Meters)
                ' AxisLength converts the requested length from metres to model units by dividing
                ' by the model-to-metre scale. With a millimetre model UnitScale is 0.001, so 1 m
                ' becomes 1000 units. The new view is named after the Results sheet, so each
                ' prefixed report gets its own view.
                Dim ARhinoView As Rhino.Display.RhinoView = doc.Views.Add(String.Format("ProjectWeightEstimate - {0}", sheet_Results.SheetName), Rhino.Display.DefinedViewportProjection.Perspective, New Rectangle(100, 100, 800, 400), True)
                ARhinoView.MainViewport.ChangeToParallelProjection(True)
                ARhinoView.MainViewport.DisplayMode = Rhino.Display.DisplayModeDescription.FindByName("Rendered")
                ' The conduit enables itself in its constructor and draws only in the viewport
                ' whose ID it receives here, this new view's active viewport.
                Dim GravityCenterPreview As ProjectWeightEstimatePreview = New ProjectWeightEstimatePreview(GravityCenterCoordinate, ARhinoView.ActiveViewportID, AxisLength)
                ARhinoView.MainViewport.SetCameraDirection(Rhino.Geometry.Vector3d.YAxis, True)
                ARhinoView.MainViewport.ZoomExtents()
                ARhinoView.Redraw()
                ' Two captures are taken, first looking along Y, then along Z. Each one is passed
                ' to ResizeBitmap, converted to bytes by the Bitmap's TypeDescriptor converter,
                ' disposed, and added as a workbook picture on the Results sheet.
                Dim a_bmp As Bitmap = ARhinoView.CaptureToBitmap(False, False, False)
                SelteRen_DotNetFunctions.ResizeBitmap(a_bmp, 600, 480)

                '''' Start NPOI '''

                'convert into byte()
                Dim ImageDataArray As Byte() = CType(System.ComponentModel.TypeDescriptor.GetConverter(a_bmp).ConvertTo(a_bmp, GetType(Byte())), Byte())
                a_bmp.Dispose()

                ' The returned index links the stored picture data to the picture shape created on
                ' the drawing below.
                Dim pictureIdx As Integer = Workbook.AddPicture(ImageDataArray, PictureType.JPEG)
                'return a CreationHelper, which will assist us in creating all the pieces that will make up our spreadsheet
                Dim helper As ICreationHelper = Workbook.GetCreationHelper()

                Dim drawing As IDrawing = sheet_Results.CreateDrawingPatriarch
                Dim anchor As IClientAnchor = helper.CreateClientAnchor
                anchor.Col1 = 9
                anchor.Row1 = 2
                Dim picture As IPicture = drawing.CreatePicture(anchor, pictureIdx)
                ' Only Col1 and Row1 of the anchor are set (column 9, row 2). Resize then sizes
                ' the picture from its image dimensions starting at that cell.
                picture.Resize()
                ARhinoView.MainViewport.SetCameraDirection(Rhino.Geometry.Vector3d.ZAxis, True)
                ARhinoView.MainViewport.ZoomExtents()
                ARhinoView.Redraw()
                ' The second capture, taken looking along Z, is anchored at column 9, row 20,
                ' below the first one.
                a_bmp = ARhinoView.CaptureToBitmap(False, False, False)
                SelteRen_DotNetFunctions.ResizeBitmap(a_bmp, 600, 480)

                '''' Start NPOI '''

                'convert into byte()
                ImageDataArray = CType(System.ComponentModel.TypeDescriptor.GetConverter(a_bmp).ConvertTo(a_bmp, GetType(Byte())), Byte())
                a_bmp.Dispose()

                pictureIdx = Workbook.AddPicture(ImageDataArray, PictureType.JPEG)
                'return a CreationHelper, which will assist us in creating all the pieces that will make up our spreadsheet
                helper = Workbook.GetCreationHelper()
                'create the Drawing object, which is the top level container for all shapes including pictures
                Dim drawing2 As IDrawing = sheet_Results.CreateDrawingPatriarch
                'create the anchor (picture placeholder)
                anchor = helper.CreateClientAnchor
                'set top-left corner for the image [Looks like x and y (column),(row) are inverted]
                anchor.Col1 = 9
                anchor.Row1 = 20
                'Call the picture constructor.
                Dim picture2 As IPicture = drawing2.CreatePicture(anchor, pictureIdx)
                'Reajust the picture to the cell (row) after the image is set to the cell [THIS SHOULD BE CALLED EVERY TIME A PIC IS ADDED]
                picture2.Resize()

                ''' End NPOI '''

                ARhinoView.MainViewport.SetCameraDirection(New Rhino.Geometry.Vector3d(-100.0, -100.0, -100.0), True)
                ' After both pictures are taken, the view is left with a diagonal camera in the
                ' Ghosted mode.
                ARhinoView.MainViewport.DisplayMode = Rhino.Display.DisplayModeDescription.FindByName("Ghosted")
                ARhinoView.MainViewport.ZoomExtents()
                ARhinoView.Redraw()
            End If

            'Fill Bill of Materials (plates, profiles, others)
            Dim BillRowIndex As Integer = 9
            'Plates
            NPOI_Tools.SetCellText(sheet_BoM, BillRowIndex, 0, "LAMINATED PLATES", False)
            ' Each section writes its title, skips one row, then fills the following rows with
            ' items. The plates title at row 9 puts the first plate at row 11, and each later
            ' title sits two rows after the previous last item. Items come out sorted by their
            ' name-plus-material key.
            BillRowIndex += 1
            For Each ABoMitem As KeyValuePair(Of String, BoM.BoM_Item) In myBoM.BoM_Surfaces
                BillRowIndex += 1
                NPOI_Tools.SetCellText(sheet_BoM, BillRowIndex, 0, ABoMitem.Value.Name, False)
                NPOI_Tools.SetCellText(sheet_BoM, BillRowIndex, 1, ABoMitem.Value.Material, False)
                NPOI_Tools.SetCellNumeric(sheet_BoM, BillRowIndex, 2, ABoMitem.Value.BoM_Value, False)
                NPOI_Tools.SetCellText(sheet_BoM, BillRowIndex, 3, UnitSystem & "²", False)
            Next
            'Profiles
            BillRowIndex += 2
            NPOI_Tools.SetCellText(sheet_BoM, BillRowIndex, 0, "EXTRUDED PROFILES", False)
            BillRowIndex += 1
            For Each ABoMitem As KeyValuePair(Of String, BoM.BoM_Item) In myBoM.BoM_Curves
                BillRowIndex += 1
                NPOI_Tools.SetCellText(sheet_BoM, BillRowIndex, 0, ABoMitem.Value.Name, False)
                NPOI_Tools.SetCellText(sheet_BoM, BillRowIndex, 1, ABoMitem.Value.Material, False)
                NPOI_Tools.SetCellNumeric(sheet_BoM, BillRowIndex, 2, ABoMitem.Value.BoM_Value, False)
                NPOI_Tools.SetCellText(sheet_BoM, BillRowIndex, 3, UnitSystem, False)
            Next
            'Others
            BillRowIndex += 2
            NPOI_Tools.SetCellText(sheet_BoM, BillRowIndex, 0, "OTHERS", False)
            BillRowIndex += 1
            ' Point items get no unit cell. Curves use the plain unit and plates the squared unit.
            For Each ABoMitem As KeyValuePair(Of String, BoM.BoM_Item) In myBoM.BoM_Points
                BillRowIndex += 1
                NPOI_Tools.SetCellText(sheet_BoM, BillRowIndex, 0, ABoMitem.Value.Name, False)
                NPOI_Tools.SetCellText(sheet_BoM, BillRowIndex, 1, ABoMitem.Value.Material, False)
                NPOI_Tools.SetCellNumeric(sheet_BoM, BillRowIndex, 2, ABoMitem.Value.BoM_Value, False)
            Next

            'Solids
            BillRowIndex += 1
            ' Solids have no section title. They start two rows after the last point item, leaving
            ' one blank row, and use the cubed unit.
            For Each ABoMitem As KeyValuePair(Of String, BoM.BoM_Item) In myBoM.BoM_Solids
                BillRowIndex += 1
                NPOI_Tools.SetCellText(sheet_BoM, BillRowIndex, 0, ABoMitem.Value.Name, False)
                NPOI_Tools.SetCellText(sheet_BoM, BillRowIndex, 1, ABoMitem.Value.Material, False)
                NPOI_Tools.SetCellNumeric(sheet_BoM, BillRowIndex, 2, ABoMitem.Value.BoM_Value, False)
                NPOI_Tools.SetCellText(sheet_BoM, BillRowIndex, 3, UnitSystem & "³", False)
            Next

            'Append USED unit system
            For ShtNum As Integer = 0 To Workbook.NumberOfSheets - 1
                ' Every string cell of every sheet in the workbook gets %Date%, %RhinoDoc% and
                ' %DocUnit% replaced. Each check re-reads the updated value, so one cell may hold
                ' several placeholders. LastCellNum is one past the last cell, so the extra index
                ' finds no cell and is skipped.
                For RowNum As Integer = 0 To Workbook.GetSheetAt(ShtNum).LastRowNum
                    Dim ARow As IRow = Workbook.GetSheetAt(ShtNum).GetRow(RowNum)
                    If ARow Is Nothing Then Continue For
                    For ColNum As Integer = 0 To ARow.LastCellNum
                        Dim AnICell As ICell = ARow.GetCell(ColNum)
                        If AnICell Is Nothing Then Continue For
                        If Not AnICell.CellType = CellType.String Then Continue For
                        ' The date and time use the current culture's short formats.
                        If AnICell.StringCellValue.Contains("%Date%") Then
                            AnICell.SetCellValue(AnICell.StringCellValue.Replace("%Date%", DateTime.Now.ToShortDateString & " (" & DateTime.Now.ToShortTimeString & ")"))
                        End If
                        If AnICell.StringCellValue.Contains("%RhinoDoc%") Then
                            AnICell.SetCellValue(AnICell.StringCellValue.Replace("%RhinoDoc%", doc.Name))
                        End If
                        If AnICell.StringCellValue.Contains("%DocUnit%") Then
                            AnICell.SetCellValue(AnICell.StringCellValue.Replace("%DocUnit%", UnitSystem))
                        End If
                    Next
                Next
            Next

            Return Result.Success
        End Function

        ''' <summary>
        ''' For each partial category, writes one row starting two rows below the first cell: the
        ''' name, then mass, Xg, Yg and Zg formulas that combine that category's partial rows from
        ''' the geometry sheets. IndexCol is the row offset, and rows follow the dictionary's key
        ''' order.
        ''' </summary>
        Public Shared Sub FillResultSheet_Partial(ByVal PartialRsltFirstCell As ICell, ByVal PartialResults As Dictionary(Of String, List(Of RsltCellReferences)))
            ' Nothing is written when there is no start cell or no category.
            If PartialRsltFirstCell Is Nothing OrElse PartialResults Is Nothing OrElse PartialResults.Count = 0 Then Return

            For IndexCol As Integer = 0 To PartialResults.Count - 1
                'Set Subtitle
                NPOI_Tools.SetCellText(PartialRsltFirstCell.Row.Sheet, PartialRsltFirstCell.RowIndex + IndexCol + 2, PartialRsltFirstCell.ColumnIndex, PartialResults.Keys(IndexCol), False)
                'Set Total MassSum
                'Ref By layerWithPartialResults
                Dim PartialMassSumRefs As List(Of String) = New List(Of String)
                For Each ACellRefs As RsltCellReferences In PartialResults(PartialResults.Keys(IndexCol))
                    PartialMassSumRefs.Add(ACellRefs.MassSumRef)
                Next
                ' The mass is the plain sum of the category's partial masses, one '+'-joined
                ' reference per geometry sheet handled by FillResultsRows.
                Dim PartialMassSumFormula As String = String.Join("+", PartialMassSumRefs)
                Dim PartialMassSumCellRef As ICell = NPOI_Tools.SetCellFormula(PartialRsltFirstCell.Row.Sheet, PartialRsltFirstCell.RowIndex + IndexCol + 2, PartialRsltFirstCell.ColumnIndex + 1, PartialMassSumFormula)

                'Ref By layerWithPartialResults
                Dim XgRefs As List(Of String) = New List(Of String)
                For Each ACellRefs As RsltCellReferences In PartialResults(PartialResults.Keys(IndexCol))
                    XgRefs.Add(ACellRefs.MassSumRef & "*" & ACellRefs.XgRef)
                Next
                ' Each coordinate is the mass-weighted mean over the sheets, divided by the mass
                ' cell written just above. Example: masses 4, 0, 6, 0 at X 1, 0, 6, 0 give
                ' (4+0+36+0)/10 = 4.
                Dim XgFormula As String = "(" & String.Join("+", XgRefs) & ")" & "/" & PartialMassSumCellRef.Address.ToString
                'Set Total Xg
                NPOI_Tools.SetCellFormula(PartialRsltFirstCell.Row.Sheet, PartialRsltFirstCell.RowIndex + IndexCol + 2, PartialRsltFirstCell.ColumnIndex + 2, XgFormula)

                'Ref By layerWithPartialResults
                Dim YgRefs As List(Of String) = New List(Of String)
                For Each ACellRefs As RsltCellReferences In PartialResults(PartialResults.Keys(IndexCol))
                    YgRefs.Add(ACellRefs.MassSumRef & "*" & ACellRefs.YgRef)
                Next
                Dim YgFormula As String = "(" & String.Join("+", YgRefs) & ")" & "/" & PartialMassSumCellRef.Address.ToString
                'Set Total Yg
                NPOI_Tools.SetCellFormula(PartialRsltFirstCell.Row.Sheet, PartialRsltFirstCell.RowIndex + IndexCol + 2, PartialRsltFirstCell.ColumnIndex + 3, YgFormula)

                'Ref By layerWithPartialResults
                Dim ZgRefs As List(Of String) = New List(Of String)
                For Each ACellRefs As RsltCellReferences In PartialResults(PartialResults.Keys(IndexCol))
                    ZgRefs.Add(ACellRefs.MassSumRef & "*" & ACellRefs.ZgRef)
                Next
                Dim ZgFormula As String = "(" & String.Join("+", ZgRefs) & ")" & "/" & PartialMassSumCellRef.Address.ToString
                'Set Total Zg
                NPOI_Tools.SetCellFormula(PartialRsltFirstCell.Row.Sheet, PartialRsltFirstCell.RowIndex + IndexCol + 2, PartialRsltFirstCell.ColumnIndex + 4, ZgFormula)

            Next
        End Sub

        ''' <summary>
        ''' Copies the seven sheet-qualified references of one category total into columns 1 to 7 (B
        ''' to H) of the given Results row. A bare reference is a valid formula, so these cells
        ''' mirror the totals on the geometry sheet. Existing cells are reused rather than
        ''' recreated.
        ''' </summary>
        Public Shared Sub FillResultSheet(ByRef sheet_Results As NPOI.SS.UserModel.ISheet, RowIndex As Integer, ByRef ResultRefs As RsltCellReferences)
            Dim TotalRow As IRow = sheet_Results.GetRow(RowIndex)
            If TotalRow Is Nothing Then TotalRow = sheet_Results.CreateRow(RowIndex)
            'Get the sum of result
            'Set Mass
            Dim MassSumCell As ICell = TotalRow.GetCell(1)
            If MassSumCell Is Nothing Then MassSumCell = TotalRow.CreateCell(1)
            With MassSumCell
                .SetCellType(CellType.Formula)
                .SetCellFormula(ResultRefs.MassSumRef)
            End With
            'Set Xg
            Dim XgSumCell As ICell = TotalRow.GetCell(2)
            If XgSumCell Is Nothing Then XgSumCell = TotalRow.CreateCell(2)
            With XgSumCell
                .SetCellType(CellType.Formula)
                .SetCellFormula(ResultRefs.XgRef)
            End With
            'Set Yg
            Dim YgSumCell As ICell = TotalRow.GetCell(3)
            If YgSumCell Is Nothing Then YgSumCell = TotalRow.CreateCell(3)
            With YgSumCell
                .SetCellType(CellType.Formula)
                .SetCellFormula(ResultRefs.YgRef)
            End With
            'Set Zg
            Dim ZgSumCell As ICell = TotalRow.GetCell(4)
            If ZgSumCell Is Nothing Then ZgSumCell = TotalRow.CreateCell(4)
            With ZgSumCell
                .SetCellType(CellType.Formula)
                .SetCellFormula(ResultRefs.ZgRef)
            End With

            'Set Ixx
            Dim IxxSumCell As ICell = TotalRow.GetCell(5)
            If IxxSumCell Is Nothing Then IxxSumCell = TotalRow.CreateCell(5)
            With IxxSumCell
                .SetCellType(CellType.Formula)
                .SetCellFormula(ResultRefs.IxxRef)
            End With
            'Set Iyy
            Dim IyySumCell As ICell = TotalRow.GetCell(6)
            If IyySumCell Is Nothing Then IyySumCell = TotalRow.CreateCell(6)
            With IyySumCell
                .SetCellType(CellType.Formula)
                .SetCellFormula(ResultRefs.IyyRef)
            End With
            'Set Izz
            Dim IzzSumCell As ICell = TotalRow.GetCell(7)
            If IzzSumCell Is Nothing Then IzzSumCell = TotalRow.CreateCell(7)
            With IzzSumCell
                .SetCellType(CellType.Formula)
                .SetCellFormula(ResultRefs.IzzRef)
            End With

        End Sub

        ''' <summary>
        ''' Fill the Active Doc resultsRow and partialResults (AllLayers per documents)
        ''' </summary>
        Public Shared Sub FillResultsRows(ResultRow As IRow, TitleRow As IRow, ByRef ResultRefs As RsltCellReferences, SublayerColumnsCount As Integer, ByRef PartialResults As Dictionary(Of String, List(Of RsltCellReferences)))
            ' ResultRefs is reset here, so references from an earlier sheet never carry over.
            ResultRefs = New RsltCellReferences

            Dim hasNoDataRow As Boolean = False
            ' When the totals row sits directly under the title, no item rows precede it. Its
            ' coordinates and partial values then get the constant formula 0 instead of dividing
            ' by a zero mass.
            If ResultRow.RowNum = TitleRow.RowNum + 1 Then hasNoDataRow = True

            Dim rsltSheet As ISheet = ResultRow.Sheet

            'MASS SUM
            Dim MassSumAddr As ICell = ResultRow.CreateCell(4 + SublayerColumnsCount - 1, CellType.Formula)
            ' With 5 levels, column 4 + SublayerColumnsCount - 1 is column 8 (I), the item
            ' mass-total column. GetRangeByColumn spans it from the row under the title to the row
            ' above ResultRow; for example, title 11 and ResultRow 20 give I13:I20.
            Dim RangeAddress As String = GetRangeByColumn(MassSumAddr.ColumnIndex, rsltSheet, TitleRow, ResultRow.RowNum - 1)

            MassSumAddr.SetCellFormula(String.Format("SUM({0})", RangeAddress))
            ' Every total and partial cell takes the style of the title row's first cell.
            MassSumAddr.CellStyle = TitleRow.Cells(0).CellStyle
            ' References are stored sheet-qualified and fully absolute, so formulas on the Results
            ' sheet and in the partial summary can point at them.
            ResultRefs.MassSumRef = String.Format("{0}!{1}", rsltSheet.SheetName, New CellReference(MassSumAddr.RowIndex, MassSumAddr.ColumnIndex, True, True).FormatAsString())

            'XgSum
            Dim XgSumAddr As ICell = ResultRow.CreateCell(5 + SublayerColumnsCount - 1, CellType.Formula)
            Dim RangeAddressXg As String = GetRangeByColumn(XgSumAddr.ColumnIndex, rsltSheet, TitleRow, ResultRow.RowNum - 1)
            If hasNoDataRow Then
                'Manage the Zero divide (number format if divide by 0 =0)
                XgSumAddr.SetCellFormula(0)
            Else
                ' Centre coordinate = Σ(mass·coordinate)/Σmass over the data rows, and the '$'
                ' placed before the mass cell reference fixes only its column. Example: 2 kg at
                ' X=1 and 6 kg at X=5 give (2+30)/8 = 4.
                XgSumAddr.SetCellFormula(String.Format("SUMPRODUCT({0},{1})/${2}", RangeAddress, RangeAddressXg, New CellReference(MassSumAddr).FormatAsString()))
            End If
            XgSumAddr.CellStyle = TitleRow.Cells(0).CellStyle
            ResultRefs.XgRef = String.Format("{0}!{1}", rsltSheet.SheetName, New CellReference(XgSumAddr.RowIndex, XgSumAddr.ColumnIndex, True, True).FormatAsString())

            'YgSum
            Dim YgSumAddr As ICell = ResultRow.CreateCell(6 + SublayerColumnsCount - 1, CellType.Formula)
            Dim RangeAddressYg As String = GetRangeByColumn(YgSumAddr.ColumnIndex, rsltSheet, TitleRow, ResultRow.RowNum - 1)

            If hasNoDataRow Then
                'Manage the Zero divide (number format if divide by 0 =0)
                YgSumAddr.SetCellFormula(0)
            Else
                YgSumAddr.SetCellFormula(String.Format("SUMPRODUCT({0},{1})/${2}", RangeAddress, RangeAddressYg, New CellReference(MassSumAddr).FormatAsString()))
            End If
            YgSumAddr.CellStyle = TitleRow.Cells(0).CellStyle
            ResultRefs.YgRef = String.Format("{0}!{1}", rsltSheet.SheetName, New CellReference(YgSumAddr.RowIndex, YgSumAddr.ColumnIndex, True, True).FormatAsString())


            'ZgSum
            Dim ZgSumAddr As ICell = ResultRow.CreateCell(7 + SublayerColumnsCount - 1, CellType.Formula)
            Dim RangeAddressZg As String = GetRangeByColumn(ZgSumAddr.ColumnIndex, rsltSheet, TitleRow, ResultRow.RowNum - 1)
            If hasNoDataRow Then
                'Manage the Zero divide (number format if divide by 0 =0)
                ZgSumAddr.SetCellFormula(0)
            Else
                ZgSumAddr.SetCellFormula(String.Format("SUMPRODUCT({0},{1})/${2}", RangeAddress, RangeAddressZg, New CellReference(MassSumAddr).FormatAsString()))
            End If
            ZgSumAddr.CellStyle = TitleRow.Cells(0).CellStyle
            ResultRefs.ZgRef = String.Format("{0}!{1}", rsltSheet.SheetName, New CellReference(ZgSumAddr.RowIndex, ZgSumAddr.ColumnIndex, True, True).FormatAsString())

            'IxxSum
            Dim IxxSumAdr As ICell = ResultRow.CreateCell(11 + SublayerColumnsCount - 1, CellType.Formula)
            ' The sheet's Ixx is the sum of the item kg-inertia column (column 15, P, with 5
            ' levels) plus each item mass times its squared Y and Z distances to the sheet centre
            ' computed above. Example: 5 kg items at Y=0 and Y=4 with equal Z give Yg=2 and add
            ' 5·4+5·4 = 40.
            Dim RangeAddressIxx As String = String.Format("SUM({0})", GetRangeByColumn(11 + SublayerColumnsCount - 1, rsltSheet, TitleRow, ResultRow.RowNum - 1))
            RangeAddressIxx &= String.Format("+SUMPRODUCT({0},", RangeAddress)
            RangeAddressIxx &= String.Format("({0}-{1})^2+", RangeAddressYg, New CellReference(YgSumAddr).FormatAsString())
            RangeAddressIxx &= String.Format("({0}-{1})^2)", RangeAddressZg, New CellReference(ZgSumAddr).FormatAsString())
            IxxSumAdr.SetCellFormula(RangeAddressIxx)
            IxxSumAdr.CellStyle = TitleRow.Cells(0).CellStyle
            ResultRefs.IxxRef = String.Format("{0}!{1}", rsltSheet.SheetName, New CellReference(IxxSumAdr.RowIndex, IxxSumAdr.ColumnIndex, True, True).FormatAsString())

            'IyySum
            Dim IyySumAdr As ICell = ResultRow.CreateCell(12 + SublayerColumnsCount - 1, CellType.Formula)
            ' Iyy uses the X and Z distances, and Izz below uses X and Y, each from that axis's
            ' perpendicular plane.
            Dim RangeAddressIyy As String = String.Format("SUM({0})", GetRangeByColumn(12 + SublayerColumnsCount - 1, rsltSheet, TitleRow, ResultRow.RowNum - 1))
            RangeAddressIyy &= String.Format("+SUMPRODUCT({0},", RangeAddress)
            RangeAddressIyy &= String.Format("({0}-{1})^2+", RangeAddressXg, New CellReference(XgSumAddr).FormatAsString())
            RangeAddressIyy &= String.Format("({0}-{1})^2)", RangeAddressZg, New CellReference(ZgSumAddr).FormatAsString())
            IyySumAdr.SetCellFormula(RangeAddressIyy)
            IyySumAdr.CellStyle = TitleRow.Cells(0).CellStyle
            ResultRefs.IyyRef = String.Format("{0}!{1}", rsltSheet.SheetName, New CellReference(IyySumAdr.RowIndex, IyySumAdr.ColumnIndex, True, True).FormatAsString())

            'IzzSum
            Dim IzzSumAdr As ICell = ResultRow.CreateCell(13 + SublayerColumnsCount - 1, CellType.Formula)
            Dim RangeAddressIzz As String = String.Format("SUM({0})", GetRangeByColumn(13 + SublayerColumnsCount - 1, rsltSheet, TitleRow, ResultRow.RowNum - 1))
            RangeAddressIzz &= String.Format("+SUMPRODUCT({0},", RangeAddress)
            RangeAddressIzz &= String.Format("({0}-{1})^2+", RangeAddressXg, New CellReference(XgSumAddr).FormatAsString())
            RangeAddressIzz &= String.Format("({0}-{1})^2)", RangeAddressYg, New CellReference(YgSumAddr).FormatAsString())
            IzzSumAdr.SetCellFormula(RangeAddressIzz)
            IzzSumAdr.CellStyle = TitleRow.Cells(0).CellStyle
            ResultRefs.IzzRef = String.Format("{0}!{1}", rsltSheet.SheetName, New CellReference(IzzSumAdr.RowIndex, IzzSumAdr.ColumnIndex, True, True).FormatAsString())

            'PartialResults
            Dim partialDataRowIndex As Integer = ResultRow.RowNum + 1
            ' Partial rows start two rows under the totals row, leaving one empty row, with one
            ' row per category. Each row carries the category name in column 2 (C), the column
            ' that receives the third '::' segment of each item's layer path.
            If Not PartialResults Is Nothing Then
                Dim RangeAddressPart As String = GetRangeByColumn(2, rsltSheet, TitleRow, ResultRow.RowNum - 1)
                For Each partialCategory As String In PartialResults.Keys
                    partialDataRowIndex += 1
                    Dim partialRow As IRow = ResultRow.Sheet.GetRow(partialDataRowIndex)
                    If partialRow Is Nothing Then partialRow = ResultRow.Sheet.CreateRow(partialDataRowIndex)
                    ' Partial rows carry no inertia, so their inertia references stay empty
                    ' strings.
                    Dim APartialRowRefs As New RsltCellReferences With {.IxxRef = String.Empty, .IyyRef = String.Empty, .IzzRef = String.Empty}
                    Dim category As ICell = NPOI_Tools.SetCellText(partialRow.Sheet, partialRow.RowNum, 2, partialCategory, False)
                    'MassSumPartial
                    Dim MassSumPartialAddr As ICell = partialRow.CreateCell(MassSumAddr.ColumnIndex, CellType.Formula)
                    If hasNoDataRow Then
                        'Manage the Zero divide (number format if divide by 0 =0)
                        MassSumPartialAddr.SetCellFormula(0)
                    Else
                        ' SUMIF adds the masses of data rows whose column-2 text equals the
                        ' category cell, so a category absent from this sheet gets 0.
                        MassSumPartialAddr.SetCellFormula(String.Format("SUMIF({0},{1},{2})", RangeAddressPart, category.Address, RangeAddress))
                    End If
                    MassSumPartialAddr.CellStyle = TitleRow.Cells(0).CellStyle
                    ' Partial references use the cell's plain relative address rather than the
                    ' absolute form used for the totals.
                    APartialRowRefs.MassSumRef = String.Format("{0}!{1}", rsltSheet.SheetName, MassSumPartialAddr.Address.ToString)
                    'XgPartial
                    Dim XgPartialAddr As ICell = partialRow.CreateCell(XgSumAddr.ColumnIndex, CellType.Formula)
                    If hasNoDataRow Then
                        'Manage the Zero divide (number format if divide by 0 =0)
                        XgPartialAddr.SetCellFormula(0)
                    Else
                        ' The mask (name = category) times mass, weighted by Xg, is divided by the
                        ' category mass. Example: matching rows of 10 kg at 3 and 30 kg at 7 give
                        ' (30 + 210) / 40 = 6. A category without rows on this sheet gets 0.
                        XgPartialAddr.SetCellFormula(String.Format("IF({4}=0,0,SUMPRODUCT(({0}={1})*{2},{3})/{4})", RangeAddressPart, category.Address, RangeAddress, RangeAddressXg, MassSumPartialAddr.Address))
                    End If

                    XgPartialAddr.CellStyle = TitleRow.Cells(0).CellStyle
                    APartialRowRefs.XgRef = String.Format("{0}!{1}", rsltSheet.SheetName, XgPartialAddr.Address.ToString)

                    'YgPartial
                    Dim YgPartialAddr As ICell = partialRow.CreateCell(YgSumAddr.ColumnIndex, CellType.Formula)
                    If hasNoDataRow Then
                        'Manage the Zero divide (number format if divide by 0 =0)
                        YgPartialAddr.SetCellFormula(0)
                    Else
                        ' Same masked, mass-weighted mean as Xg, applied to the Y column, with 0
                        ' when the category mass is 0.
                        YgPartialAddr.SetCellFormula(String.Format("IF({4}=0,0,SUMPRODUCT(({0}={1})*{2},{3})/{4})", RangeAddressPart, category.Address, RangeAddress, RangeAddressYg, MassSumPartialAddr.Address))
                    End If
                    YgPartialAddr.CellStyle = TitleRow.Cells(0).CellStyle
                    APartialRowRefs.YgRef = String.Format("{0}!{1}", rsltSheet.SheetName, YgPartialAddr.Address.ToString)

                    'ZgSumPartial
                    Dim ZgSumPartialAdr As ICell = partialRow.CreateCell(ZgSumAddr.ColumnIndex, CellType.Formula)
                    If hasNoDataRow Then
                        'Manage the Zero divide (number format if divide by 0 =0)
                        ZgSumPartialAdr.SetCellFormula(0)
                    Else
                        ZgSumPartialAdr.SetCellFormula(String.Format("IF({4}=0,0,SUMPRODUCT(({0}={1})*{2},{3})/{4})", RangeAddressPart, category.Address, RangeAddress, RangeAddressZg, MassSumPartialAddr.Address))
                    End If
                    ZgSumPartialAdr.CellStyle = TitleRow.Cells(0).CellStyle
                    APartialRowRefs.ZgRef = String.Format("{0}!{1}", rsltSheet.SheetName, ZgSumPartialAdr.Address.ToString)

                    ' This append gives each category one reference set per processed sheet, which
                    ' FillResultSheet_Partial later combines.
                    PartialResults(partialCategory).Add(APartialRowRefs)
                Next
            End If

        End Sub

        ''' <summary>
        ''' Builds the A1-style range of one column from the row under TitleRow down to
        ''' LastDataRowNum. If CellRangeAddress throws, the text "0" is returned in place of a
        ''' range.
        ''' </summary>
        Public Shared Function GetRangeByColumn(ColumnIndex As Integer, Sheet As ISheet, TitleRow As IRow, LastDataRowNum As Integer) As String
            Dim AFullRange As String

            Try
                Dim ars As New CellRangeAddress(TitleRow.RowNum + 1, LastDataRowNum, ColumnIndex, ColumnIndex)
                AFullRange = ars.FormatAsString()
            Catch ex As Exception
                AFullRange = 0
            End Try

            Return AFullRange
        End Function

        ''' <summary>
        ''' Writes one item row, with every column offset by SublayerColumnsCount - 1. The layer
        ''' path comes first, then quantity, unitary mass, margin, the mass-total formula, centre
        ''' X/Y/Z, geometric inertias and the kg-inertia formulas. UnitRatioToMeters is inserted
        ''' into the formulas as text, and values above 9999999 get the big-number style.
        ''' </summary>
        Public Shared Sub WriteItemToIRow(ByRef Row As IRow, LInf As SelteRenCommons_RH7.SelteRen.LayerInfos, G As Point3d, GInertia As Point3d, Quantity As Double, UnitRatioToMeters As String, ContentCellStyle As XSSFCellStyle, ContentCellStyleBigNumber As XSSFCellStyle, ContentCellPercentStyle As XSSFCellStyle, SublayerColumnsCount As Integer)

            If LInf.FullNameWithStiffenner.Contains("::") Then
                Dim tempPath As String = LInf.FullNameWithStiffenner
                ' Up to SublayerColumnsCount - 1 leading segments (indexes 0 to 3 with 5) get
                ' their own columns, and each is removed with its "::" from tempPath. Example:
                ' "Root::Deck::Plate" fills columns 0–2 with Root, Deck, Plate and column 4 with
                ' Plate. A six-level path fills 0–3 and puts the last two levels, still joined by
                ' "::", in column 4.
                For SplitIndex As Integer = 0 To Math.Min(Split(LInf.FullNameWithStiffenner, "::").Count - 1, SublayerColumnsCount - 2)
                    Dim SublayerNameInAcell As ICell = Row.CreateCell(SplitIndex, CellType.String)
                    tempPath = tempPath.Replace(Split(LInf.FullNameWithStiffenner, "::")(SplitIndex) & "::", "")
                    SublayerNameInAcell.SetCellValue(Split(LInf.FullNameWithStiffenner, "::")(SplitIndex))
                    SublayerNameInAcell.CellStyle = ContentCellStyle
                Next
                Dim SublayerNameInAcell_ As ICell = Row.CreateCell(0 + SublayerColumnsCount - 1, CellType.String)
                SublayerNameInAcell_.SetCellValue(tempPath)
                SublayerNameInAcell_.CellStyle = ContentCellStyle

            Else
                ' A path without "::" goes whole into the last name column, and the leading level
                ' columns stay empty.
                Dim FullLayerNameInAcell As ICell = Row.CreateCell(0 + SublayerColumnsCount - 1, CellType.String)
                FullLayerNameInAcell.SetCellValue(LInf.FullNameWithStiffenner)
                FullLayerNameInAcell.CellStyle = ContentCellStyle
            End If

            Dim QuantityACell As ICell = Row.CreateCell(1 + SublayerColumnsCount - 1, CellType.Numeric)
            QuantityACell.SetCellValue(Quantity)
            If Quantity > 9999999 Then
                QuantityACell.CellStyle = ContentCellStyleBigNumber
            Else
                QuantityACell.CellStyle = ContentCellStyle
            End If

            Dim MassACell As ICell = Row.CreateCell(2 + SublayerColumnsCount - 1, CellType.Numeric)
            MassACell.SetCellValue(LInf.Mass)
            If LInf.Mass > 9999999 Then
                MassACell.CellStyle = ContentCellStyleBigNumber
            Else
                MassACell.CellStyle = ContentCellStyle
            End If

            Dim MarginACell As ICell = Row.CreateCell(3 + SublayerColumnsCount - 1, CellType.Numeric)
            ' The margin is stored as a fraction under the percent style, so a margin of 5 is
            ' written 0.05.
            MarginACell.SetCellValue(LInf.Margin / 100)
            MarginACell.CellStyle = ContentCellPercentStyle

            Dim MassSumCell As ICell = Row.CreateCell(4 + SublayerColumnsCount - 1, CellType.Formula)
            Try
                ' Mass total = unitary mass × quantity × (1 + margin) × UnitRatioToMeters, e.g. 12
                ' × 3.5 × 1.05 × 1 = 44.1. If NPOI cannot parse the formula, the cell keeps the
                ' formula as quoted text, which is also printed on the Rhino command line.
                MassSumCell.SetCellFormula(String.Format("{1}*{2}*(1+{0})*{3}", New CellReference(MarginACell).FormatAsString(), New CellReference(MassACell).FormatAsString(), New CellReference(QuantityACell).FormatAsString(), UnitRatioToMeters))
            Catch ex As Exception
                MassSumCell.SetCellType(CellType.String)
                MassSumCell.SetCellValue(String.Format("""{1}*{2}*(1+{0})*{3}""", New CellReference(MarginACell).FormatAsString(), New CellReference(MassACell).FormatAsString(), New CellReference(QuantityACell).FormatAsString(), UnitRatioToMeters))
                RhinoApp.WriteLine("ERR:" & MassSumCell.StringCellValue)
            End Try
            MassSumCell.CellStyle = ContentCellStyle

            ' Centre coordinates and geometric inertias are plain values, so only the formula
            ' columns depend on UnitRatioToMeters.
            Dim XgInACell As ICell = Row.CreateCell(5 + SublayerColumnsCount - 1, CellType.Numeric)
            XgInACell.SetCellValue(G.X)
            If G.X > 9999999 Then
                XgInACell.CellStyle = ContentCellStyleBigNumber
            Else
                XgInACell.CellStyle = ContentCellStyle
            End If

            Dim YgInACell As ICell = Row.CreateCell(6 + SublayerColumnsCount - 1, CellType.Numeric)
            YgInACell.SetCellValue(G.Y)
            If G.Y > 9999999 Then
                YgInACell.CellStyle = ContentCellStyleBigNumber
            Else
                YgInACell.CellStyle = ContentCellStyle
            End If

            Dim ZgInACell As ICell = Row.CreateCell(7 + SublayerColumnsCount - 1, CellType.Numeric)
            ZgInACell.SetCellValue(G.Z)
            If G.Z > 9999999 Then
                ZgInACell.CellStyle = ContentCellStyleBigNumber
            Else
                ZgInACell.CellStyle = ContentCellStyle
            End If

            Dim IxxInACell As ICell = Row.CreateCell(8 + SublayerColumnsCount - 1, CellType.Numeric)
            IxxInACell.SetCellValue(GInertia.X)
            If GInertia.X > 9999999 Then
                IxxInACell.CellStyle = ContentCellStyleBigNumber
            Else
                IxxInACell.CellStyle = ContentCellStyle
            End If

            Dim IyyInACell As ICell = Row.CreateCell(9 + SublayerColumnsCount - 1, CellType.Numeric)
            IyyInACell.SetCellValue(GInertia.Y)
            IyyInACell.CellStyle = ContentCellStyle
            If GInertia.Y > 9999999 Then
                IyyInACell.CellStyle = ContentCellStyleBigNumber
            Else
                IyyInACell.CellStyle = ContentCellStyle
            End If

            Dim IzzInACell As ICell = Row.CreateCell(10 + SublayerColumnsCount - 1, CellType.Numeric)
            IzzInACell.SetCellValue(GInertia.Z)
            IzzInACell.CellStyle = ContentCellStyle
            If GInertia.Z > 9999999 Then
                IzzInACell.CellStyle = ContentCellStyleBigNumber
            Else
                IzzInACell.CellStyle = ContentCellStyle
            End If

            Dim IxxSumCell As ICell = Row.CreateCell(11 + SublayerColumnsCount - 1, CellType.Formula)
            ' kg inertia = unitary mass × geometric inertia × (1 + margin) × UnitRatioToMeters.
            ' The '$' fixes only the column of the mass and margin references.
            Dim IxxFormulaStr As String = String.Format("${1}*{2}*(1+${0})*{3}", New CellReference(MarginACell).FormatAsString(), New CellReference(MassACell).FormatAsString(), New CellReference(IxxInACell).FormatAsString(), UnitRatioToMeters)
            IxxSumCell.SetCellFormula(IxxFormulaStr)
            IxxSumCell.CellStyle = ContentCellStyleBigNumber

            Dim IyySumCell As ICell = Row.CreateCell(12 + SublayerColumnsCount - 1, CellType.Formula)
            Dim IyyFormulaStr As String = String.Format("${1}*{2}*(1+${0})*{3}", New CellReference(MarginACell).FormatAsString(), New CellReference(MassACell).FormatAsString(), New CellReference(IyyInACell).FormatAsString(), UnitRatioToMeters)
            IyySumCell.SetCellFormula(IyyFormulaStr)
            IyySumCell.CellStyle = ContentCellStyleBigNumber

            Dim IzzSumCell As ICell = Row.CreateCell(13 + SublayerColumnsCount - 1, CellType.Formula)
            Dim IzzFormulaStr As String = String.Format("${1}*{2}*(1+${0})*{3}", New CellReference(MarginACell).FormatAsString(), New CellReference(MassACell).FormatAsString(), New CellReference(IzzInACell).FormatAsString(), UnitRatioToMeters)
            IzzSumCell.SetCellFormula(IzzFormulaStr)
            IzzSumCell.CellStyle = ContentCellStyleBigNumber
        End Sub

        ''' <summary>
        ''' Bill of materials filled while layers are estimated. It holds four sorted dictionaries,
        ''' for points, curves, surfaces and solids, each keyed by name followed by material, so
        ''' equal pairs merge into one line and lines come out in key order.
        ''' </summary>
        Public Class BoM
            Private _BoM_Points As SortedDictionary(Of String, BoM_Item)
            Private _BoM_Curves As SortedDictionary(Of String, BoM_Item)
            Private _BoM_Surfaces As SortedDictionary(Of String, BoM_Item)
            Private _BoM_Solids As SortedDictionary(Of String, BoM_Item)


            Sub New()
                _BoM_Points = New SortedDictionary(Of String, BoM_Item)
                _BoM_Curves = New SortedDictionary(Of String, BoM_Item)
                _BoM_Surfaces = New SortedDictionary(Of String, BoM_Item)
                _BoM_Solids = New SortedDictionary(Of String, BoM_Item)
            End Sub

            Public ReadOnly Property BoM_Points As SortedDictionary(Of String, BoM_Item)
                Get
                    Return _BoM_Points
                End Get
            End Property

            Public ReadOnly Property BoM_Curves As SortedDictionary(Of String, BoM_Item)
                Get
                    Return _BoM_Curves
                End Get
            End Property

            Public ReadOnly Property BoM_Surfaces As SortedDictionary(Of String, BoM_Item)
                Get
                    Return _BoM_Surfaces
                End Get
            End Property


            Public ReadOnly Property BoM_Solids As SortedDictionary(Of String, BoM_Item)
                Get
                    Return _BoM_Solids
                End Get
            End Property

            Public Sub AddPoint(name As String, Qty As Integer, material As String)
                CreateOrIncrement_BoM(_BoM_Points, New BoM_Item(name, Qty, material), 0)
            End Sub

            Public Sub AddCurve(name As String, Length As Double, material As String, margin As Double)
                CreateOrIncrement_BoM(_BoM_Curves, New BoM_Item(name, Length, material), margin)
            End Sub

            Public Sub AddSurface(name As String, Area As Double, material As String, margin As Double)
                CreateOrIncrement_BoM(_BoM_Surfaces, New BoM_Item(name, Area, material), margin)
            End Sub

            Public Sub AddSolid(name As String, Volume As Double, material As String, margin As Double)
                CreateOrIncrement_BoM(_BoM_Solids, New BoM_Item(name, Volume, material), margin)
            End Sub

            ''' <summary>
            ''' Adds the item's value, raised by the margin percent, to any value already stored
            ''' under the same key, then stores a new item in its place. Example: 10 at margin 5
            ''' gives 10.5, and a second 4 at margin 5 adds 4.2 for 14.7. Points pass margin 0, so
            ''' their quantities simply add up.
            ''' </summary>
            Public Sub CreateOrIncrement_BoM(ByRef dict As SortedDictionary(Of String, BoM_Item), item As BoM_Item, Optional margin As Double = 0)
                Dim key As String = item.Name & item.Material
                Dim NewValue As Double = item.BoM_Value + item.BoM_Value * margin / 100
                If dict.ContainsKey(key) Then NewValue += dict(key).BoM_Value
                dict(key) = New BoM_Item(item.Name, NewValue, item.Material)
            End Sub

            ''' <summary>
            ''' A value type, so an entry is replaced rather than edited in place, as
            ''' CreateOrIncrement_BoM does.
            ''' </summary>
            Public Structure BoM_Item
                Public Name As String
                Public BoM_Value As Double
                Public Material As String
                Sub New(name As String, value As Double, material As String)
                    Me.Name = name
                    Me.BoM_Value = value
                    Me.Material = material
                End Sub
            End Structure
        End Class

        ''' <summary>
        ''' Pairs a geometry with a document object id and is collected into RsltGeom from each
        ''' layer's result.
        ''' </summary>
        Public Structure GeometryWithObjID
            Public geometry As Rhino.Geometry.GeometryBase
            Public ID As Guid
            Public Sub New(geometry As Rhino.Geometry.GeometryBase, iD As Guid)
                Me.geometry = geometry
                Me.ID = iD
            End Sub
        End Structure

        ''' <summary>
        ''' Display conduit that draws the computed centre of gravity as a red X with three red axis
        ''' lines, each 2·AxisLength long. It draws only in the viewport whose ID it was given.
        ''' </summary>
        Public Class ProjectWeightEstimatePreview
            Inherits Rhino.Display.DisplayConduit

            Public _GravityCenter As Point3d
            Public _ID As Guid

            Public Property GravityCenter As Point3d
                Get
                    Return _GravityCenter
                End Get
                Set(val As Point3d)
                    _GravityCenter = val
                End Set
            End Property

            ''' <summary>
            ''' The constructor always overwrites this default with its AxisLength argument.
            ''' </summary>
            Public Property AxisLength As Double = 200000


            Public Sub New(GravityCenter As Point3d, ID As Guid, AxisLength As Double)
                _GravityCenter = GravityCenter
                _ID = ID
                _AxisLength = AxisLength
                ' Enabling the conduit in the constructor starts drawing at once, without any
                ' further call.
                Me.Enabled = True
            End Sub

            'Calculate the bounding box in regards to the component (not required but nice to have)
            Protected Overrides Sub CalculateBoundingBox(e As Rhino.Display.CalculateBoundingBoxEventArgs)
                ' The box covers the six axis end points, so ZoomExtents in the preview view
                ' includes the full axes as well as the document geometry.
                MyBase.CalculateBoundingBox(e)

                'Use a group of points to create a bounding box
                Dim _boundingbox As BoundingBox = New BoundingBox(New List(Of Point3d)({
                                                           New Point3d(GravityCenter.X + _AxisLength, GravityCenter.Y, GravityCenter.Z),
                                                           New Point3d(GravityCenter.X - _AxisLength, GravityCenter.Y, GravityCenter.Z),
                                                           New Point3d(GravityCenter.X, GravityCenter.Y + _AxisLength, GravityCenter.Z),
                                                           New Point3d(GravityCenter.X, GravityCenter.Y - _AxisLength, GravityCenter.Z),
                                                           New Point3d(GravityCenter.X, GravityCenter.Y, GravityCenter.Z + _AxisLength),
                                                           New Point3d(GravityCenter.X, GravityCenter.Y, GravityCenter.Z - _AxisLength)}))

                e.IncludeBoundingBox(_boundingbox)

            End Sub


            Protected Overrides Sub DrawForeground(e As Rhino.Display.DrawEventArgs)
                MyBase.DrawForeground(e)

                'Draw the gravity center and its axes in the preview viewport
                If e.Display.Viewport.Id = _ID Then
                    ' The viewport ID check keeps the marker out of every other viewport; the
                    ' point size and line thickness are 2.
                    e.Display.DrawPoint(GravityCenter, Rhino.Display.PointStyle.X, 2, Color.Red)
                    e.Display.DrawLine(New Point3d(GravityCenter.X + _AxisLength, GravityCenter.Y, GravityCenter.Z), New Point3d(GravityCenter.X - _AxisLength, GravityCenter.Y, GravityCenter.Z), Color.Red, 2)
                    e.Display.DrawLine(New Point3d(GravityCenter.X, GravityCenter.Y + _AxisLength, GravityCenter.Z), New Point3d(GravityCenter.X, GravityCenter.Y - _AxisLength, GravityCenter.Z), Color.Red, 2)
                    e.Display.DrawLine(New Point3d(GravityCenter.X, GravityCenter.Y, GravityCenter.Z + _AxisLength), New Point3d(GravityCenter.X, GravityCenter.Y, GravityCenter.Z - _AxisLength), Color.Red, 2)
                End If
            End Sub

        End Class

        ''' <summary>
        ''' Per-layer outcome returned by EstimateLayerWeight2: a success flag, an error text that
        ''' the caller concatenates, and the geometry handled.
        ''' </summary>
        Public Structure ELW_Result
            Public Success As Boolean
            Public ErrMessage As String
            Public GeometryList As List(Of GeometryWithObjID)
        End Structure

        ''' <summary>
        ''' Sheet-qualified cell addresses of one total or partial row, for mass, centre X/Y/Z and
        ''' inertia X/Y/Z. They are kept as text so Results and summary formulas can point at them,
        ''' and partial rows leave the inertia entries empty.
        ''' </summary>
        Public Structure RsltCellReferences
            Public MassSumRef As String
            Public XgRef As String
            Public YgRef As String
            Public ZgRef As String
            Public IxxRef As String
            Public IyyRef As String
            Public IzzRef As String
        End Structure


    End Class
End Namespace
