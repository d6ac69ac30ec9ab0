' Stand-in for Autodesk.Revit.Creation.Application, the creators of non-element objects (Revit API,
' not available here).
Imports Autodesk.Revit.DB

Namespace Autodesk.Revit.Creation

    Partial Public Class Application

        Public Function NewPlane(normal As XYZ, origin As XYZ) As Plane
            Return New Plane(normal, origin)
        End Function

        Public Function NewGeometryOptions() As Options
            Return New Options()
        End Function

        Public Function NewCategorySet() As CategorySet
            Return New CategorySet()
        End Function
    End Class

End Namespace

Namespace Autodesk.Revit.ApplicationServices

    Partial Public Class Application
        Private _create As Creation.Application

        ''' <summary>The creators of geometry objects and other non-element objects.</summary>
        Public ReadOnly Property Create As Creation.Application
            Get
                If _create Is Nothing Then _create = New Creation.Application()
                Return _create
            End Get
        End Property
    End Class

End Namespace
