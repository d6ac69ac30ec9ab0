' Stand-in for Autodesk.Revit.DB.Location, LocationPoint, LocationCurve, CurveElement.GeometryCurve
' and WallUtils (Revit API, not available here), with the model-file state they read: an element's
' <Location> (a point with a rotation, or a curve: Start/End, Middle for an arc, Points for a spline)
' and <Extent> (an axis-aligned box for elements sized that way, such as floors).
Imports System.ComponentModel
Imports System.Globalization
Imports System.Xml.Serialization
Imports Autodesk.Revit.DB
Imports RevitStandIn

Namespace RevitStandIn

    Partial Public Class ElementRecord
        <XmlElement("Location")> Public Location As LocationRecord
        <XmlElement("Extent")> Public Extent As ExtentRecord
        <XmlAttribute, DefaultValue(False)> Public HandFlipped As Boolean
        <XmlAttribute, DefaultValue(False)> Public FacingFlipped As Boolean
        ''' <summary>A wall whose exterior is on the other side of its location line.</summary>
        <XmlAttribute, DefaultValue(False)> Public Flipped As Boolean
    End Class

    ''' <summary>Points are written "x y z" in feet (invariant culture), angles in radians.</summary>
    Public Class LocationRecord
        <XmlAttribute, DefaultValue("")> Public Point As String = ""
        <XmlAttribute, DefaultValue(0.0)> Public Rotation As Double
        <XmlAttribute, DefaultValue("")> Public Start As String = ""
        <XmlAttribute, DefaultValue("")> Public [End] As String = ""
        <XmlAttribute, DefaultValue("")> Public Middle As String = ""
        ''' <summary>Spline control points, separated by ";".</summary>
        <XmlAttribute, DefaultValue("")> Public Points As String = ""
        <XmlAttribute, DefaultValue(False)> Public NoJoinAtStart As Boolean
        <XmlAttribute, DefaultValue(False)> Public NoJoinAtEnd As Boolean

        Friend ReadOnly Property IsCurve As Boolean
            Get
                Return Start <> "" OrElse Points <> ""
            End Get
        End Property

        Friend Shared Function Format(p As XYZ) As String
            Return String.Join(" ", p.X.ToString("R", CultureInfo.InvariantCulture), p.Y.ToString("R", CultureInfo.InvariantCulture), p.Z.ToString("R", CultureInfo.InvariantCulture))
        End Function

        Friend Shared Function Parse(text As String) As XYZ
            Dim parts = text.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            Return New XYZ(Double.Parse(parts(0), CultureInfo.InvariantCulture), Double.Parse(parts(1), CultureInfo.InvariantCulture), Double.Parse(parts(2), CultureInfo.InvariantCulture))
        End Function

        Friend Function GetCurve() As Curve
            If Points <> "" Then
                Dim controlPoints As New List(Of XYZ)
                For Each part In Points.Split(";"c)
                    controlPoints.Add(Parse(part))
                Next
                Return HermiteSpline.Create(controlPoints, False)
            End If
            If Middle <> "" Then Return Arc.Create(Parse(Start), Parse([End]), Parse(Middle))
            Return Line.CreateBound(Parse(Start), Parse([End]))
        End Function

        Friend Sub SetCurve(curve As Curve)
            Start = ""
            [End] = ""
            Middle = ""
            Points = ""
            If TypeOf curve Is HermiteSpline Then
                Dim parts As New List(Of String)
                For Each p In DirectCast(curve, HermiteSpline).ControlPoints
                    parts.Add(Format(p))
                Next
                Points = String.Join(";", parts)
                Return
            End If
            Start = Format(curve.GetEndPoint(0))
            [End] = Format(curve.GetEndPoint(1))
            If TypeOf curve Is Arc Then Middle = Format(curve.Evaluate(0.5, True))
        End Sub
    End Class

    Public Class ExtentRecord
        <XmlAttribute> Public Min As String
        <XmlAttribute> Public Max As String
    End Class

End Namespace

Namespace Autodesk.Revit.DB

    Partial Public Class Location
        Friend ReadOnly Owner As Element

        Friend Sub New(owner As Element)
            Me.Owner = owner
        End Sub

        ''' <summary>
        ''' Always returns True. Revit's Location.Move returns whether the element was actually
        ''' moved.
        ''' </summary>
        Public Function Move(translation As XYZ) As Boolean
            ElementGeometry.MoveElement(Owner, translation)
            Return True
        End Function
    End Class

    Partial Public Class LocationPoint
        Inherits Location

        Friend Sub New(owner As Element)
            MyBase.New(owner)
        End Sub

        Public Property Point As XYZ
            Get
                Return LocationRecord.Parse(Owner.Record.Location.Point)
            End Get
            Set(value As XYZ)
                Owner.Document.AssertModifiable()
                Owner.Record.Location.Point = LocationRecord.Format(value)
            End Set
        End Property
    End Class

    Partial Public Class LocationCurve
        Inherits Location

        Friend Sub New(owner As Element)
            MyBase.New(owner)
        End Sub

        Public Property Curve As Curve
            Get
                Return Owner.Record.Location.GetCurve()
            End Get
            Set(value As Curve)
                Owner.Document.AssertModifiable()
                If value Is Nothing OrElse Not value.IsBound Then Throw New Autodesk.Revit.Exceptions.ArgumentException("The curve must be bound.")
                Owner.Record.Location.SetCurve(value)
            End Set
        End Property

        ''' <summary>The walls joined at the end (0 start, 1 end), this wall first: walls whose end meets
        ''' this end, or whose body this end touches (C#: get_ElementsAtJoin).</summary>
        Public ReadOnly Property ElementsAtJoin([end] As Integer) As ElementArray
            Get
                Dim result As New ElementArray()
                If Not WallUtils.JoinAllowed(Owner, [end]) Then Return result
                Dim point = Curve.GetEndPoint([end])
                For Each other In Owner.Document.Elements.Values
                    If other Is Owner OrElse Not TypeOf other Is Wall OrElse other.Record.Location Is Nothing OrElse Not other.Record.Location.IsCurve Then Continue For
                    Dim otherCurve = other.Record.Location.GetCurve()
                    Dim joined = False
                    For otherEnd = 0 To 1
                        If otherCurve.GetEndPoint(otherEnd).DistanceTo(point) <= Curve.Tolerance AndAlso WallUtils.JoinAllowed(other, otherEnd) Then joined = True
                    Next
                    Dim along = otherCurve.Project(point)
                    If Not joined AndAlso along.Distance <= DirectCast(other, Wall).Width / 2 + Curve.Tolerance AndAlso
                        along.Parameter > otherCurve.GetEndParameter(0) AndAlso along.Parameter < otherCurve.GetEndParameter(1) Then joined = True
                    If joined Then result.Items.Add(other)
                Next
                If Not result.IsEmpty Then result.Items.Insert(0, Owner)
                Return result
            End Get
        End Property
    End Class

    Partial Public Class Element

        ''' <summary>LocationPoint or LocationCurve from the model file; Nothing for elements without one.</summary>
        Public ReadOnly Property Location As Location
            Get
                If Record.Location Is Nothing Then Return Nothing
                If Record.Location.IsCurve Then Return New LocationCurve(Me)
                Return New LocationPoint(Me)
            End Get
        End Property
    End Class

    Partial Public Class CurveElement

        ''' <summary>The element's curve: its location curve.</summary>
        Public Property GeometryCurve As Curve
            Get
                If Record.Location Is Nothing OrElse Not Record.Location.IsCurve Then Return Nothing
                Return Record.Location.GetCurve()
            End Get
            Set(value As Curve)
                Document.AssertModifiable()
                If value Is Nothing OrElse Not value.IsBound Then Throw New Autodesk.Revit.Exceptions.ArgumentException("The curve must be bound.")
                If Record.Location Is Nothing Then Record.Location = New LocationRecord()
                Record.Location.SetCurve(value)
            End Set
        End Property
    End Class

    Public NotInheritable Class WallUtils

        Private Sub New()
        End Sub

        Public Shared Sub AllowWallJoinAtEnd(wall As Wall, [end] As Integer)
            SetJoin(wall, [end], True)
        End Sub

        Public Shared Sub DisallowWallJoinAtEnd(wall As Wall, [end] As Integer)
            SetJoin(wall, [end], False)
        End Sub

        ''' <summary>
        ''' This check is Friend here. Revit exposes it publicly as
        ''' WallUtils.IsWallJoinAllowedAtEnd, which this stub does not define.
        ''' </summary>
        Friend Shared Function JoinAllowed(wall As Element, [end] As Integer) As Boolean
            Dim location = wall.Record.Location
            Return location IsNot Nothing AndAlso Not If([end] = 0, location.NoJoinAtStart, location.NoJoinAtEnd)
        End Function

        Private Shared Sub SetJoin(wall As Wall, [end] As Integer, allowed As Boolean)
            wall.Document.AssertModifiable()
            If [end] <> 0 AndAlso [end] <> 1 Then Throw New Autodesk.Revit.Exceptions.ArgumentException("The end must be 0 or 1.")
            If [end] = 0 Then wall.Record.Location.NoJoinAtStart = Not allowed Else wall.Record.Location.NoJoinAtEnd = Not allowed
        End Sub
    End Class

End Namespace
