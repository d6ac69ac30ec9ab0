''' <summary>
''' Keeps an ordered list of TreeViewNodeCommand entries; both constructors create the list, and the
''' first also adds one entry. AddCommand appends without checking for duplicates, and RemoveCommand
''' removes one matching reference. GetCommand returns the first entry of a type or Nothing, so it
''' does not return later entries of the same type.
''' </summary>
Public Class TreeViewNodeCommands
    Public Commands As List(Of TreeViewNodeCommand)

    Public Sub New(oType As TreeViewNodeCommandType,
                   ByRef oValue As Object)
        Commands = New List(Of TreeViewNodeCommand)
        Commands.Add(New TreeViewNodeCommand(oType, oValue))
    End Sub

    Public Sub New()
        Commands = New List(Of TreeViewNodeCommand)
    End Sub
    Public Sub AddCommand(oType As TreeViewNodeCommandType,
                          ByRef oValue As Object)
        Commands.Add(New TreeViewNodeCommand(oType, oValue))
    End Sub

    Public Sub RemoveCommand(item As TreeViewNodeCommand)
        Commands.Remove(item)
    End Sub
    Public Function GetCommand(oCommandType As TreeViewNodeCommandType) As TreeViewNodeCommand
        For Each oCommand In Commands
            If oCommand.Type = oCommandType Then
                Return oCommand
            End If
        Next
        Return Nothing
    End Function

End Class
