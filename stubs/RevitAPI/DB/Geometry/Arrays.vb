' Part of the Revit stand-in (not a Revit type): the common shape of Revit's sets and arrays
' (ElementSet, CategorySet, CurveArray, FaceArray, ...): a list of items with Size, IsEmpty and
' enumeration. Each Revit class inherits it and adds the members its callers use.
Namespace RevitStandIn

    Public MustInherit Class ObjectArray(Of T)
        Implements IEnumerable

        Friend ReadOnly Items As New List(Of T)

        Public ReadOnly Property Size As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return Items.Count = 0
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.GetEnumerator()
        End Function
    End Class

End Namespace
