' Stand-in for the geometric members of Autodesk.Revit.DB.Element, Instance, FamilyInstance and Wall
' (Revit API, not available here). Each element's geometry is made from its location and size
' parameters (instance first, then its type), in feet:
'   wall: a box along its location line, Width wide by "Unconnected Height" (WALL_USER_HEIGHT_PARAM),
'     its +Y side facing Orientation;
'   family instance: a box "Width" along HandOrientation, "Depth" along FacingOrientation (a hosted
'     instance without one takes its wall's width), "Height" up, centred on the location point,
'     read as a GeometryInstance; one with a "Diameter" and a "Length" is a cylinder of them instead,
'     its axis along HandOrientation through the location point;
'   other curve-located elements (ducts, pipes, trays): a cylinder of "Outside Diameter"/"Diameter"
'     where the MEP curve's shape is round (other elements: where they have one), else a box
'     "Width" across by "Height", centred on the location line;
'   elements with an <Extent>: that box.
Imports Autodesk.Revit.DB
Imports System.Globalization
Imports RevitStandIn

Namespace RevitStandIn

    Friend Module ElementGeometry

        ''' <summary>The first parameter, of the element or else its type, whose built-in name or name
        ''' matches, in the order given.</summary>
        Friend Function FindParameterRecord(element As Element, builtIns As String(), names As String()) As ParameterRecord
            Dim sources = New Element() {element, element.Document.GetElement(element.GetTypeId())}
            For Each source In sources
                If source Is Nothing Then Continue For
                For Each name In builtIns
                    Dim found = source.Record.Parameters.Find(Function(p) [Enum].GetName(GetType(BuiltInParameter), p.BuiltIn) = name)
                    If found IsNot Nothing Then Return found
                Next
                For Each name In names
                    Dim found = source.Record.Parameters.Find(Function(p) p.Name = name)
                    If found IsNot Nothing Then Return found
                Next
            Next
            Return Nothing
        End Function

        ''' <summary>A length parameter's value in feet, or 0 when the element has none.</summary>
        Friend Function Size(element As Element, builtIns As String(), names As String()) As Double
            Dim found = FindParameterRecord(element, builtIns, names)
            If found Is Nothing OrElse found.Storage <> StorageType.Double OrElse found.Value = "" Then Return 0
            Return Double.Parse(found.Value, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Origin at the location point (or curve start); X along the hand, Y along the facing,
        ''' each reversed when flipped; Z up.</summary>
        Friend Function InstanceFrame(element As Element) As Transform
            Dim location = element.Record.Location
            If location Is Nothing Then Return Transform.Identity
            Dim origin As XYZ
            Dim x As XYZ
            If location.IsCurve Then
                Dim curve = location.GetCurve()
                origin = curve.GetEndPoint(0)
                x = (curve.GetEndPoint(1) - origin).Normalize()
            Else
                origin = LocationRecord.Parse(location.Point)
                x = New XYZ(Math.Cos(location.Rotation), Math.Sin(location.Rotation), 0)
            End If
            Dim y = XYZ.BasisZ.CrossProduct(x)
            y = If(y.GetLength() < 0.000000001, XYZ.BasisY, y.Normalize())
            If element.Record.HandFlipped Then x = x.Negate()
            If element.Record.FacingFlipped Then y = y.Negate()
            Return New Transform(origin, x, y, XYZ.BasisZ)
        End Function

        ''' <summary>The element's geometry; faces get references when the options ask for them.</summary>
        Friend Function Build(element As Element, options As Options) As GeometryElement
            Dim result As New GeometryElement()
            Dim record = element.Record
            If record.Extent IsNot Nothing Then
                Dim low = LocationRecord.Parse(record.Extent.Min)
                Dim high = LocationRecord.Parse(record.Extent.Max)
                Dim sizes = high - low
                result.Objects.Add(New Solid(SolidKind.Box, Transform.CreateTranslation(low), sizes.X, sizes.Y, sizes.Z))
            ElseIf TypeOf element Is FamilyInstance Then
                Dim solid = InstanceBox(DirectCast(element, FamilyInstance))
                If solid IsNot Nothing Then
                    solid.Owner = element ' the instance geometry's faces take its material
                    Dim symbolGeometry As New GeometryElement()
                    symbolGeometry.Objects.Add(solid)
                    result.Objects.Add(New GeometryInstance(symbolGeometry, InstanceFrame(element)))
                End If
            ElseIf record.Location IsNot Nothing AndAlso record.Location.IsCurve Then
                Dim line = TryCast(record.Location.GetCurve(), Line)
                Dim solid = If(line Is Nothing, Nothing, If(TypeOf element Is Wall, WallBox(element, line), CurveSolid(element, line)))
                If solid IsNot Nothing Then result.Objects.Add(solid)
            End If
            Dim faceIndex = 0
            For Each solid In Solids(result)
                solid.Owner = element
                solid.WithReferences = options IsNot Nothing AndAlso options.ComputeReferences
                solid.FirstFaceIndex = faceIndex
                faceIndex += solid.FaceCount
            Next
            Return result
        End Function

        ''' <summary>The solids of the geometry, those inside instances included, in model coordinates.</summary>
        Friend Function Solids(geometry As GeometryElement) As List(Of Solid)
            Dim found As New List(Of Solid)
            For Each item In geometry.Objects
                If TypeOf item Is Solid Then
                    found.Add(DirectCast(item, Solid))
                ElseIf TypeOf item Is GeometryInstance Then
                    found.AddRange(Solids(DirectCast(item, GeometryInstance).GetInstanceGeometry()))
                End If
            Next
            Return found
        End Function

        Private Function WallBox(wall As Element, line As Line) As Solid
            Dim width = DirectCast(wall, Wall).Width
            Dim height = Size(wall, New String() {"WALL_USER_HEIGHT_PARAM"}, New String() {"Unconnected Height"})
            If width <= 0 OrElse height <= 0 Then Return Nothing
            Dim y = DirectCast(wall, Wall).Orientation
            Dim start = line.GetEndPoint(0)
            Return New Solid(SolidKind.Box, New Transform(start - y * (width / 2), line.Direction, y, XYZ.BasisZ), line.Length, width, height)
        End Function

        Private Function InstanceBox(instance As FamilyInstance) As Solid
            Dim diameter = Size(instance, New String() {}, New String() {"Diameter"})
            Dim length = Size(instance, New String() {"INSTANCE_LENGTH_PARAM"}, New String() {"Length"})
            If diameter > 0 AndAlso length > 0 Then Return New Solid(SolidKind.Cylinder, New Transform(New XYZ(-length / 2, 0, 0), XYZ.BasisY, XYZ.BasisZ, XYZ.BasisX), diameter / 2, diameter / 2, length)
            Dim width = Size(instance, New String() {"FAMILY_WIDTH_PARAM", "DOOR_WIDTH", "WINDOW_WIDTH", "INSTANCE_WIDTH_PARAM", "FURNITURE_WIDTH", "GENERIC_WIDTH"}, New String() {"Width"})
            Dim height = Size(instance, New String() {"FAMILY_HEIGHT_PARAM", "DOOR_HEIGHT", "WINDOW_HEIGHT", "INSTANCE_HEIGHT_PARAM", "FURNITURE_HEIGHT", "GENERIC_HEIGHT"}, New String() {"Height"})
            Dim depth = Size(instance, New String() {"GENERIC_DEPTH", "FURNITURE_DEPTH", "FAMILY_THICKNESS_PARAM"}, New String() {"Depth", "Thickness"})
            Dim host = instance.Document.GetElement(New ElementId(instance.Record.HostId))
            If depth <= 0 AndAlso TypeOf host Is Wall Then depth = DirectCast(host, Wall).Width
            If width <= 0 OrElse height <= 0 OrElse depth <= 0 Then Return Nothing
            Return New Solid(SolidKind.Box, Transform.CreateTranslation(New XYZ(-width / 2, -depth / 2, 0)), width, depth, height)
        End Function

        ''' <summary>Width runs level across the line (X for a vertical line), height square to both.</summary>
        Private Function CurveSolid(element As Element, line As Line) As Solid
            Dim d = line.Direction
            Dim across = XYZ.BasisZ.CrossProduct(d)
            across = If(across.GetLength() < 0.000000001, XYZ.BasisX, across.Normalize())
            Dim up = d.CrossProduct(across)
            Dim start = line.GetEndPoint(0)
            Dim diameter = Size(element, New String() {"RBS_PIPE_OUTER_DIAMETER", "RBS_PIPE_DIAMETER_PARAM", "RBS_CURVE_DIAMETER_PARAM"}, New String() {"Outside Diameter", "Diameter"})
            Dim mep = TryCast(element, MEPCurve)
            Dim round = If(mep Is Nothing, diameter > 0, mep.Shape = ConnectorProfileType.Round)
            If round AndAlso diameter > 0 Then Return New Solid(SolidKind.Cylinder, New Transform(start, across, up, d), diameter / 2, diameter / 2, line.Length)
            Dim width = Size(element, New String() {"RBS_CURVE_WIDTH_PARAM", "RBS_CABLETRAY_WIDTH_PARAM"}, New String() {"Width"})
            Dim height = Size(element, New String() {"RBS_CURVE_HEIGHT_PARAM", "RBS_CABLETRAY_HEIGHT_PARAM"}, New String() {"Height"})
            If width <= 0 OrElse height <= 0 Then Return Nothing
            Return New Solid(SolidKind.Box, New Transform(start - across * (width / 2) - up * (height / 2), d, across, up), line.Length, width, height)
        End Function

        ''' <summary>The axis-aligned box round the element's solids, or Nothing without any.</summary>
        Friend Function BoundingBox(element As Element) As BoundingBoxXYZ
            Dim low As XYZ = Nothing
            Dim high As XYZ = Nothing
            For Each solid In Solids(Build(element, Nothing))
                Dim a As XYZ = Nothing
                Dim b As XYZ = Nothing
                solid.Extent(a, b)
                low = If(low Is Nothing, a, New XYZ(Math.Min(low.X, a.X), Math.Min(low.Y, a.Y), Math.Min(low.Z, a.Z)))
                high = If(high Is Nothing, b, New XYZ(Math.Max(high.X, b.X), Math.Max(high.Y, b.Y), Math.Max(high.Z, b.Z)))
            Next
            If low Is Nothing Then Return Nothing
            Return New BoundingBoxXYZ With {.Min = low, .Max = high}
        End Function

        ''' <summary>Maps the element's location or extent, then the elements it hosts, the same way.</summary>
        Friend Sub TransformElement(element As Element, transform As Transform, rotation As Double)
            element.Document.AssertModifiable()
            Dim record = element.Record
            If record.Location IsNot Nothing Then
                If record.Location.IsCurve Then
                    record.Location.SetCurve(record.Location.GetCurve().MapBy(transform))
                Else
                    Dim before = LocationRecord.Parse(record.Location.Point)
                    record.Location.Point = LocationRecord.Format(transform.OfPoint(before))
                    ' As in Revit, an instance's elevation from its level follows it up or down.
                    Dim elevation = record.Parameters.Find(Function(p) p.BuiltIn = BuiltInParameter.INSTANCE_ELEVATION_PARAM AndAlso p.Value <> "")
                    If elevation IsNot Nothing Then elevation.Value = (Double.Parse(elevation.Value, CultureInfo.InvariantCulture) + transform.OfPoint(before).Z - before.Z).ToString("R", CultureInfo.InvariantCulture)
                    Dim angle = (record.Location.Rotation + rotation) Mod (2 * Math.PI)
                    record.Location.Rotation = If(angle < 0, angle + 2 * Math.PI, angle)
                End If
            End If
            ' A text note stands at its Coord.
            Dim coord = element.GetProperty("Coord")
            If coord IsNot Nothing Then element.SetProperty("Coord", LocationRecord.Format(transform.OfPoint(LocationRecord.Parse(coord))))
            If record.Extent IsNot Nothing Then
                Dim sizes = LocationRecord.Parse(record.Extent.Max) - LocationRecord.Parse(record.Extent.Min)
                Dim mapped = New Solid(SolidKind.Box, transform.Multiply(Transform.CreateTranslation(LocationRecord.Parse(record.Extent.Min))), sizes.X, sizes.Y, sizes.Z)
                Dim low As XYZ = Nothing
                Dim high As XYZ = Nothing
                mapped.Extent(low, high)
                record.Extent.Min = LocationRecord.Format(low)
                record.Extent.Max = LocationRecord.Format(high)
            End If
            For Each hosted In New List(Of Element)(element.Document.Elements.Values)
                If hosted.Record.HostId = record.Id Then TransformElement(hosted, transform, rotation)
            Next
        End Sub

        Friend Sub MoveElement(element As Element, translation As XYZ)
            TransformElement(element, Transform.CreateTranslation(translation), 0)
        End Sub

        ''' <summary>A point-located element turns with the axis' vertical part.</summary>
        Friend Sub RotateElement(element As Element, axis As Line, angle As Double)
            Dim d = axis.Direction
            Dim turn = If(Math.Abs(d.Z) > 1 - 0.000000001, angle * Math.Sign(d.Z), 0)
            TransformElement(element, Transform.CreateRotationAtPoint(d, angle, axis.Origin), turn)
        End Sub
    End Module

