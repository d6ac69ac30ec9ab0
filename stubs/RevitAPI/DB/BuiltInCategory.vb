' Stand-in for Autodesk.Revit.DB.BuiltInCategory (Revit API, not available here): the members the
' code names, with Revit's numeric values.
Namespace Autodesk.Revit.DB
    Public Enum BuiltInCategory
        INVALID = -1
        OST_Walls = -2000011
        OST_Windows = -2000014
        OST_Doors = -2000023
        OST_Floors = -2000032
        OST_GenericModel = -2000151
        OST_Rooms = -2000160
        OST_Levels = -2000240
    End Enum
End Namespace
