' Stand-in for Autodesk.Revit.DB.ElementSet and ElementArray (Revit API, not available here).
Namespace Autodesk.Revit.DB

    Partial Public Class ElementSet
        Implements IEnumerable

        Friend ReadOnly Items As New List(Of Element)

        Public Function Insert(element As Element) As Boolean
            If Contains(element) Then Return False
            Items.Add(element)
            Return True
        End Function

        Public Function Contains(element As Element) As Boolean
            Return Items.Exists(Function(e) e.Id = element.Id)
        End Function

        Public Function [Erase](element As Element) As Integer
            Return Items.RemoveAll(Function(e) e.Id = element.Id)
        End Function

        Public Sub Clear()
            Items.Clear()
        End Sub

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

    Partial Public Class ElementArray
        Implements IEnumerable

        Private ReadOnly _items As New List(Of Element)

        Public Sub Append(item As Element)
            _items.Add(item)
        End Sub

        Public ReadOnly Property Size As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return _items.Count = 0
            End Get
        End Property

        Default Public Property Item(index As Integer) As Element
            Get
                Return _items(index)
            End Get
            Set(value As Element)
                _items(index) = value
            End Set
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.GetEnumerator()
        End Function
    End Class

End Namespace
