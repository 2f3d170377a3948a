Imports System.Globalization
Imports NPOI.SS.UserModel
Imports NPOI.XSSF.UserModel
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports SelteRenCommons_RH7.SelteRen

Namespace MarineWeightSchedule
    Partial Public Class MarineWeightSchedule_Common

        ''' <summary>
        ''' Estimates one layer: its visible model-space objects, cut to the section box bb when that
        ''' box is valid, written into the Points (point objects as one row, then one row per block
        ''' instance), Curves, Surfaces and Volumes sheets and into the bill of materials. Each written
        ''' row advances that sheet's next data row. Fails with a one-line message naming the layer
        ''' when it has geometry to weigh but no layer data, a block instance without GBlock data, or
        ''' a mass property that cannot be computed.
        ''' </summary>
        Public Shared Function EstimateLayerWeight2(doc As RhinoDoc, Lyr As Layer, Workbook As IWorkbook, sheet_Points As ISheet, sheet_Curves As ISheet, sheet_Surfaces As ISheet, sheet_Volumes As ISheet, myBoM As BoM, bb As BoundingBox, SublayersCount As Integer,
                                                    ByRef firstDataRow_Points As Integer, ByRef firstDataRow_Curves As Integer, ByRef firstDataRow_Surfaces As Integer, ByRef firstDataRow_Volumes As Integer) As ELW_Result
            ' The result starts as a success and only Fail turns it into a failure. GeometryList
            ' gathers every piece that is weighed, which may be a cut piece rather than the
            ' original, together with the Id of its source object.
            Dim result As New ELW_Result With {.Success = True, .ErrMessage = "", .GeometryList = New List(Of GeometryWithObjID)}
            Dim points, curves, surfaces, volumes As New List(Of GeometryWithObjID)
            Dim blocks As New List(Of RhinoObject)
            ' Only objects on this layer itself are read, not those on its sublayers. Hidden
            ' objects and objects outside model space are skipped.
            For Each obj In doc.Objects.FindByLayer(Lyr)
                If Not obj.Visible OrElse obj.Attributes.Space <> ActiveSpace.ModelSpace Then Continue For
                ' The tests run in order: point, block instance, curve, then anything
                ' TryConvertBrep accepts. Geometry that none of these tests accepts is not weighed
                ' at all.
                Dim asBrep = Brep.TryConvertBrep(obj.Geometry)
                If TypeOf obj.Geometry Is Point Then
                    points.Add(New GeometryWithObjID(obj.Geometry, obj.Id))
                ElseIf TypeOf obj.Geometry Is InstanceReferenceGeometry Then
                    blocks.Add(obj)
                ElseIf TypeOf obj.Geometry Is Curve Then
                    curves.Add(New GeometryWithObjID(obj.Geometry, obj.Id))
                ElseIf asBrep IsNot Nothing Then
                    ' A solid brep goes to the volumes and an open one to the surfaces, so each
                    ' brep is weighed exactly once.
                    Dim kind = If(asBrep.IsSolid, volumes, surfaces)
                    kind.Add(New GeometryWithObjID(asBrep, obj.Id))
                End If
            Next

            Dim LInf As LayerInfos = LayerInfos.FromLayer(Lyr)
            ' Block instances are not counted here, so a layer that holds only blocks may lack
            ' layer data. Its blocks then get a margin of 0 and an empty material.
            If LInf Is Nothing AndAlso points.Count + curves.Count + surfaces.Count + volumes.Count > 0 Then
                Return Fail(result, Lyr, "it holds geometry but its name carries no layer data [mass;margin;material]")
            End If

            ' These are the plain, scientific (three decimals) and percent styles handed to
            ' WriteItemToIRow. They are created again on each call, so every layer adds three
            ' styles to the workbook.
            Dim styles As XSSFCellStyle() = {Workbook.CreateCellStyle(), Workbook.CreateCellStyle(), Workbook.CreateCellStyle()}
            styles(1).DataFormat = Workbook.CreateDataFormat().GetFormat("0.000E+00")
            styles(2).DataFormat = Workbook.CreateDataFormat().GetFormat("0%")
            ' This is metres per model unit as invariant text; millimetres give "0.001". Curves
            ' pass it as the unit ratio, surfaces append "^2" and volumes "^3". Points and blocks
            ' pass "1" because their quantity is a count.
            Dim scale As String = RhinoMath.UnitScale(doc.ModelUnitSystem, UnitSystem.Meters).ToString("R", CultureInfo.InvariantCulture)

            'Points: one row for the point objects, G their mean, inertia the squared distances about it
            points = points.Where(Function(p) Not bb.IsValid OrElse bb.Contains(CType(p.geometry, Point).Location)).ToList()
            ' LInf cannot be Nothing here or in the curve, surface and volume blocks below. Any of
            ' these lists being non-empty made the check above return first, and section cutting
            ' never turns an empty list into a non-empty one.
            If points.Count > 0 Then
                Dim locations = points.Select(Function(p) CType(p.geometry, Point).Location).ToList()
                ' G is the unweighted mean of the locations. For example, points at (0,0,0) and
                ' (2,0,0) give G = (1,0,0) and inertia (0, 2, 2). The X term sums y²+z² = 0, while
                ' the Y and Z terms each sum 1+1.
                Dim g As New Point3d(locations.Average(Function(p) p.X), locations.Average(Function(p) p.Y), locations.Average(Function(p) p.Z))
                Dim inertia As New Vector3d(locations.Sum(Function(p) (p.Y - g.Y) ^ 2 + (p.Z - g.Z) ^ 2),
                                            locations.Sum(Function(p) (p.X - g.X) ^ 2 + (p.Z - g.Z) ^ 2),
                                            locations.Sum(Function(p) (p.X - g.X) ^ 2 + (p.Y - g.Y) ^ 2))
                WriteRow(sheet_Points, firstDataRow_Points, LInf, g, inertia, locations.Count, "1", styles, SublayersCount)
                myBoM.AddPoint(Lyr.Name, locations.Count, LInf.Material)
                result.GeometryList.AddRange(points)
            End If

            'Block instances: one row each, the grouped GBlock mass at its G
            For Each block In blocks
                Dim instance = CType(block.Geometry, InstanceReferenceGeometry)
                ' Depth -1 collects GBlocks at every nesting level, keeping only those whose world
                ' G lies in bb when bb is valid. A failure here returns while earlier rows of this
                ' layer stay written and the ByRef row counters stay advanced.
                Dim data = GCenterBlockDataClass.GetGblockDefinitionGroupedData2(instance, bb, -1)
                If data Is Nothing Then Return Fail(result, Lyr, "the block instance " & block.Id.ToString() & " carries no GBlock data")
                ' With a section box, a block whose GBlocks all lie outside it sums to mass 0 and
                ' is left out. Without a box, a zero-mass block is still written.
                If bb.IsValid AndAlso data.Mass = 0 Then Continue For
                ' The row and the bill-of-materials name is the layer path plus the GBlock name,
                ' for example "Hull::Engine". Other rows use the layer name instead.
                Dim item As New LayerInfos With {.FullNameWithStiffenner = Lyr.FullPath & "::" & data.Name, .Mass = data.Mass,
                                                 .Margin = If(LInf Is Nothing, 0, LInf.Margin), .Material = If(LInf Is Nothing, "", LInf.Material)}
                ' A zero inertia vector and a quantity of 1 make the block count as one point mass
                ' at its grouped G.
                WriteRow(sheet_Points, firstDataRow_Points, item, data.GCenter, New Vector3d(0, 0, 0), 1, "1", styles, SublayersCount)
                myBoM.AddPoint(item.FullNameWithStiffenner, 1, item.Material)
                result.GeometryList.Add(New GeometryWithObjID(instance, block.Id))
            Next

            ' cutter stays Nothing without a valid box. The lambdas that use it run only through
            ' CutBySection, which returns before calling them in that case.
            Dim cutter As Brep = If(bb.IsValid, Brep.CreateFromBox(bb), Nothing)
            Dim tolerance As Double = doc.ModelAbsoluteTolerance
            Dim grown As New BoundingBox(bb.Min + New Vector3d(-tolerance, -tolerance, -tolerance), bb.Max + New Vector3d(tolerance, tolerance, tolerance))

            'Curves: total length
            curves = CutBySection(curves, bb, Function(c) CType(c, Curve).Split(cutter, tolerance, Math.PI / 180).Where(Function(piece) grown.Contains(piece.GetBoundingBox(True))))
            ' The split uses an angle tolerance of π/180, one degree. Only pieces whose tight
            ' bounding box lies in bb, grown by the model tolerance on every side, are kept, so
            ' pieces lying on a face of the box are not lost to rounding.
            If curves.Count > 0 Then
                ' One Compute call over all remaining curves gives their total length and their
                ' common centroid. Nothing means the layer fails.
                Dim props = LengthMassProperties.Compute(curves.Select(Function(c) CType(c.geometry, Curve)))
                If props Is Nothing Then Return Fail(result, Lyr, "the length of its curves cannot be computed")
                WriteRow(sheet_Curves, firstDataRow_Curves, LInf, props.Centroid, props.CentroidCoordinatesMomentsOfInertia, props.Length, scale, styles, SublayersCount)
                ' The bill of materials receives Lyr.Name, the layer's own name including its
                ' bracketed data. The sheet row gets LInf, whose name is the layer's full path.
                myBoM.AddCurve(Lyr.Name, props.Length, LInf.Material, LInf.Margin)
                result.GeometryList.AddRange(curves)
            End If

            'Surfaces (open breps): total area
            surfaces = CutBySection(surfaces, bb, Function(s) CType(s, Brep).Trim(cutter, tolerance))
            ' Each surface that crosses the box is replaced by the pieces Trim returns, and each
            ' piece keeps its source object's Id.
            If surfaces.Count > 0 Then
                Dim props = AreaMassProperties.Compute(surfaces.Select(Function(s) s.geometry))
                If props Is Nothing Then Return Fail(result, Lyr, "the area of its surfaces cannot be computed")
                ' The area is in square model units, so the unit ratio becomes, for example,
                ' "0.001^2" for millimetres.
                WriteRow(sheet_Surfaces, firstDataRow_Surfaces, LInf, props.Centroid, props.CentroidCoordinatesMomentsOfInertia, props.Area, scale & "^2", styles, SublayersCount)
                myBoM.AddSurface(Lyr.Name, props.Area, LInf.Material, LInf.Margin)
                result.GeometryList.AddRange(surfaces)
            End If

            'Volumes (closed breps): total volume
            volumes = CutBySection(volumes, bb, Function(v) Brep.CreateBooleanIntersection(CType(v, Brep), cutter, tolerance))
            ' A solid that crosses the box is replaced by the result of its Boolean intersection
            ' with the box brep.
            If volumes.Count > 0 Then
                Dim props = VolumeMassProperties.Compute(volumes.Select(Function(v) v.geometry))
                If props Is Nothing Then Return Fail(result, Lyr, "the volume of its solids cannot be computed")
                WriteRow(sheet_Volumes, firstDataRow_Volumes, LInf, props.Centroid, props.CentroidCoordinatesMomentsOfInertia, props.Volume, scale & "^3", styles, SublayersCount)
                myBoM.AddSolid(Lyr.Name, props.Volume, LInf.Material, LInf.Margin)
                result.GeometryList.AddRange(volumes)
            End If

            ' This point is reached only when every object of the layer was classified and weighed
            ' without a failure.
            Return result
        End Function

        ''' <summary>
        ''' Without a valid section box every piece stays whole. With one, a piece inside it stays
        ''' whole, a piece outside it is skipped, and the others are cut.
        ''' </summary>
        Private Shared Function CutBySection(items As List(Of GeometryWithObjID), bb As BoundingBox, cut As Func(Of GeometryBase, IEnumerable(Of GeometryBase))) As List(Of GeometryWithObjID)
            ' Without a valid box the same list object is returned, not a copy.
            If Not bb.IsValid Then Return items
            Dim kept As New List(Of GeometryWithObjID)
            For Each item In items
                Dim box = item.geometry.GetBoundingBox(True)
                ' A piece wholly inside the box is kept whole and one that does not meet the box
                ' is dropped. One that overlaps it is cut, and each cut piece keeps the source Id,
                ' so one object can appear several times.
                If bb.Contains(box) Then
                    kept.Add(item)
                ElseIf BoundingBox.Intersection(bb, box).IsValid Then
                    kept.AddRange(cut(item.geometry).Select(Function(piece) New GeometryWithObjID(piece, item.ID)))
                End If
            Next
            Return kept
        End Function

        Private Shared Sub WriteRow(sheet As ISheet, ByRef rowIndex As Integer, info As LayerInfos, g As Point3d, inertia As Vector3d, quantity As Double, unitRatio As String, styles As XSSFCellStyle(), sublayersCount As Integer)
            ' An existing row, for example one from the template, is reused so its formatting
            ' stays; otherwise the row is created.
            Dim row As IRow = If(sheet.GetRow(rowIndex), sheet.CreateRow(rowIndex))
            ' The inertia vector is passed as a Point3d only because WriteItemToIRow takes that
            ' type.
            WriteItemToIRow(row, info, g, New Point3d(inertia.X, inertia.Y, inertia.Z), quantity, unitRatio, styles(0), styles(1), styles(2), sublayersCount)
            ' Because rowIndex is ByRef, the caller's counter moves on, and the next row or layer
            ' is written below this one.
            rowIndex += 1
        End Sub

        Private Shared Function Fail(result As ELW_Result, layer As Layer, reason As String) As ELW_Result
            result.Success = False
            ' The message is a single line ending in CrLf, for example: Layer "Hull::Deck": it
            ' holds geometry but its name carries no layer data [mass;margin;material].
            result.ErrMessage = "Layer """ & layer.FullPath & """: " & reason & "." & vbCrLf
            Return result
        End Function

    End Class
End Namespace
