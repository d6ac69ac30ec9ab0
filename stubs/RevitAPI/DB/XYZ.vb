' Stand-in for Autodesk.Revit.DB.XYZ (Revit API, not available here): a 3D point or vector.
Imports System.Globalization

Namespace Autodesk.Revit.DB

    Partial Public Class XYZ
        Private ReadOnly _x As Double
        Private ReadOnly _y As Double
        Private ReadOnly _z As Double

        Public Sub New()
        End Sub

        Public Sub New(x As Double, y As Double, z As Double)
            _x = x
            _y = y
            _z = z
        End Sub

        Public ReadOnly Property X As Double
            Get
                Return _x
            End Get
        End Property

        Public ReadOnly Property Y As Double
            Get
                Return _y
            End Get
        End Property

        Public ReadOnly Property Z As Double
            Get
                Return _z
            End Get
        End Property

        Public Shared ReadOnly Property Zero As XYZ
            Get
                Return New XYZ(0, 0, 0)
            End Get
        End Property

        Public Shared ReadOnly Property BasisX As XYZ
            Get
                Return New XYZ(1, 0, 0)
            End Get
        End Property

        Public Shared ReadOnly Property BasisY As XYZ
            Get
                Return New XYZ(0, 1, 0)
            End Get
        End Property

        Public Shared ReadOnly Property BasisZ As XYZ
            Get
                Return New XYZ(0, 0, 1)
            End Get
        End Property

        Public Function Add(source As XYZ) As XYZ
            Return New XYZ(_x + source._x, _y + source._y, _z + source._z)
        End Function

        Public Function Subtract(source As XYZ) As XYZ
            Return New XYZ(_x - source._x, _y - source._y, _z - source._z)
        End Function

        Public Function Multiply(value As Double) As XYZ
            Return New XYZ(_x * value, _y * value, _z * value)
        End Function

        Public Function Divide(value As Double) As XYZ
            Return New XYZ(_x / value, _y / value, _z / value)
        End Function

        Public Function Negate() As XYZ
            Return New XYZ(-_x, -_y, -_z)
        End Function

        Public Function DotProduct(source As XYZ) As Double
            Return _x * source._x + _y * source._y + _z * source._z
        End Function

        Public Function CrossProduct(source As XYZ) As XYZ
            Return New XYZ(_y * source._z - _z * source._y, _z * source._x - _x * source._z, _x * source._y - _y * source._x)
        End Function

        Public Function GetLength() As Double
            Return Math.Sqrt(DotProduct(Me))
        End Function

        Public Function Normalize() As XYZ
            Dim length = GetLength()
            If length = 0 Then Return New XYZ(0, 0, 0)
            Return Divide(length)
        End Function

        Public Function DistanceTo(source As XYZ) As Double
            Return Subtract(source).GetLength()
        End Function

        Public Function IsZeroLength() As Boolean
            Return GetLength() = 0
        End Function

        ''' <summary>The angle between the two vectors, from 0 to pi.</summary>
        Public Function AngleTo(source As XYZ) As Double
            Return Math.Atan2(CrossProduct(source).GetLength(), DotProduct(source))
        End Function

        ''' <summary>The angle from this vector to right, both projected onto the plane of the normal,
        ''' counterclockwise about the normal, from 0 to 2 pi.</summary>
        Public Function AngleOnPlaneTo(right As XYZ, normal As XYZ) As Double
            Dim n = normal.Normalize()
            Dim a = Subtract(n.Multiply(DotProduct(n)))
            Dim b = right.Subtract(n.Multiply(right.DotProduct(n)))
            Dim angle = Math.Atan2(n.DotProduct(a.CrossProduct(b)), a.DotProduct(b))
            If angle < 0 Then angle += 2 * Math.PI
            Return angle
        End Function

        Public Function IsAlmostEqualTo(source As XYZ) As Boolean
            Return IsAlmostEqualTo(source, 0.000000001)
        End Function

        Public Function IsAlmostEqualTo(source As XYZ, tolerance As Double) As Boolean
            Return Math.Abs(_x - source._x) <= tolerance AndAlso Math.Abs(_y - source._y) <= tolerance AndAlso Math.Abs(_z - source._z) <= tolerance
        End Function

        Public Shared Operator +(a As XYZ, b As XYZ) As XYZ
            Return a.Add(b)
        End Operator

        Public Shared Operator -(a As XYZ, b As XYZ) As XYZ
            Return a.Subtract(b)
        End Operator

        ''' <summary>
        ''' Only vector-times-scalar is defined here, and there is no unary minus; Revit's XYZ also
        ''' has scalar-times-vector (2 * v) and negation (-v), so code using either form does not
        ''' compile against this stub.
        ''' </summary>
        Public Shared Operator *(a As XYZ, value As Double) As XYZ
            Return a.Multiply(value)
        End Operator

        Public Shared Operator /(a As XYZ, value As Double) As XYZ
            Return a.Divide(value)
        End Operator

        Public Overrides Function ToString() As String
            Return String.Format(CultureInfo.InvariantCulture, "({0:0.000000000}, {1:0.000000000}, {2:0.000000000})", _x, _y, _z)
        End Function
    End Class

End Namespace
