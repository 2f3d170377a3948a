' Asks the user to pick a polysurface for the underwater hull and to set a waterline elevation
' range, a step and a water density, and keeps those values in the plugin settings for the next
' run. For each elevation it runs Rhino's Hydrostatics command, which copies its report to the
' clipboard, and ParseResult turns that text into one ResultHydro. The results fill the first
' sheet of the Hydro_Model.xlsx template next to the plugin assembly, from sheet row 10 down, with
' lengths, areas and volumes converted to metres. Date, document and unit placeholders are then
' replaced in every sheet, and the workbook is saved where the user chooses and opened.
Imports Rhino
Imports Rhino.Commands

Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports System.Windows.Forms
Imports System.Globalization
Imports System.Text.RegularExpressions

Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices

Imports NPOI.SS.Formula
Imports NPOI.SS.UserModel
Imports System.IO
Imports NPOI.HSSF.UserModel
Imports NPOI.XSSF.UserModel

Imports NPOI.SS.Formula.Eval

Imports SelteRenCommons_NPOI
Imports SelteRenCommons_RH7.SelteRen

Imports SelteRenCommons_License

Namespace MarineWeightSchedule
<System.Runtime.InteropServices.Guid("6CC8ED29-C33A-4081-8B5E-72F7E353BF3F"), _
 CommandStyle(Rhino.Commands.Style.ScriptRunner)> _
