' Stand-in for the geometry creators of Autodesk.Revit.Creation.Application (Revit API, not
' available here).
Imports Autodesk.Revit.DB

Namespace Autodesk.Revit.Creation

    Partial Public Class Application

        Public Function NewXYZ(x As Double, y As Double, z As Double) As XYZ
            Return New XYZ(x, y, z)
        End Function

        Public Function NewUV(u As Double, v As Double) As UV
            Return New UV(u, v)
        End Function

        Public Function NewLineBound(start As XYZ, [end] As XYZ) As Line
            Return Line.CreateBound(start, [end])
        End Function

        Public Function NewLineUnbound(origin As XYZ, direction As XYZ) As Line
            Return Line.CreateUnbound(origin, direction)
        End Function

        ''' <summary>Bound: the line from first to second; unbound: through first in the direction second.</summary>
        Public Function NewLine(first As XYZ, second As XYZ, bound As Boolean) As Line
            Return If(bound, Line.CreateBound(first, second), Line.CreateUnbound(first, second))
        End Function

        Public Function NewPlane(normal As XYZ, origin As XYZ) As Plane
            Return New Plane(normal, origin)
        End Function

        Public Function NewPlane(xVec As XYZ, yVec As XYZ, origin As XYZ) As Plane
            Return New Plane(xVec, yVec, origin)
        End Function

        Public Function NewArc(end0 As XYZ, end1 As XYZ, pointOnArc As XYZ) As Arc
            Return Arc.Create(end0, end1, pointOnArc)
        End Function

        Public Function NewArc(center As XYZ, radius As Double, startAngle As Double, endAngle As Double, xAxis As XYZ, yAxis As XYZ) As Arc
            Return Arc.Create(center, radius, startAngle, endAngle, xAxis, yAxis)
        End Function

        Public Function NewCurveArray() As CurveArray
            Return New CurveArray()
        End Function

        Public Function NewCurveArrArray() As CurveArrArray
            Return New CurveArrArray()
        End Function

        Public Function NewGeometryOptions() As Options
            Return New Options()
        End Function
    End Class

End Namespace

Namespace Autodesk.Revit.ApplicationServices

    Partial Public Class Application
        Private _create As Creation.Application

        ''' <summary>The creators of geometry objects and other non-element objects.</summary>
        Public ReadOnly Property Create As Creation.Application
            Get
                If _create Is Nothing Then _create = New Creation.Application()
                Return _create
            End Get
        End Property
    End Class

End Namespace
