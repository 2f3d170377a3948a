' Stand-in for Rhino 7's command-line input and dialogs (Rhino is not to be had here). One queue of
' typed words answers every prompt in order: numbers, points as x,y,z, Yes/No, an object id to pick
' it, Name=value or Name for options, Enter (or nothing left) for Enter, Escape to cancel. The
' host's dialogs print what they show and take their answers from the same queue.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Input

Namespace Rhino.Input

    Public NotInheritable Class TypedInput
        Private Shared _words As New Queue(Of String)

        ''' <summary>Splits a line into words; double quotes keep spaces, a leading "_" is dropped.</summary>
        Public Shared Function Split(line As String) As List(Of String)
            Return Regex.Matches(If(line, ""), """([^""]*)""|(\S+)").Cast(Of Match)().
                Select(Function(m) If(m.Groups(1).Success, m.Groups(1).Value, m.Groups(2).Value.TrimStart("_"c).Replace("=_", "="))).ToList()
        End Function

        ''' <summary>Sets the words that answer the next prompts; returns the words that were waiting.</summary>
        Public Shared Function Replace(words As IEnumerable(Of String)) As IEnumerable(Of String)
            Dim waiting = _words
            _words = New Queue(Of String)(words)
            Return waiting
        End Function

        Friend Shared Function NextWord() As String
            Return If(_words.Count > 0, _words.Dequeue(), Nothing)
        End Function

        Friend Shared Function IsEnter(word As String) As Boolean
            Return word Is Nothing OrElse word.Equals("Enter", StringComparison.OrdinalIgnoreCase)
        End Function

        Friend Shared Function IsEscape(word As String) As Boolean
            Return word IsNot Nothing AndAlso word.Equals("Escape", StringComparison.OrdinalIgnoreCase)
        End Function

        Friend Shared Function TryNumber(word As String, ByRef value As Double) As Boolean
            Return Double.TryParse(word, NumberStyles.Float, CultureInfo.InvariantCulture, value)
        End Function

        Friend Shared Function TryPoint(word As String, ByRef point As Point3d) As Boolean
            Dim p = If(word, "").Split(","c)
            Dim x, y, z As Double
            If p.Length <> 3 OrElse Not TryNumber(p(0), x) OrElse Not TryNumber(p(1), y) OrElse Not TryNumber(p(2), z) Then Return False
            point = New Point3d(x, y, z)
            Return True
        End Function
    End Class

    Public Enum GetResult
        NoResult = 0
        Cancel = 1
        [Nothing] = 2
        [Option] = 3
        Number = 4
        Point = 6
        [String] = 9
        [Object] = 12
    End Enum

    Public NotInheritable Class RhinoGet
        Private Shared Function Ask(acceptNothing As Boolean, ByRef word As String) As Commands.Result
            word = TypedInput.NextWord()
            If TypedInput.IsEscape(word) Then Return Commands.Result.Cancel
            If TypedInput.IsEnter(word) Then
                word = Nothing
                Return If(acceptNothing, Commands.Result.Success, Commands.Result.Cancel)
            End If
            Return Commands.Result.Success
        End Function

        ''' <summary>
        ''' The prompt argument is ignored by each RhinoGet method in this stub, unlike Rhino, which
        ''' shows it on the command line.
        ''' </summary>
        Public Shared Function GetNumber(prompt As String, acceptNothing As Boolean, ByRef outputNumber As Double) As Commands.Result
            Dim w As String = Nothing, v As Double
            Dim rc = Ask(acceptNothing, w)
            If rc = Commands.Result.Success AndAlso w IsNot Nothing Then
                If Not TypedInput.TryNumber(w, v) Then Return Commands.Result.Failure
                outputNumber = v
            End If
            Return rc
        End Function

        Public Shared Function GetPoint(prompt As String, acceptNothing As Boolean, ByRef point As Point3d) As Commands.Result
            Dim w As String = Nothing, p As Point3d
            Dim rc = Ask(acceptNothing, w)
            If rc = Commands.Result.Success AndAlso w IsNot Nothing Then
                If Not TypedInput.TryPoint(w, p) Then Return Commands.Result.Failure
                point = p
            End If
            Return rc
        End Function

        Public Shared Function GetString(prompt As String, acceptNothing As Boolean, ByRef outputString As String) As Commands.Result
            Dim w As String = Nothing
            Dim rc = Ask(acceptNothing, w)
            If rc = Commands.Result.Success AndAlso w IsNot Nothing Then outputString = w
            Return rc
        End Function

        Public Shared Function GetBool(prompt As String, acceptNothing As Boolean, offPrompt As String, onPrompt As String, ByRef boolValue As Boolean) As Commands.Result
            Dim w As String = Nothing
            Dim rc = Ask(acceptNothing, w)
            If rc = Commands.Result.Success AndAlso w IsNot Nothing Then boolValue = w.Equals(onPrompt, StringComparison.OrdinalIgnoreCase)
            Return rc
        End Function
    End Class

End Namespace

