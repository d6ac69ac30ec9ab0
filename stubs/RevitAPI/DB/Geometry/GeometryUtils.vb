' Stand-in for Autodesk.Revit.DB.ElementTransformUtils, HostObjectUtils and ShellLayerType (Revit
' API, not available here). Moving, rotating or copying an element takes the elements it hosts along.
Imports RevitStandIn

Namespace Autodesk.Revit.DB

    Public NotInheritable Class ElementTransformUtils

        Private Sub New()
        End Sub

        Public Shared Sub MoveElement(document As Document, elementToMove As ElementId, translation As XYZ)
            ElementGeometry.MoveElement(Existing(document, elementToMove), translation)
        End Sub

        Public Shared Sub RotateElement(document As Document, elementToRotate As ElementId, axis As Line, angle As Double)
            ElementGeometry.RotateElement(Existing(document, elementToRotate), axis, angle)
        End Sub

        ''' <summary>Copies the element and what it hosts, moved by translation; returns the new ids.</summary>
        Public Shared Function CopyElement(document As Document, elementToCopy As ElementId, translation As XYZ) As ICollection(Of ElementId)
            document.AssertModifiable()
            Dim copied As New List(Of ElementId)
            Dim copy = CopyWithHosted(document, Existing(document, elementToCopy), Nothing, copied)
            ElementGeometry.MoveElement(copy, translation)
            Return copied
        End Function

        Public Shared Function CopyElements(document As Document, elementsToCopy As ICollection(Of ElementId), translation As XYZ) As ICollection(Of ElementId)
            ' An element hosted by another of the set comes along with its host.
            Dim ids As New HashSet(Of Integer)(elementsToCopy.Select(Function(i) i.IntegerValue))
            Dim copied As New List(Of ElementId)
            For Each id In elementsToCopy
                If Not ids.Contains(Existing(document, id).Record.HostId) Then copied.AddRange(CopyElement(document, id, translation))
            Next
            Return copied
        End Function

        Private Shared Function CopyWithHosted(document As Document, element As Element, newHost As Element, copied As List(Of ElementId)) As Element
            Dim record = element.Record.Clone()
            record.Id = document.NextElementId()
            record.UniqueId = Nothing
            If newHost IsNot Nothing Then record.HostId = newHost.Id.IntegerValue
            Dim copy = document.AddElement(record)
            copied.Add(copy.Id)
            For Each hosted In New List(Of Element)(document.Elements.Values)
                If hosted.Record.HostId = element.Id.IntegerValue Then CopyWithHosted(document, hosted, copy, copied)
            Next
            Return copy
        End Function

        ''' <summary>
        ''' A Nothing document fails here with a NullReferenceException, where Revit's utilities
        ''' throw ArgumentNullException for a null argument.
        ''' </summary>
        Private Shared Function Existing(document As Document, id As ElementId) As Element
            Dim element = document.GetElement(id)
            If element Is Nothing Then Throw New Autodesk.Revit.Exceptions.ArgumentException("The element does not exist in the document.")
            Return element
        End Function
    End Class

    Public Enum ShellLayerType
        Interior = 0
        Exterior = 1
    End Enum

    ''' <summary>References to a wall's side faces: along its Orientation (exterior) or against it (interior).</summary>
    Public NotInheritable Class HostObjectUtils

        Private Sub New()
        End Sub

        Public Shared Function GetSideFaces(hostObject As HostObject, shellLayerType As ShellLayerType) As IList(Of Reference)
            Dim wall = TryCast(hostObject, Wall)
            If wall Is Nothing OrElse wall.Orientation Is Nothing Then Return New List(Of Reference)
            Dim outward = If(shellLayerType = ShellLayerType.Exterior, wall.Orientation, wall.Orientation.Negate())
            Dim found As New List(Of Reference)
            For Each solid In ElementGeometry.Solids(ElementGeometry.Build(hostObject, New Options With {.ComputeReferences = True}))
                For Each face As Face In solid.Faces
                    Dim planar = TryCast(face, PlanarFace)
                    ' Only planar faces pass this test, so curved side faces, which Revit returns
                    ' for a wall on an arc, are never found here.
                    If planar IsNot Nothing AndAlso planar.Normal.DotProduct(outward) > 1 - 0.000001 Then found.Add(face.Reference)
                Next
            Next
            Return found
        End Function

        ''' <summary>References to the faces of a floor or roof that are turned up.</summary>
        Public Shared Function GetTopFaces(hostObject As HostObject) As IList(Of Reference)
            Dim found As New List(Of Reference)
            For Each solid In ElementGeometry.Solids(ElementGeometry.Build(hostObject, New Options With {.ComputeReferences = True}))
                For Each face As Face In solid.Faces
                    Dim planar = TryCast(face, PlanarFace)
                    If planar IsNot Nothing AndAlso planar.Normal.Z > 0.000001 Then found.Add(face.Reference)
                Next
            Next
            Return found
        End Function
    End Class

End Namespace
