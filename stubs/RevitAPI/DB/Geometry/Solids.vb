' Stand-in for Autodesk.Revit.DB.Solid, Face, PlanarFace, CylindricalFace, Edge, Mesh, MeshTriangle and their arrays,
' GeometryElement, GeometryInstance, Options, ViewDetailLevel and Reference (Revit API, not available
' here). The stand-in's solids are boxes and cylinders given by a frame (local to model) and sizes:
' a box spans 0..SizeX, 0..SizeY, 0..SizeZ of its frame; a cylinder has its base centre at the frame
' origin, its axis along the frame's Z, radius SizeX and length SizeZ, its side two half-cylinders.
Imports RevitStandIn

Namespace Autodesk.Revit.DB

    ''' <summary>
    ''' Only Medium and Fine are defined here. Revit's ViewDetailLevel also has Undefined (0) and
    ''' Coarse (1), so code that names those does not compile against this stub.
    ''' </summary>
    Public Enum ViewDetailLevel
        Medium = 2
        Fine = 3
    End Enum

    Partial Public Class Options
        Public Property ComputeReferences As Boolean
        Public Property IncludeNonVisibleObjects As Boolean
        Public Property DetailLevel As ViewDetailLevel = ViewDetailLevel.Medium
        Public Property View As View
    End Class

    ''' <summary>A face reference names one face of its element's geometry by its place in the
    ''' element's face order (-1: the element itself).</summary>
    Partial Public Class Reference
        Friend ReadOnly FaceIndex As Integer = -1

        Friend Sub New(element As Element, faceIndex As Integer)
            Me.New(element)
            Me.FaceIndex = faceIndex
        End Sub
    End Class

    Partial Public Class GeometryElement
        Inherits GeometryObject
        Implements IEnumerable(Of GeometryObject)

        Friend ReadOnly Objects As New List(Of GeometryObject)

        Public Function GetEnumerator() As IEnumerator(Of GeometryObject) Implements IEnumerable(Of GeometryObject).GetEnumerator
            Return Objects.GetEnumerator()
        End Function

        Private Function GetEnumeratorUntyped() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Objects.GetEnumerator()
        End Function

        ''' <summary>
        ''' Only solids, curves and geometry instances are copied into the result, and any other
        ''' object in Objects, such as a Mesh, is left out. Revit's GetTransformed returns a
        ''' transformed copy of every geometry object.
        ''' </summary>
        Public Function GetTransformed(transform As Transform) As GeometryElement
            Dim result As New GeometryElement()
            For Each item In Objects
                If TypeOf item Is Solid Then
                    result.Objects.Add(DirectCast(item, Solid).MapBy(transform))
                ElseIf TypeOf item Is Curve Then
                    result.Objects.Add(DirectCast(item, Curve).MapBy(transform))
                ElseIf TypeOf item Is GeometryInstance Then
                    Dim instance = DirectCast(item, GeometryInstance)
                    result.Objects.Add(New GeometryInstance(instance.GetSymbolGeometry(), transform.Multiply(instance.Transform)))
                End If
            Next
            Return result
        End Function
    End Class

    ''' <summary>A family instance's geometry: the symbol's geometry in family coordinates, placed by Transform.</summary>
    Partial Public Class GeometryInstance
        Inherits GeometryObject

        Private ReadOnly _symbolGeometry As GeometryElement
        Private ReadOnly _transform As Transform

        Friend Sub New(symbolGeometry As GeometryElement, transform As Transform)
            _symbolGeometry = symbolGeometry
            _transform = transform
        End Sub

        Public ReadOnly Property Transform As Transform
            Get
                Return New Transform(_transform)
            End Get
        End Property

        Public Function GetSymbolGeometry() As GeometryElement
            Return _symbolGeometry
        End Function

        Public Function GetInstanceGeometry() As GeometryElement
            Return _symbolGeometry.GetTransformed(_transform)
        End Function
    End Class

    Friend Enum SolidKind
        Box
        Cylinder
    End Enum

    Partial Public Class Solid
        Inherits GeometryObject

        Friend ReadOnly Kind As SolidKind
        Friend ReadOnly Frame As Transform
        Friend ReadOnly SizeX As Double
        Friend ReadOnly SizeY As Double
        Friend ReadOnly SizeZ As Double
        ''' <summary>The element whose faces get references and materials, and the index of this solid's first face.</summary>
        Friend Owner As Element
        Friend FirstFaceIndex As Integer
        Friend WithReferences As Boolean

        Private _faces As FaceArray

        Friend Sub New(kind As SolidKind, frame As Transform, sizeX As Double, sizeY As Double, sizeZ As Double)
            Me.Kind = kind
            Me.Frame = frame
            Me.SizeX = sizeX
            Me.SizeY = sizeY
            Me.SizeZ = sizeZ
        End Sub

        Friend Function MapBy(transform As Transform) As Solid
            Return New Solid(Kind, transform.Multiply(Frame), SizeX, SizeY, SizeZ) With {.Owner = Owner, .FirstFaceIndex = FirstFaceIndex, .WithReferences = WithReferences}
        End Function

        Friend ReadOnly Property FaceCount As Integer
            Get
                Return If(Kind = SolidKind.Box, 6, 4)
            End Get
        End Property

        Public ReadOnly Property Faces As FaceArray
            Get
                If _faces Is Nothing Then Build()
                Return _faces
            End Get
        End Property

        Public ReadOnly Property Volume As Double
            Get
                If Kind = SolidKind.Box Then Return SizeX * SizeY * SizeZ
                Return Math.PI * SizeX * SizeX * SizeZ
            End Get
        End Property

        Public Function ComputeCentroid() As XYZ
            If Kind = SolidKind.Box Then Return Frame.OfPoint(New XYZ(SizeX / 2, SizeY / 2, SizeZ / 2))
            Return Frame.OfPoint(New XYZ(0, 0, SizeZ / 2))
        End Function

        Friend Sub Extent(ByRef low As XYZ, ByRef high As XYZ)
            Dim points As New List(Of XYZ)
            If Kind = SolidKind.Box Then
                For Each x In New Double() {0, SizeX}
                    For Each y In New Double() {0, SizeY}
                        For Each z In New Double() {0, SizeZ}
                            points.Add(Frame.OfPoint(New XYZ(x, y, z)))
                        Next
                    Next
                Next
            Else
                ' Each end circle reaches radius * sqrt(1 - (axis . e)^2) along a model axis e.
                Dim axis = Frame.BasisZ.Normalize()
                Dim r = SizeX * Frame.Scale
                Dim reach As New XYZ(r * Math.Sqrt(Math.Max(0, 1 - axis.X ^ 2)), r * Math.Sqrt(Math.Max(0, 1 - axis.Y ^ 2)), r * Math.Sqrt(Math.Max(0, 1 - axis.Z ^ 2)))
                For Each z In New Double() {0, SizeZ}
                    Dim c = Frame.OfPoint(New XYZ(0, 0, z))
                    points.Add(c - reach)
                    points.Add(c + reach)
                Next
            End If
            low = points(0)
            high = points(0)
            For Each p In points
                low = New XYZ(Math.Min(low.X, p.X), Math.Min(low.Y, p.Y), Math.Min(low.Z, p.Z))
                high = New XYZ(Math.Max(high.X, p.X), Math.Max(high.Y, p.Y), Math.Max(high.Z, p.Z))
            Next
        End Sub

        Private Sub Build()
            _faces = New FaceArray()
            If Kind = SolidKind.Box Then BuildBox() Else BuildCylinder()
            For i = 0 To _faces.Size - 1
                Dim f = _faces.Items(i)
                f.Owner = Owner
                If WithReferences AndAlso Owner IsNot Nothing Then f.FaceReference = New Reference(Owner, FirstFaceIndex + i)
            Next
        End Sub

        Private Sub BuildBox()
            Dim size = New XYZ(SizeX, SizeY, SizeZ)
            Dim edgesByCorners As New Dictionary(Of String, Edge)
            ' Each face: corner, u axis, v axis (u x v is the outward normal in the frame).
            Dim sides = New XYZ()() {
                New XYZ() {New XYZ(SizeX, 0, 0), XYZ.BasisY, XYZ.BasisZ},
                New XYZ() {XYZ.Zero, XYZ.BasisZ, XYZ.BasisY},
                New XYZ() {New XYZ(0, SizeY, 0), XYZ.BasisZ, XYZ.BasisX},
                New XYZ() {XYZ.Zero, XYZ.BasisX, XYZ.BasisZ},
                New XYZ() {New XYZ(0, 0, SizeZ), XYZ.BasisX, XYZ.BasisY},
                New XYZ() {XYZ.Zero, XYZ.BasisY, XYZ.BasisX}}
            For Each side In sides
                Dim corner = side(0)
                Dim uLength = side(1).DotProduct(size)
                Dim vLength = side(2).DotProduct(size)
                Dim u = side(1) * uLength
                Dim v = side(2) * vLength
                Dim face As New PlanarFace(Frame.OfPoint(corner), Frame.OfVector(side(1)), Frame.OfVector(side(2)), Frame.OfVector(side(1).CrossProduct(side(2))), uLength * Frame.Scale, vLength * Frame.Scale, 0)
                Dim loopPoints = New XYZ() {corner, corner + u, corner + u + v, corner + v}
                Dim edgeLoop As New EdgeArray()
                For k = 0 To 3
                    Dim a = loopPoints(k)
                    Dim b = loopPoints((k + 1) Mod 4)
                    Dim key = If(String.CompareOrdinal(a.ToString(), b.ToString()) < 0, a.ToString() & b.ToString(), b.ToString() & a.ToString())
                    Dim edge As Edge = Nothing
                    If Not edgesByCorners.TryGetValue(key, edge) Then
                        edge = New Edge(Line.CreateBound(Frame.OfPoint(a), Frame.OfPoint(b)))
                        edgesByCorners(key) = edge
                    End If
                    edgeLoop.Items.Add(edge)
                Next
                face.Loops.Items.Add(edgeLoop)
                _faces.Items.Add(face)
            Next
        End Sub

        Private Sub BuildCylinder()
            Dim radius = SizeX * Frame.Scale
            Dim x = Frame.BasisX.Normalize()
            Dim y = Frame.BasisY.Normalize()
            Dim axis = Frame.BasisZ.Normalize()
            Dim bottomCenter = Frame.Origin
            Dim topCenter = Frame.OfPoint(New XYZ(0, 0, SizeZ))
            ' As Revit does, the side is two half-cylinders joined along two straight seams, each end
            ' bounded by two half circles.
            Dim bottom0 As New Edge(Arc.Create(bottomCenter, radius, 0, Math.PI, x, y))
            Dim bottom1 As New Edge(Arc.Create(bottomCenter, radius, Math.PI, 2 * Math.PI, x, y))
            Dim top0 As New Edge(Arc.Create(topCenter, radius, 0, Math.PI, x, y))
            Dim top1 As New Edge(Arc.Create(topCenter, radius, Math.PI, 2 * Math.PI, x, y))
            Dim seam0 As New Edge(Line.CreateBound(bottomCenter + x * radius, topCenter + x * radius))
            Dim seam1 As New Edge(Line.CreateBound(bottomCenter - x * radius, topCenter - x * radius))
            Dim side0 As New CylindricalFace(bottomCenter, axis, x * radius, y * radius, SizeZ * Frame.Scale)
            Dim side1 As New CylindricalFace(bottomCenter, axis, x.Negate() * radius, y.Negate() * radius, SizeZ * Frame.Scale)
            Dim topFace As New PlanarFace(topCenter, x, y, axis, 0, 0, radius)
            Dim bottomFace As New PlanarFace(bottomCenter, y, x, axis.Negate(), 0, 0, radius)
            For Each pair In New Object()() {New Object() {side0, seam0, bottom0, seam1, top0}, New Object() {side1, seam1, bottom1, seam0, top1},
                                              New Object() {topFace, top0, top1}, New Object() {bottomFace, bottom0, bottom1}}
                Dim face = DirectCast(pair(0), Face)
                Dim edgeLoop As New EdgeArray()
                For i = 1 To pair.Length - 1
                    edgeLoop.Items.Add(DirectCast(pair(i), Edge))
                Next
                face.Loops.Items.Add(edgeLoop)
                _faces.Items.Add(face)
            Next
        End Sub
    End Class

    Partial Public MustInherit Class Face
        Inherits GeometryObject

        Friend ReadOnly Loops As New EdgeArrayArray()
        Friend Owner As Element
        Friend FaceReference As Reference

        ''' <summary>The surface point at face coordinates (u, v).</summary>
        Public MustOverride Function Evaluate(params As UV) As XYZ
        ''' <summary>The outward unit normal at face coordinates (u, v).</summary>
        Public MustOverride Function ComputeNormal(point As UV) As XYZ
        Public MustOverride ReadOnly Property Area As Double
        ''' <summary>The face coordinates of the surface point nearest to point.</summary>
        Friend MustOverride Function Parameters(point As XYZ) As UV
        Friend MustOverride Function Contains(params As UV) As Boolean
        ''' <summary>The raw curve parameters where the curve meets the face's whole surface.</summary>
        Friend MustOverride Function SurfaceCrossings(curve As Curve) As List(Of Double)

        Public ReadOnly Property EdgeLoops As EdgeArrayArray
            Get
                Return Loops
            End Get
        End Property

        ''' <summary>Set only for geometry read with Options.ComputeReferences.</summary>
        Public ReadOnly Property Reference As Reference
            Get
                Return FaceReference
            End Get
        End Property

        ''' <summary>The owner's material: its own or its type's "Material" parameter.</summary>
        Public ReadOnly Property MaterialElementId As ElementId
            Get
                If Owner Is Nothing Then Return ElementId.InvalidElementId
                ' Every face of one owner gets the same material here, read from the owner's own
                ' or type parameters. In Revit, faces of one element can carry different
                ' materials, such as a painted face or the layers of a compound wall.
                Dim p = ElementGeometry.FindParameterRecord(Owner, New String() {"MATERIAL_ID_PARAM", "STRUCTURAL_MATERIAL_PARAM"}, New String() {"Material", "Structural Material"})
                If p Is Nothing OrElse p.Storage <> StorageType.ElementId OrElse p.Value = "" Then Return ElementId.InvalidElementId
                Return New ElementId(Integer.Parse(p.Value, Globalization.CultureInfo.InvariantCulture))
            End Get
        End Property

        ''' <summary>The box of the face's (u, v) parameters.</summary>
        Public Function GetBoundingBox() As BoundingBoxUV
            Dim low As UV = Nothing
            Dim high As UV = Nothing
            ParameterRange(low, high)
            Return New BoundingBoxUV With {.Min = low, .Max = high}
        End Function

        Friend MustOverride Sub ParameterRange(ByRef low As UV, ByRef high As UV)

        ''' <summary>The nearest face point when the point's projection falls on the face, else Nothing.</summary>
        Public Function Project(point As XYZ) As IntersectionResult
            Dim uv = Parameters(point)
            If Not Contains(uv) Then Return Nothing
            Dim onFace = Evaluate(uv)
            Return New IntersectionResult With {.XYZPoint = onFace, .UVPoint = uv, .Distance = point.DistanceTo(onFace)}
        End Function

        ''' <summary>Overlap with the points where the curve crosses the face, or Disjoint.</summary>
        Public Function Intersect(curve As Curve, <Runtime.InteropServices.Out> ByRef results As IntersectionResultArray) As SetComparisonResult
            results = New IntersectionResultArray()
            For Each crossing In SurfaceCrossings(curve)
                Dim t = crossing
                If Not curve.InBounds(t) Then Continue For
                Dim p = curve.PointAt(t)
                Dim uv = Parameters(p)
                If Contains(uv) Then
                    results.Items.Add(New IntersectionResult With {.XYZPoint = p, .UVPoint = uv, .Parameter = t})
                End If
            Next
            ' A line lying in a planar face, or running parallel to a cylinder's axis, yields no
            ' crossing here and so reads as Disjoint. Revit reports a curve that lies on the face
            ' as Subset.
            If results.IsEmpty Then
                results = Nothing
                Return SetComparisonResult.Disjoint
            End If
            Return SetComparisonResult.Overlap
        End Function

        ''' <summary>A fan of triangles over the points of the face's outer loop (exact for the stand-in's convex faces).</summary>
        Public Function Triangulate() As Mesh
            Dim points As New List(Of XYZ)
            For Each edge As Edge In Loops.Items(0).Items
                For Each p In edge.Tessellate()
                    If points.Count = 0 OrElse Not p.IsAlmostEqualTo(points(points.Count - 1)) Then points.Add(p)
                Next
            Next
            If points.Count > 1 AndAlso points(0).IsAlmostEqualTo(points(points.Count - 1)) Then points.RemoveAt(points.Count - 1)
            Dim mesh As New Mesh()
            For i = 1 To points.Count - 2
                mesh.Triangles.Add(New MeshTriangle(points(0), points(i), points(i + 1)))
            Next
            Return mesh
        End Function
    End Class

    ''' <summary>
    ''' This Mesh gives access to triangles only by index. Revit's Mesh also has NumTriangles and
    ''' Vertices, which this stub lacks, so a caller cannot read the triangle count from it.
    ''' </summary>
    Public Class Mesh
        Inherits GeometryObject

        Friend ReadOnly Triangles As New List(Of MeshTriangle)

        Public ReadOnly Property Triangle(index As Integer) As MeshTriangle
            Get
                Return Triangles(index)
            End Get
        End Property
    End Class

    Public Class MeshTriangle

        Private ReadOnly _vertices As XYZ()

        Friend Sub New(ParamArray vertices As XYZ())
            _vertices = vertices
        End Sub

        Public ReadOnly Property Vertex(index As Integer) As XYZ
            Get
                Return _vertices(index)
            End Get
        End Property
    End Class

    ''' <summary>A rectangle 0..Width by 0..Height along XVector and YVector from Origin, or, with a
    ''' radius, a disk round Origin.</summary>
    Partial Public Class PlanarFace
        Inherits Face

        Private ReadOnly _origin As XYZ
        Private ReadOnly _xVector As XYZ
        Private ReadOnly _yVector As XYZ
        Private ReadOnly _normal As XYZ
        Private ReadOnly _width As Double
        Private ReadOnly _height As Double
        Private ReadOnly _radius As Double

        Friend Sub New(origin As XYZ, xVector As XYZ, yVector As XYZ, normal As XYZ, width As Double, height As Double, radius As Double)
            _origin = origin
            _xVector = xVector.Normalize()
            _yVector = yVector.Normalize()
            _normal = normal.Normalize()
            _width = width
            _height = height
            _radius = radius
        End Sub

        Public ReadOnly Property Origin As XYZ
            Get
                Return _origin
            End Get
        End Property

        Public ReadOnly Property Normal As XYZ
            Get
                Return _normal
            End Get
        End Property

        Public ReadOnly Property FaceNormal As XYZ
            Get
                Return _normal
            End Get
        End Property

        Public Overrides ReadOnly Property Area As Double
            Get
                If _radius > 0 Then Return Math.PI * _radius * _radius
                Return _width * _height
            End Get
        End Property

        Public Overrides Function Evaluate(params As UV) As XYZ
            Return _origin + _xVector * params.U + _yVector * params.V
        End Function

        Friend Overrides Sub ParameterRange(ByRef low As UV, ByRef high As UV)
            low = If(_radius > 0, New UV(-_radius, -_radius), UV.Zero)
            high = If(_radius > 0, New UV(_radius, _radius), New UV(_width, _height))
        End Sub

        Public Overrides Function ComputeNormal(point As UV) As XYZ
            Return _normal
        End Function

        Friend Overrides Function Parameters(point As XYZ) As UV
            Dim d = point - _origin
            Return New UV(d.DotProduct(_xVector), d.DotProduct(_yVector))
        End Function

        Friend Overrides Function Contains(params As UV) As Boolean
            Const slack = Curve.Tolerance
            If _radius > 0 Then Return Math.Sqrt(params.U ^ 2 + params.V ^ 2) <= _radius + slack
            Return params.U >= -slack AndAlso params.U <= _width + slack AndAlso params.V >= -slack AndAlso params.V <= _height + slack
        End Function

        Friend Overrides Function SurfaceCrossings(curve As Curve) As List(Of Double)
            Dim found As New List(Of Double)
            If TypeOf curve Is Line Then
                Dim line = DirectCast(curve, Line)
                Dim dn = line.Direction.DotProduct(_normal)
                If Math.Abs(dn) > 0.000000001 Then found.Add((_origin - line.Origin).DotProduct(_normal) / dn)
            ElseIf TypeOf curve Is Arc Then
                ' (center + r cos t X + r sin t Y - origin) . n = 0, that is a cos t + b sin t = c.
                Dim arc = DirectCast(curve, Arc)
                Dim a = arc.Radius * arc.XDirection.DotProduct(_normal)
                Dim b = arc.Radius * arc.YDirection.DotProduct(_normal)
                Dim c = (_origin - arc.Center).DotProduct(_normal)
                Dim r = Math.Sqrt(a * a + b * b)
                If r > 0.000000001 AndAlso Math.Abs(c / r) <= 1 Then
                    Dim phi = Math.Atan2(b, a)
                    Dim delta = Math.Acos(c / r)
                    found.Add(phi + delta)
                    If delta > 0 Then found.Add(phi - delta)
                End If
            Else
                ' Curves other than lines and arcs, such as the HermiteSpline, throw here. Revit's
                ' Face.Intersect accepts any curve.
                Throw New NotSupportedException("The stand-in intersects faces with lines and arcs only.")
            End If
            Return found
        End Function
    End Class

    ''' <summary>The side of a cylinder: u is the angle from Radius(0) towards Radius(1), v the distance
    ''' along Axis from Origin, 0..length.</summary>
    Partial Public Class CylindricalFace
        Inherits Face

        Private ReadOnly _origin As XYZ
        Private ReadOnly _axis As XYZ
        Private ReadOnly _radius0 As XYZ
        Private ReadOnly _radius1 As XYZ
        Private ReadOnly _length As Double

        Friend Sub New(origin As XYZ, axis As XYZ, radius0 As XYZ, radius1 As XYZ, length As Double)
            _origin = origin
            _axis = axis
            _radius0 = radius0
            _radius1 = radius1
            _length = length
        End Sub

        Public ReadOnly Property Origin As XYZ
            Get
                Return _origin
            End Get
        End Property

        Private ReadOnly Property RadiusLength As Double
            Get
                Return _radius0.GetLength()
            End Get
        End Property

        Public Overrides ReadOnly Property Area As Double
            Get
                Return Math.PI * RadiusLength * _length
            End Get
        End Property

        Public Overrides Function Evaluate(params As UV) As XYZ
            Return _origin + _radius0 * Math.Cos(params.U) + _radius1 * Math.Sin(params.U) + _axis * params.V
        End Function

        Friend Overrides Sub ParameterRange(ByRef low As UV, ByRef high As UV)
            low = UV.Zero
            high = New UV(Math.PI, _length)
        End Sub

        Public Overrides Function ComputeNormal(point As UV) As XYZ
            Return (_radius0 * Math.Cos(point.U) + _radius1 * Math.Sin(point.U)).Normalize()
        End Function

        Friend Overrides Function Parameters(point As XYZ) As UV
            Dim d = point - _origin
            Dim angle = Math.Atan2(d.DotProduct(_radius1), d.DotProduct(_radius0))
            If angle < 0 Then angle += 2 * Math.PI
            Return New UV(angle, d.DotProduct(_axis))
        End Function

        ''' <summary>Within the half turn from the first radius towards the second, and the length.</summary>
        Friend Overrides Function Contains(params As UV) As Boolean
            Dim turn = Curve.Tolerance / RadiusLength
            Return (params.U <= Math.PI + turn OrElse params.U >= 2 * Math.PI - turn) AndAlso params.V >= -Curve.Tolerance AndAlso params.V <= _length + Curve.Tolerance
        End Function

        ''' <summary>Solves |w + t d| = r for the parts of w and d across the axis.</summary>
        Friend Overrides Function SurfaceCrossings(curve As Curve) As List(Of Double)
            Dim found As New List(Of Double)
            Dim line = TryCast(curve, Line)
            ' Arcs and every other curve that is not a line throw here. Revit intersects
            ' cylindrical faces with any curve.
            If line Is Nothing Then Throw New NotSupportedException("The stand-in intersects cylinders with lines only.")
            Dim w = line.Origin - _origin
            w = w - _axis * w.DotProduct(_axis)
            Dim d = line.Direction - _axis * line.Direction.DotProduct(_axis)
            Dim a = d.DotProduct(d)
            If a < 0.000000001 Then Return found
            Dim b = 2 * w.DotProduct(d)
            Dim c = w.DotProduct(w) - RadiusLength ^ 2
            Dim disc = b * b - 4 * a * c
            If disc < 0 Then Return found
            found.Add((-b - Math.Sqrt(disc)) / (2 * a))
            If disc > 0 Then found.Add((-b + Math.Sqrt(disc)) / (2 * a))
            Return found
        End Function
    End Class

    Partial Public Class Edge
        Inherits GeometryObject

        Private ReadOnly _curve As Curve

        Friend Sub New(curve As Curve)
            _curve = curve
        End Sub

        Public Function AsCurve() As Curve
            Return _curve.Clone()
        End Function

        Public Function Tessellate() As IList(Of XYZ)
            Return _curve.Tessellate()
        End Function
    End Class

    Partial Public Class FaceArray
        Inherits ObjectArray(Of Face)

        Public Function ForwardIterator() As FaceArrayIterator
            Return New FaceArrayIterator(Items.GetEnumerator())
        End Function
    End Class

    ''' <summary>Revit's array iterator: MoveNext, then Current.</summary>
    Partial Public Class FaceArrayIterator
        Private ReadOnly _items As IEnumerator

        Friend Sub New(items As IEnumerator)
            _items = items
        End Sub

        Public Function MoveNext() As Boolean
            Return _items.MoveNext()
        End Function

        Public ReadOnly Property Current As Object
            Get
                Return _items.Current
            End Get
        End Property
    End Class

    Partial Public Class EdgeArray
        Inherits ObjectArray(Of Edge)
    End Class

    Partial Public Class EdgeArrayArray
        Inherits ObjectArray(Of EdgeArray)
    End Class

End Namespace
