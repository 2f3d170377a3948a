' Stand-in for the Rhino 7 host (Rhino is not to be had here): loading a plug-in assembly, its
' commands, the command line (RhinoApp.RunScript with typed input, RhinoApp.WriteLine to standard
' output) and the host's own Hydrostatics command.
Imports System.Globalization
Imports System.Reflection
Imports Rhino.Commands
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.PlugIns

Namespace Rhino

    Public NotInheritable Class RhinoApp
        Private Shared ReadOnly _commands As New Dictionary(Of String, Command)(StringComparer.OrdinalIgnoreCase) From {
            {"Hydrostatics", New HydrostaticsCommand()}}

        Public Shared Sub WriteLine(message As String)
            Console.WriteLine(message)
        End Sub

        ''' <summary>
        ''' Host part: loads a plug-in assembly, creates its PlugIn class and calls OnLoad, then creates
        ''' every command class in it.
        ''' </summary>
        Public Shared Function LoadPlugIn(assemblyPath As String) As PlugIn
            Dim asm = Assembly.LoadFrom(assemblyPath)
            Dim types = asm.GetTypes().Where(Function(t) Not t.IsAbstract AndAlso t.GetConstructor(Type.EmptyTypes) IsNot Nothing)
            Dim plugIn = CType(Activator.CreateInstance(types.First(Function(t) GetType(PlugIn).IsAssignableFrom(t))), PlugIn)
            Dim message As String = ""
            If plugIn.Load(message) <> LoadReturnCode.Success Then WriteLine(message)
            For Each t In types.Where(Function(c) GetType(Command).IsAssignableFrom(c))
                Dim cmd = CType(Activator.CreateInstance(t), Command)
                cmd.PlugIn = plugIn
                _commands(cmd.EnglishName) = cmd
            Next
            Return plugIn
        End Function

        ''' <summary>Host part: the loaded command of that name, or Nothing.</summary>
        Public Shared Function FindCommand(englishName As String) As Command
            Return If(_commands.ContainsKey(englishName), _commands(englishName), Nothing)
        End Function

        ''' <summary>
        ''' Runs a command line in the active document: the first word names the command (a leading
        ''' "-" runs it scripted, "_" is dropped), the rest is the typed input that answers its prompts.
        ''' </summary>
        Public Shared Function RunScript(script As String, echo As Boolean) As Boolean
            Dim words = TypedInput.Split(script)
            If words.Count = 0 Then Return False
            Dim name = words(0)
            Dim mode = If(name.StartsWith("-"), RunMode.Scripted, RunMode.Interactive)
            name = name.TrimStart("-"c, "_"c)
            If Not _commands.ContainsKey(name) Then
                WriteLine("Unknown command: " & name)
                Return False
            End If
            If echo Then WriteLine("Command: " & script)
            Dim outer = TypedInput.Replace(words.Skip(1))
            Try
                Dim rc = _commands(name).Run(RhinoDoc.ActiveDoc, mode, echo)
                If echo Then WriteLine(name & ": " & rc.ToString())
            Finally
                TypedInput.Replace(outer)
            End Try
            Return True
        End Function
    End Class

    ''' <summary>
    ''' The host's Hydrostatics for the selected closed brep (a box here) and _WaterlineElevation=z:
    ''' the part below z, reported as labelled lines, put on the clipboard with _Clipboard.
    ''' </summary>
    Friend Class HydrostaticsCommand
        Inherits Command

        Public Overrides ReadOnly Property EnglishName As String
            Get
                Return "Hydrostatics"
            End Get
        End Property

        Protected Overrides Function RunCommand(doc As RhinoDoc, mode As RunMode) As Result
            Dim hull = doc.Objects.Where(Function(o) o.IsSelected(False) = 1).Select(Function(o) TryCast(o.Geometry, Brep)).FirstOrDefault(Function(g) g IsNot Nothing AndAlso g.IsSolid)
            If hull Is Nothing Then
                RhinoApp.WriteLine("Hydrostatics: select a closed polysurface")
                Return Result.Failure
            End If
            Dim z As Double = Double.NaN, clipboard As Boolean = False
            Dim w = TypedInput.NextWord()
            While w IsNot Nothing
                If w.StartsWith("WaterlineElevation=", StringComparison.OrdinalIgnoreCase) Then
                    z = Double.Parse(w.Split("="c)(1), CultureInfo.InvariantCulture)
                ElseIf w.Equals("Clipboard", StringComparison.OrdinalIgnoreCase) Then
                    clipboard = True
                End If
                w = TypedInput.NextWord()
            End While
            If Double.IsNaN(z) Then Return Result.Cancel

            Dim b = hull.SolidBox
            Dim depth = Math.Max(0, Math.Min(z, b.Max.Z) - b.Min.Z)
            Dim lx = b.Max.X - b.Min.X, ly = b.Max.Y - b.Min.Y, c = b.Center
            Dim cutsWaterline = z >= b.Min.Z AndAlso z <= b.Max.Z
            Dim lines = {
                "Volume Displacement = " & F(lx * ly * depth),
                "Center of Buoyancy = " & F(c.X) & ", " & F(c.Y) & ", " & F(b.Min.Z + depth / 2),
                "Wetted Surface Area = " & F(If(depth > 0, lx * ly + 2 * (lx + ly) * depth, 0)),
                "Waterline Length = " & F(If(cutsWaterline, lx, 0)),
                "Maximum Waterline Beam = " & F(If(cutsWaterline, ly, 0)),
                "Water Plane Area = " & F(If(cutsWaterline, lx * ly, 0)),
                "Center of Floatation = " & F(c.X) & ", " & F(c.Y) & ", " & F(z)}
            Dim text = String.Join(Environment.NewLine, lines)
            If Echo Then RhinoApp.WriteLine(text)
            If clipboard Then System.Windows.Forms.Clipboard.SetText(text)
            Return Result.Success
        End Function

        Private Shared Function F(value As Double) As String
            Return value.ToString("R", CultureInfo.InvariantCulture)
        End Function
    End Class

End Namespace

Namespace Rhino.ApplicationSettings
    Public NotInheritable Class AppearanceSettings
        ''' <summary>The host's interface language: English (United States).</summary>
        Public Shared ReadOnly Property LanguageIdentifier As Integer = 1033
    End Class
