' Stand-in for Autodesk.Revit.DB.BoundingBoxIntersectsFilter, BoundingBoxIsInsideFilter and
' BoundingBoxContainsPointFilter (Revit API, not available here): they test the element's bounding
' box against an outline or point, enlarged by Tolerance (shrunk when it is negative); elements
' without a box never pass, inverted or not.
Namespace Autodesk.Revit.DB

    Partial Public Class BoundingBoxIntersectsFilter
        Inherits ElementQuickFilter

        Private ReadOnly _outline As Outline
        Private ReadOnly _inverted As Boolean

        Public Sub New(outline As Outline)
            Me.New(outline, 0, False)
        End Sub

        Public Sub New(outline As Outline, inverted As Boolean)
            Me.New(outline, 0, inverted)
        End Sub

        Public Sub New(outline As Outline, tolerance As Double)
            Me.New(outline, tolerance, False)
        End Sub

        Public Sub New(outline As Outline, tolerance As Double, inverted As Boolean)
            If outline Is Nothing Then Throw New Autodesk.Revit.Exceptions.ArgumentNullException("outline")
            If outline.IsEmpty Then Throw New Autodesk.Revit.Exceptions.ArgumentException("outline is an empty Outline.")
            _outline = New Outline(outline)
            Me.Tolerance = tolerance
            _inverted = inverted
        End Sub

        Public Property Tolerance As Double

        Public ReadOnly Property Inverted As Boolean
            Get
                Return _inverted
            End Get
        End Property

        Public Function GetBoundingBox() As Outline
            Return New Outline(_outline)
        End Function

        Public Overrides Function PassesFilter(element As Element) As Boolean
            Dim box = element.BoundingBox(Nothing)
            If box Is Nothing Then Return False
            Return _outline.Intersects(New Outline(box.Min, box.Max), Tolerance) <> _inverted
        End Function
    End Class

    Partial Public Class BoundingBoxIsInsideFilter
        Inherits ElementQuickFilter

        Private ReadOnly _outline As Outline
        Private ReadOnly _inverted As Boolean

        Public Sub New(outline As Outline)
            Me.New(outline, 0, False)
        End Sub

        Public Sub New(outline As Outline, inverted As Boolean)
            Me.New(outline, 0, inverted)
        End Sub

        Public Sub New(outline As Outline, tolerance As Double)
            Me.New(outline, tolerance, False)
        End Sub

        Public Sub New(outline As Outline, tolerance As Double, inverted As Boolean)
            If outline Is Nothing Then Throw New Autodesk.Revit.Exceptions.ArgumentNullException("outline")
            If outline.IsEmpty Then Throw New Autodesk.Revit.Exceptions.ArgumentException("outline is an empty Outline.")
            _outline = New Outline(outline)
            Me.Tolerance = tolerance
            _inverted = inverted
        End Sub

        Public Property Tolerance As Double

        Public ReadOnly Property Inverted As Boolean
            Get
                Return _inverted
            End Get
        End Property

        Public Function GetBoundingBox() As Outline
            Return New Outline(_outline)
        End Function

        Public Overrides Function PassesFilter(element As Element) As Boolean
            Dim box = element.BoundingBox(Nothing)
            If box Is Nothing Then Return False
            Return _outline.ContainsOtherOutline(New Outline(box.Min, box.Max), Tolerance) <> _inverted
        End Function
    End Class

    Partial Public Class BoundingBoxContainsPointFilter
        Inherits ElementQuickFilter

        Private ReadOnly _point As XYZ
        Private ReadOnly _inverted As Boolean

        Public Sub New(point As XYZ)
            Me.New(point, 0, False)
        End Sub

        Public Sub New(point As XYZ, inverted As Boolean)
            Me.New(point, 0, inverted)
        End Sub

        Public Sub New(point As XYZ, tolerance As Double)
            Me.New(point, tolerance, False)
        End Sub

        Public Sub New(point As XYZ, tolerance As Double, inverted As Boolean)
            If point Is Nothing Then Throw New Autodesk.Revit.Exceptions.ArgumentNullException("point")
            _point = point
            Me.Tolerance = tolerance
            _inverted = inverted
        End Sub

        Public Property Tolerance As Double

        Public ReadOnly Property Inverted As Boolean
            Get
                Return _inverted
            End Get
        End Property

        Public Function GetPoint() As XYZ
            Return _point
        End Function

        Public Overrides Function PassesFilter(element As Element) As Boolean
            Dim box = element.BoundingBox(Nothing)
            If box Is Nothing Then Return False
            Return New Outline(box.Min, box.Max).Contains(_point, Tolerance) <> _inverted
        End Function
    End Class

End Namespace
