Imports System.Reflection
Imports NPOI.SS.UserModel
Imports Rhino.Input

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The plug-in as the host loads it, a document per test, and the user's answers.</summary>
Public Module Host
    ''' <summary>
    ''' The built plug-in assembly's location. AnswerSaveDialog and ProgramTests find their helper
    ''' files in the same folder.
    ''' </summary>
    Public ReadOnly PlugInPath As String = GetType(MarineWeightSchedule.MarineWeightSchedulePlugIn).Assembly.Location
    Private _loaded As PlugIns.PlugIn

    Public Function NewDoc() As RhinoDoc
        ' The plug-in is loaded once per test run. Later calls only replace the active document.
        If _loaded Is Nothing Then _loaded = RhinoApp.LoadPlugIn(PlugInPath)
        ' RunTk and the commands act on RhinoDoc.ActiveDoc, so each new document must become the
        ' active one.
        RhinoDoc.ActiveDoc = RhinoDoc.CreateHeadless(Nothing)
        Return RhinoDoc.ActiveDoc
    End Function

    ''' <summary>
    ''' Redirects Console.Out while the action runs and restores the earlier writer in Finally, even
    ''' when the action throws. The result is everything written to the console during the call.
    ''' </summary>
    Public Function Capture(action As Action) As String
        Dim previous = Console.Out
        Dim text As New StringWriter()
        Console.SetOut(text)
        Try
            action()
        Finally
            Console.SetOut(previous)
        End Try
        Return text.ToString()
    End Function

    ''' <summary>A command line through the host.</summary>
    Public Function Script(line As String) As String
        Return Capture(Sub() RhinoApp.RunScript(line, True))
    End Function

    ''' <summary>The command's RunTkCommand (behind the licence check), answered by the typed input.</summary>
    Public Function RunTk(name As String, input As String, ByRef output As String, Optional mode As RunMode = RunMode.Scripted) As Result
        Dim cmd = RhinoApp.FindCommand(name)
        Dim rc As Result
        ' Splits the input on its separators and puts the pieces in place of any answers left over
        ' from earlier calls, so each run sees only its own answers.
        TypedInput.Replace(TypedInput.Split(input))
        ' Reflection reaches the non-public RunTkCommand, which runs the command body after the
        ' licence check that the public command path applies. The Result is passed out through the
        ' captured local rc.
        output = Capture(Sub() rc = CType(cmd.GetType().GetMethod("RunTkCommand", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(cmd, {RhinoDoc.ActiveDoc, mode}), Result))
        Return rc
    End Function

    ''' <summary>Answers the save dialog as a user would under Xvfb (answer-dialogs.sh).</summary>
    Public Function AnswerSaveDialog(path As String) As Process
        ' The old file is deleted first, so a workbook left over from an earlier run cannot pass
        ' for this run's output.
        File.Delete(path)
        Dim script = IO.Path.Combine(IO.Path.GetDirectoryName(PlugInPath), "answer-dialogs.sh")
        ' Both paths are wrapped in quotes so that paths with spaces reach the script as single
        ' arguments.
        Return Process.Start(New ProcessStartInfo("bash", """" & script & """ """ & path & """") With {.UseShellExecute = False})
    End Function

    ''' <summary>Runs a report command that ends in the save dialog and opens the saved workbook.</summary>
    Public Function RunReport(name As String, input As String, ByRef output As String, Optional mode As RunMode = RunMode.Scripted) As IWorkbook
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), name & ".xlsx")
        ' The answering process starts before the command, because the command waits in its save
        ' dialog until the dialog is answered.
        Dim user = AnswerSaveDialog(path)
        RunTk(name, input, output, mode)
        ' This waits at most 30 s and ignores whether the process finished. If nothing was saved,
        ' opening the file throws.
        user.WaitForExit(30000)
        Using fs As New FileStream(path, FileMode.Open, FileAccess.Read)
            Return New NPOI.XSSF.UserModel.XSSFWorkbook(fs)
        End Using
    End Function

    ''' <summary>A cell's value, a formula evaluated.</summary>
    Public Function Value(sheet As ISheet, row As Integer, col As Integer) As Double
        ' The evaluator gives a formula's computed value and a plain number as it is. A missing
        ' row ends in a null-reference error rather than a default value.
        Return sheet.Workbook.GetCreationHelper().CreateFormulaEvaluator().Evaluate(sheet.GetRow(row).GetCell(col)).NumberValue
    End Function

    ''' <summary>A layer path such as "Ship::Hull::Plate [12]", each missing level made.</summary>
    Public Function LayerPath(doc As RhinoDoc, path As String, Optional visible As Boolean = True) As Layer
        Dim parent As Layer = Nothing
        For Each name In path.Split({"::"}, StringSplitOptions.None)
            ' A level matches only when both its name and its parent agree, so the same name under
            ' two parents gives two layers. Top levels match on Guid.Empty.
            Dim layer = doc.Layers.FirstOrDefault(Function(l) l.Name = name AndAlso l.ParentLayerId = If(parent Is Nothing, Guid.Empty, parent.Id))
            If layer Is Nothing Then
                layer = New Layer With {.Name = name, .ParentLayerId = If(parent Is Nothing, Guid.Empty, parent.Id)}
                doc.Layers.Add(layer)
            End If
            parent = layer
        Next
        ' Only the last level's visibility is set. Parents keep their own state.
        parent.IsVisible = visible
        Return parent
    End Function

    Public Function AddTo(doc As RhinoDoc, layer As Layer, geometry As GeometryBase, Optional space As ActiveSpace = ActiveSpace.ModelSpace) As Guid
        Return doc.Objects.Add(geometry, New ObjectAttributes With {.LayerIndex = layer.Index, .Space = space})
    End Function

    Public Function Box(x0 As Double, y0 As Double, z0 As Double, x1 As Double, y1 As Double, z1 As Double) As Brep
        Return Brep.CreateFromBox(New BoundingBox(x0, y0, z0, x1, y1, z1))
    End Function

    Public Function Move(x As Double, y As Double, z As Double) As Transform
        Return Transform.Translation(New Vector3d(x, y, z))
    End Function
End Module