Public Class TK_Command_HydrostaticReport
    Inherits SelteRenCommons_RH7.SelteRen.SelteRenCommand

    Public Overrides ReadOnly Property EnglishName() As String
        Get
            Return "HydrostaticReport"
        End Get
    End Property

    Protected Overrides ReadOnly Property CommandContextHelpUrl() As String
        Get
            Return "https://wiki.example/doku.php?id=start:plugins:marineweightschedule:mws-usermanual#hydrostaticreport"
        End Get
    End Property
    ''' <summary>
    ''' Runs in three stages: an option loop that ends on Enter, one Hydrostatics run per elevation,
    ''' then workbook output. It returns Failure if the prompt is escaped or saving fails, Nothing
    ''' if no profile was picked, Cancel if the save dialog is dismissed, and Success otherwise.
    ''' </summary>
    Protected Overrides Function RunTkCommand(doc As RhinoDoc, mode As RunMode) As Result

        ' The short unit name is used in the option labels, the header row and the %DocUnit%
        ' placeholder.
        Dim sDocUnitS As String = doc.GetUnitSystemName(True, False, True, True)

        ' The defaults apply only on first use (100 to 1000 in steps of 100, density 1.025); after
        ' a pick, the values the user last accepted are stored back under the same keys.
        Dim _TEmin As Double = PlugIn.Settings.GetDouble("ExT_Hydrostatics_TEmin", 100)
        Dim _TEmax As Double = PlugIn.Settings.GetDouble("ExT_Hydrostatics_TEmax", 1000)
        Dim _TEdelta As Double = PlugIn.Settings.GetDouble("ExT_Hydrostatics_Delta", 100)
        Dim _rhoWater As Double = PlugIn.Settings.GetDouble("ExT_Hydrostatics_Density", 1.025)

        ' Recomputed once the options are final; with the defaults, (1000 - 100) / 100 = 9 steps,
        ' which gives ten elevations.
        Dim _TEstep As Integer = CInt(Math.Ceiling((_TEmax - _TEmin) / _TEdelta))

        Dim ObjRefProfileUnderWater As ObjRef = Nothing

        '-----------------------------------------------------------------------------
        'SelectObject to select UnderWater Profile, TEmin, TEmax & TEdelta
        Dim go As New GetObject()
        ' Only a single whole polysurface can be picked, and it stays selected when the prompt
        ' ends.
        go.GroupSelect = False
        go.SubObjectSelect = False
        go.EnableClearObjectsOnEntry(True)
        go.EnableUnselectObjectsOnExit(False)
        go.DeselectAllBeforePostSelect = False
        go.GeometryFilter = ObjectType.PolysrfFilter


        go.SetCommandPrompt(My.Resources.Hydro_SelectUnderwaterProfile)
        Dim go_result As GetResult
        Dim OptionIndexAuto As Integer

        ' Each pass rebuilds the options from the current values, so edits and AutoMinMax results
        ' show in the next prompt. Picking an object or changing an option loops again, and
        ' anything else ends the loop.
        Do

            go.ClearCommandOptions()
            ' TEmin is bounded to plus or minus |TEmax|, TEmax has TEmin as its lower limit, Delta
            ' runs from the model tolerance up to the range, and Density must stay at or above
            ' 0.00001.
            Dim o_minTE As New OptionDouble(_TEmin, -Math.Abs(_TEmax), Math.Abs(_TEmax))
            Dim o_maxTE As New OptionDouble(_TEmax, True, _TEmin)
            Dim o_deltaTE As New OptionDouble(_TEdelta, doc.ModelAbsoluteTolerance, _TEmax - _TEmin)
            Dim o_rhoWater As New OptionDouble(_rhoWater, True, 0.00001)

            go.AddOptionDouble("TEmin_" & sDocUnitS, o_minTE)
            go.AddOptionDouble("TEmax_" & sDocUnitS, o_maxTE)
            ' AutoMinMax is offered only once a profile exists, because it reads that object's
            ' bounding box.
            If Not ObjRefProfileUnderWater Is Nothing Then
                OptionIndexAuto = go.AddOption("AutoMinMax")
            End If

            go.AddOptionDouble("Delta_" & sDocUnitS, o_deltaTE)
            go.AddOptionDouble("Density", o_rhoWater)
            ' With a default string set, pressing Enter returns a String result, which falls to
            ' the final Else and leaves the loop.
            go.SetDefaultString("Enter")

            go_result = go.Get()

            ' From the second pass on, objects that are already selected don't answer the prompt,
            ' so the profile highlighted below isn't returned again at once.
            go.EnablePreSelect(False, True)

            ' Escape or a cancelled prompt gives a non-success result here, and the command stops
            ' before anything is computed or saved.
            If go.CommandResult() <> Result.Success Then
                Return Result.Failure
            End If

            If go_result = GetResult.Object Then
                ' A new pick replaces the earlier one. The loop continues so the options can still
                ' be changed.
                ObjRefProfileUnderWater = go.Object(0)
                doc.Objects.UnselectAll(False)
                ' The chosen profile is left as the only selected object, which shows the user
                ' what will be measured.
                ObjRefProfileUnderWater.Object().Select(True, True, True, True, False, True)
                doc.Views.Redraw()
                ' Clamping delta to the range keeps the step count at least 1 when TEmax > TEmin,
                ' e.g. 100 to 300 with delta 500 becomes delta 200, two heights. With TEmin =
                ' TEmax delta is kept, giving one height.
                If _TEdelta > _TEmax - _TEmin AndAlso _TEmax > _TEmin Then
                    _TEdelta = _TEmax - _TEmin
                End If

            ElseIf go_result = GetResult.Option Then
                ' All option values are read back, since the result doesn't say which one changed.
                _TEmin = o_minTE.CurrentValue
                _TEmax = o_maxTE.CurrentValue
                _rhoWater = o_rhoWater.CurrentValue
                _TEdelta = o_deltaTE.CurrentValue
                If _TEdelta > _TEmax - _TEmin AndAlso _TEmax > _TEmin Then
                    _TEdelta = _TEmax - _TEmin
                End If

                ' AutoMinMax sets the range to the profile's world Z extent and the delta to half
                ' of it, giving three elevations. For example, Z from -2000 to 0 gives delta 1000
                ' and elevations -2000, -1000 and 0.
                If go.OptionIndex() = OptionIndexAuto Then

                    Dim _tBoundingBox As Box
                    ' The box is taken in world XY, so its Z interval is the object's vertical
                    ' extent in world elevations.
                    _tBoundingBox.Plane = Plane.WorldXY
                    ObjRefProfileUnderWater.Geometry().GetBoundingBox(Plane.WorldXY, _tBoundingBox)

                    _TEmin = SelteRenCommons_License.SelteRen.SelteRen_DotNetExtensions.RoundTo(_tBoundingBox.Z.Min, doc.ModelAbsoluteTolerance)
                    _TEmax = SelteRenCommons_License.SelteRen.SelteRen_DotNetExtensions.RoundTo(_tBoundingBox.Z.Max, doc.ModelAbsoluteTolerance)

                    _TEdelta = (_TEmax - _TEmin) / 2

                End If

            Else
                Exit Do
            End If

        Loop

        '-----------------------------------------------------------------------------
        If ObjRefProfileUnderWater Is Nothing Then
            Return Result.Nothing
        End If

        PlugIn.Settings.SetDouble("ExT_Hydrostatics_TEmin", _TEmin)
        PlugIn.Settings.SetDouble("ExT_Hydrostatics_TEmax", _TEmax)
        PlugIn.Settings.SetDouble("ExT_Hydrostatics_Delta", _TEdelta)
        PlugIn.Settings.SetDouble("ExT_Hydrostatics_Density", _rhoWater)

        Dim _TEvalue As Double

        ' Rounds up, so a range that isn't a whole multiple still reaches TEmax. For example, 100
        ' to 1000 with delta 250 gives Ceiling(3.6) = 4, and the loop runs five times. The results
        ' list then holds _TEstep + 1 entries, which the sheet loop below relies on.
        _TEstep = CInt(Math.Ceiling((_TEmax - _TEmin) / _TEdelta))

        ' The meter spans 0 to _TEstep and advances by 1 per elevation.
        Rhino.UI.StatusBar.ShowProgressMeter(0, _TEstep, "Computing...", True, True)

        Dim results As New List(Of ResultHydro)
        For istep As Integer = 0 To _TEstep

            ' The last elevation is forced to TEmax. In the example above the steps are 100, 350,
            ' 600 and 850, and the fifth is 1000 instead of 1100.
            If istep = _TEstep Then
                _TEvalue = _TEmax
            Else
                _TEvalue = _TEmin + istep * _TEdelta
            End If

            ' The elevation is written with the invariant culture, so the script gets a '.'
            ' decimal point whatever the Windows locale. Options are non-symmetric, longitudinal
            ' axis X, output to the clipboard, and the script is echoed only when the command
            ' itself was scripted.
            RhinoApp.RunScript("-_Hydrostatics _WaterlineElevation=" & _TEvalue.ToString(CultureInfo.InvariantCulture) & " _Symmetric=_No _Longitude=_X _enter _Clipboard", (mode = RunMode.Scripted))

            ' The clipboard must be read before the next elevation runs, because each run
            ' overwrites it.
            Dim hydrostaticsText As String = My.Computer.Clipboard.GetText()

            ' The parsed values are rounded to 2 decimals.
            Dim ResultParsed As ResultHydro = ParseResult(hydrostaticsText, _TEvalue, 2)

            results.Add(ResultParsed)

            Rhino.UI.StatusBar.UpdateProgressMeter(1, False)
        Next

        Rhino.UI.StatusBar.HideProgressMeter()


        If mode = RunMode.Scripted Then RhinoApp.WriteLine("Creating Excel file..")

        ' The template is looked up in the folder of the plugin assembly.
        Dim _templateFullName As String = IO.Path.Combine(My.Computer.FileSystem.GetFileInfo(PlugIn.Assembly.Location).DirectoryName, "Hydro_Model.xlsx")

        Dim workbook As NPOI.SS.UserModel.IWorkbook


        ' If the template is missing or unreadable, a message is shown and an empty workbook is
        ' used instead, so the header and data still go into a new blank sheet.
        Try
            Using myStream As New FileStream(_templateFullName, FileMode.Open, FileAccess.Read)
                workbook = New XSSFWorkbook(myStream)
            End Using

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "MSW-Error")
            workbook = New XSSFWorkbook()
        End Try

        ' One style is shared by every data cell: centred, with thin borders, and DataFormat 0,
        ' which is the built-in General format.
        Dim cellStyleDefault As ICellStyle = workbook.CreateCellStyle()
        cellStyleDefault.FillPattern = FillPattern.NoFill
        cellStyleDefault.Alignment = NPOI.SS.UserModel.HorizontalAlignment.Center
        cellStyleDefault.VerticalAlignment = VerticalAlignment.Center
        cellStyleDefault.BorderRight = NPOI.SS.UserModel.BorderStyle.Thin
        cellStyleDefault.BorderLeft = NPOI.SS.UserModel.BorderStyle.Thin
        cellStyleDefault.BorderBottom = NPOI.SS.UserModel.BorderStyle.Thin
        cellStyleDefault.BorderTop = NPOI.SS.UserModel.BorderStyle.Thin
        cellStyleDefault.DataFormat = 0


        ' Output always goes to the first sheet, so at least one sheet must exist.
        If workbook.NumberOfSheets < 1 Then workbook.CreateSheet()

        Dim worksheet As ISheet = workbook.GetSheetAt(0)

        If worksheet Is Nothing Then worksheet = workbook.CreateSheet()

        With worksheet

            ' Headers go in zero-based row 8 (sheet row 9), directly above the data. Template rows
            ' are reused when they exist.
            Dim Row As IRow = .GetRow(8)
            If Row Is Nothing Then Row = .CreateRow(8)

            NPOI_Tools.FillRow(Row, New List(Of String)({"TE(mm)",
                                              "Volume displacement (m3)",
                                              "Displacement (Kg)",
                                              "LCB (m)",
                                              "TCB (m)",
                                              "VCB (m)",
                                              "Wetted surface area (m²)",
                                              "Lwl (m)",
                                              "Bwl (m)",
                                              "Floatation surface area (m²)",
                                              "LCF (m)",
                                              "TCF (m)"}), sDocUnitS, True)

            ' Density goes to row 7, column 1. The displacement formulas read it as $B$8.
            NPOI_Tools.SetCellNumeric(worksheet, 7, 1, _rhoWater, False)

            For istep = 0 To _TEstep

                ' Each elevation gets its own row from zero-based row 9 (sheet row 10). Existing
                ' rows and cells are reused, and their style is replaced.
                Dim dataRow As IRow = .GetRow(9 + istep)
                If dataRow Is Nothing Then dataRow = .CreateRow(9 + istep)

                Dim cell As ICell

                cell = dataRow.GetCell(0)
                If cell Is Nothing Then cell = dataRow.CreateCell(0)
                cell.SetCellType(CellType.Numeric)
                cell.CellStyle = cellStyleDefault
                ' The elevation is written as parsed, in document units, without the metre
                ' conversion used in the other columns.
                cell.SetCellValue(Math.Round(results(istep).TE, 2))

                cell = dataRow.GetCell(1)
                If cell Is Nothing Then cell = dataRow.CreateCell(1)
                cell.SetCellType(CellType.Numeric)
                cell.CellStyle = cellStyleDefault
                ' The volume is scaled by the unit factor cubed. For a model in millimetres the
                ' factor is 0.001, so 85,366,000,000 mm³ × 1e-9 gives 85.37 m³.
                cell.SetCellValue(Math.Round(results(istep).VolumeDisplacement * (RhinoMath.UnitScale(doc.ModelUnitSystem, UnitSystem.Meters) ^ 3), 2))

                cell = dataRow.GetCell(2)
                If cell Is Nothing Then cell = dataRow.CreateCell(2)
                cell.SetCellType(CellType.Formula)
                cell.CellStyle = cellStyleDefault
                ' Displacement stays a live formula on density ($B$8, t/m³) and the volume in m³
                ' in column B of the same row (data starts at sheet row 10), times 1000 for kg,
                ' e.g. =$B$8*B10*1000.
                cell.SetCellFormula("$B$8*B" & 10 + istep & "*1000")


                cell = dataRow.GetCell(3)
                If cell Is Nothing Then cell = dataRow.CreateCell(3)
                cell.SetCellType(CellType.Numeric)
                cell.CellStyle = cellStyleDefault
                ' Coordinates and lengths are scaled by the plain factor, so 128,986 mm becomes
                ' 128.99 m. Columns 3 to 11 follow the header order.
                cell.SetCellValue(Math.Round(results(istep).CenterOfBuoyancy.X * RhinoMath.UnitScale(doc.ModelUnitSystem, UnitSystem.Meters), 2))

                cell = dataRow.GetCell(4)
                If cell Is Nothing Then cell = dataRow.CreateCell(4)
                cell.SetCellType(CellType.Numeric)
                cell.CellStyle = cellStyleDefault
                cell.SetCellValue(Math.Round(results(istep).CenterOfBuoyancy.Y * RhinoMath.UnitScale(doc.ModelUnitSystem, UnitSystem.Meters), 2))

                cell = dataRow.GetCell(5)
                If cell Is Nothing Then cell = dataRow.CreateCell(5)
                cell.SetCellType(CellType.Numeric)
                cell.CellStyle = cellStyleDefault
                cell.SetCellValue(Math.Round(results(istep).CenterOfBuoyancy.Z * RhinoMath.UnitScale(doc.ModelUnitSystem, UnitSystem.Meters), 2))

                cell = dataRow.GetCell(6)
                If cell Is Nothing Then cell = dataRow.CreateCell(6)
                cell.SetCellType(CellType.Numeric)
                cell.CellStyle = cellStyleDefault
                ' Areas use the factor squared, so 444,827,784.55 mm² × 1e-6 gives 444.83 m².
                cell.SetCellValue(Math.Round(results(istep).WettedSurfaceArea * (RhinoMath.UnitScale(doc.ModelUnitSystem, UnitSystem.Meters) ^ 2), 2))

                cell = dataRow.GetCell(7)
                If cell Is Nothing Then cell = dataRow.CreateCell(7)
                cell.SetCellType(CellType.Numeric)
                cell.CellStyle = cellStyleDefault
                cell.SetCellValue(Math.Round(results(istep).WaterlineLength * RhinoMath.UnitScale(doc.ModelUnitSystem, UnitSystem.Meters), 2))

                cell = dataRow.GetCell(8)
                If cell Is Nothing Then cell = dataRow.CreateCell(8)
                cell.SetCellType(CellType.Numeric)
                cell.CellStyle = cellStyleDefault
                cell.SetCellValue(Math.Round(results(istep).MaximumWaterlineBeam * RhinoMath.UnitScale(doc.ModelUnitSystem, UnitSystem.Meters), 2))

                cell = dataRow.GetCell(9)
                If cell Is Nothing Then cell = dataRow.CreateCell(9)
                cell.SetCellType(CellType.Numeric)
                cell.CellStyle = cellStyleDefault
                cell.SetCellValue(Math.Round(results(istep).WaterPlaneArea * (RhinoMath.UnitScale(doc.ModelUnitSystem, UnitSystem.Meters) ^ 2), 2))


                cell = dataRow.GetCell(10)
                If cell Is Nothing Then cell = dataRow.CreateCell(10)
                cell.SetCellType(CellType.Numeric)
                cell.CellStyle = cellStyleDefault
                cell.SetCellValue(Math.Round(results(istep).CenterOfFloatation.X * RhinoMath.UnitScale(doc.ModelUnitSystem, UnitSystem.Meters), 2))

                cell = dataRow.GetCell(11)
                If cell Is Nothing Then cell = dataRow.CreateCell(11)
                cell.SetCellType(CellType.Numeric)
                cell.CellStyle = cellStyleDefault
                cell.SetCellValue(Math.Round(results(istep).CenterOfFloatation.Y * RhinoMath.UnitScale(doc.ModelUnitSystem, UnitSystem.Meters), 2))

            Next


        End With

        ' Every sheet of the template is scanned, not only the data sheet, so placeholders can sit
        ' on any page.
        If mode = RunMode.Scripted Then RhinoApp.WriteLine("Updating  creation Date and source in Excel file..")

        Dim rowIndex As Integer = 0

        For indexSheet As Integer = 0 To workbook.NumberOfSheets - 1

            For rowIndex = 0 To workbook.GetSheetAt(indexSheet).LastRowNum

                Dim row As IRow = workbook.GetSheetAt(indexSheet).GetRow(rowIndex)

                If row IsNot Nothing Then

                    ' GetCell returns Nothing for absent cells, and the check below skips them;
                    ' only string cells are examined.
                    For colIndex As Integer = 0 To row.LastCellNum

                        Dim cell As ICell = row.GetCell(colIndex)

                        If cell IsNot Nothing AndAlso cell.CellType = NPOI.SS.UserModel.CellType.String Then

                            ' Each test reads the value after any earlier replacement, so one cell
                            ' can hold several placeholders.
                            If cell.StringCellValue.Contains("%Date%") Then

                                ' The date and time use the current culture's short formats.
                                cell.SetCellValue(cell.StringCellValue.Replace("%Date%", Date.Now.ToShortDateString & " (" & Date.Now.ToShortTimeString & ")"))

                            End If

                            If cell.StringCellValue.Contains("%RhinoDoc%") Then

                                cell.SetCellValue(cell.StringCellValue.Replace("%RhinoDoc%", doc.Name))

                            End If

                            If cell.StringCellValue.Contains("%DocUnit%") Then

                                cell.SetCellValue(cell.StringCellValue.Replace("%DocUnit%", sDocUnitS))

                            End If

                        End If

                    Next

                End If

            Next

        Next

        ' The suggested name comes from the document name, so "Hull.3dm" is offered as
        ' "Hull_Hydrostatic.xlsx".
        Dim SaveDialog As New SaveFileDialog With {.Filter = "Excel file (*.xlsx)|*.xlsx",
                                                   .FilterIndex = 0,
                                                   .RestoreDirectory = True,
                                                   .AddExtension = True,
                                                   .DefaultExt = ".xlsx",
                                                   .FileName = doc.Name.Replace(".3dm", "_Hydrostatic.xlsx")}

        ' For a saved model the dialog opens in the model's folder; otherwise RestoreDirectory and
        ' the system default apply.
        If doc.Path <> "" Then
            SaveDialog.InitialDirectory = My.Computer.FileSystem.GetFileInfo(doc.Path).DirectoryName
        End If

        ' The dialog is owned by Rhino's main window, so it stays in front of it.
        If SaveDialog.ShowDialog(RhinoWindows.RhinoWinApp.MainWindow) = DialogResult.OK Then

            Try
                ' FileMode.Create replaces an existing file of the same name.
                Using stream As New FileStream(SaveDialog.FileName, FileMode.Create, FileAccess.Write)

                    If mode = RunMode.Scripted Then RhinoApp.WriteLine("Saving Excel file..")

                    workbook.Write(stream)

                End Using

                If mode = RunMode.Scripted Then RhinoApp.WriteLine("Opening Excel file..")

                ' Opens the saved file with its associated application. An error here is caught
                ' too and returns Failure, even though the file is already written.
                System.Diagnostics.Process.Start(SaveDialog.FileName)

            Catch ex As Exception

                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "MSW-Error")
                Return Result.Failure

            End Try

            Return Result.Success

        Else

            Return Result.Cancel

        End If

    End Function

    ''' <summary>
    ''' Holds one elevation's values as parsed, in document units. TE is the requested elevation,
    ''' not a value read from the report, and any field the parser doesn't find stays 0.
    ''' </summary>
    Public Structure ResultHydro
        Dim TE As Double
        Dim VolumeDisplacement As Double
        Dim CenterOfBuoyancy As Point3d
        Dim WettedSurfaceArea As Double
        Dim MaximumWaterlineBeam As Double
        Dim WaterPlaneArea As Double
        Dim CenterOfFloatation As Point3d
        Dim WaterlineLength As Double

        Public Overrides Function ToString() As String
            ' Joins the fields with " // " in declaration order, except that WaterlineLength comes
            ' last.
            Return TE & " // " & VolumeDisplacement & " // " & CenterOfBuoyancy.ToString & " // " & WettedSurfaceArea & " // " & MaximumWaterlineBeam & " // " & WaterPlaneArea & " // " & _
                CenterOfFloatation.ToString & " // " & WaterlineLength
        End Function
    End Structure

    ''' <summary>
    ''' Takes the clipboard text r for elevation TE and rounds each parsed number to Decimals
    ''' places. For fr-FR and en-US user interfaces it finds each value by its French or English
    ''' label. For any other language it takes the values by position from every "= ..." line.
    ''' Numbers are parsed with '.' as the decimal separator, whatever the culture.
    ''' </summary>
    Private Function ParseResult(r As String, TE As Double, Decimals As Integer) As ResultHydro

        '382,349.39 m³
        '243.57, 0.00, -1903.06 (mm)
        '444,827,784.55 mm²
        '80824.2042598266 mm
        '12550.2042598266 mm
        '68843368297.4264 mm²
        '(149.99, 0.00) (mm)

        'Volume of displacement = 85.366 m^3
        'Center of Buoyancy = 128.986, -0.000, -0.620(m)
        'Centroid of Submerged Area = 128.992, 0.000

        'Wetted Surface Area = 1183.973 m^2
        'Waterline = 48.211 m
        'Maximum Waterline Beam = 14.849 m
        'Water Plane Area = 535.613 m^2
        'Center of Flotation = 110.636, 0.000

        Dim patt As RegexOptions = System.Text.RegularExpressions.RegexOptions.IgnoreCase Or
                                   System.Text.RegularExpressions.RegexOptions.Multiline Or
                                   System.Text.RegularExpressions.RegexOptions.Compiled Or
                                   System.Text.RegularExpressions.RegexOptions.CultureInvariant

        Dim Res As MatchCollection


        Dim myHydroResults As ResultHydro

        myHydroResults.TE = TE
        myHydroResults.VolumeDisplacement = 0
        myHydroResults.CenterOfBuoyancy = New Point3d
        myHydroResults.WettedSurfaceArea = 0
        myHydroResults.WaterlineLength = 0
        myHydroResults.MaximumWaterlineBeam = 0
        myHydroResults.WaterPlaneArea = 0
        myHydroResults.CenterOfFloatation = New Point3d

        ' Rhino's UI language identifier picks the parsing branch. Labels are matched only for the
        ' two cultures named below.
        Dim LangId As Integer = Rhino.ApplicationSettings.AppearanceSettings.LanguageIdentifier

        Dim cult = New CultureInfo(LangId)

        Dim newNFI = New NumberFormatInfo()

        newNFI.NumberGroupSeparator = ""
        newNFI.NumberDecimalSeparator = "."

        ' Group 3 of each label pattern is the rest of the line after " = ", since Multiline makes
        ' $ match at each line end.
        If cult.ToString = "fr-FR" Or cult.ToString = "en-US" Then

            Try
                Res = Regex.Matches(r, "(Volume de carène|Volume Displacement)( = )((.?)*)$", patt)
                ' A label must occur exactly once. With zero or several matches, the field stays
                ' 0.
                If Res.Count = 1 AndAlso Res(0).Groups.Count >= 3 Then
                    ' The first value (0) is always a full match
                    myHydroResults.VolumeDisplacement = Math.Round(Double.Parse(Res(0).Groups(3).Value, newNFI), Decimals)
                End If

                ' The text after the label is split on commas into X, Y and Z, so "128.986,
                ' -0.000, -0.620" gives three coordinates. Surrounding spaces are allowed by
                ' Double.Parse.
                Res = Regex.Matches(r, "(Centre de poussée|Center of Buoyancy)( = )((.?)*)$", patt)
                If Res.Count = 1 AndAlso Res(0).Groups.Count >= 3 Then
                    ' The first value (0) is always a full match
                    myHydroResults.CenterOfBuoyancy.X = Math.Round(Double.Parse(Res(0).Groups(3).Value.Split(",")(0), newNFI), Decimals)
                    myHydroResults.CenterOfBuoyancy.Y = Math.Round(Double.Parse(Res(0).Groups(3).Value.Split(",")(1), newNFI), Decimals)
                    myHydroResults.CenterOfBuoyancy.Z = Math.Round(Double.Parse(Res(0).Groups(3).Value.Split(",")(2), newNFI), Decimals)

                End If

                Res = Regex.Matches(r, "(Aire de la surface mouillée|Wetted Surface Area)( = )((.?)*)$", patt)
                If Res.Count = 1 AndAlso Res(0).Groups.Count >= 3 Then
                    ' The first value (0) is always a full match
                    myHydroResults.WettedSurfaceArea = Math.Round(Double.Parse(Res(0).Groups(3).Value, newNFI), Decimals)
                End If

                Res = Regex.Matches(r, "(Longueur de la ligne de flottaison|Waterline Length)( = )((.?)*)$", patt)
                If Res.Count = 1 AndAlso Res(0).Groups.Count >= 3 Then
                    ' The first value (0) is always a full match
                    myHydroResults.WaterlineLength = Math.Round(Double.Parse(Res(0).Groups(3).Value, newNFI), Decimals)
                End If

                Res = Regex.Matches(r, "(Largeur maximale de flottaison|Maximum Waterline Beam)( = )((.?)*)$", patt)
                If Res.Count = 1 AndAlso Res(0).Groups.Count >= 3 Then
                    ' The first value (0) is always a full match
                    myHydroResults.MaximumWaterlineBeam = Math.Round(Double.Parse(Res(0).Groups(3).Value, newNFI), Decimals)
                End If

                Res = Regex.Matches(r, "(Aire du plan de flottaison|Water Plane Area)( = )((.?)*)$", patt)
                If Res.Count = 1 AndAlso Res(0).Groups.Count >= 3 Then
                    ' The first value (0) is always a full match
                    myHydroResults.WaterPlaneArea = Math.Round(Double.Parse(Res(0).Groups(3).Value, newNFI), Decimals)
                End If

                ' "Floa?tation" accepts both "Flotation" and "Floatation".
                Res = Regex.Matches(r, "(Centre de flottaison|Center of Floa?tation)( = )((.?)*)$", patt)
                If Res.Count = 1 AndAlso Res(0).Groups.Count >= 3 Then
                    ' The first value (0) is always a full match
                    myHydroResults.CenterOfFloatation.X = Math.Round(Double.Parse(Res(0).Groups(3).Value.Split(",")(0), newNFI), Decimals)
                    myHydroResults.CenterOfFloatation.Y = Math.Round(Double.Parse(Res(0).Groups(3).Value.Split(",")(1), newNFI), Decimals)
                    ' The flotation centre may list only X and Y, so Z is set only when a third
                    ' component is present, and stays 0 otherwise.
                    If Res(0).Groups(3).Value.Split(",").Length > 2 Then myHydroResults.CenterOfFloatation.Z = Math.Round(Double.Parse(Res(0).Groups(3).Value.Split(",")(2), newNFI), Decimals)

                End If

            Catch ex As Exception
                ' The first parse error ends the labelled matching. Fields already set keep their
                ' values, the rest stay 0, and the result is still returned and written to the
                ' sheet.
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "MSW Error 123 ParseResult()")

            End Try

        Else


            ' In the positional branch, match k is taken as: 0 volume, 1 buoyancy centre, 2 wetted
            ' area, 3 waterline length, 4 maximum beam, 5 water-plane area, 6 flotation centre.
            ' With fewer than 7 "=" lines, every value except TE stays 0.
            Res = Regex.Matches(r, "= ((.?)*$)", patt)
            If Res.Count >= 7 Then
                Try

                    myHydroResults.TE = TE
                    myHydroResults.VolumeDisplacement = Math.Round(Double.Parse(Res(0).Groups(1).Value, newNFI), Decimals)
                    myHydroResults.CenterOfBuoyancy.X = Math.Round(Double.Parse(Res(1).Groups(1).Value.Split(",")(0), newNFI), Decimals)
                    myHydroResults.CenterOfBuoyancy.Y = Math.Round(Double.Parse(Res(1).Groups(1).Value.Split(",")(1), newNFI), Decimals)
                    myHydroResults.CenterOfBuoyancy.Z = Math.Round(Double.Parse(Res(1).Groups(1).Value.Split(",")(2), newNFI), Decimals)

                    myHydroResults.WettedSurfaceArea = Math.Round(Double.Parse(Res(2).Groups(1).Value, newNFI), Decimals)
                    myHydroResults.WaterlineLength = Math.Round(Double.Parse(Res(3).Groups(1).Value, newNFI), Decimals)
                    myHydroResults.MaximumWaterlineBeam = Math.Round(Double.Parse(Res(4).Groups(1).Value, newNFI), Decimals)
                    myHydroResults.WaterPlaneArea = Math.Round(Double.Parse(Res(5).Groups(1).Value, newNFI), Decimals)
                    myHydroResults.CenterOfFloatation.X = Math.Round(Double.Parse(Res(6).Groups(1).Value.Split(",")(0), newNFI), Decimals)
                    myHydroResults.CenterOfFloatation.Y = Math.Round(Double.Parse(Res(6).Groups(1).Value.Split(",")(1), newNFI), Decimals)
                    If Res(6).Groups(1).Value.Split(",").Length > 2 Then myHydroResults.CenterOfFloatation.Z = Math.Round(Double.Parse(Res(6).Groups(1).Value.Split(",")(2), newNFI), Decimals)


                Catch ex As Exception
                    ' The message includes the culture name, because this branch depends on the
                    ' report's line order rather than its labels.
                    MsgBox("Language: " & cult.ToString & vbNewLine & ex.Message, MsgBoxStyle.Exclamation, "MSW Error")

                End Try
            End If

        End If

        ' The result is returned even when parsing stopped early, so one bad report leaves a row
        ' of partial or zero values instead of stopping the command.
        Return myHydroResults

    End Function
End Class

End Namespace
