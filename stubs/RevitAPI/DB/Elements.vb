' Stand-in for element classes of Autodesk.Revit.DB (Revit API, not available here).
Namespace Autodesk.Revit.DB

    Partial Public Class Level
        Inherits Element
    End Class

    Partial Public Class HostObject
        Inherits Element
    End Class

    Partial Public Class Wall
        Inherits HostObject
    End Class

End Namespace
