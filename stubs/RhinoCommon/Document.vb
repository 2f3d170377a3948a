' Stand-in for RhinoCommon's document (Rhino 7 is not to be had here): a document in memory with its
' layer, object, block definition and view tables, model units and tolerance. Nothing is rendered:
' views capture blank bitmaps.
Imports System.Drawing
Imports Rhino.DocObjects
Imports Rhino.DocObjects.Tables
Imports Rhino.Display
Imports Rhino.Geometry

Namespace Rhino

    Public Enum UnitSystem
        None = 0
        Microns = 1
        Millimeters = 2
        Centimeters = 3
        Meters = 4
        Kilometers = 5
        Inches = 8
        Feet = 9
    End Enum

    Public NotInheritable Class RhinoMath
        Private Shared ReadOnly MetersPerUnit As New Dictionary(Of UnitSystem, Double) From {
            {UnitSystem.None, 1}, {UnitSystem.Microns, 0.000001}, {UnitSystem.Millimeters, 0.001}, {UnitSystem.Centimeters, 0.01},
            {UnitSystem.Meters, 1}, {UnitSystem.Kilometers, 1000}, {UnitSystem.Inches, 0.0254}, {UnitSystem.Feet, 0.3048}}
        Friend Shared ReadOnly Abbreviations As New Dictionary(Of UnitSystem, String) From {
            {UnitSystem.None, ""}, {UnitSystem.Microns, "um"}, {UnitSystem.Millimeters, "mm"}, {UnitSystem.Centimeters, "cm"},
            {UnitSystem.Meters, "m"}, {UnitSystem.Kilometers, "km"}, {UnitSystem.Inches, "in"}, {UnitSystem.Feet, "ft"}}

        ''' <summary>Scale that turns a length in one unit into the other: UnitScale(Millimeters, Meters) = 0.001.</summary>
        Public Shared Function UnitScale(from As UnitSystem, [to] As UnitSystem) As Double
            Return MetersPerUnit(from) / MetersPerUnit([to])
        End Function
    End Class

    Public Class PersistentSettings
        ''' <summary>
        ''' In this stub the values live only in memory for the life of the object, whereas Rhino's
        ''' persistent settings are saved between sessions.
        ''' </summary>
        Private ReadOnly _values As New Dictionary(Of String, Object)
        Public Function GetInteger(key As String, defaultValue As Integer) As Integer
            Return If(_values.ContainsKey(key), CInt(_values(key)), defaultValue)
        End Function
        Public Sub SetInteger(key As String, value As Integer)
            _values(key) = value
        End Sub
        Public Function GetDouble(key As String, defaultValue As Double) As Double
            Return If(_values.ContainsKey(key), CDbl(_values(key)), defaultValue)
        End Function
        Public Sub SetDouble(key As String, value As Double)
            _values(key) = value
        End Sub
    End Class

    Public Class RhinoDoc
        ''' <summary>The document commands run in; the host sets it.</summary>
        Public Shared Property ActiveDoc As RhinoDoc

        Public ReadOnly Property Layers As New LayerTable(Me)
        Public ReadOnly Property Objects As New ObjectTable(Me)
        Public ReadOnly Property InstanceDefinitions As New InstanceDefinitionTable(Me)
        Public ReadOnly Property Views As New ViewTable()
        Public ReadOnly Property Worksession As New Worksession()
        Public Property ModelUnitSystem As UnitSystem = UnitSystem.Millimeters
        Public Property ModelAbsoluteTolerance As Double = 0.001
        Public Property Name As String = ""
        Public Property Path As String = ""

        Private Sub New()
            Layers.Add("Default", Color.Black)
        End Sub

        Public Shared Function CreateHeadless(file3dmTemplatePath As String) As RhinoDoc
            ' The template path is ignored in this stub, unlike Rhino, which builds the headless
            ' document from the given template file.
            Return New RhinoDoc()
        End Function

        ''' <summary>The model unit's abbreviation ("mm"), the only form the plug-in asks for.</summary>
        Public Function GetUnitSystemName(modelUnits As Boolean, capitalize As Boolean, singular As Boolean, abbreviate As Boolean) As String
            ' All four arguments are ignored in this stub, which always gives the abbreviation.
            ' Rhino honours the flags for capitalisation, singular and abbreviation.
            Return RhinoMath.Abbreviations(ModelUnitSystem)
        End Function

        Public Function CreateDefaultAttributes() As ObjectAttributes
            Return New ObjectAttributes()
        End Function
    End Class

End Namespace

Namespace Rhino.DocObjects

    Public Enum ActiveSpace
        None = 0
        ModelSpace = 1
        PageSpace = 2
    End Enum

    <Flags>
    Public Enum ObjectType
        None = 0
        Point = 1
        Curve = 4
        Brep = 16
        PolysrfFilter = 16
        InstanceReference = 4096
    End Enum

    Public Class Worksession
        Public ReadOnly Property FileName As String = Nothing
        Public ReadOnly Property ModelPaths As String() = {}
    End Class

    Public Class ObjectAttributes
        Public Property LayerIndex As Integer
        Public Property Space As ActiveSpace = ActiveSpace.ModelSpace
        Public Property Visible As Boolean = True
        Friend Function Duplicate() As ObjectAttributes
            Return CType(MemberwiseClone(), ObjectAttributes)
        End Function
    End Class

    Public Class Layer
        Friend Doc As RhinoDoc
        Private _visible As Boolean = True
        Public Property Name As String
        Public Property ParentLayerId As Guid
        Public Property Color As Color
        Public ReadOnly Property Id As Guid = Guid.NewGuid()
        Public Property Index As Integer
        Public ReadOnly Property IsReference As Boolean = False
        Friend IsDeleted As Boolean

        Private ReadOnly Property Parent As Layer
            Get
                Return Doc?.Layers.FirstOrDefault(Function(l) l.Id = ParentLayerId)
            End Get
        End Property

        ''' <summary>A layer shows only when it and all its parents are on.</summary>
        Public Property IsVisible As Boolean
            Get
                Return _visible AndAlso (Parent Is Nothing OrElse Parent.IsVisible)
            End Get
            Set(value As Boolean)
                _visible = value
            End Set
        End Property

        Public ReadOnly Property FullPath As String
            Get
                Return If(Parent Is Nothing, Name, Parent.FullPath & "::" & Name)
            End Get
        End Property

        ''' <summary>The child layers, or Nothing when there are none.</summary>
        Public Function GetChildren() As Layer()
            Dim c = Doc.Layers.Where(Function(l) l.ParentLayerId = Id).ToArray()
            Return If(c.Length = 0, Nothing, c)
        End Function
    End Class

    Public Class RhinoObject
        Friend Doc As RhinoDoc
        Private _selected As Boolean
        Public ReadOnly Property Id As Guid = Guid.NewGuid()
        Public ReadOnly Property Geometry As GeometryBase
        Public ReadOnly Property Attributes As ObjectAttributes

        Friend Sub New(geometry As GeometryBase, attributes As ObjectAttributes)
            Me.Geometry = geometry
            Me.Attributes = If(attributes?.Duplicate(), New ObjectAttributes())
        End Sub

        ''' <summary>Shown: not hidden, and its layer is on.</summary>
        Public ReadOnly Property Visible As Boolean
            Get
                Return Attributes.Visible AndAlso (Doc Is Nothing OrElse Doc.Layers(Attributes.LayerIndex).IsVisible)
            End Get
        End Property

        Public Function [Select]([on] As Boolean) As Integer
            _selected = [on]
            Return If([on], 1, 0)
        End Function
        Public Function [Select]([on] As Boolean, syncHighlight As Boolean) As Integer
            Return [Select]([on])
        End Function
        ''' <summary>
        ''' In this stub the extra flags are ignored and the selection always succeeds, whereas
        ''' Rhino respects locking, visibility and selectability.
        ''' </summary>
        Public Function [Select]([on] As Boolean, syncHighlight As Boolean, persistentSelect As Boolean, ignoreGripsState As Boolean, ignoreLayerLocking As Boolean, ignoreLayerVisibility As Boolean) As Integer
            Return [Select]([on])
        End Function
        Public Function IsSelected(checkSubObjects As Boolean) As Integer
            Return If(_selected, 1, 0)
        End Function
    End Class

    Public Class InstanceObject
        Inherits RhinoObject
        Friend Sub New(geometry As InstanceReferenceGeometry, attributes As ObjectAttributes)
            MyBase.New(geometry, attributes)
        End Sub
        Public ReadOnly Property InstanceXform As Transform
            Get
                Return CType(Geometry, InstanceReferenceGeometry).Xform
            End Get
        End Property
        Public ReadOnly Property InstanceDefinition As InstanceDefinition
            Get
                Return If(Doc, RhinoDoc.ActiveDoc).InstanceDefinitions.Find(CType(Geometry, InstanceReferenceGeometry).ParentIdefId, True)
            End Get
        End Property
    End Class

    Public Class ObjRef
        Private ReadOnly _object As RhinoObject
        Public Sub New(rhinoObject As RhinoObject)
            _object = rhinoObject
        End Sub
        Public Function [Object]() As RhinoObject
            Return _object
        End Function
        Public Function Geometry() As GeometryBase
            Return _object.Geometry
        End Function
    End Class

    Public Class InstanceDefinition
        Friend Doc As RhinoDoc
        Friend ReadOnly Objects As New List(Of RhinoObject)
        Private ReadOnly _userStrings As New Dictionary(Of String, String)
        Public ReadOnly Property Id As Guid = Guid.NewGuid()
        Public Property Name As String
        Public Property Index As Integer

        Public Function GetObjects() As RhinoObject()
            Return Objects.ToArray()
        End Function

        ''' <summary>The document's top-level instances of this definition (whereToLook is 0 here).</summary>
        Public Function GetReferences(whereToLook As Integer) As InstanceObject()
            Return Doc.Objects.OfType(Of InstanceObject)().Where(Function(o) CType(o.Geometry, InstanceReferenceGeometry).ParentIdefId = Id).ToArray()
        End Function

        Public Function InUse(whereToLook As Integer) As Boolean
            Return GetReferences(whereToLook).Length > 0
        End Function

        Public Function GetUserString(key As String) As String
            Return If(_userStrings.ContainsKey(key), _userStrings(key), Nothing)
        End Function

        Public Function SetUserString(key As String, value As String) As Boolean
            ' This stub stores a Nothing value as it is, whereas Rhino removes the key when the
            ' value is null.
            _userStrings(key) = value
            Return True
        End Function
    End Class

End Namespace

Namespace Rhino.DocObjects.Tables

    Public Class LayerTable
        Implements IEnumerable(Of Layer)
        Private ReadOnly _doc As RhinoDoc
        Private ReadOnly _layers As New List(Of Layer)
        Friend Sub New(doc As RhinoDoc)
            _doc = doc
        End Sub

        Default Public ReadOnly Property Item(index As Integer) As Layer
            Get
                Return _layers(index)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return _layers.Count
            End Get
        End Property

        Public Function Add(layer As Layer) As Integer
            layer.Doc = _doc
            layer.Index = _layers.Count
            _layers.Add(layer)
            Return layer.Index
        End Function

        Public Function Add(layerName As String, layerColor As Color) As Integer
            Return Add(New Layer With {.Name = layerName, .Color = layerColor})
        End Function

        Public Function FindName(layerName As String) As Layer
            Return Me.FirstOrDefault(Function(l) l.Name = layerName)
        End Function

        ''' <summary>Deletes the layer and the objects on it.</summary>
        Public Function Delete(layer As Layer, quiet As Boolean) As Boolean
            layer.IsDeleted = True
            _doc.Objects.RemoveOnLayer(layer.Index)
            Return True
        End Function

        Public Function GetEnumerator() As IEnumerator(Of Layer) Implements IEnumerable(Of Layer).GetEnumerator
            Return _layers.Where(Function(l) Not l.IsDeleted).GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class ObjectTable
        Implements IEnumerable(Of RhinoObject)
        Private ReadOnly _doc As RhinoDoc
        Private ReadOnly _objects As New List(Of RhinoObject)
        Friend Sub New(doc As RhinoDoc)
            _doc = doc
        End Sub

        Friend Shared Function Create(geometry As GeometryBase, attributes As ObjectAttributes) As RhinoObject
            Dim instance = TryCast(geometry, InstanceReferenceGeometry)
            Return If(instance IsNot Nothing, New InstanceObject(instance, attributes), New RhinoObject(geometry, attributes))
        End Function

        Public Function Add(geometry As GeometryBase, attributes As ObjectAttributes) As Guid
            Dim o = Create(geometry, attributes)
            o.Doc = _doc
            _objects.Add(o)
            Return o.Id
        End Function

        Public Function Find(objectId As Guid) As RhinoObject
            Return _objects.FirstOrDefault(Function(o) o.Id = objectId)
        End Function

        Public Function FindByLayer(layer As Layer) As RhinoObject()
            Return _objects.Where(Function(o) o.Attributes.LayerIndex = layer.Index).ToArray()
        End Function

        Public Function UnselectAll(ignorePersistentSelections As Boolean) As Integer
            For Each o In _objects
                o.Select(False)
            Next
            Return _objects.Count
        End Function

        Friend Sub RemoveOnLayer(layerIndex As Integer)
            _objects.RemoveAll(Function(o) o.Attributes.LayerIndex = layerIndex)
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of RhinoObject) Implements IEnumerable(Of RhinoObject).GetEnumerator
            Return _objects.GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class InstanceDefinitionTable
        Implements IEnumerable(Of InstanceDefinition)
        Private ReadOnly _doc As RhinoDoc
        Private ReadOnly _definitions As New List(Of InstanceDefinition)
        Friend Sub New(doc As RhinoDoc)
            _doc = doc
        End Sub

        Default Public ReadOnly Property Item(index As Integer) As InstanceDefinition
            Get
                Return _definitions(index)
            End Get
        End Property

        ''' <summary>Adds a definition holding the geometry; the stand-in takes the origin as base point.</summary>
        Public Function Add(name As String, description As String, basePoint As Point3d, geometry As IEnumerable(Of GeometryBase)) As Integer
            ' The description and base point are not stored in this stub, whereas Rhino keeps both
            ' with the definition.
            Dim d As New InstanceDefinition With {.Doc = _doc, .Name = name, .Index = _definitions.Count}
            d.Objects.AddRange(geometry.Select(Function(g) ObjectTable.Create(g, Nothing)))
            _definitions.Add(d)
            Return d.Index
        End Function

        Public Function Find(instanceId As Guid, ignoreDeletedInstanceDefinitions As Boolean) As InstanceDefinition
            Return _definitions.FirstOrDefault(Function(d) d.Id = instanceId)
        End Function

        Public Function GetEnumerator() As IEnumerator(Of InstanceDefinition) Implements IEnumerable(Of InstanceDefinition).GetEnumerator
            Return _definitions.GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class ViewTable
        Public ReadOnly Property ActiveView As New RhinoView("Perspective", New Rectangle(0, 0, 800, 600))

        Public Function Add(title As String, projection As DefinedViewportProjection, position As Rectangle, floating As Boolean) As RhinoView
            Return New RhinoView(title, position)
        End Function

        Public Sub Redraw()
        End Sub
    End Class

End Namespace

Namespace Rhino.Display

    Public Enum DefinedViewportProjection
        None = 0
        Top = 1
        Perspective = 8
    End Enum

    Public Enum PointStyle
        X = 3
    End Enum

    Public Class DisplayModeDescription
        Public Shared Function FindByName(englishName As String) As DisplayModeDescription
            Return New DisplayModeDescription()
        End Function
    End Class

    Public Class RhinoViewport
        Public ReadOnly Property Id As Guid = Guid.NewGuid()
        Public Property DisplayMode As DisplayModeDescription
        ''' <summary>The last box zoomed to, kept so that a caller can see where the view went.</summary>
        Public Property ZoomedBox As BoundingBox = BoundingBox.Unset

        Public Function ZoomBoundingBox(box As BoundingBox) As Boolean
            ZoomedBox = box
            Return True
        End Function
        ''' <summary>
        ''' This stub returns True without changing the projection, and SetCameraDirection and
        ''' ZoomExtents do nothing, whereas Rhino moves the viewport's camera.
        ''' </summary>
        Public Function ChangeToParallelProjection(symmetricFrustum As Boolean) As Boolean
            Return True
        End Function
        Public Sub SetCameraDirection(cameraDirection As Vector3d, updateTargetLocation As Boolean)
        End Sub
        Public Function ZoomExtents() As Boolean
            Return True
        End Function
    End Class

    Public Class RhinoView
        Private ReadOnly _size As Size
        Public ReadOnly Property MainViewport As New RhinoViewport()

        Friend Sub New(title As String, position As Rectangle)
            _size = position.Size
        End Sub

        Public ReadOnly Property ActiveViewport As RhinoViewport
            Get
                Return MainViewport
            End Get
        End Property
        Public ReadOnly Property ActiveViewportID As Guid
            Get
                Return MainViewport.Id
            End Get
        End Property
        Public Sub Redraw()
        End Sub
        ''' <summary>Nothing is rendered: a blank white bitmap of the view's size.</summary>
        Public Function CaptureToBitmap(grid As Boolean, worldAxes As Boolean, cplaneAxes As Boolean) As Bitmap
            Dim b As New Bitmap(_size.Width, _size.Height)
            Using g = Graphics.FromImage(b)
                g.Clear(Color.White)
            End Using
            Return b
        End Function
    End Class

    Public Class DisplayPipeline
        Public ReadOnly Property Viewport As RhinoViewport
        Public Sub DrawPoint(point As Point3d, style As PointStyle, radius As Integer, color As Color)
        End Sub
        Public Sub DrawLine(from As Point3d, [to] As Point3d, color As Color, thickness As Integer)
        End Sub
    End Class

    Public Class DrawEventArgs
        Inherits EventArgs
        Public ReadOnly Property Display As DisplayPipeline
    End Class

    Public Class CalculateBoundingBoxEventArgs
        Inherits DrawEventArgs
        Public Sub IncludeBoundingBox(box As BoundingBox)
        End Sub
    End Class

    ''' <summary>Nothing is drawn here, so a conduit is never called back.</summary>
    Public MustInherit Class DisplayConduit
        Public Property Enabled As Boolean
        Protected Overridable Sub CalculateBoundingBox(e As CalculateBoundingBoxEventArgs)
        End Sub
        Protected Overridable Sub DrawForeground(e As DrawEventArgs)
        End Sub
    End Class

End Namespace
