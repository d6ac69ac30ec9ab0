' Stand-in for Autodesk.Revit.UI.UIApplication, UIDocument and Selection (Revit API, not available here).
Imports Autodesk.Revit.DB

Namespace Autodesk.Revit.UI

    Partial Public Class UIApplication
        Private ReadOnly _application As ApplicationServices.Application
        Private _active As UIDocument

        Public Sub New(application As ApplicationServices.Application)
            _application = application
        End Sub

        Public ReadOnly Property Application As ApplicationServices.Application
            Get
                Return _application
            End Get
        End Property

        Public ReadOnly Property ActiveUIDocument As UIDocument
            Get
                Return _active
            End Get
        End Property

        Public Function OpenAndActivateDocument(fileName As String) As UIDocument
            _active = New UIDocument(_application.OpenDocumentFile(fileName))
            Return _active
        End Function
    End Class

    Partial Public Class UIDocument
        Private ReadOnly _document As Document

        Public Sub New(document As Document)
            _document = document
        End Sub

        Public ReadOnly Property Document As Document
            Get
                Return _document
            End Get
        End Property

        Public ReadOnly Property Selection As Selection.Selection
            Get
                Return New Selection.Selection(_document)
            End Get
        End Property

        Public Sub RefreshActiveView()
        End Sub
    End Class

End Namespace

Namespace Autodesk.Revit.UI.Selection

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
    End Class

End Namespace

Namespace Autodesk.Revit.DB
    Partial Public Class Document
        Friend ReadOnly SelectedIds As New List(Of ElementId)
    End Class
End Namespace
