' Stand-in for Autodesk.Revit.DB.FilteredElementCollector and the element filters the code builds
' (Revit API, not available here): a query over the in-memory model, in element id order.
Imports System.Linq
Imports Autodesk.Revit.DB
Imports RevitStandIn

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
            Return WherePasses(New PredicateFilter(Function(e) TypeOf e Is ElementType))
        End Function

        Public Function WhereElementIsNotElementType() As FilteredElementCollector
            Return WherePasses(New PredicateFilter(Function(e) Not TypeOf e Is ElementType))
        End Function

        Public Function WhereElementIsViewIndependent() As FilteredElementCollector
            Return WherePasses(New PredicateFilter(Function(e) Not e.ViewSpecific))
        End Function

        Public Function Excluding(idsToExclude As ICollection(Of ElementId)) As FilteredElementCollector
            Dim ids As New HashSet(Of Integer)(idsToExclude.Select(Function(i) i.IntegerValue))
            Return WherePasses(New PredicateFilter(Function(e) Not ids.Contains(e.Record.Id)))
        End Function

        Public Function ToElements() As IList(Of Element)
            Return Matches().ToList()
        End Function

        Public Function FirstElement() As Element
            Return Matches().FirstOrDefault()
        End Function

        ''' <summary>
        ''' Nothing checks that a filter was applied, so an unfiltered collector yields every
        ''' element, element types included. Revit throws an InvalidOperationException when elements
        ''' are taken before any filter is applied.
        ''' </summary>
        Private Function Matches() As IEnumerable(Of Element)
            ' Results come sorted by element id here, while Revit promises no order for a
            ' collector's elements.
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
    End Class

    Partial Public Class ElementCategoryFilter
        Inherits PredicateFilter

        Public Sub New(category As BuiltInCategory)
            Me.New(category, False)
        End Sub

        Public Sub New(category As BuiltInCategory, inverted As Boolean)
            MyBase.New(Function(e) (e.Category IsNot Nothing AndAlso e.Category.Id.IntegerValue = CInt(category)) <> inverted)
        End Sub

        Public Sub New(categoryId As ElementId)
            Me.New(CType(categoryId.IntegerValue, BuiltInCategory), False)
        End Sub
    End Class

    Partial Public Class ElementClassFilter
        Inherits PredicateFilter

        Public Sub New(type As Type)
            MyBase.New(Function(e) type.IsInstanceOfType(e))
            If type Is Nothing OrElse Not GetType(Element).IsAssignableFrom(type) Then
                Throw New Autodesk.Revit.Exceptions.ArgumentException("The type is not an element class.")
            End If
        End Sub
    End Class

    Partial Public Class ElementOwnerViewFilter
        Inherits PredicateFilter

        Public Sub New(viewId As ElementId)
            MyBase.New(Function(e) e.OwnerViewId = viewId)
        End Sub
    End Class

    ''' <summary>Passes elements whose "CurveDriven" property is set (line-based family instances), or the others.</summary>
    Partial Public Class ElementIsCurveDrivenFilter
        Inherits PredicateFilter

        Public Sub New(inverted As Boolean)
            MyBase.New(Function(e) (e.GetProperty("CurveDriven") = "true") <> inverted)
        End Sub
    End Class

    Public MustInherit Class ElementLogicalFilter
        Inherits ElementFilter

        Friend ReadOnly Filters As New List(Of ElementFilter)

        Friend Sub New(filters As IEnumerable(Of ElementFilter))
            Me.Filters.AddRange(filters)
        End Sub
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

        Public Sub New(filters As IList(Of ElementFilter))
            MyBase.New(filters)
        End Sub

        Public Overrides Function PassesFilter(element As Element) As Boolean
            Return Filters.Any(Function(f) f.PassesFilter(element))
        End Function
    End Class

End Namespace

Namespace RevitStandIn

    ''' <summary>Part of the stand-in (not a Revit type): a filter that passes the elements a test
    ''' accepts; the collector's own limits and most Revit filters are such tests.</summary>
    Public Class PredicateFilter
        Inherits ElementFilter

        Private ReadOnly _test As Func(Of Element, Boolean)

        Friend Sub New(test As Func(Of Element, Boolean))
            _test = test
        End Sub

        Public Overrides Function PassesFilter(element As Element) As Boolean
            Return _test(element)
        End Function
    End Class

End Namespace
