Namespace PelreLiaSerialization
''' <summary>
''' Определяет вывод объектов в таблицу
''' </summary>
Public Enum CollectElementsType
    ''' <summary>
    ''' None is 0, so an unassigned value means None.
    ''' </summary>
    None = 0
    OnlyWoNested = 1
    OnlyWithNested = 2
    All = 3
End Enum
End Namespace
