''' <summary>
''' Exposes a non-generic sequence as IEnumerable(Of T) by casting each item to T. It holds one
''' underlying enumerator, so every GetEnumerator call continues from the shared position instead of
''' starting over.
''' </summary>
Public Class TypedEnumerable(Of T)
    Implements IEnumerable(Of T)
    Private iterator As IEnumerator

    Public Sub New(ByVal enumerable As IEnumerable)
        iterator = enumerable.GetEnumerator
    End Sub

    Public Sub New(ByVal iterator As IEnumerator)
        Me.iterator = iterator
    End Sub

    Public Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

    Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
        Return New TypedEnumerator(Of T)(iterator)
    End Function
End Class
