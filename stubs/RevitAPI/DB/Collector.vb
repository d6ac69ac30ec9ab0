' Stand-in for Autodesk.Revit.DB.FilteredElementCollector and the element filters the code builds
' (Revit API, not available here): a query over the in-memory model, in element id order.
Imports System.Linq

Namespace Autodesk.Revit.DB

    Partial Public Class FilteredElementCollector
        Implements IEnumerable(Of Element)

        Private ReadOnly _document As Document
        Private ReadOnly _filters As New List(Of ElementFilter)

        Public Sub New(document As Document)
            If document Is Nothing Then Throw New Autodesk.Revit.Exceptions.ArgumentNullException("document")
            _document = document
        End Sub

        ''' <summary>Only the elements visible in the view: not hidden there and, for view-specific ones, owned by it.</summary>
        Public Sub New(document As Document, viewId As ElementId)
            Me.New(document)
            Dim view = TryCast(document.GetElement(viewId), View)
            If view Is Nothing Then Throw New Autodesk.Revit.Exceptions.ArgumentException("viewId is not a view.")
            Dim hidden = view.HiddenIds()
            _filters.Add(New PredicateFilter(Function(e) Not TypeOf e Is ElementType AndAlso Not hidden.Contains(e.Record.Id) AndAlso
                                                 (Not e.ViewSpecific OrElse e.OwnerViewId = viewId)))
        End Sub

        Public Sub New(document As Document, elementIds As ICollection(Of ElementId))
            Me.New(document)
            Dim ids As New HashSet(Of Integer)(elementIds.Select(Function(i) i.IntegerValue))
            _filters.Add(New PredicateFilter(Function(e) ids.Contains(e.Record.Id)))
        End Sub

        Public Function WherePasses(filter As ElementFilter) As FilteredElementCollector
            _filters.Add(filter)
            Return Me
        End Function

        Public Function OfCategory(category As BuiltInCategory) As FilteredElementCollector
            Return WherePasses(New ElementCategoryFilter(category))
        End Function

        Public Function OfCategoryId(categoryId As ElementId) As FilteredElementCollector
            Return WherePasses(New ElementCategoryFilter(categoryId))
        End Function

        Public Function OfClass(type As Type) As FilteredElementCollector
            Return WherePasses(New ElementClassFilter(type))
        End Function

        Public Function WhereElementIsElementType() As FilteredElementCollector
            Return WherePasses(New ElementIsElementTypeFilter(False))
        End Function

        Public Function WhereElementIsNotElementType() As FilteredElementCollector
            Return WherePasses(New ElementIsElementTypeFilter(True))
        End Function

        Public Function WhereElementIsViewIndependent() As FilteredElementCollector
            Return WherePasses(New PredicateFilter(Function(e) Not e.ViewSpecific))
        End Function

        Public Function Excluding(idsToExclude As ICollection(Of ElementId)) As FilteredElementCollector
            Return WherePasses(New ExclusionFilter(idsToExclude))
        End Function

        Public Function ToElements() As IList(Of Element)
            Return Matches().ToList()
        End Function

        Public Function ToElementIds() As ICollection(Of ElementId)
            Return Matches().Select(Function(e) e.Id).ToList()
        End Function

        Public Function FirstElement() As Element
            Return Matches().FirstOrDefault()
        End Function

        Public Function FirstElementId() As ElementId
            Dim first = FirstElement()
            Return If(first Is Nothing, ElementId.InvalidElementId, first.Id)
        End Function

        Public Function GetElementCount() As Integer
            Return Matches().Count()
        End Function

        Private Function Matches() As IEnumerable(Of Element)
            Dim ordered = _document.Elements.Values.OrderBy(Function(e) e.Record.Id).ToList()
            Return ordered.Where(Function(e) _filters.All(Function(f) f.PassesFilter(e)))
        End Function

        Public Function GetEnumerator() As IEnumerator(Of Element) Implements IEnumerable(Of Element).GetEnumerator
            Return Matches().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public MustInherit Class ElementFilter
        Public MustOverride Function PassesFilter(element As Element) As Boolean

        Public Function PassesFilter(document As Document, elementId As ElementId) As Boolean
            Dim element = document.GetElement(elementId)
            Return element IsNot Nothing AndAlso PassesFilter(element)
        End Function
    End Class

    Public MustInherit Class ElementQuickFilter
        Inherits ElementFilter
    End Class

    Public MustInherit Class ElementSlowFilter
        Inherits ElementFilter
    End Class

    ''' <summary>The stand-in's own filter for collector constructors that limit the elements.</summary>
    Friend Class PredicateFilter
        Inherits ElementQuickFilter

        Private ReadOnly _test As Func(Of Element, Boolean)

        Friend Sub New(test As Func(Of Element, Boolean))
            _test = test
        End Sub

        Public Overrides Function PassesFilter(element As Element) As Boolean
            Return _test(element)
        End Function
    End Class

    Partial Public Class ElementCategoryFilter
        Inherits ElementQuickFilter

        Private ReadOnly _categoryId As Integer
        Private ReadOnly _inverted As Boolean

        Public Sub New(category As BuiltInCategory)
            Me.New(category, False)
        End Sub

        Public Sub New(category As BuiltInCategory, inverted As Boolean)
            _categoryId = CInt(category)
            _inverted = inverted
        End Sub

        Public Sub New(categoryId As ElementId)
            Me.New(categoryId, False)
        End Sub

        Public Sub New(categoryId As ElementId, inverted As Boolean)
            _categoryId = categoryId.IntegerValue
            _inverted = inverted
        End Sub

        Public Overrides Function PassesFilter(element As Element) As Boolean
            Dim category = element.Category
            Return (category IsNot Nothing AndAlso category.Id.IntegerValue = _categoryId) <> _inverted
        End Function
    End Class

    Partial Public Class ElementClassFilter
        Inherits ElementQuickFilter

        Private ReadOnly _type As Type
        Private ReadOnly _inverted As Boolean

        Public Sub New(type As Type)
            Me.New(type, False)
        End Sub

        Public Sub New(type As Type, inverted As Boolean)
            If type Is Nothing OrElse Not GetType(Element).IsAssignableFrom(type) Then
                Throw New Autodesk.Revit.Exceptions.ArgumentException("The type is not an element class.")
            End If
            _type = type
            _inverted = inverted
        End Sub

        Public Overrides Function PassesFilter(element As Element) As Boolean
            Return _type.IsInstanceOfType(element) <> _inverted
        End Function
    End Class

    ''' <summary>Passes element types, or with inverted set the other elements.</summary>
    Partial Public Class ElementIsElementTypeFilter
        Inherits ElementQuickFilter

        Private ReadOnly _inverted As Boolean

        Public Sub New()
            Me.New(False)
        End Sub

        Public Sub New(inverted As Boolean)
            _inverted = inverted
        End Sub

        Public Overrides Function PassesFilter(element As Element) As Boolean
            Return (TypeOf element Is ElementType) <> _inverted
        End Function
    End Class

    Partial Public Class ElementOwnerViewFilter
        Inherits ElementQuickFilter

        Private ReadOnly _viewId As ElementId
        Private ReadOnly _inverted As Boolean

        Public Sub New(viewId As ElementId)
            Me.New(viewId, False)
        End Sub

        Public Sub New(viewId As ElementId, inverted As Boolean)
            _viewId = viewId
            _inverted = inverted
        End Sub

        Public Overrides Function PassesFilter(element As Element) As Boolean
            Return (element.OwnerViewId = _viewId) <> _inverted
        End Function
    End Class

    ''' <summary>Passes elements whose "CurveDriven" property is set (line-based family instances), or the others.</summary>
    Partial Public Class ElementIsCurveDrivenFilter
        Inherits ElementQuickFilter

        Private ReadOnly _inverted As Boolean

        Public Sub New()
            Me.New(False)
        End Sub

        Public Sub New(inverted As Boolean)
            _inverted = inverted
        End Sub

        Public Overrides Function PassesFilter(element As Element) As Boolean
            Return (element.GetProperty("CurveDriven") = "true") <> _inverted
        End Function
    End Class

    Partial Public Class ExclusionFilter
        Inherits ElementQuickFilter

        Private ReadOnly _ids As HashSet(Of Integer)

        Public Sub New(idsToExclude As ICollection(Of ElementId))
            _ids = New HashSet(Of Integer)(idsToExclude.Select(Function(i) i.IntegerValue))
        End Sub

        Public Overrides Function PassesFilter(element As Element) As Boolean
            Return Not _ids.Contains(element.Record.Id)
        End Function
    End Class

    Partial Public Class FamilyInstanceFilter
        Inherits ElementQuickFilter

        Private ReadOnly _symbolId As ElementId

        Public Sub New(document As Document, familySymbolId As ElementId)
            _symbolId = familySymbolId
        End Sub

        Public Overrides Function PassesFilter(element As Element) As Boolean
            Return TypeOf element Is FamilyInstance AndAlso element.GetTypeId() = _symbolId
        End Function
    End Class

    Public MustInherit Class ElementLogicalFilter
        Inherits ElementFilter

        Protected ReadOnly Filters As New List(Of ElementFilter)

        Protected Sub New(filters As IEnumerable(Of ElementFilter))
            Me.Filters.AddRange(filters)
        End Sub

        Public Function GetFilters() As IList(Of ElementFilter)
            Return New List(Of ElementFilter)(Filters)
        End Function
    End Class

    Partial Public Class LogicalAndFilter
        Inherits ElementLogicalFilter

        Public Sub New(filter1 As ElementFilter, filter2 As ElementFilter)
            MyBase.New({filter1, filter2})
        End Sub

        Public Sub New(filters As IList(Of ElementFilter))
            MyBase.New(filters)
        End Sub

        Public Overrides Function PassesFilter(element As Element) As Boolean
            Return Filters.All(Function(f) f.PassesFilter(element))
        End Function
    End Class

    Partial Public Class LogicalOrFilter
        Inherits ElementLogicalFilter

        Public Sub New(filter1 As ElementFilter, filter2 As ElementFilter)
            MyBase.New({filter1, filter2})
        End Sub

        Public Sub New(filters As IList(Of ElementFilter))
            MyBase.New(filters)
        End Sub

        Public Overrides Function PassesFilter(element As Element) As Boolean
            Return Filters.Any(Function(f) f.PassesFilter(element))
        End Function
    End Class

End Namespace
