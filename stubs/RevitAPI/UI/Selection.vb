' Stand-in for Autodesk.Revit.UI.Selection (Revit API, not available here): the document's current
' selection and picks. A pick is answered by the host: from its --pick ids (Session.PickAnswers), else
' from a list dialog of the elements the caller's filter allows. A cancelled pick throws
' Autodesk.Revit.Exceptions.OperationCanceledException, as Revit does. A pick meets the element at its
' location (see PointOn); PickPoint gives that point of the element picked.
Imports System.Drawing
Imports System.Windows.Forms
Imports Autodesk.Revit.DB
Imports RevitStandIn

Namespace Autodesk.Revit.UI.Selection

    Public Enum ObjectType
        Element = 1
    End Enum

    Public Interface ISelectionFilter
        Function AllowElement(elem As Element) As Boolean
        Function AllowReference(reference As Reference, position As XYZ) As Boolean
    End Interface

    ''' <summary>The current selection; it belongs to the document, so every UIDocument of it shares it.</summary>
    Partial Public Class Selection
        Private ReadOnly _document As Document

        Friend Sub New(document As Document)
            _document = document
        End Sub

        Public Function GetElementIds() As ICollection(Of ElementId)
            Return New List(Of ElementId)(_document.SelectedIds)
        End Function

        Public Sub SetElementIds(elementIds As ICollection(Of ElementId))
            _document.SelectedIds.Clear()
            _document.SelectedIds.AddRange(elementIds)
        End Sub

        ''' <summary>The selected elements; adding to or clearing the set changes the selection.</summary>
        Public ReadOnly Property Elements As SelElementSet
            Get
                Return New SelElementSet(_document)
            End Get
        End Property

        Public Function PickObject(objectType As ObjectType) As Reference
            Return PickObject(objectType, Nothing, "")
        End Function

        Public Function PickObject(objectType As ObjectType, statusPrompt As String) As Reference
            Return PickObject(objectType, Nothing, statusPrompt)
        End Function

        Public Function PickObject(objectType As ObjectType, selectionFilter As ISelectionFilter, statusPrompt As String) As Reference
            Return Picked(Pick(selectionFilter, statusPrompt, False)(0))
        End Function

        Public Function PickPoint(statusPrompt As String) As XYZ
            Return PointOn(Pick(Nothing, statusPrompt, False)(0))
        End Function

        Private Shared Function Picked(element As Element) As Reference
            Return New Reference(element) With {.PickedPoint = PointOn(element)}
        End Function

        ''' <summary>Where a pick meets an element: its location point, the middle of its location curve,
        ''' else the centre of its bounding box.</summary>
        Private Shared Function PointOn(element As Element) As XYZ
            Dim location = element.Location
            If TypeOf location Is LocationPoint Then Return DirectCast(location, LocationPoint).Point
            If TypeOf location Is LocationCurve Then Return DirectCast(location, LocationCurve).Curve.Evaluate(0.5, True)
            Dim box = element.BoundingBox(Nothing)
            If box Is Nothing Then Return Nothing
            Return (box.Min + box.Max) / 2
        End Function

        Public Function PickElementsByRectangle(statusPrompt As String) As IList(Of Element)
            Return Pick(Nothing, statusPrompt, True)
        End Function

        ''' <summary>The elements picked, at least one; throws OperationCanceledException when none is.</summary>
        Private Function Pick(filter As ISelectionFilter, prompt As String, many As Boolean) As List(Of Element)
            Dim eligible As New List(Of Element)
            For Each e In _document.Elements.Values
                If TypeOf e Is ElementType OrElse TypeOf e Is Family Then Continue For
                If filter Is Nothing OrElse filter.AllowElement(e) Then eligible.Add(e)
            Next
            Dim picked As List(Of Element)
            Dim answers = Session.TakePickAnswers(many)
            If answers Is Nothing Then
                picked = PickDialog.Choose(eligible, prompt, many)
            Else
                picked = New List(Of Element)
                For Each id In answers
                    Dim e = _document.GetElement(New ElementId(id))
                    If e Is Nothing OrElse Not eligible.Contains(e) Then
                        Console.WriteLine("Pick " & id & " refused: not an element this pick allows")
                        picked.Clear()
                        Exit For
                    End If
                    picked.Add(e)
                Next
            End If
            If picked Is Nothing OrElse picked.Count = 0 Then
                Throw New Autodesk.Revit.Exceptions.OperationCanceledException("The user aborted the pick operation.")
            End If
            Return picked
        End Function
    End Class

    ''' <summary>The old selection set (Selection.Elements): a live view of the document's selection.</summary>
    Partial Public Class SelElementSet
        Inherits ElementSet

        Private ReadOnly _document As Document

        Friend Sub New(document As Document)
            _document = document
            For Each id In document.SelectedIds
                Dim e = document.GetElement(id)
                If e IsNot Nothing Then Items.Add(e)
            Next
        End Sub

        Public Sub Add(element As Element)
            If Insert(element) Then _document.SelectedIds.Add(element.Id)
        End Sub

        Public Sub Remove(element As Element)
            [Erase](element)
            _document.SelectedIds.RemoveAll(Function(id) id = element.Id)
        End Sub

        Public Shadows Sub Clear()
            MyBase.Clear()
            _document.SelectedIds.Clear()
        End Sub
    End Class

    ''' <summary>The host's list dialog for a pick that no --pick id answers.</summary>
    Friend NotInheritable Class PickDialog
        Private Sub New()
        End Sub

        Public Shared Function Choose(eligible As List(Of Element), prompt As String, many As Boolean) As List(Of Element)
            Using form As New Form With {.Text = If(String.IsNullOrEmpty(prompt), "Pick", prompt), .Size = New Size(420, 360),
                                         .StartPosition = FormStartPosition.CenterScreen, .MinimizeBox = False, .MaximizeBox = False}
                Dim list As New ListBox With {.Dock = DockStyle.Fill, .SelectionMode = If(many, SelectionMode.MultiExtended, SelectionMode.One)}
                For Each e In eligible
                    list.Items.Add(e.Id.ToString() & ": " & If(e.Category Is Nothing, "", e.Category.Name & " - ") & e.Name)
                Next
                Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
                Dim cancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}
                Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .AutoSize = True}
                buttons.Controls.Add(cancel)
                buttons.Controls.Add(ok)
                form.Controls.Add(list)
                form.Controls.Add(buttons)
                form.AcceptButton = ok
                form.CancelButton = cancel
                Dim picked As New List(Of Element)
                If form.ShowDialog() = DialogResult.OK Then
                    For Each index As Integer In list.SelectedIndices
                        picked.Add(eligible(index))
                    Next
                End If
                Return picked
            End Using
        End Function
    End Class

End Namespace

Namespace Autodesk.Revit.DB

    ''' <summary>A reference to an element, as a pick gives it.</summary>
    Partial Public Class Reference
        Private ReadOnly _elementId As ElementId

        Public Sub New(element As Element)
            _elementId = element.Id
        End Sub

        Public ReadOnly Property ElementId As ElementId
            Get
                Return _elementId
            End Get
        End Property

        Friend PickedPoint As XYZ

        ''' <summary>The point where a pick met the element.</summary>
        Public ReadOnly Property GlobalPoint As XYZ
            Get
                Return PickedPoint
            End Get
        End Property
    End Class

    Partial Public Class Document
        Friend ReadOnly SelectedIds As New List(Of ElementId)

        Public Function GetElement(reference As Reference) As Element
            If reference Is Nothing Then Return Nothing
            Return GetElement(reference.ElementId)
        End Function
    End Class

End Namespace
