' Stand-in for Autodesk.Revit.DB.Structure.RebarShape and Rebar.RebarShapeId (Revit API, not
' available here): a rebar names its shape in its "RebarShapeId" property.
Namespace Autodesk.Revit.DB.Structure

    Partial Public Class RebarShape
        Inherits ElementType
    End Class

    Partial Public Class Rebar

        Public ReadOnly Property RebarShapeId As ElementId
            Get
                Dim shape = GetElementProperty("RebarShapeId")
                Return If(shape Is Nothing, ElementId.InvalidElementId, shape.Id)
            End Get
        End Property
    End Class

End Namespace
