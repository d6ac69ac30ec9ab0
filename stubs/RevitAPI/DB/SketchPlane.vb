' Stand-in for Autodesk.Revit.DB.SketchPlane, a view's sketch plane and level, and area boundary lines
' (Revit API, not available here). A sketch plane keeps its plane in its "Origin" and "Normal"
' properties; a view names its sketch plane in "SketchPlaneId" and its level in its LevelId; an area
' boundary line is a model curve of the Area Boundary category that names its area scheme.
Imports Autodesk.Revit.DB
Imports RevitStandIn

Namespace Autodesk.Revit.DB

    Partial Public Class SketchPlane
        Inherits Element

        Public Shared Function Create(document As Document, plane As Plane) As SketchPlane
            If document Is Nothing OrElse plane Is Nothing Then Throw New Autodesk.Revit.Exceptions.ArgumentNullException("plane")
            Dim sketchPlane = DirectCast(document.CreateElement("SketchPlane", BuiltInCategory.INVALID, ""), SketchPlane)
            sketchPlane.SetProperty("Origin", LocationRecord.Format(plane.Origin))
            sketchPlane.SetProperty("Normal", LocationRecord.Format(plane.Normal))
            Return sketchPlane
        End Function

        Public Function GetPlane() As Plane
            Return Plane.CreateByNormalAndOrigin(LocationRecord.Parse(GetProperty("Normal")), LocationRecord.Parse(GetProperty("Origin")))
        End Function
    End Class

    Partial Public Class View

        Public Property SketchPlane As SketchPlane
            Get
                Return TryCast(GetElementProperty("SketchPlaneId"), SketchPlane)
            End Get
            Set(value As SketchPlane)
                Document.AssertModifiable()
                SetProperty("SketchPlaneId", If(value Is Nothing, Nothing, value.Id.ToString()))
            End Set
        End Property

        ''' <summary>The level of a plan view; Nothing for other views.</summary>
        Public ReadOnly Property GenLevel As Level
            Get
                Return TryCast(Document.GetElement(LevelId), Level)
            End Get
        End Property
    End Class

End Namespace

Namespace Autodesk.Revit.Creation

    Partial Public Class Document

        ''' <summary>An area boundary line of the area plan's scheme along the curve, which must lie in the sketch plane.</summary>
        Public Function NewAreaBoundaryLine(sketchPlane As SketchPlane, geometryCurve As Curve, areaView As ViewPlan) As ModelCurve
            If sketchPlane Is Nothing OrElse geometryCurve Is Nothing OrElse areaView Is Nothing Then Throw New Autodesk.Revit.Exceptions.ArgumentNullException("sketchPlane")
            If areaView.ViewType <> ViewType.AreaPlan Then Throw New Autodesk.Revit.Exceptions.ArgumentException("The view is not an area plan.")
            If Not geometryCurve.IsBound Then Throw New Autodesk.Revit.Exceptions.ArgumentException("The curve must be bound.")
            Dim plane = sketchPlane.GetPlane()
            For i = 0 To 1
                If Math.Abs((geometryCurve.GetEndPoint(i) - plane.Origin).DotProduct(plane.Normal)) > 0.000001 Then
                    Throw New Autodesk.Revit.Exceptions.ArgumentException("The curve does not lie in the sketch plane.")
                End If
            Next
            Dim line = DirectCast(_document.CreateElement("ModelCurve", BuiltInCategory.OST_AreaSchemeLines, ""), ModelCurve)
            line.Record.Location = New LocationRecord()
            line.Record.Location.SetCurve(geometryCurve)
            line.SetProperty("SketchPlaneId", sketchPlane.Id.ToString())
            If areaView.AreaScheme IsNot Nothing Then line.SetProperty("AreaSchemeId", areaView.AreaScheme.Id.ToString())
            Return line
        End Function
    End Class

End Namespace
