' Stand-in for Autodesk.Revit.DB.BoundingBoxXYZ and Outline (Revit API, not available here).
Namespace Autodesk.Revit.DB

    ''' <summary>A box given by Min and Max in the coordinates of Transform.</summary>
    Partial Public Class BoundingBoxXYZ
        Public Property Min As XYZ = XYZ.Zero
        Public Property Max As XYZ = XYZ.Zero
        Public Property Enabled As Boolean = True
        Public Property Transform As Transform = Transform.Identity
    End Class

    ''' <summary>An axis-aligned box in model coordinates.</summary>
    Partial Public Class Outline
        Public Property MinimumPoint As XYZ
        Public Property MaximumPoint As XYZ

        Public Sub New(minimumPoint As XYZ, maximumPoint As XYZ)
            Me.MinimumPoint = minimumPoint
            Me.MaximumPoint = maximumPoint
        End Sub

        Public Sub New(outline As Outline)
            Me.New(outline.MinimumPoint, outline.MaximumPoint)
        End Sub

        ''' <summary>Some minimum coordinate is above its maximum.</summary>
        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return MinimumPoint.X > MaximumPoint.X OrElse MinimumPoint.Y > MaximumPoint.Y OrElse MinimumPoint.Z > MaximumPoint.Z
            End Get
        End Property

        Public Sub AddPoint(point As XYZ)
            MinimumPoint = New XYZ(Math.Min(MinimumPoint.X, point.X), Math.Min(MinimumPoint.Y, point.Y), Math.Min(MinimumPoint.Z, point.Z))
            MaximumPoint = New XYZ(Math.Max(MaximumPoint.X, point.X), Math.Max(MaximumPoint.Y, point.Y), Math.Max(MaximumPoint.Z, point.Z))
        End Sub

        Public Function Contains(point As XYZ, tolerance As Double) As Boolean
            Return point.X >= MinimumPoint.X - tolerance AndAlso point.X <= MaximumPoint.X + tolerance AndAlso
                point.Y >= MinimumPoint.Y - tolerance AndAlso point.Y <= MaximumPoint.Y + tolerance AndAlso
                point.Z >= MinimumPoint.Z - tolerance AndAlso point.Z <= MaximumPoint.Z + tolerance
        End Function

        Public Function ContainsOtherOutline(outline As Outline, tolerance As Double) As Boolean
            Return Contains(outline.MinimumPoint, tolerance) AndAlso Contains(outline.MaximumPoint, tolerance)
        End Function

        Public Function Intersects(outline As Outline, tolerance As Double) As Boolean
            Return outline.MinimumPoint.X <= MaximumPoint.X + tolerance AndAlso outline.MaximumPoint.X >= MinimumPoint.X - tolerance AndAlso
                outline.MinimumPoint.Y <= MaximumPoint.Y + tolerance AndAlso outline.MaximumPoint.Y >= MinimumPoint.Y - tolerance AndAlso
                outline.MinimumPoint.Z <= MaximumPoint.Z + tolerance AndAlso outline.MaximumPoint.Z >= MinimumPoint.Z - tolerance
        End Function
    End Class

End Namespace