Namespace Rhino.Input.Custom

    Public Class OptionDouble
        Private ReadOnly _lower As Double = Double.MinValue, _upper As Double = Double.MaxValue
        Private _value As Double
        Public Sub New(initialValue As Double, lowerLimit As Double, upperLimit As Double)
            _value = initialValue : _lower = lowerLimit : _upper = upperLimit
        End Sub
        Public Sub New(initialValue As Double, setLowerLimit As Boolean, limit As Double)
            _value = initialValue
            If setLowerLimit Then _lower = limit Else _upper = limit
        End Sub
        ''' <summary>A value outside the limits is refused and the current one kept.</summary>
        Public Property CurrentValue As Double
            Get
                Return _value
            End Get
            Set(value As Double)
                If value >= _lower AndAlso value <= _upper Then _value = value
            End Set
        End Property
    End Class

    Public MustInherit Class GetBaseClass
        Private ReadOnly _options As New List(Of KeyValuePair(Of String, OptionDouble))
        Private _defaultString As String
        Private _acceptNothing, _acceptNumber As Boolean
        Private _result As GetResult = GetResult.NoResult
        Private _optionIndex As Integer
        Private _number As Double

        ''' <summary>
        ''' The prompt is ignored in this stub, unlike Rhino, which shows it on the command line.
        ''' </summary>
        Public Sub SetCommandPrompt(prompt As String)
        End Sub
        Public Sub AcceptNothing(enable As Boolean)
            _acceptNothing = enable
        End Sub
        ''' <summary>
        ''' acceptZero is ignored in this stub, so a typed 0 is taken as a number; Rhino refuses
        ''' zero when acceptZero is False.
        ''' </summary>
        Public Sub AcceptNumber(enable As Boolean, acceptZero As Boolean)
            _acceptNumber = enable
        End Sub
        Public Sub SetDefaultString(defaultValue As String)
            _defaultString = defaultValue
        End Sub
        Public Sub ClearCommandOptions()
            _options.Clear()
        End Sub
        ''' <summary>Options are numbered from 1 in the order they are added.</summary>
        Public Function AddOption(englishOption As String) As Integer
            _options.Add(New KeyValuePair(Of String, OptionDouble)(englishOption, Nothing))
            Return _options.Count
        End Function
        Public Function AddOptionDouble(englishName As String, ByRef numberValue As OptionDouble) As Integer
            _options.Add(New KeyValuePair(Of String, OptionDouble)(englishName, numberValue))
            Return _options.Count
        End Function

        Public Function Result() As GetResult
            Return _result
        End Function
        Public Function CommandResult() As Commands.Result
            Select Case _result
                Case GetResult.Cancel : Return Commands.Result.Cancel
                Case GetResult.NoResult : Return Commands.Result.Nothing
                Case Else : Return Commands.Result.Success
            End Select
        End Function
        Public Function OptionIndex() As Integer
            Return _optionIndex
        End Function
        Public Function Number() As Double
            Return _number
        End Function

        Friend Function Answer(result As GetResult) As GetResult
            _result = result
            Return result
        End Function

        ''' <summary>Takes words until one answers: Escape, Enter, an option, a number, or what the getter accepts.</summary>
        Friend Function ReadInput(accept As Func(Of String, GetResult)) As GetResult
            Do
                Dim w = TypedInput.NextWord()
                If TypedInput.IsEscape(w) Then
                    _result = GetResult.Cancel
                ElseIf TypedInput.IsEnter(w) Then
                    _result = If(_defaultString IsNot Nothing, GetResult.String, If(_acceptNothing, GetResult.Nothing, GetResult.Cancel))
                ElseIf MatchOption(w) Then
                    _result = GetResult.Option
                ElseIf _acceptNumber AndAlso TypedInput.TryNumber(w, _number) Then
                    _result = GetResult.Number
                Else
                    _result = accept(w)
                    If _result = GetResult.NoResult Then
                        RhinoApp.WriteLine("Unknown input: " & w)
                        Continue Do
                    End If
                End If
                Return _result
            Loop
        End Function

        Private Function MatchOption(word As String) As Boolean
            Dim parts = word.Split({"="c}, 2)
            For i = 0 To _options.Count - 1
                If Not _options(i).Key.Equals(parts(0), StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim opt = _options(i).Value
                If opt IsNot Nothing Then
                    Dim v As Double
                    If TypedInput.TryNumber(If(parts.Length = 2, parts(1), TypedInput.NextWord()), v) Then opt.CurrentValue = v
                End If
                _optionIndex = i + 1
                Return True
            Next
            Return False
        End Function
    End Class

    Public Class GetPoint
        Inherits GetBaseClass
        Private _point As Point3d
        Public Function [Get]() As GetResult
            Return ReadInput(Function(w) If(TypedInput.TryPoint(w, _point), GetResult.Point, GetResult.NoResult))
        End Function
        Public Function Point() As Point3d
            Return _point
        End Function
    End Class

    Public Class GetObject
        Inherits GetBaseClass
        Private ReadOnly _picked As New List(Of ObjRef)
        Private _preSelect As Boolean = True
        ''' <summary>
        ''' These three properties are only stored in this stub and change nothing about picking,
        ''' unlike Rhino, where they steer group, sub-object and post-selection behaviour.
        ''' </summary>
        Public Property GroupSelect As Boolean
        Public Property SubObjectSelect As Boolean
        Public Property DeselectAllBeforePostSelect As Boolean
        Public Property GeometryFilter As ObjectType

        Public Sub EnableClearObjectsOnEntry(enable As Boolean)
        End Sub
        ''' <summary>
        ''' This does nothing in this stub, unlike Rhino, which unselects the picked objects when
        ''' the get ends if this is enabled.
        ''' </summary>
        Public Sub EnableUnselectObjectsOnExit(enable As Boolean)
        End Sub
        Public Sub EnablePreSelect(enable As Boolean, ignoreUnacceptablePreselectedObjects As Boolean)
            _preSelect = enable
        End Sub

        Public Function [Object](index As Integer) As ObjRef
            Return If(index < _picked.Count, _picked(index), Nothing)
        End Function

        Private Function Accepts(o As RhinoObject) As Boolean
            If o Is Nothing Then Return False
            If GeometryFilter = ObjectType.None Then Return True
            If TypeOf o.Geometry Is InstanceReferenceGeometry Then Return GeometryFilter.HasFlag(ObjectType.InstanceReference)
            If TypeOf o.Geometry Is Brep Then Return GeometryFilter.HasFlag(ObjectType.Brep)
            If TypeOf o.Geometry Is Curve Then Return GeometryFilter.HasFlag(ObjectType.Curve)
            Return GeometryFilter.HasFlag(ObjectType.Point)
        End Function

        ''' <summary>Preselected objects count where preselection is on; otherwise an object id picks one.</summary>
        Public Function [Get]() As GetResult
            _picked.Clear()
            Dim doc = RhinoDoc.ActiveDoc
            If _preSelect Then
                Dim selected = doc.Objects.FirstOrDefault(Function(o) o.IsSelected(False) = 1 AndAlso Accepts(o))
                If selected IsNot Nothing Then
                    _picked.Add(New ObjRef(selected))
                    Return Answer(GetResult.Object)
                End If
            End If
            Return ReadInput(Function(w)
                                 Dim id As Guid
                                 If Not Guid.TryParse(w, id) OrElse Not Accepts(doc.Objects.Find(id)) Then Return GetResult.NoResult
                                 _picked.Add(New ObjRef(doc.Objects.Find(id)))
                                 Return GetResult.Object
                             End Function)
        End Function
    End Class

End Namespace

Namespace Rhino.UI

    ''' <summary>The host's dialogs: they print what they show and take their answers from the typed input.</summary>
    Public NotInheritable Class Dialogs
        Private Shared Sub Show(title As String, message As String, Optional items As IEnumerable = Nothing)
            RhinoApp.WriteLine("[" & title & "] " & message)
            If items IsNot Nothing Then
                For Each i In items
                    RhinoApp.WriteLine("  " & i.ToString())
                Next
            End If
        End Sub

        Public Shared Function ShowEditBox(title As String, message As String, defaultText As String, multiline As Boolean, ByRef text As String) As Boolean
            Show(title, message & " <" & defaultText & ">")
            Dim w = TypedInput.NextWord()
            If TypedInput.IsEscape(w) Then Return False
            text = If(TypedInput.IsEnter(w), defaultText, w)
            Return True
        End Function

        ''' <summary>The answer names one item; Nothing when cancelled or not in the list.</summary>
        Public Shared Function ShowListBox(title As String, message As String, items As IList) As Object
            Show(title, message, items)
            Dim w = TypedInput.NextWord()
            Return items.Cast(Of Object)().FirstOrDefault(Function(i) i.ToString() = w)
        End Function

        ''' <summary>The answer names items separated by commas; Nothing when cancelled.</summary>
        Public Shared Function ShowMultiListBox(title As String, message As String, items As IList(Of String), defaults As IEnumerable(Of String)) As String()
            Show(title, message, items)
            Dim w = TypedInput.NextWord()
            If TypedInput.IsEnter(w) OrElse TypedInput.IsEscape(w) Then Return Nothing
            Return w.Split(","c).Where(Function(n) items.Contains(n)).ToArray()
        End Function

        Public Shared Sub ShowTextDialog(message As String, title As String)
            Show(title, message)
        End Sub

        ''' <summary>
        ''' This returns OK at once and takes no word from the typed input, unlike Rhino, whose
        ''' message box waits for the user to close it.
        ''' </summary>
        Public Shared Function ShowMessage(message As String, title As String) As DialogResult
            Show(title, message)
            Return DialogResult.OK
        End Function
    End Class

    ''' <summary>No status bar here: the progress meter shows nothing.</summary>
    Public NotInheritable Class StatusBar
        Public Shared Function ShowProgressMeter(lowerLimit As Integer, upperLimit As Integer, label As String, embedLabel As Boolean, showPercentComplete As Boolean) As Integer
            Return 1
        End Function
        Public Shared Function UpdateProgressMeter(position As Integer, absolute As Boolean) As Integer
            Return position
        End Function
        Public Shared Sub HideProgressMeter()
        End Sub
    End Class

End Namespace
