' Stand-in for Autodesk.Revit.Creation.Document and Document.Create (Revit API, not available here):
' new family instances, floors, ducts, pipes, unions, groups, reference planes and zones in the
' in-memory model. A new element takes its category from its type, its level from the caller, its
' host or the point (the highest level at or below it), and the parameters (with their values) of an
' element of the same type already in the model, as Revit's "Create Similar" does; a placed instance
' has its height: "Elevation from Level" when level-based, "Offset from Host" when hosted.
Imports System.Linq
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Mechanical
Imports Autodesk.Revit.DB.Plumbing
Imports Autodesk.Revit.DB.Structure
Imports RevitStandIn

Namespace Autodesk.Revit.Creation

    Partial Public Class Document
        Private ReadOnly _document As DB.Document

        Friend Sub New(document As DB.Document)
            _document = document
        End Sub

        ''' <summary>
        ''' The structural type is ignored in this stub, so no instance becomes a beam, column,
        ''' brace or footing, unlike Revit, which makes the instance structural by this argument.
        ''' This overload and every other one also skips Revit's check that the symbol is active;
        ''' Revit throws for an inactive symbol.
        ''' </summary>
        Public Function NewFamilyInstance(location As XYZ, symbol As FamilySymbol, structuralType As StructuralType) As FamilyInstance
            Return PlaceInstance(symbol, location, 0, Nothing, Nothing)
        End Function

        Public Function NewFamilyInstance(location As XYZ, symbol As FamilySymbol, level As Level, structuralType As StructuralType) As FamilyInstance
            Return PlaceInstance(symbol, location, 0, Nothing, level)
        End Function

        Public Function NewFamilyInstance(location As XYZ, symbol As FamilySymbol, host As Element, structuralType As StructuralType) As FamilyInstance
            Return PlaceInstance(symbol, location, HostRotation(host), host, Nothing)
        End Function

        Public Function NewFamilyInstance(location As XYZ, symbol As FamilySymbol, host As Element, level As Level, structuralType As StructuralType) As FamilyInstance
            Return PlaceInstance(symbol, location, HostRotation(host), host, level)
        End Function

        ''' <summary>A line-based instance along the curve.</summary>
        Public Function NewFamilyInstance(curve As Curve, symbol As FamilySymbol, level As Level, structuralType As StructuralType) As FamilyInstance
            If curve Is Nothing OrElse Not curve.IsBound Then Throw New Autodesk.Revit.Exceptions.ArgumentException("The curve must be bound.")
            Dim instance = NewElement(Of FamilyInstance)(symbol, symbol.Record.Category, curve.GetEndPoint(0), Nothing, level)
            instance.Record.Location = New LocationRecord()
            instance.Record.Location.SetCurve(curve)
            Return instance
        End Function

        ''' <summary>A face-based instance on the face, its hand along the reference direction.</summary>
        Public Function NewFamilyInstance(face As Face, location As XYZ, referenceDirection As XYZ, symbol As FamilySymbol) As FamilyInstance
            If face Is Nothing Then Throw New ArgumentNullException(NameOf(face))
            Return PlaceInstance(symbol, location, DirectionAngle(referenceDirection), face.Owner, Nothing)
        End Function

        Public Function NewFamilyInstance(reference As Reference, location As XYZ, referenceDirection As XYZ, symbol As FamilySymbol) As FamilyInstance
            If reference Is Nothing Then Throw New ArgumentNullException(NameOf(reference))
            Return PlaceInstance(symbol, location, DirectionAngle(referenceDirection), _document.GetElement(reference), Nothing)
        End Function

        Public Function NewDuct(point1 As XYZ, point2 As XYZ, ductType As DuctType) As Duct
            Return NewMEPCurve(Of Duct)(point1, point2, ductType, BuiltInCategory.OST_DuctCurves)
        End Function

        Public Function NewPipe(point1 As XYZ, point2 As XYZ, pipeType As PipeType) As Pipe
            Return NewMEPCurve(Of Pipe)(point1, point2, pipeType, BuiltInCategory.OST_PipeCurves)
        End Function

        ''' <summary>A union joining two connectors that meet at one point: an instance of the symbol the
        ''' curve type's "UnionId" property names, else of the first fitting symbol of their domain.</summary>
        Public Function NewUnionFitting(connector As Connector, connectorTo As Connector) As FamilyInstance
            If connector Is Nothing OrElse connectorTo Is Nothing Then Throw New ArgumentNullException(NameOf(connector))
            If connector.Origin.DistanceTo(connectorTo.Origin) > Curve.Tolerance Then
                Throw New Autodesk.Revit.Exceptions.ArgumentException("The connectors do not meet at one point.")
            End If
            Dim symbol = UnionSymbol(connector)
            If symbol Is Nothing Then Throw New Autodesk.Revit.Exceptions.InvalidOperationException("No union fitting is available for the connectors.")
            Dim owner = TryCast(connector.Owner, MEPCurve)
            Dim rotation = 0.0
            Dim level As Level = Nothing
            If owner IsNot Nothing Then
                Dim line = DirectCast(owner.Location, LocationCurve).Curve
                rotation = DirectionAngle(line.GetEndPoint(1) - line.GetEndPoint(0))
                level = owner.ReferenceLevel
            End If
            Dim union = PlaceInstance(symbol, connector.Origin, rotation, Nothing, level)
            For index = 0 To 1
                union.Record.Connectors.Add(New ConnectorRecord With {.Index = index, .Origin = LocationRecord.Format(connector.Origin), .Shape = connector.Shape, .Domain = connector.Domain})
            Next
            Dim ends = union.MEPModel.ConnectorManager.Connectors.Items
            ends(0).JoinTo(connector)
            ends(1).JoinTo(connectorTo)
            Return union
        End Function

        ''' <summary>A floor of the type over the profile: in the stand-in the box over the profile's
        ''' extent in plan, its top at the level and as thick as the type's layers.</summary>
        Public Function NewFloor(profile As CurveArray, floorType As FloorType, level As Level, structural As Boolean) As Floor
            ' The structural argument is ignored in this stub, unlike Revit, which makes the floor
            ' structural when it is True.
            If profile Is Nothing OrElse profile.IsEmpty Then Throw New Autodesk.Revit.Exceptions.ArgumentException("The profile is empty.")
            If floorType Is Nothing OrElse level Is Nothing Then Throw New ArgumentNullException(NameOf(floorType))
            Dim points As New List(Of XYZ)
            For Each curve As Curve In profile
                points.AddRange(curve.Tessellate())
            Next
            Dim layers = floorType.GetCompoundStructure()
            Dim thickness = If(layers Is Nothing, 0.0, layers.GetWidth())
            Dim floor = NewElement(Of Floor)(floorType, BuiltInCategory.OST_Floors, points(0), Nothing, level)
            floor.Record.Extent = New ExtentRecord With {
                .Min = LocationRecord.Format(New XYZ(points.Min(Function(p) p.X), points.Min(Function(p) p.Y), level.Elevation - thickness)),
                .Max = LocationRecord.Format(New XYZ(points.Max(Function(p) p.X), points.Max(Function(p) p.Y), level.Elevation))}
            Return floor
        End Function

        ''' <summary>Groups the elements: a new group type and group; each member names the group in "GroupId".</summary>
        Public Function NewGroup(elementIds As ICollection(Of ElementId)) As Group
            If elementIds Is Nothing OrElse elementIds.Count = 0 Then Throw New Autodesk.Revit.Exceptions.ArgumentException("The group needs at least one element.")
            Dim count = 1
            For Each e In _document.Elements.Values
                If TypeOf e Is GroupType Then count += 1
            Next
            Dim type = _document.CreateElement("GroupType", BuiltInCategory.OST_IOSModelGroups, "Group " & count)
            Dim group = _document.CreateElement("Group", BuiltInCategory.OST_IOSModelGroups, type.Name)
            group.Record.TypeId = type.Record.Id
            For Each id In elementIds
                Dim member = _document.GetElement(id)
                If member Is Nothing Then Throw New Autodesk.Revit.Exceptions.ArgumentException("An element of the group is not in the document.")
                member.SetProperty("GroupId", group.Id.ToString())
            Next
            Return DirectCast(group, Group)
        End Function

        ''' <summary>The plane through bubbleEnd and freeEnd that holds the cut vector.</summary>
        Public Function NewReferencePlane(bubbleEnd As XYZ, freeEnd As XYZ, cutVec As XYZ, pView As View) As ReferencePlane
            Dim normal = (freeEnd - bubbleEnd).CrossProduct(cutVec)
            If normal.GetLength() < 0.000000001 Then Throw New Autodesk.Revit.Exceptions.ArgumentException("The cut vector is parallel to the plane's line.")
            Dim plane = DirectCast(_document.CreateElement("ReferencePlane", BuiltInCategory.OST_CLines, "Reference Plane"), ReferencePlane)
            plane.SetProperty("BubbleEnd", LocationRecord.Format(bubbleEnd))
            plane.SetProperty("Normal", LocationRecord.Format(normal.Normalize()))
            Return plane
        End Function

        Public Function NewZone(level As Level, phase As Phase) As Zone
            If level Is Nothing Then Throw New ArgumentNullException(NameOf(level))
            Dim zone = _document.CreateElement("Zone", BuiltInCategory.OST_HVAC_Zones, "Zone")
            zone.Record.LevelId = level.Id.IntegerValue
            If phase IsNot Nothing Then zone.SetProperty("PhaseId", phase.Id.ToString())
            Return DirectCast(zone, Zone)
        End Function

        ' ---- placing elements ----

        Private Function PlaceInstance(symbol As FamilySymbol, point As XYZ, rotation As Double, host As Element, level As Level) As FamilyInstance
            If point Is Nothing Then Throw New ArgumentNullException(NameOf(point))
            ' A null symbol fails here with a NullReferenceException before NewElement's own
            ' check, unlike Revit, which throws an ArgumentNullException.
            Dim instance = NewElement(Of FamilyInstance)(symbol, symbol.Record.Category, point, host, level)
            instance.Record.Location = New LocationRecord With {.Point = LocationRecord.Format(point), .Rotation = rotation}
            ' As in Revit: a level-based instance has its "Elevation from Level", a hosted one its "Offset from Host".
            Dim levelBased = host Is Nothing OrElse (symbol.Family IsNot Nothing AndAlso symbol.Family.FamilyPlacementType = FamilyPlacementType.OneLevelBased)
            Dim base = TryCast(_document.GetElement(instance.LevelId), Level)
            instance.Record.Parameters.RemoveAll(Function(p) p.BuiltIn = BuiltInParameter.INSTANCE_ELEVATION_PARAM OrElse p.BuiltIn = BuiltInParameter.INSTANCE_FREE_HOST_OFFSET_PARAM)
            instance.Record.Parameters.Add(New ParameterRecord With {.BuiltIn = If(levelBased, BuiltInParameter.INSTANCE_ELEVATION_PARAM, BuiltInParameter.INSTANCE_FREE_HOST_OFFSET_PARAM), .Storage = StorageType.Double, .Unit = UnitType.UT_Length.ToString(),
                .Value = If(levelBased AndAlso base IsNot Nothing, point.Z - base.Elevation, 0.0).ToString("R", System.Globalization.CultureInfo.InvariantCulture)})
            Return instance
        End Function

        Private Function NewMEPCurve(Of T As MEPCurve)(point1 As XYZ, point2 As XYZ, type As MEPCurveType, category As BuiltInCategory) As T
            If point1 Is Nothing OrElse point2 Is Nothing Then Throw New ArgumentNullException(NameOf(point1))
            If point1.IsAlmostEqualTo(point2) Then Throw New Autodesk.Revit.Exceptions.ArgumentException("The points are too close to each other.")
            Dim curve = NewElement(Of T)(type, category, point1, Nothing, Nothing)
            curve.Record.Location = New LocationRecord With {.Start = LocationRecord.Format(point1), .End = LocationRecord.Format(point2)}
            ' Size parameters as the profile needs them, where no element of the type gave them.
            If curve.Shape = ConnectorProfileType.Round Then
                AddSize(curve, If(TypeOf curve Is Pipe, BuiltInParameter.RBS_PIPE_DIAMETER_PARAM, BuiltInParameter.RBS_CURVE_DIAMETER_PARAM))
            Else
                AddSize(curve, BuiltInParameter.RBS_CURVE_WIDTH_PARAM)
                AddSize(curve, BuiltInParameter.RBS_CURVE_HEIGHT_PARAM)
            End If
            Return curve
        End Function

        Private Shared Sub AddSize(curve As MEPCurve, parameter As BuiltInParameter)
            If curve.Record.Parameters.Exists(Function(p) p.BuiltIn = parameter) Then Return
            Dim unit = If(TypeOf curve Is Pipe, UnitType.UT_PipeSize, UnitType.UT_HVAC_DuctSize)
            curve.Record.Parameters.Add(New ParameterRecord With {.BuiltIn = parameter, .Storage = StorageType.Double, .Unit = unit.ToString()})
        End Sub

        ''' <summary>A new element of the type: its category, type, host and level, and the parameters of
        ''' an element of the type already in the model.</summary>
        Private Function NewElement(Of T As Element)(type As ElementType, category As BuiltInCategory, point As XYZ, host As Element, level As Level) As T
            If type Is Nothing Then Throw New ArgumentNullException(NameOf(type))
            Dim element = _document.CreateElement(GetType(T).Name, category, type.Name)
            Dim record = element.Record
            record.TypeId = type.Id.IntegerValue
            If host IsNot Nothing Then record.HostId = host.Id.IntegerValue
            If level Is Nothing AndAlso host IsNot Nothing Then level = TryCast(_document.GetElement(host.LevelId), Level)
            If level Is Nothing Then level = LevelAt(point.Z)
            If level IsNot Nothing Then record.LevelId = level.Id.IntegerValue
            For Each other In _document.Elements.Values
                If other IsNot element AndAlso other.Record.TypeId = record.TypeId AndAlso TypeOf other Is T Then
                    record.Parameters.AddRange(other.Record.Clone().Parameters)
                    Exit For
                End If
            Next
            ' The first instance of a type takes the instance parameters its family defines.
            Dim family = If(TypeOf type Is FamilySymbol AndAlso record.Parameters.Count = 0, DirectCast(type, FamilySymbol).Family, Nothing)
            If family IsNot Nothing Then record.Parameters.AddRange(family.Record.Clone().FamilyParameters)
            Return DirectCast(element, T)
        End Function

        Private Function UnionSymbol(connector As Connector) As FamilySymbol
            Dim type = _document.GetElement(connector.Owner.GetTypeId())
            Dim named = If(type Is Nothing, Nothing, TryCast(type.GetElementProperty("UnionId"), FamilySymbol))
            If named IsNot Nothing Then Return named
            Dim category = BuiltInCategory.OST_PipeFitting
            If connector.Domain = Domain.DomainHvac Then category = BuiltInCategory.OST_DuctFitting
            If connector.Domain = Domain.DomainCableTrayConduit Then
                category = If(TypeOf connector.Owner Is Electrical.CableTray, BuiltInCategory.OST_CableTrayFitting, BuiltInCategory.OST_ConduitFitting)
            End If
            For Each e In _document.Elements.Values
                If TypeOf e Is FamilySymbol AndAlso e.Record.Category = category Then Return DirectCast(e, FamilySymbol)
            Next
            Return Nothing
        End Function

        ''' <summary>The highest level at or below the elevation, else the lowest level.</summary>
        Private Function LevelAt(elevation As Double) As Level
            Dim below As Level = Nothing
            Dim lowest As Level = Nothing
            For Each e In _document.Elements.Values
                Dim level = TryCast(e, Level)
                If level Is Nothing Then Continue For
                If lowest Is Nothing OrElse level.Elevation < lowest.Elevation Then lowest = level
                If level.Elevation <= elevation + 0.000001 AndAlso (below Is Nothing OrElse level.Elevation > below.Elevation) Then below = level
            Next
            Return If(below, lowest)
        End Function

        ''' <summary>A wall-hosted instance faces the wall's exterior; its hand runs along the wall.</summary>
        Private Shared Function HostRotation(host As Element) As Double
            Dim wall = TryCast(host, Wall)
            If wall Is Nothing OrElse wall.Location Is Nothing Then Return 0
            Return DirectionAngle(wall.Orientation.CrossProduct(XYZ.BasisZ))
        End Function

        Private Shared Function DirectionAngle(direction As XYZ) As Double
            If direction Is Nothing OrElse Math.Abs(direction.X) + Math.Abs(direction.Y) < 0.000000001 Then Return 0
            Return Math.Atan2(direction.Y, direction.X)
        End Function
    End Class

End Namespace

Namespace Autodesk.Revit.DB

    Partial Public Class Document
        Public ReadOnly Property Create As Creation.Document
            Get
                Return New Creation.Document(Me)
            End Get
        End Property
    End Class

    Partial Public Class ReferencePlane
        ''' <summary>The plane through the bubble end, with the normal NewReferencePlane gave it.</summary>
        Public ReadOnly Property Plane As Plane
            Get
                Return New Plane(LocationRecord.Parse(GetProperty("Normal")), LocationRecord.Parse(GetProperty("BubbleEnd")))
            End Get
        End Property
    End Class

End Namespace
