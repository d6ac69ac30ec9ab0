' Stand-in for Autodesk.Revit.DB.Transform (Revit API, not available here): an affine map given by
' an origin and three basis vectors.
Namespace Autodesk.Revit.DB

    Partial Public Class Transform
        Public Property Origin As XYZ
        Public Property BasisX As XYZ
        Public Property BasisY As XYZ
        Public Property BasisZ As XYZ

        Public Sub New(source As Transform)
            Origin = source.Origin
            BasisX = source.BasisX
            BasisY = source.BasisY
            BasisZ = source.BasisZ
        End Sub

        Friend Sub New(origin As XYZ, basisX As XYZ, basisY As XYZ, basisZ As XYZ)
            Me.Origin = origin
            Me.BasisX = basisX
            Me.BasisY = basisY
            Me.BasisZ = basisZ
        End Sub

        Public Shared ReadOnly Property Identity As Transform
            Get
                Return New Transform(XYZ.Zero, XYZ.BasisX, XYZ.BasisY, XYZ.BasisZ)
            End Get
        End Property

        Public Shared Function CreateTranslation(vector As XYZ) As Transform
            Return New Transform(vector, XYZ.BasisX, XYZ.BasisY, XYZ.BasisZ)
        End Function

        Public Shared Function CreateRotationAtPoint(axis As XYZ, angle As Double, origin As XYZ) As Transform
            Dim k = axis.Normalize()
            Dim result As New Transform(XYZ.Zero, Rotate(XYZ.BasisX, k, angle), Rotate(XYZ.BasisY, k, angle), Rotate(XYZ.BasisZ, k, angle))
            result.Origin = origin - result.OfVector(origin)
            Return result
        End Function

        ' Rodrigues' rotation formula.
        Private Shared Function Rotate(v As XYZ, k As XYZ, angle As Double) As XYZ
            Dim c = Math.Cos(angle)
            Dim s = Math.Sin(angle)
            Return v * c + k.CrossProduct(v) * s + k * (k.DotProduct(v) * (1 - c))
        End Function

        Public Function OfPoint(point As XYZ) As XYZ
            Return Origin + OfVector(point)
        End Function

        Public Function OfVector(vec As XYZ) As XYZ
            Return BasisX * vec.X + BasisY * vec.Y + BasisZ * vec.Z
        End Function

        ''' <summary>This transform applied after right.</summary>
        Public Function Multiply(right As Transform) As Transform
            Return New Transform(OfPoint(right.Origin), OfVector(right.BasisX), OfVector(right.BasisY), OfVector(right.BasisZ))
        End Function

        Public ReadOnly Property Determinant As Double
            Get
                Return BasisX.DotProduct(BasisY.CrossProduct(BasisZ))
            End Get
        End Property

        ''' <summary>The inverse map, by the adjugate of the basis matrix.</summary>
        Public ReadOnly Property Inverse As Transform
            Get
                Dim det = Determinant
                If Math.Abs(det) < 0.000000000001 Then Throw New Autodesk.Revit.Exceptions.InvalidOperationException("The transform is not invertible.")
                ' Rows of the inverse matrix are the cross products of the columns, divided by the determinant.
                Dim r0 = BasisY.CrossProduct(BasisZ) / det
                Dim r1 = BasisZ.CrossProduct(BasisX) / det
                Dim r2 = BasisX.CrossProduct(BasisY) / det
                Dim result As New Transform(XYZ.Zero, New XYZ(r0.X, r1.X, r2.X), New XYZ(r0.Y, r1.Y, r2.Y), New XYZ(r0.Z, r1.Z, r2.Z))
                result.Origin = result.OfVector(Origin).Negate()
                Return result
            End Get
        End Property

        Public ReadOnly Property Scale As Double
            Get
                Return BasisX.GetLength()
            End Get
        End Property
    End Class

End Namespace
