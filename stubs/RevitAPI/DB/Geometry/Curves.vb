' Stand-in for Autodesk.Revit.DB.GeometryObject, Curve, Line, Arc, HermiteSpline, CurveArray,
' IntersectionResult(Array) and SetComparisonResult (Revit API, not available here).
' A line is parameterized by length from its origin, an arc by angle (radians) from its X direction.
Imports RevitStandIn

Namespace Autodesk.Revit.DB

    ''' <summary>
    ''' Revit's enum also has LeftEmpty, RightEmpty and BothEmpty, which this stub does not define.
    ''' </summary>
    Public Enum SetComparisonResult
        Disjoint = 4
        Overlap = 8
        Subset = 16
        Superset = 32
        Equal = 64
    End Enum

    Partial Public MustInherit Class GeometryObject
    End Class

    Partial Public MustInherit Class Curve
        Inherits GeometryObject

        ''' <summary>Points closer than this are one point (Revit's vertex tolerance, in feet).</summary>
        Friend Const Tolerance As Double = 0.0005
        ''' <summary>Revit refuses curves shorter than 1/32 inch.</summary>
        Friend Const ShortCurveTolerance As Double = 1 / 384.0

        Friend IsBoundCurve As Boolean
        Friend T0 As Double
        Friend T1 As Double

        ''' <summary>The point at a raw parameter, on the unbounded shape.</summary>
        Friend MustOverride Function PointAt(t As Double) As XYZ
        Friend MustOverride Function DerivativeAt(t As Double) As XYZ
        ''' <summary>The raw parameter of the nearest point of the unbounded shape (within the period for cyclic curves).</summary>
        Friend MustOverride Function NearestParameter(point As XYZ) As Double
        ''' <summary>A copy with the same bounds, mapped by transform.</summary>
        Friend MustOverride Function MapBy(transform As Transform) As Curve
        ''' <summary>Length per unit of raw parameter (lines 1, arcs the radius).</summary>
        Friend MustOverride ReadOnly Property ParameterScale As Double

        Public ReadOnly Property IsBound As Boolean
            Get
                Return IsBoundCurve
            End Get
        End Property

        Public Overridable ReadOnly Property IsCyclic As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overridable ReadOnly Property Period As Double
            Get
                Throw New Autodesk.Revit.Exceptions.InvalidOperationException("The curve is not cyclic.")
            End Get
        End Property

        Public Function GetEndPoint(index As Integer) As XYZ
            Return PointAt(GetEndParameter(index))
        End Function

        Public Function GetEndParameter(index As Integer) As Double
            If Not IsBoundCurve Then Throw New Autodesk.Revit.Exceptions.InvalidOperationException("The curve is unbound.")
            If index <> 0 AndAlso index <> 1 Then Throw New Autodesk.Revit.Exceptions.ArgumentException("The index must be 0 or 1.")
            Return If(index = 0, T0, T1)
        End Function

        ''' <summary>A normalized parameter runs from 0 at the start to 1 at the end of a bound curve.</summary>
        Public Function Evaluate(parameter As Double, normalized As Boolean) As XYZ
            Return PointAt(RawParameter(parameter, normalized))
        End Function

        Friend Function RawParameter(parameter As Double, normalized As Boolean) As Double
            If Not normalized Then Return parameter
            If Not IsBoundCurve Then Throw New Autodesk.Revit.Exceptions.InvalidOperationException("An unbound curve has no normalized parameter.")
            Return T0 + parameter * (T1 - T0)
        End Function

        Public ReadOnly Property Length As Double
            Get
                If IsBoundCurve Then Return (T1 - T0) * ParameterScale
                If IsCyclic Then Return Period * ParameterScale
                Return Double.PositiveInfinity
            End Get
        End Property

        Public ReadOnly Property ApproximateLength As Double
            Get
                Return Length
            End Get
        End Property

        Public Sub MakeBound(startParameter As Double, endParameter As Double)
            If endParameter - startParameter < ShortCurveTolerance / ParameterScale Then
                Throw New Autodesk.Revit.Exceptions.ArgumentException("The end parameter must be greater than the start parameter.")
            End If
            IsBoundCurve = True
            T0 = startParameter
            T1 = endParameter
        End Sub

        Public Function Clone() As Curve
            Return MapBy(Transform.Identity)
        End Function

        Public Function CreateTransformed(transform As Transform) As Curve
            Return MapBy(transform)
        End Function

        ''' <summary>The nearest point of the curve (its ends included); Parameter is the raw parameter there.</summary>
        Public Function Project(point As XYZ) As IntersectionResult
            Dim t = NearestParameter(point)
            If IsBoundCurve AndAlso Not InBounds(t) Then
                t = If(point.DistanceTo(PointAt(T0)) <= point.DistanceTo(PointAt(T1)), T0, T1)
            End If
            Dim nearest = PointAt(t)
            Return New IntersectionResult With {.XYZPoint = nearest, .Parameter = t, .Distance = point.DistanceTo(nearest)}
        End Function

        Public Function Distance(point As XYZ) As Double
            Return Project(point).Distance
        End Function

        ''' <summary>A bound parameter, moved by whole periods into the bounds where the curve is cyclic.</summary>
        Friend Function InBounds(ByRef t As Double) As Boolean
            Dim slack = Tolerance / ParameterScale
            If Not IsBoundCurve Then Return True
            If IsCyclic Then
                While t < T0 - slack
                    t += Period
                End While
                While t > T1 + slack AndAlso t - Period >= T0 - slack
                    t -= Period
                End While
            End If
            Return t >= T0 - slack AndAlso t <= T1 + slack
        End Function

        Public Overridable Function Tessellate() As IList(Of XYZ)
            If Not IsBoundCurve Then Throw New Autodesk.Revit.Exceptions.InvalidOperationException("The curve is unbound.")
            Return New List(Of XYZ) From {PointAt(T0), PointAt(T1)}
        End Function

        ''' <summary>Crossing points of lines and arcs; results hold the points, Parameter on this curve
        ''' and UVPoint (parameter on this curve, parameter on the other).</summary>
        Public Function Intersect(curve As Curve, <Runtime.InteropServices.Out> ByRef resultArray As IntersectionResultArray) As SetComparisonResult
            resultArray = New IntersectionResultArray()
            Dim line = TryCast(Me, Line)
            Dim otherLine = TryCast(curve, Line)
            If line IsNot Nothing AndAlso otherLine IsNot Nothing AndAlso line.Direction.CrossProduct(otherLine.Direction).GetLength() < 0.000000001 Then
                Return line.IntersectCollinear(otherLine, resultArray)
            End If
            Dim pairs As New List(Of Double())
            If line IsNot Nothing AndAlso otherLine IsNot Nothing Then
                Dim pair = line.ClosestParameters(otherLine)
                pairs.Add(pair)
            ElseIf line IsNot Nothing AndAlso TypeOf curve Is Arc Then
                For Each t In DirectCast(curve, Arc).LineParameters(line)
                    pairs.Add(New Double() {t, curve.NearestParameter(line.PointAt(t))})
                Next
            ElseIf TypeOf Me Is Arc AndAlso otherLine IsNot Nothing Then
                For Each t In DirectCast(Me, Arc).LineParameters(otherLine)
                    pairs.Add(New Double() {NearestParameter(otherLine.PointAt(t)), t})
                Next
            Else
                ' Only line-line, line-arc and arc-line pairs are handled in this stub. Revit's
                ' Curve.Intersect also accepts other curve types, such as splines, and those throw
                ' NotSupportedException here.
                Throw New NotSupportedException("The stand-in intersects lines with lines and arcs only.")
            End If
            For Each pair In pairs
                Dim p = PointAt(pair(0))
                If p.DistanceTo(curve.PointAt(pair(1))) <= Tolerance AndAlso InBounds(pair(0)) AndAlso curve.InBounds(pair(1)) Then
                    resultArray.Items.Add(New IntersectionResult With {.XYZPoint = p, .Parameter = pair(0), .UVPoint = New UV(pair(0), pair(1))})
                End If
            Next
            Return If(resultArray.IsEmpty, SetComparisonResult.Disjoint, SetComparisonResult.Overlap)
        End Function
    End Class

    Partial Public Class Line
        Inherits Curve

        Private _origin As XYZ
        Private _direction As XYZ

        Friend Sub New(origin As XYZ, direction As XYZ)
            _origin = origin
            _direction = direction.Normalize()
        End Sub

        Public Shared Function CreateBound(endpoint1 As XYZ, endpoint2 As XYZ) As Line
            Dim length = endpoint1.DistanceTo(endpoint2)
            If length < ShortCurveTolerance Then Throw New Autodesk.Revit.Exceptions.ArgumentException("Curve length is too small for Revit's tolerance.")
            Dim result As New Line(endpoint1, endpoint2 - endpoint1)
            result.MakeBound(0, length)
            Return result
        End Function

        Public Shared Function CreateUnbound(origin As XYZ, direction As XYZ) As Line
            If direction.GetLength() = 0 Then Throw New Autodesk.Revit.Exceptions.ArgumentException("The direction is zero.")
            Return New Line(origin, direction)
        End Function

        Public ReadOnly Property Origin As XYZ
            Get
                Return _origin
            End Get
        End Property

        Public ReadOnly Property Direction As XYZ
            Get
                Return _direction
            End Get
        End Property

        Friend Overrides Function PointAt(t As Double) As XYZ
            Return _origin + _direction * t
        End Function

        Friend Overrides Function DerivativeAt(t As Double) As XYZ
            Return _direction
        End Function

        Friend Overrides Function NearestParameter(point As XYZ) As Double
            Return (point - _origin).DotProduct(_direction)
        End Function

        Friend Overrides ReadOnly Property ParameterScale As Double
            Get
                Return 1
            End Get
        End Property

        Friend Overrides Function MapBy(transform As Transform) As Curve
            Dim result As New Line(transform.OfPoint(_origin), transform.OfVector(_direction)) With {.IsBoundCurve = IsBoundCurve, .T0 = T0, .T1 = T1}
            Return result
        End Function

        ''' <summary>The parameters of the nearest points of two non-parallel lines.</summary>
        Friend Function ClosestParameters(other As Line) As Double()
            Dim w = _origin - other._origin
            Dim b = _direction.DotProduct(other._direction)
            Dim d = _direction.DotProduct(w)
            Dim e = other._direction.DotProduct(w)
            Dim denominator = 1 - b * b
            Return New Double() {(b * e - d) / denominator, (e - b * d) / denominator}
        End Function

        ''' <summary>Parallel lines meet only when collinear; the shared stretch decides the set relation.</summary>
        Friend Function IntersectCollinear(other As Line, results As IntersectionResultArray) As SetComparisonResult
            If (other._origin - _origin).CrossProduct(_direction).GetLength() > Tolerance Then Return SetComparisonResult.Disjoint
            Dim a0 = If(IsBoundCurve, T0, Double.NegativeInfinity)
            Dim a1 = If(IsBoundCurve, T1, Double.PositiveInfinity)
            Dim b0 = Double.NegativeInfinity
            Dim b1 = Double.PositiveInfinity
            If other.IsBoundCurve Then
                Dim s0 = NearestParameter(other.GetEndPoint(0))
                Dim s1 = NearestParameter(other.GetEndPoint(1))
                b0 = Math.Min(s0, s1)
                b1 = Math.Max(s0, s1)
            End If
            Dim lo = Math.Max(a0, b0)
            Dim hi = Math.Min(a1, b1)
            If lo > hi + Tolerance Then Return SetComparisonResult.Disjoint
            For Each t In New Double() {lo, hi}
                If Not Double.IsInfinity(t) AndAlso (results.IsEmpty OrElse hi - lo > Tolerance) Then
                    results.Items.Add(New IntersectionResult With {.XYZPoint = PointAt(t), .Parameter = t, .UVPoint = New UV(t, other.NearestParameter(PointAt(t)))})
                End If
            Next
            Dim sameStart = Math.Abs(a0 - b0) <= Tolerance OrElse (Double.IsInfinity(a0) AndAlso Double.IsInfinity(b0))
            Dim sameEnd = Math.Abs(a1 - b1) <= Tolerance OrElse (Double.IsInfinity(a1) AndAlso Double.IsInfinity(b1))
            If sameStart AndAlso sameEnd Then Return SetComparisonResult.Equal
            If a0 >= b0 - Tolerance AndAlso a1 <= b1 + Tolerance Then Return SetComparisonResult.Subset
            If b0 >= a0 - Tolerance AndAlso b1 <= a1 + Tolerance Then Return SetComparisonResult.Superset
            Return SetComparisonResult.Overlap
        End Function
    End Class

    Partial Public Class Arc
        Inherits Curve

        Private _center As XYZ
        Private _radius As Double
        Private _xDirection As XYZ
        Private _yDirection As XYZ

        Friend Sub New(center As XYZ, radius As Double, xAxis As XYZ, yAxis As XYZ)
            _center = center
            _radius = radius
            _xDirection = xAxis.Normalize()
            _yDirection = xAxis.CrossProduct(yAxis).CrossProduct(xAxis).Normalize()
        End Sub

        ''' <summary>An arc from startAngle to endAngle (radians) measured from xAxis towards yAxis.</summary>
        Public Shared Function Create(center As XYZ, radius As Double, startAngle As Double, endAngle As Double, xAxis As XYZ, yAxis As XYZ) As Arc
            If radius <= 0 Then Throw New Autodesk.Revit.Exceptions.ArgumentException("The radius must be positive.")
            ' Revit's Arc.Create rejects axes that are not unit length or not perpendicular. This
            ' stub accepts any axes, normalizes xAxis and keeps only the part of yAxis that is
            ' perpendicular to it.
            Dim result As New Arc(center, radius, xAxis, yAxis)
            result.MakeBound(startAngle, endAngle)
            Return result
        End Function

        ''' <summary>The arc from end0 to end1 through pointOnArc.</summary>
        Public Shared Function Create(end0 As XYZ, end1 As XYZ, pointOnArc As XYZ) As Arc
            Dim a = end0 - pointOnArc
            Dim b = end1 - pointOnArc
            Dim n = a.CrossProduct(b)
            If n.GetLength() < 0.000000001 Then Throw New Autodesk.Revit.Exceptions.ArgumentException("The three points are collinear.")
            ' Circumcentre of the triangle (pointOnArc, end0, end1).
            Dim center = pointOnArc + (b.CrossProduct(n) * a.DotProduct(a) + n.CrossProduct(a) * b.DotProduct(b)) / (2 * n.DotProduct(n))
            Dim xAxis = (end0 - center).Normalize()
            ' The arc runs counterclockwise about its normal from end0 through pointOnArc to end1.
            Dim normal = (pointOnArc - end0).CrossProduct(end1 - pointOnArc).Normalize()
            Dim result As New Arc(center, end0.DistanceTo(center), xAxis, normal.CrossProduct(xAxis))
            Dim endAngle = result.NearestParameter(end1)
            If endAngle < ShortCurveTolerance / result._radius Then endAngle += 2 * Math.PI
            result.MakeBound(0, endAngle)
            Return result
        End Function

        Public ReadOnly Property Center As XYZ
            Get
                Return _center
            End Get
        End Property

        Public ReadOnly Property Radius As Double
            Get
                Return _radius
            End Get
        End Property

        Public ReadOnly Property XDirection As XYZ
            Get
                Return _xDirection
            End Get
        End Property

        Public ReadOnly Property YDirection As XYZ
            Get
                Return _yDirection
            End Get
        End Property

        Public ReadOnly Property Normal As XYZ
            Get
                Return _xDirection.CrossProduct(_yDirection)
            End Get
        End Property

        Public Overrides ReadOnly Property IsCyclic As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property Period As Double
            Get
                Return 2 * Math.PI
            End Get
        End Property

        Friend Overrides Function PointAt(t As Double) As XYZ
            Return _center + _xDirection * (_radius * Math.Cos(t)) + _yDirection * (_radius * Math.Sin(t))
        End Function

        Friend Overrides Function DerivativeAt(t As Double) As XYZ
            Return _xDirection * (-_radius * Math.Sin(t)) + _yDirection * (_radius * Math.Cos(t))
        End Function

        ''' <summary>The angle of the point's projection onto the arc's plane, from 0 to 2 pi.</summary>
        Friend Overrides Function NearestParameter(point As XYZ) As Double
            Dim d = point - _center
            Dim angle = Math.Atan2(d.DotProduct(_yDirection), d.DotProduct(_xDirection))
            If angle < 0 Then angle += 2 * Math.PI
            Return angle
        End Function

        Friend Overrides ReadOnly Property ParameterScale As Double
            Get
                Return _radius
            End Get
        End Property

        Friend Overrides Function MapBy(transform As Transform) As Curve
            Return New Arc(transform.OfPoint(_center), _radius * transform.Scale, transform.OfVector(_xDirection), transform.OfVector(_yDirection)) With {.IsBoundCurve = IsBoundCurve, .T0 = T0, .T1 = T1}
        End Function

        Public Overrides Function Tessellate() As IList(Of XYZ)
            If Not IsBoundCurve Then Throw New Autodesk.Revit.Exceptions.InvalidOperationException("The curve is unbound.")
            Dim segments = Math.Max(2, CInt(Math.Ceiling((T1 - T0) / (Math.PI / 90))))
            Dim points As New List(Of XYZ)
            For i = 0 To segments
                points.Add(PointAt(T0 + (T1 - T0) * i / segments))
            Next
            Return points
        End Function

        ''' <summary>The parameters on the line where it meets the arc's full circle.</summary>
        Friend Function LineParameters(line As Line) As List(Of Double)
            Dim found As New List(Of Double)
            Dim n = Normal
            Dim dn = line.Direction.DotProduct(n)
            If Math.Abs(dn) > 0.000000001 Then
                Dim t = (_center - line.Origin).DotProduct(n) / dn
                If Math.Abs(line.PointAt(t).DistanceTo(_center) - _radius) <= Tolerance Then found.Add(t)
                Return found
            End If
            If Math.Abs((line.Origin - _center).DotProduct(n)) > Tolerance Then Return found
            ' The line lies in the arc's plane: |origin + t d - center| = radius.
            Dim w = line.Origin - _center
            Dim b = w.DotProduct(line.Direction)
            Dim disc = b * b - (w.DotProduct(w) - _radius * _radius)
            If disc < -Tolerance Then Return found
            Dim root = Math.Sqrt(Math.Max(disc, 0))
            found.Add(-b - root)
            If root > 0 Then found.Add(-b + root)
            Return found
        End Function
    End Class

    ''' <summary>A smooth curve through control points with cubic Hermite segments; parameters are the
    ''' running chord lengths.</summary>
    Partial Public Class HermiteSpline
        Inherits Curve

        Private ReadOnly _points As List(Of XYZ)
        Private ReadOnly _tangents As List(Of XYZ)
        Private ReadOnly _parameters As New List(Of Double)

        Private Sub New(points As IList(Of XYZ), tangents As IList(Of XYZ))
            _points = New List(Of XYZ)(points)
            _tangents = New List(Of XYZ)(tangents)
            _parameters.Add(0)
            For i = 1 To _points.Count - 1
                _parameters.Add(_parameters(i - 1) + _points(i).DistanceTo(_points(i - 1)))
            Next
            MakeBound(0, _parameters(_parameters.Count - 1))
        End Sub

        ''' <summary>Tangents by central differences of the control points (Catmull-Rom).</summary>
        Public Shared Function Create(controlPoints As IList(Of XYZ), periodic As Boolean) As HermiteSpline
            ' periodic is ignored in this stub, so the spline always stays open and runs from the
            ' first to the last control point. In Revit, true gives a closed periodic spline.
            If controlPoints.Count < 2 Then Throw New Autodesk.Revit.Exceptions.ArgumentException("At least two control points are needed.")
            Dim tangents As New List(Of XYZ)
            For i = 0 To controlPoints.Count - 1
                Dim before = controlPoints(Math.Max(i - 1, 0))
                Dim after = controlPoints(Math.Min(i + 1, controlPoints.Count - 1))
                tangents.Add((after - before).Normalize())
            Next
            Return New HermiteSpline(controlPoints, tangents)
        End Function

        Public ReadOnly Property ControlPoints As IList(Of XYZ)
            Get
                Return _points.AsReadOnly()
            End Get
        End Property

        ' The segment holding parameter t, and t's place in it from 0 to 1.
        Private Function Segment(t As Double, ByRef s As Double) As Integer
            Dim i = 0
            While i < _points.Count - 2 AndAlso t > _parameters(i + 1)
                i += 1
            End While
            s = (t - _parameters(i)) / (_parameters(i + 1) - _parameters(i))
            Return i
        End Function

        Friend Overrides Function PointAt(t As Double) As XYZ
            Dim s As Double
            Dim i = Segment(t, s)
            Dim h = _parameters(i + 1) - _parameters(i)
            Return _points(i) * (2 * s ^ 3 - 3 * s ^ 2 + 1) + _tangents(i) * ((s ^ 3 - 2 * s ^ 2 + s) * h) +
                _points(i + 1) * (-2 * s ^ 3 + 3 * s ^ 2) + _tangents(i + 1) * ((s ^ 3 - s ^ 2) * h)
        End Function

        Friend Overrides Function DerivativeAt(t As Double) As XYZ
            Dim s As Double
            Dim i = Segment(t, s)
            Dim h = _parameters(i + 1) - _parameters(i)
            Return (_points(i) * (6 * s ^ 2 - 6 * s) + _points(i + 1) * (-6 * s ^ 2 + 6 * s)) / h +
                _tangents(i) * (3 * s ^ 2 - 4 * s + 1) + _tangents(i + 1) * (3 * s ^ 2 - 2 * s)
        End Function

        ''' <summary>The nearest of dense samples, refined by halving the step.</summary>
        Friend Overrides Function NearestParameter(point As XYZ) As Double
            Dim steps = 64 * (_points.Count - 1)
            Dim best = T0
            For k = 0 To steps
                Dim t = T0 + (T1 - T0) * k / steps
                If point.DistanceTo(PointAt(t)) < point.DistanceTo(PointAt(best)) Then best = t
            Next
            Dim [step] = (T1 - T0) / steps
            While [step] > 0.0000001
                For Each t In New Double() {Math.Max(T0, best - [step]), Math.Min(T1, best + [step])}
                    If point.DistanceTo(PointAt(t)) < point.DistanceTo(PointAt(best)) Then best = t
                Next
                [step] /= 2
            End While
            Return best
        End Function

        Friend Overrides ReadOnly Property ParameterScale As Double
            Get
                Return 1
            End Get
        End Property

        Friend Overrides Function MapBy(transform As Transform) As Curve
            Dim points As New List(Of XYZ)
            Dim tangents As New List(Of XYZ)
            For i = 0 To _points.Count - 1
                points.Add(transform.OfPoint(_points(i)))
                tangents.Add(transform.OfVector(_tangents(i)))
            Next
            ' The new spline is bound over its whole chord length again, so a spline trimmed by
            ' MakeBound loses that trim through Clone or CreateTransformed here. Revit keeps the
            ' bounds of the curve it transforms.
            Return New HermiteSpline(points, tangents)
        End Function

        Public Overrides Function Tessellate() As IList(Of XYZ)
            Dim points As New List(Of XYZ)
            Dim steps = 16 * (_points.Count - 1)
            For k = 0 To steps
                points.Add(PointAt(T0 + (T1 - T0) * k / steps))
            Next
            Return points
        End Function
    End Class

    Partial Public Class IntersectionResult
        Public Property XYZPoint As XYZ
        Public Property UVPoint As UV
        Public Property Parameter As Double
        Public Property Distance As Double
    End Class

    Partial Public Class IntersectionResultArray
        Inherits ObjectArray(Of IntersectionResult)
    End Class

    Partial Public Class CurveArray
        Inherits ObjectArray(Of Curve)

        Public Sub Append(item As Curve)
            Items.Add(item)
        End Sub
    End Class

End Namespace