End Namespace

Namespace Autodesk.Revit.DB

    Partial Public Class Element

        ''' <summary>The axis-aligned box round the element's geometry, or Nothing (C#: get_BoundingBox).</summary>
        Public ReadOnly Property BoundingBox(view As View) As BoundingBoxXYZ
            Get
                Return ElementGeometry.BoundingBox(Me)
            End Get
        End Property

        ''' <summary>C#: get_Geometry.</summary>
        Public ReadOnly Property Geometry(options As Options) As GeometryElement
            Get
                Return ElementGeometry.Build(Me, options)
            End Get
        End Property

        Public Function GetGeometryObjectFromReference(reference As Reference) As GeometryObject
            Dim options As New Options With {.ComputeReferences = True}
            For Each solid In ElementGeometry.Solids(ElementGeometry.Build(Me, options))
                For Each face As Face In solid.Faces
                    If face.Reference.FaceIndex = reference.FaceIndex Then Return face
                Next
            Next
            Return Nothing
        End Function
    End Class

    Partial Public Class Instance

        ''' <summary>Family coordinates to model coordinates.</summary>
        Public Function GetTransform() As Transform
            Return ElementGeometry.InstanceFrame(Me)
        End Function

        Public Function GetTotalTransform() As Transform
            Return GetTransform()
        End Function
    End Class

    Partial Public Class FamilyInstance

        Public ReadOnly Property HandOrientation As XYZ
            Get
                Return ElementGeometry.InstanceFrame(Me).BasisX
            End Get
        End Property

        Public ReadOnly Property FacingOrientation As XYZ
            Get
                Return ElementGeometry.InstanceFrame(Me).BasisY
            End Get
        End Property

        Public ReadOnly Property HandFlipped As Boolean
            Get
                Return Record.HandFlipped
            End Get
        End Property

        Public ReadOnly Property FacingFlipped As Boolean
            Get
                Return Record.FacingFlipped
            End Get
        End Property

        Public ReadOnly Property CanFlipFacing As Boolean
            Get
                Return Record.Location IsNot Nothing
            End Get
        End Property

        Public Function flipHand() As Boolean
            Document.AssertModifiable()
            Record.HandFlipped = Not Record.HandFlipped
            Return True
        End Function

        Public Function flipFacing() As Boolean
            Document.AssertModifiable()
            Record.FacingFlipped = Not Record.FacingFlipped
            Return True
        End Function
    End Class

    Public Enum FloorFace
        Top = 0
    End Enum

    Partial Public Class Floor

        ''' <summary>Where the vertical line through the point meets the slab's top or bottom face, or Nothing.</summary>
        Public Function GetVerticalProjectionPoint(modelLocation As XYZ, floorFace As FloorFace) As XYZ
            Dim face As Face = Nothing
            Dim hit = VerticalHit(modelLocation, floorFace, face)
            Return If(hit Is Nothing, Nothing, hit.XYZPoint)
        End Function

        Public Function GetNormalAtVerticalProjectionPoint(modelLocation As XYZ, floorFace As FloorFace) As XYZ
            Dim face As Face = Nothing
            Dim hit = VerticalHit(modelLocation, floorFace, face)
            Return If(hit Is Nothing, Nothing, face.ComputeNormal(hit.UVPoint))
        End Function

        ''' <summary>The hit on the first face turned up (top) or down (bottom) that the vertical line meets.</summary>
        Private Function VerticalHit(point As XYZ, floorFace As FloorFace, ByRef face As Face) As IntersectionResult
            Dim vertical = Line.CreateUnbound(point, XYZ.BasisZ)
            For Each solid In ElementGeometry.Solids(Geometry(New Options()))
                For Each candidate As Face In solid.Faces
                    Dim up = candidate.ComputeNormal(candidate.Parameters(point)).Z
                    If If(floorFace = FloorFace.Top, up <= 0.000001, up >= -0.000001) Then Continue For
                    Dim results As IntersectionResultArray = Nothing
                    If candidate.Intersect(vertical, results) = SetComparisonResult.Overlap Then
                        face = candidate
                        Return results.Items(0)
                    End If
                Next
            Next
            Return Nothing
        End Function
    End Class

    Partial Public Class Wall

        ''' <summary>Points out of the exterior side: left of the location line seen from above (Z x
        ''' direction), reversed when the wall is flipped.</summary>
        Public ReadOnly Property Orientation As XYZ
            Get
                If Record.Location Is Nothing OrElse Not Record.Location.IsCurve Then Return Nothing
                Dim curve = Record.Location.GetCurve()
                Dim side = XYZ.BasisZ.CrossProduct(curve.DerivativeAt(curve.RawParameter(0.5, True))).Normalize()
                Return If(Record.Flipped, side.Negate(), side)
            End Get
        End Property
    End Class

End Namespace
