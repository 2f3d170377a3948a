' Stand-in for RhinoCommon's Rhino.Geometry (Rhino 7 is not to be had here): points, vectors, boxes,
' transforms, and the shapes the plug-in weighs (points, polyline curves, breps that are
' axis-aligned boxes or planar polygons, block instances), with their mass properties and the cuts
' by an axis-aligned box, computed for real.
Imports System.Globalization

Namespace Rhino.Geometry

    Public Structure Point3d
        Public X As Double, Y As Double, Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
        Public Shared ReadOnly Property Origin As Point3d
            Get
                Return New Point3d(0, 0, 0)
            End Get
        End Property
        Public Shared Operator +(a As Point3d, b As Vector3d) As Point3d
            Return New Point3d(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator
        Public Shared Operator -(a As Point3d, b As Point3d) As Vector3d
            Return New Vector3d(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator
        Public Overrides Function ToString() As String
            Return String.Format(CultureInfo.InvariantCulture, "{0},{1},{2}", X, Y, Z)
        End Function
    End Structure

    Public Structure Vector3d
        Public X As Double, Y As Double, Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
        Public Shared ReadOnly Property YAxis As Vector3d
            Get
                Return New Vector3d(0, 1, 0)
            End Get
        End Property
        Public Shared ReadOnly Property ZAxis As Vector3d
            Get
                Return New Vector3d(0, 0, 1)
            End Get
        End Property
        Public ReadOnly Property Length As Double
            Get
                Return Math.Sqrt(X * X + Y * Y + Z * Z)
            End Get
        End Property
        Friend Shared Function Cross(a As Vector3d, b As Vector3d) As Vector3d
            Return New Vector3d(a.Y * b.Z - a.Z * b.Y, a.Z * b.X - a.X * b.Z, a.X * b.Y - a.Y * b.X)
        End Function
    End Structure

    Public Structure Interval
        Public T0 As Double, T1 As Double
        Public Sub New(t0 As Double, t1 As Double)
            Me.T0 = t0 : Me.T1 = t1
        End Sub
        Public ReadOnly Property Min As Double
            Get
                Return Math.Min(T0, T1)
            End Get
        End Property
        Public ReadOnly Property Max As Double
            Get
                Return Math.Max(T0, T1)
            End Get
        End Property
    End Structure

    Public Structure Plane
        Public Origin As Point3d
        ''' <summary>
        ''' WorldXY here is only a default Plane with a zero origin and no axes, unlike RhinoCommon,
        ''' whose WorldXY also carries the world X, Y and Z axes.
        ''' </summary>
        Public Shared ReadOnly Property WorldXY As Plane
            Get
                Return New Plane()
            End Get
        End Property
    End Structure

    ''' <summary>Axis-aligned box; only world-aligned planes are used.</summary>
    Public Structure Box
        Public Property Plane As Plane
        Public Property X As Interval
        Public Property Y As Interval
        Public Property Z As Interval
        Public Sub New(plane As Plane, box As BoundingBox)
            Me.Plane = plane
            X = New Interval(box.Min.X, box.Max.X)
            Y = New Interval(box.Min.Y, box.Max.Y)
            Z = New Interval(box.Min.Z, box.Max.Z)
        End Sub
    End Structure

    Public Structure BoundingBox
        Public Min As Point3d, Max As Point3d
        Public Sub New(min As Point3d, max As Point3d)
            Me.Min = min : Me.Max = max
        End Sub
        Public Sub New(minX As Double, minY As Double, minZ As Double, maxX As Double, maxY As Double, maxZ As Double)
            Me.New(New Point3d(minX, minY, minZ), New Point3d(maxX, maxY, maxZ))
        End Sub
        Public Sub New(points As IEnumerable(Of Point3d))
            Min = Unset.Min : Max = Unset.Max
            For Each p In points
                Union(p)
            Next
        End Sub
        ''' <summary>
        ''' Unset here is a box whose Min (1,1,1) lies above its Max (-1,-1,-1), so only the
        ''' ordering test in IsValid marks it invalid, unlike RhinoCommon, whose Unset holds unset
        ''' coordinates for Min and Max.
        ''' </summary>
        Public Shared ReadOnly Property Unset As BoundingBox
            Get
                Return New BoundingBox(New Point3d(1, 1, 1), New Point3d(-1, -1, -1))
            End Get
        End Property
        Public ReadOnly Property IsValid As Boolean
            Get
                Return Min.X <= Max.X AndAlso Min.Y <= Max.Y AndAlso Min.Z <= Max.Z
            End Get
        End Property
        Public ReadOnly Property Center As Point3d
            Get
                Return New Point3d((Min.X + Max.X) / 2, (Min.Y + Max.Y) / 2, (Min.Z + Max.Z) / 2)
            End Get
        End Property
        Public Sub Union(p As Point3d)
            If Not IsValid Then
                Min = p : Max = p
            Else
                Min = New Point3d(Math.Min(Min.X, p.X), Math.Min(Min.Y, p.Y), Math.Min(Min.Z, p.Z))
                Max = New Point3d(Math.Max(Max.X, p.X), Math.Max(Max.Y, p.Y), Math.Max(Max.Z, p.Z))
            End If
        End Sub
        Public Function Contains(p As Point3d) As Boolean
            Return IsValid AndAlso p.X >= Min.X AndAlso p.X <= Max.X AndAlso p.Y >= Min.Y AndAlso p.Y <= Max.Y AndAlso p.Z >= Min.Z AndAlso p.Z <= Max.Z
        End Function
        Public Function Contains(box As BoundingBox) As Boolean
            Return box.IsValid AndAlso Contains(box.Min) AndAlso Contains(box.Max)
        End Function
        Public Shared Function Intersection(a As BoundingBox, b As BoundingBox) As BoundingBox
            If Not a.IsValid OrElse Not b.IsValid Then Return Unset
            Dim r As New BoundingBox(Math.Max(a.Min.X, b.Min.X), Math.Max(a.Min.Y, b.Min.Y), Math.Max(a.Min.Z, b.Min.Z),
                                     Math.Min(a.Max.X, b.Max.X), Math.Min(a.Max.Y, b.Max.Y), Math.Min(a.Max.Z, b.Max.Z))
            Return If(r.IsValid, r, Unset)
        End Function
        Friend Function GetCorners() As Point3d()
            Dim c As New List(Of Point3d)
            For Each x In {Min.X, Max.X}
                For Each y In {Min.Y, Max.Y}
                    For Each z In {Min.Z, Max.Z}
                        c.Add(New Point3d(x, y, z))
                    Next
                Next
            Next
            Return c.ToArray()
        End Function
    End Structure

    ''' <summary>4x4 matrix acting on column vectors.</summary>
    Public Structure Transform
        ''' <summary>
        ''' The matrix is an array reference, so copying a Transform in this stub shares one array
        ''' and setting an entry through either copy changes both, unlike RhinoCommon's Transform,
        ''' whose sixteen entries are plain value fields.
        ''' </summary>
        Private _m(,) As Double
        Default Public Property Item(row As Integer, col As Integer) As Double
            Get
                ' A default Transform reads as the identity in this stub, unlike RhinoCommon,
                ' where a Transform that was never set has all sixteen entries zero.
                If _m Is Nothing Then Return If(row = col, 1.0, 0.0)
                Return _m(row, col)
            End Get
            Set(value As Double)
                If _m Is Nothing Then _m = Identity._m
                _m(row, col) = value
            End Set
        End Property
        Public Shared ReadOnly Property Identity As Transform
            Get
                Dim t As New Transform With {._m = New Double(3, 3) {}}
                For i = 0 To 3
                    t._m(i, i) = 1
                Next
                Return t
            End Get
        End Property
        Public Shared Function Translation(motion As Vector3d) As Transform
            Dim t = Identity
            t(0, 3) = motion.X : t(1, 3) = motion.Y : t(2, 3) = motion.Z
            Return t
        End Function
        ''' <summary>Rotation by angle (radians) about an axis through center (Rodrigues).</summary>
        Public Shared Function Rotation(angleRadians As Double, rotationAxis As Vector3d, rotationCenter As Point3d) As Transform
            Dim l = rotationAxis.Length
            Dim x = rotationAxis.X / l, y = rotationAxis.Y / l, z = rotationAxis.Z / l
            Dim c = Math.Cos(angleRadians), s = Math.Sin(angleRadians), k = 1 - c
            Dim r = Identity
            r(0, 0) = c + x * x * k : r(0, 1) = x * y * k - z * s : r(0, 2) = x * z * k + y * s
            r(1, 0) = y * x * k + z * s : r(1, 1) = c + y * y * k : r(1, 2) = y * z * k - x * s
            r(2, 0) = z * x * k - y * s : r(2, 1) = z * y * k + x * s : r(2, 2) = c + z * z * k
            Dim o As New Vector3d(rotationCenter.X, rotationCenter.Y, rotationCenter.Z)
            Return Translation(o) * r * Translation(New Vector3d(-o.X, -o.Y, -o.Z))
        End Function
        Public Shared Operator *(a As Transform, b As Transform) As Transform
            Dim r = Identity
            For i = 0 To 3
                For j = 0 To 3
                    Dim s As Double = 0
                    For k = 0 To 3
                        s += a(i, k) * b(k, j)
                    Next
                    r(i, j) = s
                Next
            Next
            Return r
        End Operator
        Public Shared Operator *(t As Transform, p As Point3d) As Point3d
            Dim w = t(3, 0) * p.X + t(3, 1) * p.Y + t(3, 2) * p.Z + t(3, 3)
            Return New Point3d((t(0, 0) * p.X + t(0, 1) * p.Y + t(0, 2) * p.Z + t(0, 3)) / w,
                               (t(1, 0) * p.X + t(1, 1) * p.Y + t(1, 2) * p.Z + t(1, 3)) / w,
                               (t(2, 0) * p.X + t(2, 1) * p.Y + t(2, 2) * p.Z + t(2, 3)) / w)
        End Operator
        ''' <summary>Gauss-Jordan inverse; False when the matrix is singular.</summary>
        Public Function TryGetInverse(ByRef inverseTransform As Transform) As Boolean
            Dim a(3, 7) As Double
            For i = 0 To 3
                For j = 0 To 3
                    a(i, j) = Me(i, j)
                Next
                a(i, 4 + i) = 1
            Next
            For col = 0 To 3
                Dim piv = col
                For r = col + 1 To 3
                    If Math.Abs(a(r, col)) > Math.Abs(a(piv, col)) Then piv = r
                Next
                If Math.Abs(a(piv, col)) < 1.0E-300 Then Return False
                For j = 0 To 7
                    Dim tmp = a(col, j) : a(col, j) = a(piv, j) : a(piv, j) = tmp
                Next
                Dim d = a(col, col)
                For j = 0 To 7
                    a(col, j) /= d
                Next
                For r = 0 To 3
                    If r <> col Then
                        Dim f = a(r, col)
                        For j = 0 To 7
                            a(r, j) -= f * a(col, j)
                        Next
                    End If
                Next
            Next
            inverseTransform = Identity
            For i = 0 To 3
                For j = 0 To 3
                    inverseTransform(i, j) = a(i, 4 + j)
                Next
            Next
            Return True
        End Function
    End Structure

    Public MustInherit Class GeometryBase
        Public MustOverride Function GetBoundingBox(accurate As Boolean) As BoundingBox
        Public Function GetBoundingBox(plane As Plane, ByRef worldBox As Box) As BoundingBox
            Dim bb = GetBoundingBox(True)
            worldBox = New Box(plane, bb)
            Return bb
        End Function
    End Class

    Public Class Point
        Inherits GeometryBase
        Public Property Location As Point3d
        Public Sub New(location As Point3d)
            Me.Location = location
        End Sub
        Public Overrides Function GetBoundingBox(accurate As Boolean) As BoundingBox
            Return New BoundingBox(Location, Location)
        End Function
    End Class

    ''' <summary>A curve is a polyline here.</summary>
    Public Class Curve
        Inherits GeometryBase
        Friend ReadOnly Points As New List(Of Point3d)
        Public Overrides Function GetBoundingBox(accurate As Boolean) As BoundingBox
            Return New BoundingBox(Points)
        End Function

        ''' <summary>Splits where the curve crosses the cutter box's faces; empty when it does not cross.</summary>
        Public Function Split(cutter As Brep, tolerance As Double, angleToleranceRadians As Double) As Curve()
            ' Only the cutter's bounding box is used, so any brep cuts as that box, and the angle
            ' tolerance is ignored, unlike RhinoCommon, which splits at the curve's intersections
            ' with the brep's actual faces.
            Dim b = cutter.GetBoundingBox(True)
            Dim pieces As New List(Of Curve)
            Dim current As New PolylineCurve({Points(0)})
            For i = 0 To Points.Count - 2
                Dim a = Points(i), d = Points(i + 1) - Points(i)
                Dim ts As New SortedSet(Of Double)
                For axis = 0 To 2
                    Dim p0 = Coord(a, axis), dd = Coord(d, axis)
                    If Math.Abs(dd) < 1.0E-300 Then Continue For
                    For Each bound In {Coord(b.Min, axis), Coord(b.Max, axis)}
                        Dim t = (bound - p0) / dd
                        If t > 1.0E-12 AndAlso t < 1 - 1.0E-12 Then
                            Dim p = a + New Vector3d(d.X * t, d.Y * t, d.Z * t)
                            Dim grown As New BoundingBox(b.Min + New Vector3d(-tolerance, -tolerance, -tolerance), b.Max + New Vector3d(tolerance, tolerance, tolerance))
                            If grown.Contains(p) Then ts.Add(t)
                        End If
                    Next
                Next
                For Each t In ts
                    Dim p = a + New Vector3d(d.X * t, d.Y * t, d.Z * t)
                    current.Points.Add(p)
                    pieces.Add(current)
                    current = New PolylineCurve({p})
                Next
                current.Points.Add(Points(i + 1))
            Next
            If pieces.Count = 0 Then Return New Curve() {}
            pieces.Add(current)
            Return pieces.ToArray()
        End Function

        Friend Shared Function Coord(p As Point3d, axis As Integer) As Double
            Return If(axis = 0, p.X, If(axis = 1, p.Y, p.Z))
        End Function
        Friend Shared Function Coord(v As Vector3d, axis As Integer) As Double
            Return If(axis = 0, v.X, If(axis = 1, v.Y, v.Z))
        End Function
    End Class

    Public Class PolylineCurve
        Inherits Curve
        Public Sub New(points As IEnumerable(Of Point3d))
            Me.Points.AddRange(points)
        End Sub
    End Class

    ''' <summary>A brep is an axis-aligned box (a closed solid) or a set of planar polygon faces (an open surface).</summary>
    Public Class Brep
        Inherits GeometryBase
        Friend ReadOnly Faces As New List(Of Point3d())
        Friend SolidBox As BoundingBox = BoundingBox.Unset

        Public ReadOnly Property IsSolid As Boolean
            Get
                Return SolidBox.IsValid
            End Get
        End Property

        Public Shared Function CreateFromBox(box As BoundingBox) As Brep
            Dim b As New Brep With {.SolidBox = box}
            Dim c = box.GetCorners() ' index = 4*ix + 2*iy + iz
            For Each f In {({0, 2, 3, 1}), ({4, 5, 7, 6}), ({0, 1, 5, 4}), ({2, 6, 7, 3}), ({0, 4, 6, 2}), ({1, 3, 7, 5})}
                b.Faces.Add(f.Select(Function(i) c(i)).ToArray())
            Next
            Return b
        End Function

        Public Shared Function CreateFromCornerPoints(corner1 As Point3d, corner2 As Point3d, corner3 As Point3d, corner4 As Point3d, tolerance As Double) As Brep
            Dim b As New Brep
            b.Faces.Add({corner1, corner2, corner3, corner4})
            Return b
        End Function

        Public Shared Function TryConvertBrep(geometry As GeometryBase) As Brep
            ' Only a plain cast, so anything that is not already a Brep gives Nothing, unlike
            ' RhinoCommon, which also converts geometry such as surfaces and extrusions into
            ' breps.
            Return TryCast(geometry, Brep)
        End Function

        Public Overrides Function GetBoundingBox(accurate As Boolean) As BoundingBox
            Return New BoundingBox(Faces.SelectMany(Function(f) f))
        End Function

        ''' <summary>Intersection of two solid boxes; empty when they do not overlap.</summary>
        Public Shared Function CreateBooleanIntersection(firstBrep As Brep, secondBrep As Brep, tolerance As Double) As Brep()
            ' Only boxes made by CreateFromBox have a valid SolidBox, so any other brep gives an
            ' empty array here, unlike RhinoCommon, which intersects any closed breps.
            Dim r = BoundingBox.Intersection(firstBrep.SolidBox, secondBrep.SolidBox)
            If Not firstBrep.IsSolid OrElse Not secondBrep.IsSolid OrElse Not r.IsValid Then Return New Brep() {}
            Return {CreateFromBox(r)}
        End Function

        ''' <summary>Keeps the parts of the faces inside the cutter box (each face clipped by its six planes).</summary>
        Public Function Trim(cutter As Brep, tolerance As Double) As Brep()
            Dim b = cutter.GetBoundingBox(True)
            ' The trimmed result never gets a SolidBox, so IsSolid is False for it here even when
            ' the cutter contains the whole box.
            Dim r As New Brep
            For Each f In Faces
                Dim poly As New List(Of Point3d)(f)
                For axis = 0 To 2
                    poly = ClipPolygon(poly, axis, Curve.Coord(b.Min, axis), True)
                    poly = ClipPolygon(poly, axis, Curve.Coord(b.Max, axis), False)
                Next
                If poly.Count >= 3 Then r.Faces.Add(poly.ToArray())
            Next
            Return If(r.Faces.Count = 0, New Brep() {}, {r})
        End Function

        Private Shared Function ClipPolygon(poly As List(Of Point3d), axis As Integer, bound As Double, keepAbove As Boolean) As List(Of Point3d)
            Dim result As New List(Of Point3d)
            Dim inside = Function(p As Point3d) If(keepAbove, Curve.Coord(p, axis) >= bound, Curve.Coord(p, axis) <= bound)
            For i = 0 To poly.Count - 1
                Dim a = poly(i), b = poly((i + 1) Mod poly.Count)
                If inside(a) Then result.Add(a)
                If inside(a) <> inside(b) Then
                    Dim t = (bound - Curve.Coord(a, axis)) / (Curve.Coord(b, axis) - Curve.Coord(a, axis))
                    Dim d = b - a
                    result.Add(a + New Vector3d(d.X * t, d.Y * t, d.Z * t))
                End If
            Next
            Return result
        End Function
    End Class

    Public Class InstanceReferenceGeometry
        Inherits GeometryBase
        Public ReadOnly Property ParentIdefId As Guid
        Public ReadOnly Property Xform As Transform
        Public Sub New(instanceDefinitionId As Guid, transform As Transform)
            ParentIdefId = instanceDefinitionId
            Xform = transform
        End Sub
        Public Overrides Function GetBoundingBox(accurate As Boolean) As BoundingBox
            Dim idef = RhinoDoc.ActiveDoc.InstanceDefinitions.Find(ParentIdefId, True)
            Dim pts As New List(Of Point3d)
            For Each o In idef.GetObjects()
                pts.AddRange(o.Geometry.GetBoundingBox(True).GetCorners().Select(Function(p) Xform * p))
            Next
            Return New BoundingBox(pts)
        End Function
    End Class

    ''' <summary>Integrals over a shape: measure, first moments and second moments about the world origin.</summary>
    Public MustInherit Class MassPropertiesBase
        Friend M As Double, S As Vector3d, Sxx As Double, Syy As Double, Szz As Double

        Public ReadOnly Property Centroid As Point3d
            Get
                Return New Point3d(S.X / M, S.Y / M, S.Z / M)
            End Get
        End Property

        ''' <summary>Moments of inertia about axes through the centroid (density 1).</summary>
        Public ReadOnly Property CentroidCoordinatesMomentsOfInertia As Vector3d
            Get
                Dim g = Centroid
                Return New Vector3d(Syy + Szz - M * (g.Y ^ 2 + g.Z ^ 2), Sxx + Szz - M * (g.X ^ 2 + g.Z ^ 2), Sxx + Syy - M * (g.X ^ 2 + g.Y ^ 2))
            End Get
        End Property

        ''' <summary>Adds a piece of measure m with vertices v weighted as a simplex (segment or triangle).</summary>
        Friend Sub AddSimplex(m As Double, v As Point3d(), divisor As Double)
            Dim sx = v.Sum(Function(p) p.X), sy = v.Sum(Function(p) p.Y), sz = v.Sum(Function(p) p.Z)
            Me.M += m
            S = New Vector3d(S.X + m * sx / v.Length, S.Y + m * sy / v.Length, S.Z + m * sz / v.Length)
            Sxx += m / divisor * (v.Sum(Function(p) p.X * p.X) + sx * sx)
            Syy += m / divisor * (v.Sum(Function(p) p.Y * p.Y) + sy * sy)
            Szz += m / divisor * (v.Sum(Function(p) p.Z * p.Z) + sz * sz)
        End Sub

        Friend Function Result(Of T As MassPropertiesBase)() As T
            Return If(M > 0, CType(Me, T), Nothing)
        End Function
    End Class

    Public Class LengthMassProperties
        Inherits MassPropertiesBase
        Public ReadOnly Property Length As Double
            Get
                Return M
            End Get
        End Property
        Public Shared Function Compute(curves As IEnumerable(Of Curve)) As LengthMassProperties
            Dim r As New LengthMassProperties
            For Each c In curves
                For i = 0 To c.Points.Count - 2
                    ' Over a segment: integral of x^2 = L (a^2 + ab + b^2) / 3 = L/6 (a^2 + b^2 + (a+b)^2)
                    r.AddSimplex((c.Points(i + 1) - c.Points(i)).Length, {c.Points(i), c.Points(i + 1)}, 6)
                Next
            Next
            Return r.Result(Of LengthMassProperties)()
        End Function
    End Class

    Public Class AreaMassProperties
        Inherits MassPropertiesBase
        Public ReadOnly Property Area As Double
            Get
                Return M
            End Get
        End Property
        Public Shared Function Compute(geometry As IEnumerable(Of GeometryBase)) As AreaMassProperties
            Dim r As New AreaMassProperties
            ' Each item is cast to Brep, so a curve, point or other non-Brep geometry throws here,
            ' unlike RhinoCommon, which also measures surfaces and meshes.
            For Each b As Brep In geometry
                For Each f In b.Faces
                    For i = 1 To f.Length - 2
                        ' Over a triangle: integral of x^2 = A/12 (a^2 + b^2 + c^2 + (a+b+c)^2)
                        r.AddSimplex(Vector3d.Cross(f(i) - f(0), f(i + 1) - f(0)).Length / 2, {f(0), f(i), f(i + 1)}, 12)
                    Next
                Next
            Next
            Return r.Result(Of AreaMassProperties)()
        End Function
    End Class

    Public Class VolumeMassProperties
        Inherits MassPropertiesBase
        Public ReadOnly Property Volume As Double
            Get
                Return M
            End Get
        End Property
        Public Shared Function Compute(geometry As IEnumerable(Of GeometryBase)) As VolumeMassProperties
            Dim r As New VolumeMassProperties
            For Each b As Brep In geometry
                ' Volume comes only from SolidBox and the faces are ignored, so one open brep
                ' makes the whole call return Nothing in this stub.
                If Not b.IsSolid Then Return Nothing
                Dim bb = b.SolidBox, c = bb.Center, d = bb.Max - bb.Min
                Dim v = d.X * d.Y * d.Z
                r.M += v
                r.S = New Vector3d(r.S.X + v * c.X, r.S.Y + v * c.Y, r.S.Z + v * c.Z)
                r.Sxx += v * (c.X ^ 2 + d.X ^ 2 / 12)
                r.Syy += v * (c.Y ^ 2 + d.Y ^ 2 / 12)
                r.Szz += v * (c.Z ^ 2 + d.Z ^ 2 / 12)
            Next
            Return r.Result(Of VolumeMassProperties)()
        End Function
    End Class

End Namespace
