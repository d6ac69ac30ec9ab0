' Part of the Revit stand-in (not a Revit type): what the host program needs to play Revit's part:
' creating the application, handing a command its data, reading the ribbon an add-in built, answering
' picks, and raising the events Revit raises (Idling while it waits, DocumentClosing/Closed).
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI

Namespace RevitStandIn

    Public NotInheritable Class Session

        Private Sub New()
        End Sub

        ''' <summary>The session's application (Revit has one); UIDocuments made by the add-in belong to it.</summary>
        Friend Shared Application As UIApplication

        ''' <summary>The documents opened in this session, in order.</summary>
        Friend Shared ReadOnly OpenDocuments As New List(Of Document)

        Public Shared Function CreateApplication() As UIApplication
            Application = New UIApplication(New Autodesk.Revit.ApplicationServices.Application())
            Return Application
        End Function

        Public Shared Function CreateControlledApplication(application As UIApplication) As UIControlledApplication
            Return New UIControlledApplication()
        End Function

        Public Shared Function CreateCommandData(application As UIApplication) As ExternalCommandData
            Return New ExternalCommandData(application)
        End Function

        ''' <summary>The add-in (its manifest AddInId) whose application or command runs next.</summary>
        Public Shared Sub SetActiveAddInId(application As UIApplication, addInId As Guid)
            application.Application.ActiveAddIn = New AddInId(addInId)
        End Sub

        ''' <summary>Element ids that answer the next picks (the host's --pick), in order.</summary>
        Friend Shared ReadOnly PickAnswers As New Queue(Of Integer)
        Private Shared _picksScripted As Boolean

        ''' <summary>With ids given, picks take them in order and are cancelled once they run out;
        ''' without, each pick asks the user in a list dialog.</summary>
        Public Shared Sub SetPickAnswers(ids As IEnumerable(Of Integer))
            PickAnswers.Clear()
            For Each id In ids
                PickAnswers.Enqueue(id)
            Next
            _picksScripted = PickAnswers.Count > 0
        End Sub

        ''' <summary>The ids answering one pick (all that are left for a multiple pick); Nothing when the
        ''' user is to be asked.</summary>
        Friend Shared Function TakePickAnswers(many As Boolean) As List(Of Integer)
            If Not _picksScripted Then Return Nothing
            Dim taken As New List(Of Integer)
            While PickAnswers.Count > 0 AndAlso (many OrElse taken.Count = 0)
                taken.Add(PickAnswers.Dequeue())
            End While
            Return taken
        End Function

        ''' <summary>Every push button the add-in put on the ribbon, in order.</summary>
        Public Shared Function GetPushButtons(application As UIControlledApplication) As IList(Of PushButtonData)
            Dim result As New List(Of PushButtonData)
            For Each panel In application.Panels
                For Each item In panel.Items
                    result.Add(item.Data)
                Next
            Next
            Return result
        End Function

        ''' <summary>Whether an add-in listens to Idling (a modeless form waits for it).</summary>
        Public Shared Function HasIdlingHandlers(application As UIApplication) As Boolean
            Return application.HasIdlingHandlers
        End Function

        ''' <summary>Raises UIApplication.Idling, as Revit does while it waits for the user.</summary>
        Public Shared Sub RaiseIdling(application As UIApplication)
            application.OnIdling()
        End Sub

        ''' <summary>Closes the active document: raises DocumentClosing and DocumentClosed.</summary>
        Public Shared Sub CloseActiveDocument(application As UIApplication)
            Dim document = application.ActiveUIDocument.Document
            application.Application.OnDocumentClosing()
            OpenDocuments.Remove(document)
            application.Application.OnDocumentClosed()
        End Sub
    End Class

End Namespace
