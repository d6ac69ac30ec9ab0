' Stand-in for Autodesk.Revit.DB.Plane (Revit API, not available here): an infinite plane with an
' origin and an orthonormal basis.
Namespace Autodesk.Revit.DB

    Partial Public Class Plane
        Private _origin As XYZ
        Private _xVec As XYZ
        Private _yVec As XYZ
        Private _normal As XYZ

        Public Sub New()
            Me.New(XYZ.BasisX, XYZ.BasisY, XYZ.Zero)
        End Sub

        Public Sub New(normal As XYZ, origin As XYZ)
            _normal = normal.Normalize()
            _origin = origin
            ' Any unit vector perpendicular to the normal serves as the X direction.
            Dim helper = If(Math.Abs(_normal.Z) < 0.9, XYZ.BasisZ, XYZ.BasisX)
            _xVec = helper.CrossProduct(_normal).Normalize()
            _yVec = _normal.CrossProduct(_xVec)
        End Sub

        Public Sub New(xVec As XYZ, yVec As XYZ, origin As XYZ)
            _origin = origin
            _xVec = xVec.Normalize()
            _normal = xVec.CrossProduct(yVec).Normalize()
            _yVec = _normal.CrossProduct(_xVec)
        End Sub

        Public Shared Function CreateByNormalAndOrigin(normal As XYZ, origin As XYZ) As Plane
            Return New Plane(normal, origin)
        End Function

        Public Shared Function CreateByOriginAndBasis(origin As XYZ, basisX As XYZ, basisY As XYZ) As Plane
            Return New Plane(basisX, basisY, origin)
        End Function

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

        Public ReadOnly Property XVec As XYZ
            Get
                Return _xVec
            End Get
        End Property

        Public ReadOnly Property YVec As XYZ
            Get
                Return _yVec
            End Get
        End Property

        ''' <summary>The point's coordinates in the plane's basis and its distance from the plane.</summary>
        Public Sub Project(point As XYZ, <Runtime.InteropServices.Out> ByRef uv As UV, <Runtime.InteropServices.Out> ByRef distance As Double)
            Dim d = point - _origin
            uv = New UV(d.DotProduct(_xVec), d.DotProduct(_yVec))
            distance = Math.Abs(d.DotProduct(_normal))
        End Sub
    End Class

End Namespace
