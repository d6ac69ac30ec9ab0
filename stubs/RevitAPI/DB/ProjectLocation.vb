' Stand-in for Autodesk.Revit.DB.ProjectLocation and ProjectPosition (Revit API, not available here).
' A ProjectLocation element keeps the shared elevation of the project's origin in its "Elevation"
' property (feet); a model without one has the internal location, at the shared origin.
Imports RevitStandIn

Namespace Autodesk.Revit.DB

    Partial Public Class ProjectLocation
        Inherits Instance

        ''' <summary>The point's position in shared coordinates (the elevation is the part the code reads).</summary>
        Public Function GetProjectPosition(point As XYZ) As ProjectPosition
            If point Is Nothing Then Throw New Autodesk.Revit.Exceptions.ArgumentNullException("point")
            Return SharedPosition(point)
        End Function
    End Class

    Partial Public Class ProjectPosition
        Friend Sub New()
        End Sub

        Public Property Elevation As Double
    End Class

    Partial Public Class Document

        Public ReadOnly Property ActiveProjectLocation As ProjectLocation
            Get
                For Each e In Elements.Values
                    If TypeOf e Is ProjectLocation Then Return DirectCast(e, ProjectLocation)
                Next
                Dim internal As New ProjectLocation()
                internal.Attach(Me, New ElementRecord With {.Id = -1, .Class = "ProjectLocation", .Name = "Internal"})
                Return internal
            End Get
        End Property
    End Class

End Namespace
