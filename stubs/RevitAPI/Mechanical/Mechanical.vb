' Stand-in for Autodesk.Revit.DB.Mechanical (Space, Zone, SpaceSet, Duct, DuctType) and the MEP curve
' classes of Autodesk.Revit.DB they build on: MEPCurve, MEPCurveType, MEPSystem, Connector,
' ConnectorManager, ConnectorSet, ConnectorProfileType, Domain (Revit API, not available here).
' A space names its zone in its "ZoneId" property; a space with none is in its document's default zone
' (the zone whose "IsDefaultZone" is true). An MEP curve has a connector at each end of its location
' curve, shaped as its type's "Shape" property says (else as its class is by default).
Imports Autodesk.Revit.DB.Architecture
Imports Autodesk.Revit.DB.Electrical
Imports Autodesk.Revit.DB.Mechanical
Imports Autodesk.Revit.DB.Plumbing

Namespace Autodesk.Revit.DB.Mechanical

    Partial Public Class Space
        Inherits SpatialElement

        Public ReadOnly Property UnboundedHeight As Double
            Get
                Return Height
            End Get
        End Property

        Public Function IsPointInSpace(point As XYZ) As Boolean
            Return Holds(point)
        End Function

        ''' <summary>The room that holds the space's location point.</summary>
        Public ReadOnly Property Room As Room
            Get
                Dim point = TryCast(Location, LocationPoint)
                If point Is Nothing Then Return Nothing
                Return Document.SpatialElementAt(Of Room)(point.Point)
            End Get
        End Property

        Public ReadOnly Property Zone As Zone
            Get
                Dim named = TryCast(GetElementProperty("ZoneId"), Zone)
                If named IsNot Nothing Then Return named
                For Each e In Document.Elements.Values
                    Dim candidate = TryCast(e, Zone)
                    If candidate IsNot Nothing AndAlso candidate.IsDefaultZone Then Return candidate
                Next
                Return Nothing
            End Get
        End Property
    End Class

    Partial Public Class Zone
        Inherits Element

        Public ReadOnly Property IsDefaultZone As Boolean
            Get
                Return GetProperty("IsDefaultZone") = "true"
            End Get
        End Property

        Public ReadOnly Property Spaces As SpaceSet
            Get
                Dim result As New SpaceSet()
                For Each e In Document.Elements.Values
                    Dim space = TryCast(e, Space)
                    If space IsNot Nothing AndAlso space.Zone Is Me Then result.Insert(space)
                Next
                Return result
            End Get
        End Property

        ''' <summary>Moves the spaces into this zone; the default zone takes spaces only by RemoveSpaces.</summary>
        Public Function AddSpaces(spaces As SpaceSet) As Boolean
            If spaces Is Nothing Then Throw New ArgumentNullException(NameOf(spaces))
            If IsDefaultZone Then Throw New Autodesk.Revit.Exceptions.InvalidOperationException("Spaces cannot be added to the default zone.")
            Document.AssertModifiable()
            For Each space As Space In spaces
                space.SetProperty("ZoneId", Id.ToString())
            Next
            Return True
        End Function

        ''' <summary>Puts the spaces of this zone back into the default zone.</summary>
        Public Function RemoveSpaces(spaces As SpaceSet) As Boolean
            If spaces Is Nothing Then Throw New ArgumentNullException(NameOf(spaces))
            If IsDefaultZone Then Throw New Autodesk.Revit.Exceptions.InvalidOperationException("Spaces cannot be removed from the default zone.")
            Document.AssertModifiable()
            For Each space As Space In spaces
                If space.Zone Is Me Then space.SetProperty("ZoneId", Nothing)
            Next
            Return True
        End Function
    End Class

    Partial Public Class SpaceSet
        Implements IEnumerable

        Private ReadOnly _items As New List(Of Space)

        Public Function Insert(item As Space) As Boolean
            If _items.Exists(Function(s) s.Id = item.Id) Then Return False
            _items.Add(item)
            Return True
        End Function

        Public ReadOnly Property Size As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.GetEnumerator()
        End Function
    End Class

    Partial Public Class Duct
        Inherits MEPCurve

        Friend Overrides ReadOnly Property ConnectorDomain As Domain
            Get
                Return Domain.DomainHvac
            End Get
        End Property
    End Class

    Partial Public Class DuctType
        Inherits MEPCurveType
    End Class

End Namespace

Namespace Autodesk.Revit.DB

    Public Enum ConnectorProfileType
        Invalid = -1
        Round = 0
        Rectangular = 1
        Oval = 2
    End Enum

    Public Enum Domain
        DomainUndefined = 0
        DomainHvac = 1
        DomainElectrical = 2
        DomainPiping = 3
        DomainCableTrayConduit = 4
    End Enum

    Partial Public Class MEPCurveType
        Inherits ElementType
    End Class

    Partial Public Class MEPSystem
        Inherits Element
    End Class

    Partial Public MustInherit Class MEPCurve
        Inherits Element

        Public Property ReferenceLevel As Level
            Get
                Return TryCast(Document.GetElement(LevelId), Level)
            End Get
            Set(value As Level)
                If value Is Nothing Then Throw New ArgumentNullException(NameOf(value))
                Document.AssertModifiable()
                Record.LevelId = value.Id.IntegerValue
            End Set
        End Property

        ''' <summary>The system the curve belongs to (its "SystemId" property).</summary>
        Public ReadOnly Property MEPSystem As MEPSystem
            Get
                Return TryCast(GetElementProperty("SystemId"), MEPSystem)
            End Get
        End Property

        Public ReadOnly Property ConnectorManager As ConnectorManager
            Get
                Return New ConnectorManager(Me)
            End Get
        End Property

        Friend MustOverride ReadOnly Property ConnectorDomain As Domain

        ''' <summary>The profile: the type's "Shape" property, else round (cable trays: rectangular).</summary>
        Friend ReadOnly Property Shape As ConnectorProfileType
            Get
                Dim type = Document.GetElement(GetTypeId())
                Dim text = If(type Is Nothing, Nothing, type.GetProperty("Shape"))
                If text IsNot Nothing Then Return DirectCast([Enum].Parse(GetType(ConnectorProfileType), text), ConnectorProfileType)
                Return If(TypeOf Me Is CableTray, ConnectorProfileType.Rectangular, ConnectorProfileType.Round)
            End Get
        End Property
    End Class

    Partial Public Class ConnectorManager
        Private ReadOnly _owner As MEPCurve

        Friend Sub New(owner As MEPCurve)
            _owner = owner
        End Sub

        Public ReadOnly Property Owner As Element
            Get
                Return _owner
            End Get
        End Property

        ''' <summary>One connector at each end of the owner's location curve.</summary>
        Public ReadOnly Property Connectors As ConnectorSet
            Get
                Dim result As New ConnectorSet()
                Dim location = TryCast(_owner.Location, LocationCurve)
                If location IsNot Nothing Then
                    For index = 0 To 1
                        result.Items.Add(New Connector(Me, index, location.Curve.GetEndPoint(index)))
                    Next
                End If
                Return result
            End Get
        End Property
    End Class

    Partial Public Class ConnectorSet
        Implements IEnumerable

        Friend ReadOnly Items As New List(Of Connector)

        Public ReadOnly Property Size As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.GetEnumerator()
        End Function
    End Class

    Partial Public Class Connector
        Private ReadOnly _manager As ConnectorManager
        Private ReadOnly _id As Integer
        Private ReadOnly _origin As XYZ

        Friend Sub New(manager As ConnectorManager, id As Integer, origin As XYZ)
            _manager = manager
            _id = id
            _origin = origin
        End Sub

        Public ReadOnly Property Id As Integer
            Get
                Return _id
            End Get
        End Property

        Public ReadOnly Property ConnectorManager As ConnectorManager
            Get
                Return _manager
            End Get
        End Property

        Public ReadOnly Property Owner As Element
            Get
                Return _manager.Owner
            End Get
        End Property

        Public ReadOnly Property Origin As XYZ
            Get
                Return _origin
            End Get
        End Property

        Public ReadOnly Property Shape As ConnectorProfileType
            Get
                Return DirectCast(_manager.Owner, MEPCurve).Shape
            End Get
        End Property

        Public ReadOnly Property Domain As Domain
            Get
                Return DirectCast(_manager.Owner, MEPCurve).ConnectorDomain
            End Get
        End Property
    End Class

End Namespace
