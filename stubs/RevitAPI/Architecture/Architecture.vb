' Stand-in for Autodesk.Revit.DB.Architecture.Room and the spatial elements it shares with spaces:
' SpatialElement, Area, BoundarySegment, SpatialElementBoundaryOptions, the old boundary arrays, the room or
' space found at a point, and a family instance's rooms (Revit API, not available here).
' A room or space keeps its boundary in the model file as loops of straight segments, each naming the
' element that bounds it; it holds the points inside a loop (even-odd rule, so inner loops are holes)
' from its level's elevation plus "BaseOffset" up to "UnboundedHeight" (feet) above that.
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports Autodesk.Revit.DB.Architecture
Imports Autodesk.Revit.DB.Mechanical
Imports RevitStandIn

Namespace Autodesk.Revit.DB.Architecture

    Partial Public Class Room
        Inherits SpatialElement

        Public Function IsPointInRoom(point As XYZ) As Boolean
            Return Holds(point)
        End Function
    End Class

End Namespace

Namespace Autodesk.Revit.DB

    Public Enum SpatialElementBoundaryLocation
        Finish = 0
    End Enum

    ''' <summary>The stand-in keeps one boundary per room or space; every location gives it.</summary>
    Partial Public Class SpatialElementBoundaryOptions
        Public Property SpatialElementBoundaryLocation As SpatialElementBoundaryLocation = SpatialElementBoundaryLocation.Finish
    End Class

    Partial Public Class BoundarySegment
        Private ReadOnly _curve As Curve
        Private ReadOnly _element As Element

        Friend Sub New(curve As Curve, element As Element)
            _curve = curve
            _element = element
        End Sub

        Public ReadOnly Property Curve As Curve
            Get
                Return _curve
            End Get
        End Property

        Public Function GetCurve() As Curve
            Return _curve
        End Function

        ''' <summary>The element that bounds the room or space here (a wall, a separation line, ...).</summary>
        Public ReadOnly Property Element As Element
            Get
                Return _element
            End Get
        End Property
    End Class

    ''' <summary>The boundary segments of one loop (the API before GetBoundarySegments).</summary>
    Partial Public Class BoundarySegmentArray
        Inherits ObjectArray(Of BoundarySegment)
    End Class

    ''' <summary>The loops of a boundary (the API before GetBoundarySegments).</summary>
    Partial Public Class BoundarySegmentArrayArray
        Inherits ObjectArray(Of BoundarySegmentArray)
    End Class

    ''' <summary>What rooms and spaces share: number, level, boundary, area, and the volume they hold.</summary>
    Partial Public Class SpatialElement
        Inherits Element

        Public ReadOnly Property Number As String
            Get
                Dim p = Parameter(BuiltInParameter.ROOM_NUMBER)
                Return If(p Is Nothing, "", p.AsString())
            End Get
        End Property

        Public ReadOnly Property Level As Level
            Get
                Return TryCast(Document.GetElement(LevelId), Level)
            End Get
        End Property

        ''' <summary>The area inside the boundary (square feet): the outer loop less the inner ones.</summary>
        Public ReadOnly Property Area As Double
            Get
                Dim polygons = Me.Polygons()
                Dim total = 0.0
                For i = 0 To polygons.Count - 1
                    Dim twice = 0.0
                    Dim polygon = polygons(i)
                    For j = 0 To polygon.Count - 1
                        Dim a = polygon(j)
                        Dim b = polygon((j + 1) Mod polygon.Count)
                        twice += a.X * b.Y - b.X * a.Y
                    Next
                    total += If(i = 0, 1, -1) * Math.Abs(twice) / 2
                Next
                Return total
            End Get
        End Property

        Public Function GetBoundarySegments(options As SpatialElementBoundaryOptions) As IList(Of IList(Of BoundarySegment))
            Dim loops As New List(Of IList(Of BoundarySegment))
            For Each boundary In Record.Boundaries
                Dim segments As New List(Of BoundarySegment)
                For Each segment In boundary.Segments
                    Dim bounding = If(segment.ElementId = -1, Nothing, Document.GetElement(New ElementId(segment.ElementId)))
                    segments.Add(New BoundarySegment(Line.CreateBound(LocationRecord.Parse(segment.Start), LocationRecord.Parse(segment.End)), bounding))
                Next
                loops.Add(segments)
            Next
            Return loops
        End Function

        ''' <summary>Height of the volume the element holds, from its base up (feet); Revit gives it for rooms and spaces.</summary>
        Public ReadOnly Property UnboundedHeight As Double
            Get
                Return GetDoubleProperty("UnboundedHeight", 8.0)
            End Get
        End Property

        ''' <summary>Whether the point lies inside the boundary (in plan) and between base and top.</summary>
        Friend Function Holds(point As XYZ) As Boolean
            Dim level = Me.Level
            Dim bottom = If(level Is Nothing, 0.0, level.Elevation) + GetDoubleProperty("BaseOffset", 0)
            If point.Z < bottom - 0.000001 OrElse point.Z > bottom + UnboundedHeight + 0.000001 Then Return False
            Dim inside = False
            For Each polygon In Polygons()
                For i = 0 To polygon.Count - 1
                    Dim a = polygon(i)
                    Dim b = polygon((i + 1) Mod polygon.Count)
                    If (a.Y > point.Y) <> (b.Y > point.Y) AndAlso point.X < a.X + (point.Y - a.Y) * (b.X - a.X) / (b.Y - a.Y) Then
                        inside = Not inside
                    End If
                Next
            Next
            Return inside
        End Function

        ''' <summary>Each loop as the start points of its segments.</summary>
        Private Function Polygons() As List(Of List(Of XYZ))
            Return Record.Boundaries.ConvertAll(Function(b) b.Segments.ConvertAll(Function(s) LocationRecord.Parse(s.Start)))
        End Function
    End Class

    ''' <summary>An area of an area plan: a spatial element like a room.</summary>
    Partial Public Class Area
        Inherits SpatialElement
    End Class

    Partial Public Class Document

        Public Function GetRoomAtPoint(point As XYZ) As Room
            Return SpatialElementAt(Of Room)(point)
        End Function

        ''' <summary>The stand-in's model has one phase: every phase gives the same room or space.</summary>
        Public Function GetRoomAtPoint(point As XYZ, phase As Phase) As Room
            Return SpatialElementAt(Of Room)(point)
        End Function

        Public Function GetSpaceAtPoint(point As XYZ) As Space
            Return SpatialElementAt(Of Space)(point)
        End Function

        Public Function GetSpaceAtPoint(point As XYZ, phase As Phase) As Space
            Return SpatialElementAt(Of Space)(point)
        End Function

        Friend Function SpatialElementAt(Of T As SpatialElement)(point As XYZ) As T
            If point Is Nothing Then Return Nothing
            For Each e In Elements.Values
                Dim spatial = TryCast(e, T)
                If spatial IsNot Nothing AndAlso spatial.Holds(point) Then Return spatial
            Next
            Return Nothing
        End Function
    End Class

    ''' <summary>A door or window joins the room on its facing side (From) with the one behind it (To),
    ''' unless FlipFromToRoom swapped them; any other instance is in the room holding its location.</summary>
    Partial Public Class FamilyInstance

        Public ReadOnly Property Room As Room
            Get
                If IsDoorOrWindow() Then Return ToRoom
                Return Document.SpatialElementAt(Of Room)(LocationPointOrNothing())
            End Get
        End Property

        Public ReadOnly Property Space As Space
            Get
                Return Document.SpatialElementAt(Of Space)(LocationPointOrNothing())
            End Get
        End Property

        Public ReadOnly Property FromRoom As Room
            Get
                Return SideRoom(Not Record.FromToFlipped)
            End Get
        End Property

        Public ReadOnly Property ToRoom As Room
            Get
                Return SideRoom(Record.FromToFlipped)
            End Get
        End Property

        Public ReadOnly Property FromRoom(phase As Phase) As Room
            Get
                Return FromRoom
            End Get
        End Property

        Public ReadOnly Property ToRoom(phase As Phase) As Room
            Get
                Return ToRoom
            End Get
        End Property

        Public Sub FlipFromToRoom()
            Document.AssertModifiable()
            Record.FromToFlipped = Not Record.FromToFlipped
        End Sub

        Private Function IsDoorOrWindow() As Boolean
            Return Record.Category = BuiltInCategory.OST_Doors OrElse Record.Category = BuiltInCategory.OST_Windows
        End Function

        Private Function LocationPointOrNothing() As XYZ
            Dim point = TryCast(Location, LocationPoint)
            Return If(point Is Nothing, Nothing, point.Point)
        End Function

        ''' <summary>The room just beyond the host wall's face on the facing side, or on the other side.</summary>
        Private Function SideRoom(facingSide As Boolean) As Room
            If Not IsDoorOrWindow() Then Return Nothing
            Dim point = LocationPointOrNothing()
            If point Is Nothing Then Return Nothing
            Dim wall = TryCast(Host, Wall)
            Dim reach = If(wall Is Nothing, 0.0, wall.Width / 2) + 0.1
            Dim probe = point + FacingOrientation * If(facingSide, reach, -reach)
            Return Document.SpatialElementAt(Of Room)(New XYZ(probe.X, probe.Y, point.Z + 0.1))
        End Function
    End Class

End Namespace

Namespace RevitStandIn

    Partial Public Class ElementRecord
        ''' <summary>A room's or space's boundary loops; the first is the outer one.</summary>
        <XmlElement("Boundary")> Public Boundaries As New List(Of BoundaryRecord)
        <XmlAttribute, DefaultValue(False)> Public FromToFlipped As Boolean
    End Class

    Public Class BoundaryRecord
        <XmlElement("Segment")> Public Segments As New List(Of BoundarySegmentRecord)
    End Class

    ''' <summary>A straight boundary segment; points are written "x y z" in feet (invariant culture).</summary>
    Public Class BoundarySegmentRecord
        <XmlAttribute> Public Start As String
        <XmlAttribute> Public [End] As String
        <XmlAttribute, DefaultValue(-1)> Public ElementId As Integer = -1
    End Class

End Namespace
