''' <summary>Category ids the insert rules compare with (Revit's BuiltInCategory values).</summary>
Public NotInheritable Class GlobalConstantsCategories
    ''' <summary>OST_Lines: model and detail lines, offered as an intersection category.</summary>
    Public Const Lines As Integer = -2000051
End Class
