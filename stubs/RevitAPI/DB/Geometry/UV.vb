' Stand-in for Autodesk.Revit.DB.UV and BoundingBoxUV (Revit API, not available here): a 2D point
' or vector in the parameter space of a face, and a box of them.
Namespace Autodesk.Revit.DB

    Partial Public Class UV
        Private ReadOnly _u As Double
        Private ReadOnly _v As Double

        Public Sub New()
        End Sub

        Public Sub New(u As Double, v As Double)
            _u = u
            _v = v
        End Sub

        Public ReadOnly Property U As Double
            Get
                Return _u
            End Get
        End Property

        Public ReadOnly Property V As Double
            Get
                Return _v
            End Get
        End Property

        Public Shared ReadOnly Property Zero As UV
            Get
                Return New UV(0, 0)
            End Get
        End Property

        Public Shared Operator +(a As UV, b As UV) As UV
            Return New UV(a._u + b._u, a._v + b._v)
        End Operator

        Public Shared Operator /(a As UV, value As Double) As UV
            Return New UV(a._u / value, a._v / value)
        End Operator

        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "({0:0.000000000}, {1:0.000000000})", _u, _v)
        End Function
    End Class

    Partial Public Class BoundingBoxUV
        Public Property Min As UV = UV.Zero
        Public Property Max As UV = UV.Zero
    End Class

End Namespace
