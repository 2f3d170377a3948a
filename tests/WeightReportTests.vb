Imports NPOI.SS.UserModel
Imports NPOI.XSSF.UserModel
Imports MarineWeightSchedule
Imports MarineWeightSchedule.MarineWeightSchedule

''' <summary>Jobs 9 and 10: the weight reports, and the layer estimate they rest on.</summary>
Public Class WeightReportTests
    Private ReadOnly doc As RhinoDoc = NewDoc()

    ''' <summary>A ship in millimetres: (mass kg, G) of each part as computed by hand.</summary>
    Private Function BuildShip() As List(Of Tuple(Of Double, Point3d))
        ' 10 x 2 x 0.1 m box at 12 kg/m3 and 5 %
        AddTo(doc, LayerPath(doc, "Ship::Hull::Bottom::Plate [12;5;GRP]"), Box(0, 0, 0, 10000, 2000, 100))
        ' 10 x 1 m side at 3 kg/m2
        AddTo(doc, LayerPath(doc, "Ship::Hull::Side::Skin [3]"), Brep.CreateFromCornerPoints(New Point3d(0, 0, 0), New Point3d(10000, 0, 0), New Point3d(10000, 0, 1000), New Point3d(0, 0, 1000), 0.001))
        ' 1 m + 0.5 m frame at 2 kg/m and 10 %
        AddTo(doc, LayerPath(doc, "Ship::Hull::Frames::Frame [2;10]"), New PolylineCurve({New Point3d(2000, 0, 0), New Point3d(2000, 1000, 0), New Point3d(2000, 1000, 500)}))
        ' two bollards of 5 kg
        Dim bollards = LayerPath(doc, "Ship::Deck::Fittings::Bollards [5]")
        ' Two 5 kg points average to (2000, 0, 500).
        AddTo(doc, bollards, New Point(New Point3d(1000, 0, 500)))
        AddTo(doc, bollards, New Point(New Point3d(3000, 0, 500)))
        ' a 250 kg GBlock
        Dim engine = doc.InstanceDefinitions(doc.InstanceDefinitions.Add("Engine", "", Point3d.Origin, {Box(-100, -100, 0, 100, 100, 200)}))
        ' The G is stored in definition coordinates, and the instance's move of (6000, 1000, 100)
        ' puts it at (6000, 1000, 200).
        GCenterBlockDataClass.SetGBlockData(engine, New GCenterBlockDataClass With {.Name = "MainEngine", .Mass = 250, .GCenter = New Point3d(0, 0, 100)})
        AddTo(doc, LayerPath(doc, "Ship::Deck::Equipment::Engines"), New InstanceReferenceGeometry(engine.Id, Move(6000, 1000, 100)))
        ' a hidden layer is not weighed
        AddTo(doc, LayerPath(doc, "Ship::Hull::Ghost [1000]", False), Box(0, 0, 0, 1000, 1000, 1000))
        ' Expected parts, worked by hand. The bottom is 2 m3 at 12 kg/m3 plus 5 %. The side is 10
        ' m2 at 3 kg/m2. The frame is 1.5 m at 2 kg/m plus 10 %, with its G weighted by length: y
        ' = (1*500 + 0.5*1000)/1.5 = 2000/3 and z = 0.5*250/1.5 = 250/3. The hidden Ghost layer
        ' adds nothing.
        Return New List(Of Tuple(Of Double, Point3d)) From {
            Tuple.Create(12 * 2 * 1.05, New Point3d(5000, 1000, 50)),
            Tuple.Create(3 * 10.0, New Point3d(5000, 0, 500)),
            Tuple.Create(2 * 1.5 * 1.1, New Point3d(2000, 2000 / 3, 250 / 3)),
            Tuple.Create(10.0, New Point3d(2000, 0, 500)),
            Tuple.Create(250.0, New Point3d(6000, 1000, 200))}
    End Function

    Private Shared Sub AssertTotals(parts As IEnumerable(Of Tuple(Of Double, Point3d)), results As ISheet)
        ' Row 14 of Results holds the total mass in column B and the mass-weighted G in columns C
        ' to E.
        Dim mass = parts.Sum(Function(p) p.Item1)
        Assert.Equal(mass, Value(results, 14, 1), 6)
        Assert.Equal(parts.Sum(Function(p) p.Item1 * p.Item2.X) / mass, Value(results, 14, 2), 6)
        Assert.Equal(parts.Sum(Function(p) p.Item1 * p.Item2.Y) / mass, Value(results, 14, 3), 6)
        Assert.Equal(parts.Sum(Function(p) p.Item1 * p.Item2.Z) / mass, Value(results, 14, 4), 6)
    End Sub

    <Fact>
    Public Sub ProjectWeightReport_SavesTotalsMatchingAHandComputation()
        Dim parts = BuildShip()
        Dim output As String = Nothing
        Dim book = RunReport("ProjectWeightReport", "Enter", output)
        AssertTotals(parts, book.GetSheet("Results"))
        Dim bom = book.GetSheet("BillOfMaterials")
        ' The bill of materials has a row for the plate layer, whose third data field, GRP,
        ' appears in column B.
        Assert.Contains(Enumerable.Range(0, bom.LastRowNum + 1), Function(r) bom.GetRow(r)?.GetCell(0)?.StringCellValue = "Plate [12;5;GRP]" AndAlso bom.GetRow(r).GetCell(1).StringCellValue = "GRP")
        Dim points = book.GetSheet("Points")
        ' The Bottom row is searched for in rows 27 to 36 of Points.
        Dim bottom = Enumerable.Range(27, 10).First(Function(r) points.GetRow(r)?.GetCell(0)?.StringCellValue = "Bottom")
        Assert.Equal(parts(0).Item1, Value(points, bottom, 1), 6)
        ' Bottom has items on the Volumes sheet only: its partial G stays the plate's G.
        Assert.Equal(parts(0).Item2.X, Value(points, bottom, 2), 6)
        Assert.Equal(parts(0).Item2.Y, Value(points, bottom, 3), 6)
        Assert.Equal(parts(0).Item2.Z, Value(points, bottom, 4), 6)
        Assert.Equal(2, CType(book.GetSheet("Results"), XSSFSheet).GetDrawingPatriarch().GetShapes().Count)
    End Sub

    <Fact>
    Public Sub ProjectWeightReportByHullSection_SectionsAddUpToTheWholeShip_AndDrawsTheirPieces()
        BuildShip()
        Dim output As String = Nothing
        ' The typed answers include the section limits 0, 5000 and 12000, which give two sections.
        Dim book = RunReport("ProjectWeightReportByHullSection", "1 Yes 0 5000 12000 Enter", output, RunMode.Interactive)
        Dim whole = Value(book.GetSheet("Results"), 14, 1)
        Dim s1 = Value(book.GetSheet("S001_Results"), 14, 1), s2 = Value(book.GetSheet("S002_Results"), 14, 1)
        Assert.Equal(whole, s1 + s2, 6)
        ' Section 1 (x from 0 to 5000) takes half the bottom (1 m3) and half the side (5 m2), plus
        ' the whole frame at x = 2000 and both bollards. The engine at x = 6000 falls in section
        ' 2.
        Assert.Equal(12 * 1 * 1.05 + 3 * 5 + 2 * 1.5 * 1.1 + 10, s1, 6)
        Dim drawn = doc.Layers.FindName("S001")
        Assert.False(drawn.IsVisible)
        ' The five pieces drawn for section 1 are the bottom half, the side half, the frame and
        ' the two bollards, on the hidden layer S001.
        Assert.Equal(5, doc.Objects.FindByLayer(drawn).Length)
    End Sub

    <Fact>
    Public Sub ProjectWeightReportByHullSection_ListsOnlyTheObjectsOutsideEverySection()
        BuildShip()
        ' At x = 20000 this bollard lies beyond the last section limit of 12000.
        Dim outside = AddTo(doc, LayerPath(doc, "Ship::Deck::Fittings::Bollards [5]"), New Point(New Point3d(20000, 0, 500)))
        Dim output As String = Nothing
        RunReport("ProjectWeightReportByHullSection", "0 5000 12000 Enter", output)
        ' The message gives the id of each missing object on its own line, followed by a blank
        ' line.
        Assert.Contains("ERROR - missing objects:" & vbCrLf & outside.ToString() & vbCrLf & Environment.NewLine, output)
    End Sub

    <Fact>
    Public Sub ProjectWeightReport_LayerWithGeometryAndNoData_FailsNamingIt()
        BuildShip()
        ' The layer name has no bracketed data, so the report fails and names the layer's full
        ' path.
        AddTo(doc, LayerPath(doc, "Ship::Hull::Loose"), New Point(New Point3d(1, 2, 3)))
        Dim output As String = Nothing
        Assert.Equal(Result.Failure, RunTk("ProjectWeightReport", "Enter", output))
        Assert.Contains("Layer ""Ship::Hull::Loose"": it holds geometry but its name carries no layer data", output)
    End Sub

    ''' <summary>Runs the estimate of one layer into an empty workbook and returns its first data row's mass.</summary>
    Private Function Estimate(layer As Layer, section As BoundingBox, ByRef result As MarineWeightSchedule_Common.ELW_Result, Optional sheet As String = "Surfaces") As Double
        Dim book As New XSSFWorkbook()
        Dim sheets = {"Points", "Curves", "Surfaces", "Volumes"}.Select(Function(n) book.CreateSheet(n)).ToArray()
        ' Every sheet starts writing at row 12. The mass is read back from the first data row, at
        ' column I.
        Dim rows = {12, 12, 12, 12}
        result = MarineWeightSchedule_Common.EstimateLayerWeight2(doc, layer, book, sheets(0), sheets(1), sheets(2), sheets(3), New MarineWeightSchedule_Common.BoM, section, 5, rows(0), rows(1), rows(2), rows(3))
        Dim s = book.GetSheet(sheet)
        ' When no row was written, 0 is returned instead of reading a missing row.
        Return If(s.GetRow(12) Is Nothing, 0, Value(s, 12, 8))
    End Function

    <Fact>
    Public Sub Estimate_MassFormulaAppliesTheUnitRatioAndTheMargin()
        Dim result As New MarineWeightSchedule_Common.ELW_Result
        Dim plate = LayerPath(doc, "Plate [4;10]")
        ' 2000 by 1000 mm is 2 m2, times 4 kg/m2 plus 10 %, which is 8.8 kg.
        AddTo(doc, plate, Brep.CreateFromCornerPoints(New Point3d(0, 0, 0), New Point3d(2000, 0, 0), New Point3d(2000, 1000, 0), New Point3d(0, 1000, 0), 0.001))
        Assert.Equal(4 * 2 * 1.1, Estimate(plate, BoundingBox.Unset, result), 9)
        ' Read as metres, the same geometry is 2000 by 1000 m, which is 2,000,000 m2. This shows
        ' the unit ratio being applied.
        doc.ModelUnitSystem = UnitSystem.Meters
        Assert.Equal(4 * 2000000 * 1.1, Estimate(plate, BoundingBox.Unset, result), 3)
    End Sub

    <Fact>
    Public Sub Estimate_SectionBoxCutsSolidsSurfacesAndCurves_AndSkipsWhatLiesOutside()
        Dim result As New MarineWeightSchedule_Common.ELW_Result
        ' The section box spans x from 0 to 1000 and is wide in Y and Z.
        Dim section As New BoundingBox(0, -5000, -5000, 1000, 5000, 5000)
        Dim solid = LayerPath(doc, "Solid [1]"), surface = LayerPath(doc, "Surface [1]"), line = LayerPath(doc, "Line [1]")
        ' This box runs from x = -1000 to 3000, and the cut leaves 1 m3. The second box starts at
        ' 2000, lies wholly outside the section and is skipped, so one geometry remains.
        AddTo(doc, solid, Box(-1000, 0, 0, 3000, 1000, 1000))
        AddTo(doc, solid, Box(2000, 0, 0, 3000, 1000, 1000))
        AddTo(doc, surface, Brep.CreateFromCornerPoints(New Point3d(-1000, 0, 0), New Point3d(3000, 0, 0), New Point3d(3000, 1000, 0), New Point3d(-1000, 1000, 0), 0.001))
        ' The line runs from x = 500 to 1500. The cut keeps 500 to 1000, which is 0.5 m, and the
        ' last assertion checks that piece's bounding box.
        AddTo(doc, line, New PolylineCurve({New Point3d(500, 0, 0), New Point3d(1500, 0, 0)}))
        Assert.Equal(1, Estimate(solid, section, result, "Volumes"), 9)
        Assert.Single(result.GeometryList)
        Assert.Equal(1, Estimate(surface, section, result), 9)
        Assert.Equal(0.5, Estimate(line, section, result, "Curves"), 9)
        Assert.Equal(New BoundingBox(500, 0, 0, 1000, 0, 0), result.GeometryList(0).geometry.GetBoundingBox(True))
    End Sub

    <Fact>
    Public Sub Estimate_GBlockRowsUseTheGroupedMass_AndFailWithoutData()
        Dim result As New MarineWeightSchedule_Common.ELW_Result
        Dim blocks = LayerPath(doc, "Deck::Blocks")
        Dim winch = doc.InstanceDefinitions(doc.InstanceDefinitions.Add("Winch", "", Point3d.Origin, {Box(0, 0, 0, 1, 1, 1)}))
        GCenterBlockDataClass.SetGBlockData(winch, New GCenterBlockDataClass With {.Name = "Winch A", .Mass = 80, .GCenter = Point3d.Origin})
        AddTo(doc, blocks, New InstanceReferenceGeometry(winch.Id, Move(10, 0, 0)))
        ' The GBlock row's mass comes from the definition's data (80 kg), not from its box.
        Assert.Equal(80, Estimate(blocks, BoundingBox.Unset, result, "Points"), 9)
        Assert.True(result.Success)
        Dim bare = doc.InstanceDefinitions(doc.InstanceDefinitions.Add("Bare", "", Point3d.Origin, {Box(0, 0, 0, 1, 1, 1)}))
        ' An instance whose definition has no data makes the whole layer estimate unsuccessful,
        ' and the error message names the layer path.
        AddTo(doc, blocks, New InstanceReferenceGeometry(bare.Id, Move(20, 0, 0)))
        Estimate(blocks, BoundingBox.Unset, result, "Points")
        Assert.False(result.Success)
        Assert.Contains("Deck::Blocks", result.ErrMessage)
    End Sub
End Class
