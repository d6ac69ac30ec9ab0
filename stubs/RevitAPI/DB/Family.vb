' Stand-in for Autodesk.Revit.DB.Family, FamilySymbol, FamilyInstance and FamilyUtils (Revit API,
' not available here). A symbol names its family in its "FamilyId" property.
Imports System.Globalization
Imports RevitStandIn

Namespace Autodesk.Revit.DB

    ''' <summary>
    ''' Only three of Revit's placement types are defined in this stub; a Revit family can also
    ''' report others, such as TwoLevelsBased, CurveBased or Adaptive.
    ''' </summary>
    Public Enum FamilyPlacementType
        OneLevelBased = 0
        OneLevelBasedHosted = 1
        WorkPlaneBased = 4
    End Enum

    Partial Public Class Family
        Inherits Element

        Public ReadOnly Property FamilyPlacementType As FamilyPlacementType
            Get
                Return GetEnumProperty("FamilyPlacementType", FamilyPlacementType.OneLevelBased)
            End Get
        End Property

        Friend Sub SetPlacementType(value As FamilyPlacementType)
            Document.AssertModifiable()
            SetProperty("FamilyPlacementType", value.ToString())
        End Sub

        ''' <summary>The category of the family's instances (a family itself has no category).</summary>
        Public ReadOnly Property FamilyCategory As Category
            Get
                If Record.Category = BuiltInCategory.INVALID Then Return Nothing
                Return Document.Settings.Categories.Item(Record.Category)
            End Get
        End Property

        Public ReadOnly Property Symbols As FamilySymbolSet
            Get
                Dim result As New FamilySymbolSet()
                For Each symbolId In GetFamilySymbolIds()
                    result.Items.Add(DirectCast(Document.GetElement(symbolId), FamilySymbol))
                Next
                Return result
            End Get
        End Property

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

        ''' <summary>The instance this nested instance belongs to ("SuperComponentId" property).</summary>
        Public ReadOnly Property SuperComponent As Element
            Get
                Return GetElementProperty("SuperComponentId")
            End Get
        End Property

        ''' <summary>The shared instances nested in this one: those that name it as their super component.</summary>
        Public Function GetSubComponentIds() As ICollection(Of ElementId)
            Dim ids As New List(Of ElementId)
            Dim idText = Id.IntegerValue.ToString(CultureInfo.InvariantCulture)
            For Each e In Document.Elements.Values
                If e.GetProperty("SuperComponentId") = idText Then ids.Add(e.Id)
            Next
            Return ids
        End Function
    End Class

    Partial Public Class AnnotationSymbol
        Inherits FamilyInstance
    End Class

    Public Enum FamilyHostingBehavior
        None = 0
        Wall = 1
        Floor = 2
        Ceiling = 3
        Roof = 4
        Face = 5
    End Enum

    Partial Public Class FamilySymbolSet
        Inherits ObjectArray(Of FamilySymbol)
    End Class

    ''' <summary>The parameters of a family document (Document.EditFamily).</summary>
    Partial Public Class FamilyManager
        Private ReadOnly _family As RevitStandIn.ElementRecord

        Friend Sub New(family As RevitStandIn.ElementRecord)
            _family = family
        End Sub

        Public ReadOnly Property Parameters As FamilyParameterSet
            Get
                Dim result As New FamilyParameterSet()
                For Each p In _family.FamilyParameters
                    result.Items.Add(New FamilyParameter(p))
                Next
                Return result
            End Get
        End Property

        Public ReadOnly Property Parameter(parameterId As BuiltInParameter) As FamilyParameter
            Get
                Dim found = _family.FamilyParameters.Find(Function(p) p.BuiltIn = parameterId)
                Return If(found Is Nothing, Nothing, New FamilyParameter(found))
            End Get
        End Property
    End Class

    Partial Public Class FamilyParameter
        Friend ReadOnly Record As RevitStandIn.ParameterRecord

        Friend Sub New(record As RevitStandIn.ParameterRecord)
            Me.Record = record
        End Sub

        Public ReadOnly Property Definition As Definition
            Get
                Return New InternalDefinition(Record)
            End Get
        End Property
    End Class

    Partial Public Class FamilyParameterSet
        Inherits ObjectArray(Of FamilyParameter)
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
            ' This stub throws System.ArgumentNullException, while Revit throws its own
            ' Autodesk.Revit.Exceptions.ArgumentNullException, so a handler for the Revit type
            ' does not catch it here.
            If document Is Nothing OrElse familyId Is Nothing Then Throw New ArgumentNullException()
            If Not FamilyCanConvertToFaceHostBased(document, familyId) Then
                Throw New Autodesk.Revit.Exceptions.ArgumentException("The input familyId cannot be converted to face host based.")
            End If
            DirectCast(document.GetElement(familyId), Family).SetPlacementType(FamilyPlacementType.WorkPlaneBased)
        End Sub
    End Class

End Namespace
