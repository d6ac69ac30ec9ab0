' Stand-in for Autodesk.Revit.DB.BoundingBoxXYZ, Outline and View3D's section box (Revit API, not
' available here). A view keeps its section box in its "SectionBoxMin", "SectionBoxMax" and
' "SectionBoxActive" properties.
Imports RevitStandIn
Namespace Autodesk.Revit.DB

    ''' <summary>A box given by Min and Max in model coordinates.</summary>
    Partial Public Class BoundingBoxXYZ
        ''' <summary>
        ''' This stub has no Transform, so Min and Max are model coordinates. In Revit they are
        ''' given in the coordinate system of the box's Transform.
        ''' </summary>
        Public Property Min As XYZ = XYZ.Zero
        Public Property Max As XYZ = XYZ.Zero
        Public Property Enabled As Boolean = True
    End Class

    ''' <summary>An axis-aligned box in model coordinates.</summary>
    Partial Public Class Outline
        Public Property MinimumPoint As XYZ
        Public Property MaximumPoint As XYZ

        Public Sub New(minimumPoint As XYZ, maximumPoint As XYZ)
            Me.MinimumPoint = minimumPoint
            Me.MaximumPoint = maximumPoint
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

    Partial Public Class View3D

        Public Property IsSectionBoxActive As Boolean
            Get
                Return GetProperty("SectionBoxActive") = "true"
            End Get
            Set(value As Boolean)
                Document.AssertModifiable()
                SetProperty("SectionBoxActive", If(value, "true", "false"))
            End Set
        End Property

        ''' <summary>A copy of the section box; one round the whole model where none was set.</summary>
        Public Function GetSectionBox() As BoundingBoxXYZ
            Dim low = GetProperty("SectionBoxMin")
            If low IsNot Nothing Then Return New BoundingBoxXYZ With {.Min = LocationRecord.Parse(low), .Max = LocationRecord.Parse(GetProperty("SectionBoxMax"))}
            Dim model As Outline = Nothing
            For Each e In Document.Elements.Values
                Dim box = ElementGeometry.BoundingBox(e)
                If box Is Nothing Then Continue For
                If model Is Nothing Then model = New Outline(box.Min, box.Max) Else model.AddPoint(box.Min) : model.AddPoint(box.Max)
            Next
            If model Is Nothing Then Return New BoundingBoxXYZ()
            Return New BoundingBoxXYZ With {.Min = model.MinimumPoint, .Max = model.MaximumPoint}
        End Function

        ''' <summary>Keeps the box's corners; its enabled flags are ignored, as Revit does.</summary>
        Public Sub SetSectionBox(boundingBoxXYZ As BoundingBoxXYZ)
            If boundingBoxXYZ Is Nothing Then Throw New Autodesk.Revit.Exceptions.ArgumentNullException("boundingBoxXYZ")
            If New Outline(boundingBoxXYZ.Min, boundingBoxXYZ.Max).IsEmpty Then Throw New Autodesk.Revit.Exceptions.ArgumentException("Bounding box cannot be empty.")
            Document.AssertModifiable()
            SetProperty("SectionBoxMin", LocationRecord.Format(boundingBoxXYZ.Min))
            SetProperty("SectionBoxMax", LocationRecord.Format(boundingBoxXYZ.Max))
        End Sub
    End Class

End Namespace
