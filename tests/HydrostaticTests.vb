Imports System.Reflection
Imports NPOI.SS.UserModel

''' <summary>Job 11: the hydrostatic table, from the host's Hydrostatics at each waterline height.</summary>
Public Class HydrostaticTests
    ''' <summary>
    ''' Each test gets its own document, with the box hull below added on a "Hull" layer.
    ''' </summary>
    Private ReadOnly doc As RhinoDoc = NewDoc()
    ' A 10 m x 2 m x 2 m box hull in millimetres
    Private ReadOnly hull As Guid = AddTo(doc, LayerPath(doc, "Hull"), Box(0, -1000, 0, 10000, 1000, 2000))

    ''' <summary>Row values for a waterline at draft d metres on the box hull with density rho.</summary>
    Private Shared Sub AssertRow(sheet As ISheet, row As Integer, te As Double, rho As Double, Optional unitsPerMetre As Double = 1000)
        ' d is the draft in metres. te itself is in model units.
        Dim d = te / unitsPerMetre
        ' These values follow from the 10 m by 2 m box. For example, 20*d is the volume,
        ' rho*20*d*1000 is the displacement, d/2 is the height of the centre of buoyancy, and 20 +
        ' 24*d is the wetted area (bottom 20, sides 2*10*d, ends 2*2*d). At d = 1 m with rho =
        ' 1.025 that gives 20, 20500, 0.5 and 44.
        Dim expected = {te, 20 * d, rho * 20 * d * 1000, 5, 0, d / 2, 20 + 24 * d, 10, 2, 20, 5, 0}
        For col = 0 To expected.Length - 1
            ' A tolerance of two decimals absorbs rounding in the host's reported results.
            Assert.Equal(expected(col), Value(sheet, row, col), 2)
        Next
    End Sub

    <Fact>
    Public Sub HydrostaticReport_WritesOneRowPerHeight_WithAutoMinMaxOrTypedOptions()
        Dim output As String = Nothing
        Dim sheet = RunReport("HydrostaticReport", hull.ToString() & " AutoMinMax Enter", output).GetSheetAt(0)
        ' Without a typed density, the value 1.025 is written into the sheet.
        Assert.Equal(1.025, Value(sheet, 7, 1))
        ' AutoMinMax fills rows up to index 11, and the last two are at 1000 and 2000 mm, the
        ' hull's full height.
        Assert.Equal(11, sheet.LastRowNum)
        AssertRow(sheet, 10, 1000, 1.025)
        AssertRow(sheet, 11, 2000, 1.025)

        sheet = RunReport("HydrostaticReport", hull.ToString() & " TEmin_mm=500 TEmax_mm=1500 Delta_mm=250 Density=1 Enter", output).GetSheetAt(0)
        ' (1500 - 500)/250 + 1 = 5 heights, in rows 9 to 13.
        Assert.Equal(13, sheet.LastRowNum)
        For i = 0 To 4
            AssertRow(sheet, 9 + i, 500 + 250 * i, 1)
        Next

        ' TEmin equal to TEmax: one height
        sheet = RunReport("HydrostaticReport", hull.ToString() & " TEmax_mm=1000 TEmin_mm=1000 Density=1 Enter", output).GetSheetAt(0)
        Assert.Equal(9, sheet.LastRowNum)
        AssertRow(sheet, 9, 1000, 1)
    End Sub

    <Fact>
    Public Sub HydrostaticReport_MetreModelUnderACommaDecimalCulture_WritesFractionalHeightsAndKg()
        ' In a metre model the prompts offer _m options in place of _mm.
        doc.ModelUnitSystem = UnitSystem.Meters
        Dim hullInMetres = AddTo(doc, LayerPath(doc, "Hull"), Box(0, -1, 0, 10, 1, 2))
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        ' fr-FR uses a comma as its decimal sign. The typed "0.5" must still be read as one half,
        ' and the rows must hold 0.5, 1 and 1.5.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("fr-FR")
        Try
            Dim output As String = Nothing
            Dim sheet = RunReport("HydrostaticReport", hullInMetres.ToString() & " TEmin_m=0.5 TEmax_m=1.5 Delta_m=0.5 Density=1 Enter", output).GetSheetAt(0)
            Assert.Equal(11, sheet.LastRowNum)
            For i = 0 To 2
                ' unitsPerMetre is 1 here because te is already in metres.
                AssertRow(sheet, 9 + i, 0.5 + 0.5 * i, 1, 1)
            Next
        Finally
            ' The culture is restored in Finally so later tests on this thread parse numbers as
            ' before.
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub HydrostaticReport_EscapeAtThePick_EndsWithoutAFile()
        Dim output As String = Nothing
        ' Escape at the hull pick gives Failure, while Enter with nothing picked gives
        ' Result.Nothing. Neither run writes a workbook.
        Assert.Equal(Result.Failure, RunTk("HydrostaticReport", "Escape", output))
        Assert.Equal(Result.Nothing, RunTk("HydrostaticReport", "Enter", output))
    End Sub

    <Fact>
    Public Sub ParseResult_ReadsEachLabelOnce_AndLeavesMissingOrRepeatedOnesAtZero()
        Dim cmd = RhinoApp.FindCommand("HydrostaticReport")
        ' ParseResult is invoked with the text, a TE of 100 and 2. The assertions show values
        ' rounded to two decimals.
        Dim parse = Function(text As String) cmd.GetType().GetMethod("ParseResult", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(cmd, {text, 100.0, 2})
        Dim r = parse("Volume Displacement = 12.3456" & vbLf & "Center of Buoyancy = 1.5, -2, 3.004" & vbLf & "Water Plane Area = 7" & vbLf & "Water Plane Area = 8")
        Assert.Equal(100.0, r.TE)
        Assert.Equal(12.35, r.VolumeDisplacement)
        Assert.Equal(New Point3d(1.5, -2, 3), r.CenterOfBuoyancy)
        ' The Water Plane Area label appears twice and stays at 0. The Wetted Surface label is
        ' absent and also stays at 0.
        Assert.Equal(0.0, r.WaterPlaneArea)
        Assert.Equal(0.0, r.WettedSurfaceArea)
        ' The host's spelling, and a centre of flotation given in X and Y only
        ' A parse error shows a message box that waits for the user
        Dim flotation = Threading.Tasks.Task.Run(Function() parse("Center of Flotation = 110.636, 0.000"))
        Assert.True(flotation.Wait(10000))
        Assert.Equal(New Point3d(110.64, 0, 0), flotation.Result.CenterOfFloatation)
    End Sub
End Class
