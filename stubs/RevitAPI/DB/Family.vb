' Stand-in for Autodesk.Revit.DB.Family, FamilySymbol, FamilyInstance and FamilyUtils (Revit API,
' not available here). A symbol names its family in its "FamilyId" property.
Imports System.Globalization

Namespace Autodesk.Revit.DB

    Public Enum FamilyPlacementType
        OneLevelBased = 0
        OneLevelBasedHosted = 1
        TwoLevelsBased = 2
        ViewBased = 3
        WorkPlaneBased = 4
        CurveBased = 5
        CurveBasedDetail = 6
        CurveDrivenStructural = 7
        Adaptive = 8
        Invalid = 9
    End Enum

    Partial Public Class Family
        Inherits Element

        Public ReadOnly Property FamilyPlacementType As FamilyPlacementType
            Get
                Dim text = GetProperty("FamilyPlacementType")
                If text Is Nothing Then Return FamilyPlacementType.OneLevelBased
                Return DirectCast([Enum].Parse(GetType(FamilyPlacementType), text), FamilyPlacementType)
            End Get
        End Property

        Friend Sub SetPlacementType(value As FamilyPlacementType)
            Document.AssertModifiable()
            SetProperty("FamilyPlacementType", value.ToString())
        End Sub

        Public Function GetFamilySymbolIds() As ISet(Of ElementId)
            Dim ids As New HashSet(Of ElementId)
            Dim idText = Id.IntegerValue.ToString(CultureInfo.InvariantCulture)
            For Each e In Document.Elements.Values
                If TypeOf e Is FamilySymbol AndAlso e.GetProperty("FamilyId") = idText Then ids.Add(e.Id)
            Next
            Return ids
        End Function
    End Class

    Partial Public Class FamilySymbol
        Inherits ElementType

        Public ReadOnly Property Family As Family
            Get
                Return TryCast(GetElementProperty("FamilyId"), Family)
            End Get
        End Property
    End Class

    Partial Public Class FamilyInstance
        Inherits Instance

        Public ReadOnly Property Symbol As FamilySymbol
            Get
                Return TryCast(Document.GetElement(GetTypeId()), FamilySymbol)
            End Get
        End Property

        Public ReadOnly Property Host As Element
            Get
                Return Document.GetElement(New ElementId(Record.HostId))
            End Get
        End Property
    End Class

    Public NotInheritable Class FamilyUtils

        Private Sub New()
        End Sub

        ''' <summary>A family hosted by a wall, floor, ceiling or roof can become face-hosted.</summary>
        Public Shared Function FamilyCanConvertToFaceHostBased(document As Document, familyId As ElementId) As Boolean
            Dim family = TryCast(document.GetElement(familyId), Family)
            Return family IsNot Nothing AndAlso family.FamilyPlacementType = FamilyPlacementType.OneLevelBasedHosted
        End Function

        Public Shared Sub ConvertFamilyToFaceHostBased(document As Document, familyId As ElementId)
            If document Is Nothing OrElse familyId Is Nothing Then Throw New ArgumentNullException()
            If Not FamilyCanConvertToFaceHostBased(document, familyId) Then
                Throw New Autodesk.Revit.Exceptions.ArgumentException("The input familyId cannot be converted to face host based.")
            End If
            DirectCast(document.GetElement(familyId), Family).SetPlacementType(FamilyPlacementType.WorkPlaneBased)
        End Sub
    End Class

End Namespace
