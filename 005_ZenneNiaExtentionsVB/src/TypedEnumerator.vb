''' <summary>
''' Adapts a non-generic IEnumerator to IEnumerator(Of T): MoveNext and Reset pass straight through,
''' and Current converts the underlying item with CType, which throws when an item cannot become T.
''' Dispose does nothing, so the wrapped enumerator is never disposed here.
''' </summary>
Public Class TypedEnumerator(Of T)
    Implements IEnumerator(Of T)
    Private _iterator As System.Collections.IEnumerator

    Public Sub New(ByVal iterator As System.Collections.IEnumerator)
        _iterator = iterator
    End Sub

    Public Sub Reset() Implements IEnumerator.Reset
        _iterator.Reset()
    End Sub

    Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
        Return _iterator.MoveNext()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

    Private ReadOnly Property IEnumerable_Current() As Object Implements IEnumerator.Current
        Get
            Return _iterator.Current
        End Get
    End Property

    Public ReadOnly Property Current() As T Implements IEnumerator(Of T).Current
        Get
            Return CType(_iterator.Current, T)
        End Get
    End Property
End Class
