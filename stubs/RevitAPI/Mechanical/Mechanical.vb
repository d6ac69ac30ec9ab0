' Stand-in for Autodesk.Revit.DB.Mechanical (Space, Zone, SpaceSet, Duct, DuctType) and the MEP curve
' classes of Autodesk.Revit.DB they build on: MEPCurve, MEPCurveType, Connector,
' ConnectorManager, ConnectorSet, ConnectorProfileType, ConnectorType, Domain, MEPModel, and
' MechanicalUtils.BreakCurve (Revit API, not available here).
' A space names its zone in its "ZoneId" property; a space with none is in its document's default zone
' (the zone whose "IsDefaultZone" is true). An MEP curve has a connector at each end of its location
' curve, shaped as its type's "Shape" property says (else as its class is by default); a family
' instance has the connectors its <Connector> records list. A record also keeps what the connector
' is joined to.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Xml.Serialization
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Architecture
Imports Autodesk.Revit.DB.Electrical
Imports Autodesk.Revit.DB.Mechanical
Imports Autodesk.Revit.DB.Plumbing
Imports RevitStandIn

Namespace Autodesk.Revit.DB.Mechanical

    Partial Public Class Space
        Inherits SpatialElement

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
        Inherits ObjectArray(Of Space)

        Public Function Insert(item As Space) As Boolean
            If Items.Exists(Function(s) s.Id = item.Id) Then Return False
            Items.Add(item)
            Return True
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

    Public NotInheritable Class MechanicalUtils
        Private Sub New()
        End Sub

        ''' <summary>Splits the duct at the point; the new duct runs from the point to the old end.</summary>
        Public Shared Function BreakCurve(document As Document, ductId As ElementId, ptBreak As XYZ) As ElementId
            Dim duct = TryCast(document.GetElement(ductId), Duct)
            If duct Is Nothing Then Throw New Autodesk.Revit.Exceptions.ArgumentException("The element is not a duct.")
            Return duct.BreakAt(ptBreak)
        End Function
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
        DomainPiping = 3
        DomainCableTrayConduit = 4
    End Enum

    Public Enum ConnectorType
        [End] = 1
    End Enum

    Partial Public Class MEPCurveType
        Inherits ElementType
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
                Dim byClass = If(TypeOf Me Is CableTray, ConnectorProfileType.Rectangular, ConnectorProfileType.Round)
                Return If(type Is Nothing, byClass, type.GetEnumProperty("Shape", byClass))
            End Get
        End Property

        ''' <summary>Splits a straight curve at the point: this part keeps its start; a copy of it runs from
        ''' the point to the old end and takes over what that end was joined to.</summary>
        Friend Function BreakAt(point As XYZ) As ElementId
            Document.AssertModifiable()
            Dim line = TryCast(DirectCast(Location, LocationCurve).Curve, Line)
            If line Is Nothing OrElse point Is Nothing OrElse line.Distance(point) > Curve.Tolerance Then
                Throw New Autodesk.Revit.Exceptions.ArgumentException("The break point is not on the curve.")
            End If
            Dim first = line.GetEndPoint(0)
            Dim last = line.GetEndPoint(1)
            If point.DistanceTo(first) <= Curve.Tolerance OrElse point.DistanceTo(last) <= Curve.Tolerance Then
                Throw New Autodesk.Revit.Exceptions.ArgumentException("The break point is at an end of the curve.")
            End If
            Dim copy = Record.Clone()
            copy.Id = Document.NextElementId()
            copy.UniqueId = Nothing
            copy.Connectors.RemoveAll(Function(c) c.Index = 0)
            copy.Location.SetCurve(Line.CreateBound(point, last))
            Record.Connectors.RemoveAll(Function(c) c.Index = 1)
            Record.Location.SetCurve(Line.CreateBound(first, point))
            Dim part = Document.AddElement(copy)
            Dim far = copy.Connectors.Find(Function(c) c.Index = 1)
            If far IsNot Nothing Then
                Dim partner = ConnectorRecord.Target(Document, far.ConnectedTo)
                If partner IsNot Nothing Then partner.ConnectedTo = ConnectorRecord.Name(part.Id, 1)
            End If
            Return part.Id
        End Function
    End Class

    Partial Public Class FamilyInstance
        ''' <summary>The MEP side of an instance that has connectors; Nothing for others.</summary>
        Public ReadOnly Property MEPModel As MEPModel
            Get
                If Record.Connectors.Count = 0 Then Return Nothing
                Return New MEPModel(Me)
            End Get
        End Property
    End Class

    Partial Public Class MEPModel
        Private ReadOnly _owner As FamilyInstance

        Friend Sub New(owner As FamilyInstance)
            _owner = owner
        End Sub

        Public ReadOnly Property ConnectorManager As ConnectorManager
            Get
                Return New ConnectorManager(_owner)
            End Get
        End Property
    End Class

    Partial Public Class ConnectorManager
        Private ReadOnly _owner As Element

        Friend Sub New(owner As Element)
            _owner = owner
        End Sub

        Public ReadOnly Property Owner As Element
            Get
                Return _owner
            End Get
        End Property

        ''' <summary>An MEP curve's two end connectors, or an instance's listed ones.</summary>
        Public ReadOnly Property Connectors As ConnectorSet
            Get
                Dim result As New ConnectorSet()
                Dim curve = TryCast(_owner, MEPCurve)
                If curve IsNot Nothing Then
                    Dim location = TryCast(curve.Location, LocationCurve)
                    If location IsNot Nothing Then
                        For index = 0 To 1
                            result.Items.Add(New Connector(Me, index, location.Curve.GetEndPoint(index), curve.Shape, curve.ConnectorDomain))
                        Next
                    End If
                Else
                    For Each record In _owner.Record.Connectors
                        result.Items.Add(New Connector(Me, record.Index, LocationRecord.Parse(record.Origin), record.Shape, record.Domain))
                    Next
                End If
                Return result
            End Get
        End Property
    End Class

    Partial Public Class ConnectorSet
        Inherits ObjectArray(Of Connector)
    End Class

    Partial Public Class Connector
        Private ReadOnly _manager As ConnectorManager
        Private ReadOnly _id As Integer
        Private ReadOnly _origin As XYZ
        Private ReadOnly _shape As ConnectorProfileType
        Private ReadOnly _domain As Domain

        Friend Sub New(manager As ConnectorManager, id As Integer, origin As XYZ, shape As ConnectorProfileType, domain As Domain)
            _manager = manager
            _id = id
            _origin = origin
            _shape = shape
            _domain = domain
        End Sub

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
                Return _shape
            End Get
        End Property

        Public ReadOnly Property Domain As Domain
            Get
                Return _domain
            End Get
        End Property

        Public ReadOnly Property ConnectorType As ConnectorType
            Get
                Return ConnectorType.End
            End Get
        End Property

        ''' <summary>Whether the connector is joined to one of another element still in the model.</summary>
        Public ReadOnly Property IsConnected As Boolean
            Get
                Dim record = Owner.Record.Connectors.Find(Function(c) c.Index = _id)
                Return record IsNot Nothing AndAlso ConnectorRecord.Target(Owner.Document, record.ConnectedTo) IsNot Nothing
            End Get
        End Property

        ''' <summary>Joins this connector and the other one: each record names the other.</summary>
        Friend Sub JoinTo(other As Connector)
            RecordOf(Me).ConnectedTo = ConnectorRecord.Name(other.Owner.Id, other._id)
            RecordOf(other).ConnectedTo = ConnectorRecord.Name(Owner.Id, _id)
        End Sub

        Private Shared Function RecordOf(connector As Connector) As ConnectorRecord
            Dim records = connector.Owner.Record.Connectors
            Dim found = records.Find(Function(c) c.Index = connector._id)
            If found Is Nothing Then
                found = New ConnectorRecord With {.Index = connector._id}
                records.Add(found)
            End If
            Return found
        End Function
    End Class

End Namespace

Namespace RevitStandIn

    Partial Public Class ElementRecord
        <XmlElement("Connector")> Public Connectors As New List(Of ConnectorRecord)
    End Class

    ''' <summary>An instance's connector with its origin ("x y z", feet), or the joint at an MEP curve's end
    ''' (Index 0 start, 1 end); ConnectedTo names the connector it is joined to as "elementId:index".</summary>
    Public Class ConnectorRecord
        <XmlAttribute> Public Index As Integer
        <XmlAttribute, DefaultValue("")> Public Origin As String = ""
        <XmlAttribute, DefaultValue(ConnectorProfileType.Round)> Public Shape As ConnectorProfileType = ConnectorProfileType.Round
        <XmlAttribute, DefaultValue(Domain.DomainUndefined)> Public Domain As Domain = Domain.DomainUndefined
        <XmlAttribute, DefaultValue("")> Public ConnectedTo As String = ""

        Friend Shared Function Name(elementId As ElementId, index As Integer) As String
            Return elementId.ToString() & ":" & index.ToString(CultureInfo.InvariantCulture)
        End Function

        ''' <summary>The connector record a ConnectedTo text names, when its element is in the document.</summary>
        Friend Shared Function Target(document As Document, name As String) As ConnectorRecord
            If String.IsNullOrEmpty(name) Then Return Nothing
            Dim parts = name.Split(":"c)
            Dim element = document.GetElement(New ElementId(Integer.Parse(parts(0), CultureInfo.InvariantCulture)))
            If element Is Nothing Then Return Nothing
            Dim index = Integer.Parse(parts(1), CultureInfo.InvariantCulture)
            Dim found = element.Record.Connectors.Find(Function(c) c.Index = index)
            If found Is Nothing Then
                found = New ConnectorRecord With {.Index = index}
                element.Record.Connectors.Add(found)
            End If
            Return found
        End Function
    End Class

End Namespace