End Namespace

Namespace Rhino.Commands

    Public Enum Result
        Success = 0
        Cancel = 1
        [Nothing] = 2
        Failure = 3
    End Enum

    Public Enum RunMode
        Interactive = 0
        Scripted = 1
    End Enum

    <Flags>
    Public Enum Style
        None = 0
        ScriptRunner = 2
    End Enum

    <AttributeUsage(AttributeTargets.Class)>
    Public Class CommandStyleAttribute
        Inherits Attribute
        Public ReadOnly Property Styles As Style
        Public Sub New(styles As Style)
            Me.Styles = styles
        End Sub
    End Class

    Public MustInherit Class Command
        Public MustOverride ReadOnly Property EnglishName As String

        ''' <summary>The plug-in that the host loaded this command from.</summary>
        Public Property PlugIn As PlugIn
            Get
                Return _plugIn
            End Get
            Friend Set(value As PlugIn)
                _plugIn = value
            End Set
        End Property
        Private _plugIn As PlugIn

        ''' <summary>True while a command line run with echo on.</summary>
        Friend Property Echo As Boolean

        Protected Overridable ReadOnly Property CommandContextHelpUrl As String
            Get
                Return ""
            End Get
        End Property

        Protected MustOverride Function RunCommand(doc As RhinoDoc, mode As RunMode) As Result

        Friend Function Run(doc As RhinoDoc, mode As RunMode, echo As Boolean) As Result
            Me.Echo = echo
            Return RunCommand(doc, mode)
        End Function
    End Class

End Namespace

Namespace Rhino.PlugIns

    Public Enum LoadReturnCode
        Success = 1
        ErrorShowDialog = 0
        ErrorNoDialog = -1
    End Enum

    Public MustInherit Class PlugIn
        ''' <summary>The plug-in's settings, kept in memory for the session.</summary>
        Public ReadOnly Property Settings As New PersistentSettings()

        Public ReadOnly Property Assembly As Assembly
            Get
                Return [GetType]().Assembly
            End Get
        End Property

        Protected Overridable Function OnLoad(ByRef errorMessage As String) As LoadReturnCode
            Return LoadReturnCode.Success
        End Function

        Friend Function Load(ByRef errorMessage As String) As LoadReturnCode
            Return OnLoad(errorMessage)
        End Function
    End Class

End Namespace

Namespace RhinoWindows
    Public NotInheritable Class RhinoWinApp
        ''' <summary>No host window here: dialogs open without an owner.</summary>
        Public Shared ReadOnly Property MainWindow As System.Windows.Forms.IWin32Window = Nothing
    End Class
End Namespace
