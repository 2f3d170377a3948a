Imports System.Globalization
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry

''' <summary>
''' A GBlock's data, stored as user strings on its block definition: its name, its mass in kg and its
''' centre of gravity in definition coordinates (invariant culture).
''' </summary>
Public Class GCenterBlockDataClass
    Private Const KeyName As String = "GBlock_Name"
    Private Const KeyMass As String = "GBlock_Mass"
    Private Const KeyGCenter As String = "GBlock_GCenter"

    Public Property Name As String = ""
    Public Property Mass As Double
    Public Property GCenter As Point3d

    ''' <summary>For example "12.5 kg".</summary>
    Public ReadOnly Property MassWithUnit As String
        Get
            Return Mass.ToString(CultureInfo.InvariantCulture) & " kg"
        End Get
    End Property

    Private Shared Function TryNumber(text As String, ByRef value As Double) As Boolean
        Return Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, value)
    End Function

    Private Shared Function Format(value As Double) As String
        Return value.ToString("R", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>The definition's GBlock data, or Nothing when it carries none.</summary>
    Public Shared Function ReadFromGBlockDef(idef As InstanceDefinition, doc As RhinoDoc) As GCenterBlockDataClass
        Dim name = idef.GetUserString(KeyName)
        Dim g = If(idef.GetUserString(KeyGCenter), "").Split(","c)
        Dim mass, x, y, z As Double
        If name Is Nothing OrElse g.Length <> 3 OrElse Not TryNumber(idef.GetUserString(KeyMass), mass) OrElse
           Not TryNumber(g(0), x) OrElse Not TryNumber(g(1), y) OrElse Not TryNumber(g(2), z) Then Return Nothing
        Return New GCenterBlockDataClass With {.Name = name, .Mass = mass, .GCenter = New Point3d(x, y, z)}
    End Function

    ''' <summary>
    ''' Fills data and the world G of the picked instance from its definition; False when the object
    ''' is no block instance or its definition carries no GBlock data.
    ''' </summary>
    Public Shared Function GetGBlockData(obj As RhinoObject, ByRef data As GCenterBlockDataClass, ByRef worldG As Point3d) As Boolean
        Dim instance = TryCast(obj, InstanceObject)
        If instance Is Nothing Then Return False
        Dim found = ReadFromGBlockDef(instance.InstanceDefinition, RhinoDoc.ActiveDoc)
        If found Is Nothing Then Return False
        data = found
        worldG = instance.InstanceXform * found.GCenter
        Return True
    End Function

    Public Shared Function SetGBlockData(idef As InstanceDefinition, data As GCenterBlockDataClass) As Boolean
        Return idef.SetUserString(KeyName, data.Name) AndAlso
               idef.SetUserString(KeyMass, Format(data.Mass)) AndAlso
               idef.SetUserString(KeyGCenter, Format(data.GCenter.X) & "," & Format(data.GCenter.Y) & "," & Format(data.GCenter.Z))
    End Function

    ''' <summary>Stores the data on the instance's definition; the world G is brought into definition coordinates.</summary>
    Public Shared Function SetGBlockData(instanceObject As RhinoObject, mass As Double, worldG As Point3d, name As String) As Boolean
        Dim instance = TryCast(instanceObject, InstanceObject)
        Dim inverse As Transform
        If instance Is Nothing OrElse Not instance.InstanceXform.TryGetInverse(inverse) Then Return False
        Return SetGBlockData(instance.InstanceDefinition, New GCenterBlockDataClass With {.Name = name, .Mass = mass, .GCenter = inverse * worldG})
    End Function

    ''' <summary>
    ''' The instance's own GBlock plus the GBlocks nested in its definition, depth levels down (-1 for
    ''' all), each G in world coordinates; only those whose G lies in the box when the box is valid.
    ''' Returns the total mass and the mass-weighted G (the origin for no mass), named after the
    ''' instance's GBlock or definition; Nothing when none of them carries GBlock data.
    ''' </summary>
    Public Shared Function GetGblockDefinitionGroupedData2(instance As InstanceReferenceGeometry, box As BoundingBox, depth As Integer) As GCenterBlockDataClass
        Dim doc = RhinoDoc.ActiveDoc
        Dim idef = doc.InstanceDefinitions.Find(instance.ParentIdefId, True)
        Dim sums(3) As Double ' mass, then mass-weighted X, Y, Z
        If Not Collect(doc, idef, instance.Xform, box, depth, sums) Then Return Nothing
        Dim own = ReadFromGBlockDef(idef, doc)
        Return New GCenterBlockDataClass With {
            .Name = If(own IsNot Nothing, own.Name, idef.Name),
            .Mass = sums(0),
            .GCenter = If(sums(0) > 0, New Point3d(sums(1) / sums(0), sums(2) / sums(0), sums(3) / sums(0)), Point3d.Origin)}
    End Function

    Private Shared Function Collect(doc As RhinoDoc, idef As InstanceDefinition, xform As Transform, box As BoundingBox, depth As Integer, sums As Double()) As Boolean
        Dim data = ReadFromGBlockDef(idef, doc)
        Dim found = data IsNot Nothing
        If found Then
            Dim g = xform * data.GCenter
            If Not box.IsValid OrElse box.Contains(g) Then
                sums(0) += data.Mass
                sums(1) += data.Mass * g.X
                sums(2) += data.Mass * g.Y
                sums(3) += data.Mass * g.Z
            End If
        End If
        If depth = 0 Then Return found
        For Each o In idef.GetObjects()
            Dim nested = TryCast(o.Geometry, InstanceReferenceGeometry)
            If nested IsNot Nothing AndAlso Collect(doc, doc.InstanceDefinitions.Find(nested.ParentIdefId, True), xform * nested.Xform, box, depth - 1, sums) Then found = True
        Next
        Return found
    End Function
End Class
