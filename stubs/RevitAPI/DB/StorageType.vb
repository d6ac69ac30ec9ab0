' Stand-in for Autodesk.Revit.DB.StorageType (Revit API, not available here).
Namespace Autodesk.Revit.DB
    Public Enum StorageType
        None = 0
        [Integer] = 1
        [Double] = 2
        [String] = 3
        ElementId = 4
    End Enum
End Namespace
