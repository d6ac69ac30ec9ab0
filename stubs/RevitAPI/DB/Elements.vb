' Stand-in for element classes of Autodesk.Revit.DB (Revit API, not available here). Class-specific
' state lives in the element record's properties (invariant culture) or its typed lists.
Imports System.Globalization
Imports RevitStandIn

Namespace Autodesk.Revit.DB

    Partial Public Class Level
        Inherits Element

        ''' <summary>Elevation above the project's base point, in feet.</summary>
        Public Property Elevation As Double
            Get
                Return GetDoubleProperty("Elevation", 0)
            End Get
            Set(value As Double)
                Document.AssertModifiable()
                SetDoubleProperty("Elevation", value)
            End Set
        End Property

        ''' <summary>Elevation above the project's survey origin: the stand-in's project base point is that origin.</summary>
        Public ReadOnly Property ProjectElevation As Double
            Get
                Return Elevation
            End Get
        End Property
    End Class

    Partial Public Class HostObject
        Inherits Element
    End Class

    ''' <summary>
    ''' Revit's WallKind also has Stacked and Unknown, which this stub lacks. Basic and Curtain keep
    ''' Revit's numbers.
    ''' </summary>
    Public Enum WallKind
        Basic = 0
        Curtain = 1
    End Enum

    Partial Public Class HostObjAttributes
        Inherits ElementType

        ''' <summary>The layers of the type, or Nothing for a type without layers.</summary>
        Public Function GetCompoundStructure() As CompoundStructure
            If Record.Layers.Count = 0 Then Return Nothing
            Return New CompoundStructure(Record.Layers)
        End Function
    End Class

    Partial Public Class Wall
        Inherits HostObject

        Public Property WallType As WallType
            Get
                Return TryCast(Document.GetElement(GetTypeId()), WallType)
            End Get
            Set(value As WallType)
                ChangeTypeId(value.Id)
            End Set
        End Property

        ''' <summary>The width of the wall's type.</summary>
        Public ReadOnly Property Width As Double
            Get
                Dim type = WallType
                Return If(type Is Nothing, 0, type.Width)
            End Get
        End Property
    End Class

    Partial Public Class WallType
        Inherits HostObjAttributes

        Public ReadOnly Property Kind As WallKind
            Get
                Return GetEnumProperty("Kind", WallKind.Basic)
            End Get
        End Property

        ''' <summary>The type's Width parameter, else the sum of its layers.</summary>
        Public ReadOnly Property Width As Double
            Get
                Dim p = Parameter(BuiltInParameter.WALL_ATTR_WIDTH_PARAM)
                If p IsNot Nothing Then Return p.AsDouble()
                Dim total As Double
                For Each layer In Record.Layers
                    total += layer.Width
                Next
                Return total
            End Get
        End Property
    End Class

    Partial Public Class CeilingAndFloor
        Inherits HostObject
    End Class

    Partial Public Class Floor
        Inherits CeilingAndFloor

        Public Property FloorType As FloorType
            Get
                Return TryCast(Document.GetElement(GetTypeId()), FloorType)
            End Get
            Set(value As FloorType)
                ChangeTypeId(value.Id)
            End Set
        End Property
    End Class

    Partial Public Class FloorType
        Inherits HostObjAttributes

        Public ReadOnly Property IsFoundationSlab As Boolean
            Get
                Return GetProperty("IsFoundationSlab") = "true"
            End Get
        End Property
    End Class

    Partial Public Class Ceiling
        Inherits CeilingAndFloor
    End Class

    Partial Public Class RoofBase
        Inherits HostObject
    End Class

    Partial Public Class FaceWall
        Inherits HostObject
    End Class

    ''' <summary>
    ''' Only three of Revit's members are declared, with Revit's numbers. Revit's others, such as
    ''' None, Substrate, Insulation and Membrane, are missing here.
    ''' </summary>
    Public Enum MaterialFunctionAssignment
        [Structure] = 1
        Finish1 = 4
        Finish2 = 5
    End Enum

    ''' <summary>The layers of a host object type, exterior first.</summary>
    Public Class CompoundStructure
        Private ReadOnly _layers As List(Of LayerRecord)

        Friend Sub New(layers As List(Of LayerRecord))
            _layers = layers
        End Sub

        Public Function GetLayers() As IList(Of CompoundStructureLayer)
            Dim result As New List(Of CompoundStructureLayer)
            For i = 0 To _layers.Count - 1
                result.Add(New CompoundStructureLayer(i, _layers(i)))
            Next
            Return result
        End Function

        Public Function IsCoreLayer(layerIndex As Integer) As Boolean
            If layerIndex < 0 OrElse layerIndex >= _layers.Count Then Throw New Autodesk.Revit.Exceptions.ArgumentOutOfRangeException("layerIndex")
            Return _layers(layerIndex).Core
        End Function

        Public Function GetWidth() As Double
            Dim total As Double
            For Each layer In _layers
                total += layer.Width
            Next
            Return total
        End Function
    End Class

    Public Class CompoundStructureLayer
        Private ReadOnly _index As Integer
        Private ReadOnly _record As LayerRecord

        Friend Sub New(index As Integer, record As LayerRecord)
            _index = index
            _record = record
        End Sub

        Public ReadOnly Property LayerId As Integer
            Get
                Return _index
            End Get
        End Property

        Public ReadOnly Property Width As Double
            Get
                Return _record.Width
            End Get
        End Property

        Public ReadOnly Property MaterialId As ElementId
            Get
                Return New ElementId(_record.MaterialId)
            End Get
        End Property

        Public ReadOnly Property [Function] As MaterialFunctionAssignment
            Get
                Return _record.Function
            End Get
        End Property
    End Class

    Partial Public Class Material
        Inherits Element
    End Class

    Partial Public Class Phase
        Inherits Element
    End Class

    Partial Public Class ProjectInfo
        Inherits Element
    End Class

    Partial Public Class GroupType
        Inherits ElementType
    End Class

    ''' <summary>A group's members name the group in their "GroupId" property.</summary>
    Partial Public Class Group
        Inherits Element
    End Class

    ''' <summary>The part type of an MEP family (its FAMILY_CONTENT_PART_TYPE value).</summary>
    Public Enum PartType
        ''' <summary>
        ''' Only Undefined is declared here, while Revit's PartType has many more members.
        ''' </summary>
        Undefined = -1
    End Enum

    Partial Public Class Part
        Inherits Element
    End Class

    Partial Public Class GraphicsStyle
        Inherits Element

        ''' <summary>The line style's category: a category named after the style.</summary>
        Public ReadOnly Property GraphicsStyleCategory As Category
            Get
                Return Document.Settings.Categories.Item(Name)
            End Get
        End Property
    End Class

    ''' <summary>A model or detail line element; its line style is named in its "LineStyleId" property.</summary>
    Partial Public Class CurveElement
        Inherits Element

        Public Property LineStyle As Element
            Get
                Return GetElementProperty("LineStyleId")
            End Get
            Set(value As Element)
                ' Any element is accepted as the style here, whereas Revit throws
                ' ArgumentException for a style that is not valid for the curve.
                Document.AssertModifiable()
                SetProperty("LineStyleId", value.Id.ToString())
            End Set
        End Property
    End Class

    Partial Public Class ModelCurve
        Inherits CurveElement
    End Class

    Partial Public Class ModelLine
        Inherits ModelCurve
    End Class

    Partial Public Class DetailCurve
        Inherits CurveElement
    End Class

    Partial Public Class DetailLine
        Inherits DetailCurve
    End Class

    Partial Public Class TextElement
        Inherits Element

        Public Property Text As String
            Get
                Return If(GetProperty("Text"), "")
            End Get
            Set(value As String)
                Document.AssertModifiable()
                SetProperty("Text", If(value, ""))
            End Set
        End Property
    End Class

    Partial Public Class TextNote
        Inherits TextElement
    End Class

    Partial Public Class ReferencePlane
        Inherits Element
    End Class

    Partial Public Class Opening
        Inherits Element

        Public ReadOnly Property Host As Element
            Get
                Return Document.GetElement(New ElementId(Record.HostId))
            End Get
        End Property
    End Class

    Partial Public Class DividedSurface
        Inherits Element

        Public ReadOnly Property Host As Element
            Get
                Return Document.GetElement(New ElementId(Record.HostId))
            End Get
        End Property
    End Class

    Partial Public Class AreaScheme
        Inherits Element

        Public ReadOnly Property IsGrossBuildingArea As Boolean
            Get
                Return GetProperty("IsGrossBuildingArea") = "true"
            End Get
        End Property
    End Class

    ''' <summary>The view types the code names, and those the sample models' views have.</summary>
    Public Enum ViewType
        Undefined = 0
        FloorPlan = 1
        AreaPlan = 116
        ThreeD = 4
        Legend = 11
    End Enum

    ''' <summary>A view; the elements hidden in it are listed in its "Hidden" property (ids, comma separated).</summary>
    Partial Public Class View
        Inherits Element

        Public ReadOnly Property ViewType As ViewType
            Get
                Return GetEnumProperty("ViewType", ViewType.Undefined)
            End Get
        End Property

        Friend Function HiddenIds() As HashSet(Of Integer)
            Dim ids As New HashSet(Of Integer)
            Dim text = GetProperty("Hidden")
            If String.IsNullOrEmpty(text) Then Return ids
            For Each part In text.Split(","c)
                ids.Add(Integer.Parse(part, CultureInfo.InvariantCulture))
            Next
            Return ids
        End Function

        Private Sub StoreHidden(ids As HashSet(Of Integer))
            Dim sorted As New List(Of Integer)(ids)
            sorted.Sort()
            SetProperty("Hidden", If(sorted.Count = 0, Nothing, String.Join(",", sorted)))
        End Sub

        Public Sub HideElements(elementIdSet As ICollection(Of ElementId))
            Document.AssertModifiable()
            Dim ids = HiddenIds()
            For Each hideId In elementIdSet
                Dim e = Document.GetElement(hideId)
                If e Is Nothing OrElse Not e.CanBeHidden(Me) Then Throw New Autodesk.Revit.Exceptions.ArgumentException("One of the elements cannot be hidden in the view.")
                ids.Add(hideId.IntegerValue)
            Next
            StoreHidden(ids)
        End Sub

        Public Sub UnhideElements(elementIdSet As ICollection(Of ElementId))
            Document.AssertModifiable()
            Dim ids = HiddenIds()
            For Each showId In elementIdSet
                ids.Remove(showId.IntegerValue)
            Next
            StoreHidden(ids)
        End Sub
    End Class

    Partial Public Class View3D
        Inherits View
    End Class

    Partial Public Class ViewPlan
        Inherits View

        Public ReadOnly Property AreaScheme As AreaScheme
            Get
                Return TryCast(GetElementProperty("AreaSchemeId"), AreaScheme)
            End Get
        End Property
    End Class

    Partial Public Class ViewSchedule
        Inherits View
    End Class

End Namespace
