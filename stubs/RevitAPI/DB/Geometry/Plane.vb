' Stand-in for Autodesk.Revit.DB.Plane (Revit API, not available here): an infinite plane given by
' an origin and a unit normal.
Namespace Autodesk.Revit.DB

    Partial Public Class Plane
        Private ReadOnly _origin As XYZ
        Private ReadOnly _normal As XYZ

        Public Sub New(normal As XYZ, origin As XYZ)
            _normal = normal.Normalize()
            _origin = origin
        End Sub

        Public Sub New(xVec As XYZ, yVec As XYZ, origin As XYZ)
            Me.New(xVec.CrossProduct(yVec), origin)
        End Sub

        Public Shared Function CreateByNormalAndOrigin(normal As XYZ, origin As XYZ) As Plane
            Return New Plane(normal, origin)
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
    End Class

End Namespace
