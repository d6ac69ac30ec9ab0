Namespace PelreLiaSerialization
''' <summary>
''' типы аргументов
''' </summary>
Public Enum ParameterType
    ''' <summary>
    ''' Values start at 1, so 0 matches no member.
    ''' </summary>
    Instance = 1
    Type = 2
    System = 3
End Enum
End Namespace
