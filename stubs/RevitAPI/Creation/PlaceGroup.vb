' Stand-in for Autodesk.Revit.Creation.Document.PlaceGroup (Revit API, not available here): a new
' group of the type at the point. The stand-in keeps no member list with a group type, so the new
' group is the instance alone.
Imports Autodesk.Revit.DB
Imports RevitStandIn

Namespace Autodesk.Revit.Creation

    Partial Public Class Document

        Public Function PlaceGroup(location As XYZ, groupType As GroupType) As Group
            If location Is Nothing OrElse groupType Is Nothing Then Throw New ArgumentNullException(NameOf(location))
            Dim group = _document.CreateElement("Group", BuiltInCategory.OST_IOSModelGroups, groupType.Name)
            group.Record.TypeId = groupType.Id.IntegerValue
            group.Record.Location = New LocationRecord With {.Point = LocationRecord.Format(location)}
            Return DirectCast(group, Group)
        End Function
    End Class

End Namespace
