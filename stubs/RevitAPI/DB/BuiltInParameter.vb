' Stand-in for Autodesk.Revit.DB.BuiltInParameter (Revit API, not available here): the members the
' code names, with Revit's numeric values.
Namespace Autodesk.Revit.DB
    Public Enum BuiltInParameter
        INVALID = -1
    End Enum
End Namespace
