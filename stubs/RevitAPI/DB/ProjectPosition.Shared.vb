' Stand-in for the horizontal part of Autodesk.Revit.DB.ProjectPosition (Revit API, not available here):
' the shared east/west and north/south of a point and the angle from project north to true north. The
' ProjectLocation element keeps the shared position of the project's origin in its "EastWest",
' "NorthSouth" and "Elevation" properties (feet) and the angle in "Angle" (radians); a point's shared
' position is the origin's plus the point turned by the angle.
Imports RevitStandIn

Namespace Autodesk.Revit.DB

    Partial Public Class ProjectPosition
        Public Property EastWest As Double
        Public Property NorthSouth As Double
        Public Property Angle As Double
    End Class

    Partial Public Class ProjectLocation
        Private Function SharedPosition(point As XYZ) As ProjectPosition
            Dim angle = GetDoubleProperty("Angle", 0)
            Return New ProjectPosition With {
                .EastWest = GetDoubleProperty("EastWest", 0) + point.X * Math.Cos(angle) - point.Y * Math.Sin(angle),
                .NorthSouth = GetDoubleProperty("NorthSouth", 0) + point.X * Math.Sin(angle) + point.Y * Math.Cos(angle),
                .Elevation = GetDoubleProperty("Elevation", 0) + point.Z,
                .Angle = angle}
        End Function
    End Class

End Namespace
