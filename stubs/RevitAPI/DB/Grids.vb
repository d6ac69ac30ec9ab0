' Stand-in for Autodesk.Revit.DB.Grid (Revit API, not available here): a grid line, its curve the
' element's location curve.
Namespace Autodesk.Revit.DB

    Partial Public Class Grid
        Inherits Element

        Public ReadOnly Property Curve As Curve
            Get
                If Record.Location Is Nothing OrElse Not Record.Location.IsCurve Then Return Nothing
                Return Record.Location.GetCurve()
            End Get
        End Property
    End Class

End Namespace
