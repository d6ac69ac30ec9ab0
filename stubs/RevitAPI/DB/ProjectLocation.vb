' Stand-in for Autodesk.Revit.DB.ProjectLocation and ProjectPosition (Revit API, not available here).
' A ProjectLocation element keeps where the project's origin lies in shared coordinates in its
' "EastWest", "NorthSouth", "Elevation" (feet) and "Angle" (radians, to true north) properties; a
' model without one has the internal location, at the shared origin.
Imports RevitStandIn

Namespace Autodesk.Revit.DB

    Partial Public Class ProjectLocation
        Inherits Instance

        ''' <summary>The shared coordinates of the point: turned by the angle, then moved by the offsets.</summary>
        Public Function GetProjectPosition(point As XYZ) As ProjectPosition
            If point Is Nothing Then Throw New Autodesk.Revit.Exceptions.ArgumentNullException("point")
            Dim angle = GetDoubleProperty("Angle", 0)
            Dim east = point.X * Math.Cos(angle) - point.Y * Math.Sin(angle)
            Dim north = point.X * Math.Sin(angle) + point.Y * Math.Cos(angle)
            Return New ProjectPosition(GetDoubleProperty("EastWest", 0) + east, GetDoubleProperty("NorthSouth", 0) + north,
                                       GetDoubleProperty("Elevation", 0) + point.Z, angle)
        End Function
    End Class

    Partial Public Class ProjectPosition
        Public Sub New(eastWest As Double, northSouth As Double, elevation As Double, angle As Double)
            Me.EastWest = eastWest
            Me.NorthSouth = northSouth
            Me.Elevation = elevation
            Me.Angle = angle
        End Sub

        Public Property EastWest As Double
        Public Property NorthSouth As Double
        Public Property Elevation As Double
        Public Property Angle As Double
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
