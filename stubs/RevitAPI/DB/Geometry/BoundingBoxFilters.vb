' Stand-in for Autodesk.Revit.DB.BoundingBoxIntersectsFilter, BoundingBoxIsInsideFilter and
' BoundingBoxContainsPointFilter (Revit API, not available here): they test the element's bounding
' box against an outline or point, enlarged by Tolerance (shrunk when it is negative); elements
' without a box never pass.
Imports Autodesk.Revit.DB
Imports RevitStandIn

Namespace Autodesk.Revit.DB

    Partial Public Class BoundingBoxIntersectsFilter
        Inherits BoundingBoxFilter

        Private ReadOnly _outline As Outline

        Public Sub New(outline As Outline)
            _outline = Checked(outline)
        End Sub

        Public Property Tolerance As Double

        Friend Overrides Function Passes(box As Outline) As Boolean
            Return _outline.Intersects(box, Tolerance)
        End Function
    End Class

    Partial Public Class BoundingBoxIsInsideFilter
        Inherits BoundingBoxFilter

        Private ReadOnly _outline As Outline

        Public Sub New(outline As Outline)
            _outline = Checked(outline)
        End Sub

        Friend Overrides Function Passes(box As Outline) As Boolean
            Return _outline.ContainsOtherOutline(box, 0)
        End Function
    End Class

    Partial Public Class BoundingBoxContainsPointFilter
        Inherits BoundingBoxFilter

        Private ReadOnly _point As XYZ
        Private ReadOnly _tolerance As Double

        Public Sub New(point As XYZ)
            Me.New(point, 0)
        End Sub

        Public Sub New(point As XYZ, tolerance As Double)
            If point Is Nothing Then Throw New Autodesk.Revit.Exceptions.ArgumentNullException("point")
            _point = point
            _tolerance = tolerance
        End Sub

        Friend Overrides Function Passes(box As Outline) As Boolean
            Return box.Contains(_point, _tolerance)
        End Function
    End Class

End Namespace

Namespace RevitStandIn

    ''' <summary>Part of the stand-in (not a Revit type): what the bounding-box filters share.</summary>
    Public MustInherit Class BoundingBoxFilter
        Inherits ElementFilter

        Friend MustOverride Function Passes(box As Outline) As Boolean

        Public Overrides Function PassesFilter(element As Element) As Boolean
            Dim box = element.BoundingBox(Nothing)
            Return box IsNot Nothing AndAlso Passes(New Outline(box.Min, box.Max))
        End Function

        ''' <summary>A copy of the caller's outline, which must be neither Nothing nor empty.</summary>
        Friend Shared Function Checked(outline As Outline) As Outline
            If outline Is Nothing Then Throw New Autodesk.Revit.Exceptions.ArgumentNullException("outline")
            If outline.IsEmpty Then Throw New Autodesk.Revit.Exceptions.ArgumentException("outline is an empty Outline.")
            Return New Outline(outline.MinimumPoint, outline.MaximumPoint)
        End Function
    End Class

End Namespace
