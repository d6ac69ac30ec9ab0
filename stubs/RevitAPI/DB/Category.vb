' Stand-in for Autodesk.Revit.DB.Category and Categories (Revit API, not available here): one
' category per BuiltInCategory value, named after the value.
Imports System.Text.RegularExpressions

Namespace Autodesk.Revit.DB

    Partial Public Class Category
        Private ReadOnly _builtIn As BuiltInCategory
        Private ReadOnly _name As String

        Friend Sub New(builtIn As BuiltInCategory, name As String)
            _builtIn = builtIn
            _name = name
        End Sub

        Public ReadOnly Property Id As ElementId
            Get
                Return New ElementId(_builtIn)
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property

        Friend ReadOnly Property BuiltIn As BuiltInCategory
            Get
                Return _builtIn
            End Get
        End Property

        ''' <summary>"OST_MechanicalEquipment" gives "Mechanical Equipment".</summary>
        Friend Shared Function NameFor(builtIn As BuiltInCategory) As String
            Dim text = [Enum].GetName(GetType(BuiltInCategory), builtIn)
            If text.StartsWith("OST_") Then text = text.Substring(4)
            Return Regex.Replace(text, "(?<=[a-z])(?=[A-Z])", " ")
        End Function
    End Class

    Partial Public Class Categories
        Implements IEnumerable

        Private ReadOnly _document As Document
        Private ReadOnly _items As New Dictionary(Of BuiltInCategory, Category)

        Friend Sub New(document As Document)
            _document = document
            For Each value As BuiltInCategory In [Enum].GetValues(GetType(BuiltInCategory))
                If value <> BuiltInCategory.INVALID AndAlso Not _items.ContainsKey(value) Then
                    _items(value) = New Category(value, Category.NameFor(value))
                End If
            Next
        End Sub

        Default Public ReadOnly Property Item(categoryId As BuiltInCategory) As Category
            Get
                Dim found As Category = Nothing
                _items.TryGetValue(categoryId, found)
                Return found
            End Get
        End Property

        Default Public ReadOnly Property Item(name As String) As Category
            Get
                For Each c In _items.Values
                    If c.Name = name Then Return c
                Next
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property Size As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.Values.GetEnumerator()
        End Function
    End Class

End Namespace
