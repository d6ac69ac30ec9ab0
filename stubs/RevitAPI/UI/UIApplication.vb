' Stand-in for Autodesk.Revit.UI.UIApplication and UIDocument (Revit API, not available here).
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI.Events
Imports RevitStandIn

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

        Public ReadOnly Property ActiveAddInId As AddInId
            Get
                Return _application.ActiveAddInId
            End Get
        End Property

        ''' <summary>Raised by the host while it waits for the user (see Session.RaiseIdling).</summary>
        Public Event Idling As EventHandler(Of IdlingEventArgs)

        ''' <summary>Raised before a dialog shows; a handler may answer it instead of the user.</summary>
        Public Event DialogBoxShowing As EventHandler(Of DialogBoxShowingEventArgs)

        Friend ReadOnly Property HasIdlingHandlers As Boolean
            Get
                Return IdlingEvent IsNot Nothing
            End Get
        End Property

        Friend Sub OnIdling()
            RaiseEvent Idling(Me, New IdlingEventArgs())
        End Sub

        Friend Sub OnDialogBoxShowing(e As DialogBoxShowingEventArgs)
            RaiseEvent DialogBoxShowing(Me, e)
        End Sub

        Public Function OpenAndActivateDocument(fileName As String) As UIDocument
            Dim document = _application.OpenDocumentFile(fileName)
            Session.OpenDocuments.Add(document)
            _active = New UIDocument(document)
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

        ''' <summary>The host's application (Revit has one per session).</summary>
        Public ReadOnly Property Application As UIApplication
            Get
                Return Session.Application
            End Get
        End Property

        Public ReadOnly Property Selection As Selection.Selection
            Get
                Return New Selection.Selection(_document)
            End Get
        End Property

        Public ReadOnly Property ActiveView As View
            Get
                Return _document.ActiveView
            End Get
        End Property

        Public Sub RefreshActiveView()
        End Sub

        ''' <summary>Prints the elements shown. Element types and elements of other documents appear in no
        ''' view: for those Revit's "no good view" dialog comes up (DialogBoxShowing can answer it).</summary>
        Public Sub ShowElements(elements As ElementSet)
            Dim ids As New List(Of String)
            Dim shown = elements.Size > 0
            For Each e As Element In elements
                If TypeOf e Is ElementType OrElse e.Document IsNot _document OrElse _document.GetElement(e.Id) Is Nothing Then shown = False
                ids.Add(e.Id.ToString())
            Next
            If shown Then
                Console.WriteLine("Shown elements: " & String.Join(", ", ids))
            Else
                Dim dialog As New TaskDialog("Revit") With {.MainInstruction = "There is no open view that shows any of the highlighted elements."}
                dialog.Show()
            End If
        End Sub
    End Class

End Namespace
