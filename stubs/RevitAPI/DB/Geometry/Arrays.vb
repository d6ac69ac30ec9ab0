' Part of the Revit stand-in (not a Revit type): the common shape of Revit's geometry arrays
' (CurveArray, FaceArray, EdgeArray, ...): Size, Item, Append, Insert, Clear and enumeration.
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

        Default Public Property Item(index As Integer) As T
            Get
                Return Items(index)
            End Get
            Set(value As T)
                Items(index) = value
            End Set
        End Property

        Public Sub Append(item As T)
            Items.Add(item)
        End Sub

        Public Sub Insert(item As T, index As Integer)
            Items.Insert(index, item)
        End Sub

        Public Sub Clear()
            Items.Clear()
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.GetEnumerator()
        End Function
    End Class

    ''' <summary>Revit's array iterators: MoveNext, then Current.</summary>
    Public Class ArrayIterator
        Implements IEnumerator

        Private ReadOnly _items As IList
        Private _index As Integer = -1

        Friend Sub New(items As IList)
            _items = items
        End Sub

        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            _index += 1
            Return _index < _items.Count
        End Function

        Public ReadOnly Property Current As Object Implements IEnumerator.Current
            Get
                Return _items(_index)
            End Get
        End Property

        Public Sub Reset() Implements IEnumerator.Reset
            _index = -1
        End Sub
    End Class

End Namespace
