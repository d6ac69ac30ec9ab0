' Stand-in for Autodesk.Revit.DB.ElementSet and ElementArray (Revit API, not available here).
Imports RevitStandIn

Namespace Autodesk.Revit.DB

    Partial Public Class ElementSet
        Inherits ObjectArray(Of Element)

        Public Function Insert(element As Element) As Boolean
            If Contains(element) Then Return False
            Items.Add(element)
            Return True
        End Function

        Public Function Contains(element As Element) As Boolean
            Return Items.Exists(Function(e) e.Id = element.Id)
        End Function

        Public Function [Erase](element As Element) As Integer
            Return Items.RemoveAll(Function(e) e.Id = element.Id)
        End Function

        Public Sub Clear()
            Items.Clear()
        End Sub
    End Class

    Partial Public Class ElementArray
        Inherits ObjectArray(Of Element)
    End Class

End Namespace
