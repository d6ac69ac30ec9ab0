' Stand-in for Autodesk.Revit.DB.Connector.CoordinateSystem (Revit API, not available here): the
' connector's frame at its origin. An MEP curve's end connector points out of the curve (Z), its
' height axis (Y) is the part of the vertical across the curve (the model's Y for a vertical curve)
' and its width axis (X) completes the frame; an instance's connector keeps the model's axes.
Namespace Autodesk.Revit.DB

    Partial Public Class Connector

        Public ReadOnly Property CoordinateSystem As Transform
            Get
                Dim frame = Transform.CreateTranslation(_origin)
                Dim curve = TryCast(Owner, MEPCurve)
                Dim location = If(curve Is Nothing, Nothing, TryCast(curve.Location, LocationCurve))
                If location Is Nothing Then Return frame
                Dim outward = (location.Curve.GetEndPoint(_id) - location.Curve.GetEndPoint(1 - _id)).Normalize()
                Dim up = XYZ.BasisZ - outward * outward.DotProduct(XYZ.BasisZ)
                If up.GetLength() < 0.000000001 Then up = XYZ.BasisY - outward * outward.DotProduct(XYZ.BasisY)
                frame.BasisZ = outward
                frame.BasisY = up.Normalize()
                frame.BasisX = frame.BasisY.CrossProduct(outward)
                Return frame
            End Get
        End Property
    End Class

End Namespace
