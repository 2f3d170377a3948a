Imports MarineWeightSchedule

''' <summary>Jobs 3 to 8: GBlock data on block definitions, through the commands behind the licence.</summary>
Public Class GBlockTests
    ''' <summary>
    ''' xUnit makes a new instance of the class for each test, so every test starts from the fresh
    ''' headless document and definitions built by the constructor, and no GBlock data carries over
    ''' between tests.
    ''' </summary>
    Private ReadOnly doc As RhinoDoc = NewDoc()
    Private ReadOnly layer As Layer = LayerPath(doc, "Blocks")
    Private ReadOnly engine, pump, skid, crate As InstanceDefinition
    Private ReadOnly engineId, skidId, crateId As Guid
    ''' <summary>
    ''' The product applies the rotation first and then the move, so a definition point (x, y, z)
    ''' lands at (1000 - y, x, z). For example, a stored G of (20, 0, 30) becomes (1000, 20, 30) in
    ''' the world.
    ''' </summary>
    Private ReadOnly rotatedMoved As Transform = Move(1000, 0, 0) * Transform.Rotation(Math.PI / 2, Vector3d.ZAxis, Point3d.Origin)

    ''' <summary>
    ''' The constructor builds Engine (one rotated model-space instance and one page-space
    ''' instance), Pump nested inside Skid, Crate, and a hidden instance of Hidden. All of them sit
    ''' on the one "Blocks" layer.
    ''' </summary>
    Public Sub New()
        Dim defs = doc.InstanceDefinitions
        engine = defs(defs.Add("Engine", "", Point3d.Origin, {Box(0, 0, 0, 100, 50, 40)}))
        pump = defs(defs.Add("Pump", "", Point3d.Origin, {New Point(New Point3d(0, 0, 0))}))
        ' Skid holds its own 10 mm box and a Pump reference lifted 100 in Z. A Pump G at its own
        ' origin therefore sits at z = 100 in Skid coordinates.
        skid = defs(defs.Add("Skid", "", Point3d.Origin, {Box(0, 0, 0, 10, 10, 10), New InstanceReferenceGeometry(pump.Id, Move(0, 0, 100))}))
        crate = defs(defs.Add("Crate", "", Point3d.Origin, {Box(0, 0, 0, 1, 1, 1)}))
        engineId = AddTo(doc, layer, New InstanceReferenceGeometry(engine.Id, rotatedMoved))
        ' This instance's id is dropped. It only checks that commands which walk the model leave
        ' page-space instances out.
        AddTo(doc, layer, New InstanceReferenceGeometry(engine.Id, Move(0, 5000, 0)), ActiveSpace.PageSpace)
        skidId = AddTo(doc, layer, New InstanceReferenceGeometry(skid.Id, Move(0, 2000, 0)))
        crateId = AddTo(doc, layer, New InstanceReferenceGeometry(crate.Id, Move(-500, 0, 0)))
        Dim hidden = defs(defs.Add("Hidden", "", Point3d.Origin, {Box(0, 0, 0, 1, 1, 1)}))
        ' The hidden instance is on the same layer, with Visible set to False in its attributes,
        ' so a command that skips invisible objects never offers it.
        doc.Objects.Add(New InstanceReferenceGeometry(hidden.Id, Transform.Identity), New ObjectAttributes With {.LayerIndex = layer.Index, .Visible = False})
    End Sub

    Private Sub SetData(idef As InstanceDefinition, name As String, mass As Double, g As Point3d)
        ' Writes the data straight onto the definition, without going through a command, so tests
        ' can set up state before calling the commands under test.
        GCenterBlockDataClass.SetGBlockData(idef, New GCenterBlockDataClass With {.Name = name, .Mass = mass, .GCenter = g})
    End Sub

    <Fact>
    Public Sub SetData_ThenReadData_GiveBackNameMassWorldGAndGroupG()
        Dim output As String = Nothing
        ' The typed tokens answer the prompts in order: instance id, world G, mass and name.
        Assert.Equal(Result.Success, RunTk("GBlock_SetData", engineId.ToString() & " 1000,20,30 250 EngineBlock", output))
        ' The world G (1000,20,30) is stored in definition coordinates: rotated back by -90 degrees about Z.
        Dim stored = GCenterBlockDataClass.ReadFromGBlockDef(engine, doc)
        Assert.Equal(20, stored.GCenter.X, 6)
        Assert.Equal(0, stored.GCenter.Y, 6)
        Assert.Equal(30, stored.GCenter.Z, 6)
        Assert.Equal(Result.Success, RunTk("GBlock_ReadData", engineId.ToString(), output))
        Assert.Contains("EngineBlock: 250 kg  (1000,20,30)", output)
        Assert.Contains("Group G location: 1000,20,30", output)

        ' Group G for the Skid instance: Skid is 100 kg at its origin and Pump is 300 kg at z =
        ' 100 in Skid coordinates. The group is 400 kg with z = (100*0 + 300*100)/400 = 75, moved
        ' by (0, 2000, 0).
        SetData(skid, "SkidFrame", 100, New Point3d(0, 0, 0))
        SetData(pump, "PumpUnit", 300, New Point3d(0, 0, 0))
        Assert.Equal(Result.Success, RunTk("GBlock_ReadData", skidId.ToString(), output))
        ' The instance's own line gives only the Skid definition's G, carried to the world, so it
        ' has no Z shift from the Pump.
        Assert.Contains("SkidFrame: 100 kg  (0,2000,0)", output)
        Assert.Contains("Group G location: 0,2000,75", output)
    End Sub

    <Fact>
    Public Sub SetData_CancelledAtTheName_WritesNothing()
        Dim output As String = Nothing
        ' Escape at the name prompt cancels in both Interactive and Scripted modes, even though a
        ' point and a mass were already given.
        Assert.Equal(Result.Cancel, RunTk("GBlock_SetData", crateId.ToString() & " 0,0,0 5 Escape", output, RunMode.Interactive))
        Assert.Equal(Result.Cancel, RunTk("GBlock_SetData", crateId.ToString() & " 0,0,0 5 Escape", output))
        Assert.Null(GCenterBlockDataClass.ReadFromGBlockDef(crate, doc))
    End Sub

    <Fact>
    Public Sub ReadData_OnAnInstanceWithoutData_SaysSoAndFails()
        Dim output As String = Nothing
        Assert.Equal(Result.Failure, RunTk("GBlock_ReadData", crateId.ToString(), output))
        Assert.Contains("has no GBlock data", output)
    End Sub

    <Fact>
    Public Sub GetList_ListsEveryDefinition()
        SetData(engine, "EngineBlock", 12.5, Point3d.Origin)
        Dim output As String = Nothing
        Assert.Equal(Result.Success, RunTk("GBlock_GetList", "", output))
        Dim lines = output.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Contains(lines, Function(l) l.StartsWith("""Engine""") AndAlso l.Contains("is a GBlock") AndAlso l.Contains("Mass=12.5 kg") AndAlso l.Contains("""EngineBlock"""))
        Assert.Contains(lines, Function(l) l.StartsWith("""Crate""") AndAlso l.Contains("is not a GBlock"))
        ' Five definitions were added (Engine, Pump, Skid, Crate and Hidden), and each gets one
        ' line that starts with its quoted name, whether or not it has data.
        Assert.Equal(5, lines.Count(Function(l) l.StartsWith("""")))
    End Sub

    <Fact>
    Public Sub Select_SelectsOnlyModelSpaceInstancesOfTheChosenGBlocks()
        SetData(engine, "EngineBlock", 1, Point3d.Origin)
        SetData(skid, "SkidFrame", 1, Point3d.Origin)
        ' The Crate is selected beforehand. Because the expected list holds only the Engine, the
        ' command must leave this earlier selection out of the result.
        doc.Objects.Find(crateId).Select(True)
        Dim output As String = Nothing
        Assert.Equal(Result.Success, RunTk("Gblock_Select", "EngineBlock", output))
        Dim selected = doc.Objects.Where(Function(o) o.IsSelected(False) = 1).Select(Function(o) o.Id).ToList()
        ' Only the model-space Engine is selected. The page-space Engine shares the definition,
        ' and the Skid also has data but was not chosen by name.
        Assert.Equal({engineId}, selected)
        Assert.Equal(Result.Cancel, RunTk("Gblock_Select", "Escape", output))
    End Sub

    <Fact>
    Public Sub Rename_StoresTheNewName()
        SetData(engine, "EngineBlock", 7, New Point3d(1, 2, 3))
        Dim output As String = Nothing
        ' The tokens give the current GBlock name and then the new one.
        Assert.Equal(Result.Success, RunTk("GBlock_Rename", "EngineBlock MainEngine", output))
        Dim renamed = GCenterBlockDataClass.ReadFromGBlockDef(engine, doc)
        Assert.Equal("MainEngine", renamed.Name)
        Assert.Equal(7, renamed.Mass)
        Assert.Equal(Result.Cancel, RunTk("GBlock_Rename", "MainEngine Escape", output))
    End Sub

    <Fact>
    Public Sub SelectNextMissingData_CyclesThroughDefinitionsWithoutData_ThenSaysAllAreValid()
        Dim output As String = Nothing
        Dim picked As New List(Of Guid)
        For i = 1 To 4
            Assert.Equal(Result.Success, RunTk("GBlock_SelectNextMissingData", "", output))
            ' Single throws unless exactly one object is selected after each run, so each call
            ' replaces the previous pick.
            picked.Add(doc.Objects.Single(Function(o) o.IsSelected(False) = 1).Id)
        Next
        ' Engine, Skid and Crate lack data (the page-space Engine and the hidden instance are never offered); the cycle wraps.
        Assert.Equal(3, picked.Take(3).Distinct().Count())
        Assert.Equal(picked(0), picked(3))
        ' The command zooms to its pick, so after the runs the active viewport holds a valid
        ' zoomed box.
        Assert.True(doc.Views.ActiveView.ActiveViewport.ZoomedBox.IsValid)
        For Each idef In {engine, skid, crate}
            SetData(idef, idef.Name, 1, Point3d.Origin)
        Next
        ' With all three model-space definitions given data, the next run selects nothing and
        ' reports that every instance is covered.
        Assert.Equal(Result.Success, RunTk("GBlock_SelectNextMissingData", "", output))
        Assert.Contains("Every block instance in the model has GBlock data.", output)
    End Sub

    <Fact>
    Public Sub GroupedData_TakesNestedGBlocksByDepthAndBox()
        SetData(skid, "SkidFrame", 100, New Point3d(0, 0, 0))
        SetData(pump, "PumpUnit", 300, New Point3d(0, 0, 0))
        Dim instance = CType(doc.Objects.Find(skidId).Geometry, InstanceReferenceGeometry)
        ' BoundingBox.Unset with depth -1 takes every nested level and applies no box. The next
        ' call, with depth 0, keeps only the top-level Skid (100 kg).
        Dim all = GCenterBlockDataClass.GetGblockDefinitionGroupedData2(instance, BoundingBox.Unset, -1)
        Assert.Equal(400, all.Mass)
        Assert.Equal(New Point3d(0, 2000, 75), all.GCenter)
        Assert.Equal(100, GCenterBlockDataClass.GetGblockDefinitionGroupedData2(instance, BoundingBox.Unset, 0).Mass)
        ' This world box reaches z = 50. It holds the Skid G at (0, 2000, 0) but not the Pump G at
        ' (0, 2000, 100), so only 100 kg remains.
        Dim lowBox = GCenterBlockDataClass.GetGblockDefinitionGroupedData2(instance, New BoundingBox(-1, 1990, -1, 1, 2010, 50), -1)
        Assert.Equal(100, lowBox.Mass)
        ' A box that holds no G gives a zero-mass result rather than Nothing. Nothing is returned
        ' only for the Crate, which has no data.
        Assert.Equal(0, GCenterBlockDataClass.GetGblockDefinitionGroupedData2(instance, New BoundingBox(5, 5, 5, 6, 6, 6), -1).Mass)
        Assert.Null(GCenterBlockDataClass.GetGblockDefinitionGroupedData2(CType(doc.Objects.Find(crateId).Geometry, InstanceReferenceGeometry), BoundingBox.Unset, -1))
    End Sub
End Class
