' Stand-in for the filling of Revit's older boundary arrays (Revit API, not available here):
' BoundarySegmentArray.Append and BoundarySegmentArrayArray.Append.
Namespace Autodesk.Revit.DB

    Partial Public Class BoundarySegmentArray
        Public Sub Append(item As BoundarySegment)
            Items.Add(item)
        End Sub
    End Class

    Partial Public Class BoundarySegmentArrayArray
        Public Sub Append(item As BoundarySegmentArray)
            Items.Add(item)
        End Sub
    End Class

End Namespace
