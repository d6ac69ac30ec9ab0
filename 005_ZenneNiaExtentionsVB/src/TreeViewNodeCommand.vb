''' <summary>
''' Pairs a TreeViewNodeCommandType with an arbitrary value; the parameterless constructor leaves
''' both at their defaults.
''' </summary>
Public Class TreeViewNodeCommand
    Public [Type] As TreeViewNodeCommandType
    Public Value As Object

    Public Sub New(oType As TreeViewNodeCommandType,
                   ByRef oValue As Object)
        Me.[Type] = oType
        Me.Value = oValue
    End Sub
    Public Sub New()
    End Sub
End Class
