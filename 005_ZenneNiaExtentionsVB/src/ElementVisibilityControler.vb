' Hides and restores elements in the active Revit view and replaces the current UI selection.
' IsolateElements hides every visible, hideable, non-type element of a view that is not in the
' given set, and records what it actually hid in _hiddenElements. UnhideHiddenElements later
' restores exactly that record. A repeated isolation first restores the previous one, so at most
' one isolation is tracked at a time. Each visibility change runs inside a SubTransaction and is
' followed by document regeneration and a view refresh.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports TelveTor.ElementUtils


''' <summary>
''' класс по работе с отображением элементов
''' </summary>
''' <remarks></remarks>
Public Class ElementVisibilityControler
    Private _document As UIDocument
    ''' <summary>
    ''' Elements this instance has hidden and not yet restored; HiddenElementCount reports its size,
    ''' and it is emptied when UnhideHiddenElements passes it to UnhideElements.
    ''' </summary>
    Private _hiddenElements As New ElementSet
    Public ReadOnly Property HiddenElementCount() As Integer
        Get
            Return _hiddenElements.Size
        End Get

    End Property
    Public Sub New(ByVal doc As UIDocument)

        _document = doc

    End Sub

    ''' <summary>
    ''' показать все элементы
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub UnhideHiddenElements()
        Try
            UnhideElements(_hiddenElements)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' убрать из списка hidden элементы из списка elements
    ''' </summary>
    ''' <param name="elements"></param>
    ''' <remarks></remarks>
    Public Sub UnhideElements(ByVal elements As ElementSet)
        Try

    
        ' An empty set opens no transaction and causes no regeneration or refresh.
        If elements.Size > 0 Then
            ' удаляем из кспсика элементов дляя сокрытия 
            ' те что уже и так видны
            Dim trans As SubTransaction = New SubTransaction(_document.Document)
            If trans.Start() = TransactionStatus.Started Then
                For Each item As Object In elements

                    If item IsNot Nothing Then
                        ' item is typed Object, so IsHidden is resolved late-bound; only elements
                        ' hidden in the active view are unhidden, one per call.
                        If item.IsHidden(_document.Document.ActiveView) Then
                            Dim id As New ElementSet
                            id.Insert(CType(item, Element))
                            ViewUtils.UnHideElements(_document.Document.ActiveView, id)
                        End If
                    End If

                Next item
                ' The whole passed set is cleared, including entries that were already visible;
                ' when the set is _hiddenElements this resets the record so HiddenElementCount
                ' becomes 0.
                elements.Clear()
                trans.Commit()
                DocumentRefreshUtils.RegenerateDocument(_document.Document)
                _document.RefreshActiveView()
            End If
           
        End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Изолировать набор элементов на активном виде
    ''' </summary>
    ''' <param name="elementsToIsolate">набор элементов</param>
    ''' <remarks>
    ''' </remarks>
    Public Sub IsolateElements(ByVal elementsToIsolate As ElementSet)
        Try
            Dim view As View = _document.Document.ActiveView
            IsolateElements(elementsToIsolate, view)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Изолировать набор элементов на активном виде
    ''' </summary>
    ''' <param name="elementsToIsolate">набор элементов</param>
    ''' <param name="view">вид для скрытия - например текущий</param>
    ''' <remarks>
    ''' </remarks>
    Public Sub IsolateElements(ByVal elementsToIsolate As ElementSet, ByVal view As View)
        Dim trans As SubTransaction = Nothing
        Try


            ' Restoring the previous isolation first lets elements hidden by it be collected again
            ' as visible candidates, and keeps the record from mixing two isolations.
            If _hiddenElements.Size > 0 Then
                UnhideHiddenElements()
            End If
            trans = New SubTransaction(_document.Document)
            If trans.Start() = TransactionStatus.Started Then
                ' Сбор всех не скрытых элементов для скрытия

                Dim filter2 As New FilteredElementCollector(view.Document, view.Id)


                ' A collector scoped to view.Id yields elements shown in that view, and
                ' WhereElementIsNotElementType drops type elements before the checks below.
                Dim tList As Collections.Generic.IList(Of Element) _
                    = filter2.WhereElementIsNotElementType.ToElements

                For Each element As Element In tList
                    ' Only elements outside the isolate set that the view allows to be hidden and
                    ' that are still visible become hide candidates.
                    If Not elementsToIsolate.Contains(element) Then
                        If element.CanBeHidden(view) Then
                            If Not element.IsHidden(view) Then
                                
                                _hiddenElements.Insert(element)
                            End If
                        End If
                    End If

                Next


                Try
                    ' A failed hide is not fatal here, because the pass below rebuilds the record
                    ' from what the view actually shows.
                    ViewUtils.HideElements(view, _hiddenElements)
                Catch ex As Exception

                End Try
             

                ' Candidates the view still displays are erased from the record, so
                ' UnhideHiddenElements restores only what was really hidden. For example, 10
                ' candidates with 2 left visible leave a record of 8.
                Dim notHidden As New List(Of Element)
                For Each e As Element In _hiddenElements
                    If Not e.IsHidden(view) Then
                        notHidden.Add(e)
                    End If
                Next
                For Each e As Element In notHidden
                    _hiddenElements.Erase(e)
                Next
             

                Dim notIsolated As New List(Of Element)
                For Each e As Element In elementsToIsolate
                    If e IsNot Nothing Then
                        If Not e.IsHidden(view) Then
                            notIsolated.Add(e)
                        End If
                    End If
                Next
                For Each e As Element In notIsolated
                    elementsToIsolate.Erase(e)
                Next
                trans.Commit()
                DocumentRefreshUtils.RegenerateDocument(_document.Document)
                _document.RefreshActiveView()
            End If
        Catch ex As Exception
            ' Rollback is attempted only for a transaction that started and has not been
            ' committed, that is, a failure between Start and Commit.
            If trans IsNot Nothing AndAlso trans.HasStarted() AndAlso Not trans.HasEnded() Then
                trans.RollBack()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Выделить в модели
    ''' </summary>
    ''' <param name="ids"></param>
    ''' <remarks></remarks>
    Public Sub SelectElementInModel(ByVal ids As IEnumerable(Of Integer))
        Try
            Dim elements As New List(Of Element)
            ' Integer ids are resolved against the controller's own document before the
            ' element-based overload replaces the selection.
            For Each id As Integer In ids
                elements.Add(CollectorUtils.GetElement(_document.Document, id))
            Next id
            SelectElementInModel(elements, _document)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Выделить в модели
    ''' </summary>
    ''' <param name="elementsToSelect">элементы для выделения</param>
    ''' <remarks>стоит использовать методы с UIDocument</remarks>
    Public Sub SelectElementInModel(ByVal elementsToSelect As IEnumerable(Of Element))
        Try
            SelectElementInModel(elementsToSelect, _document)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' выделить элементы в модели
    ''' </summary>
    ''' <param name="ids">набор id </param>
    ''' <param name="doc">Document</param>
    ''' <remarks></remarks>
    Public Shared Sub SelectElementInModel(ByVal ids As IEnumerable(Of Integer), ByVal doc As Document)
        Try
            Dim elements As New List(Of Element)

            For Each id As Integer In ids
                Dim element As Element = CollectorUtils.GetElement(doc, id)
                elements.Add(element)

            Next id
            ' A UIDocument is built around the given Document so the shared UIDocument overload
            ' can do the selection.
            SelectElementInModel(elements, New UIDocument(doc))
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Выделить в модели элементы
    ''' </summary>
    ''' <param name="elementsToSelect">элементы для выделения</param>
    ''' <param name="doc">UIDocument</param>
    ''' <remarks>принцип - очистка текущего выделения, выделение, перерисовка вида</remarks>
    Public Shared Sub SelectElementInModel(ByVal elementsToSelect As IEnumerable(Of Element), ByVal doc As UIDocument)
        Try
            ' A Nothing argument leaves the existing selection unchanged; otherwise the selection
            ' is cleared first, so the result is exactly the given elements.
            If elementsToSelect IsNot Nothing Then
                doc.Selection.Elements.Clear()
                For Each item As Autodesk.Revit.DB.Element In elementsToSelect
                    doc.Selection.Elements.Add(item)
                Next item
                doc.RefreshActiveView()
            End If
        Catch ex As Exception

        End Try
    End Sub
End Class
