''' <summary>
''' Explicit command codes for tree nodes, declared out of numeric order.
''' </summary>
Public Enum TreeViewNodeCommandType
    GetChildChild = 2
    GetChildFields = 3
    ShowChildFieldsData = 5
    GetChildRoomNumbers = 4
    Filter = 1
    ActiveNode = 7
End Enum
