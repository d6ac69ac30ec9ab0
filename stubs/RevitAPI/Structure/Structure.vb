' Stand-in for Autodesk.Revit.DB.Structure (StructuralType, Rebar) (Revit API, not available here).
Namespace Autodesk.Revit.DB.Structure

    Public Enum StructuralType
        NonStructural = 0
        Beam = 1
    End Enum

    Partial Public Class Rebar
        Inherits Element

        Public Function GetHostId() As ElementId
            Return New ElementId(Record.HostId)
        End Function
    End Class

End Namespace
