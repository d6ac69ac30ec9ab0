' Part of the Revit stand-in (not a Revit type): what the host program needs to play Revit's part:
' creating the application, handing a command its data, and reading the ribbon an add-in built.
Imports Autodesk.Revit.UI

Namespace RevitStandIn

    Public NotInheritable Class Session

        Private Sub New()
        End Sub

        Public Shared Function CreateApplication() As UIApplication
            Return New UIApplication(New Autodesk.Revit.ApplicationServices.Application())
        End Function

        Public Shared Function CreateControlledApplication(application As UIApplication) As UIControlledApplication
            Return New UIControlledApplication(application)
        End Function

        Public Shared Function CreateCommandData(application As UIApplication) As ExternalCommandData
            Return New ExternalCommandData(application)
        End Function

        ''' <summary>Element ids that answer the next picks (the host's --pick), in order.</summary>
        Friend Shared ReadOnly PickAnswers As New Queue(Of Integer)

        Public Shared Sub SetPickAnswers(ids As IEnumerable(Of Integer))
            PickAnswers.Clear()
            For Each id In ids
                PickAnswers.Enqueue(id)
            Next
        End Sub

        ''' <summary>Every push button the add-in put on the ribbon, in order.</summary>
        Public Shared Function GetPushButtons(application As UIControlledApplication) As IList(Of PushButtonData)
            Dim result As New List(Of PushButtonData)
            For Each panel In application.Panels
                For Each item In panel.Items
                    Dim button = TryCast(item, PushButton)
                    If button IsNot Nothing Then result.Add(button.Data)
                Next
            Next
            Return result
        End Function
    End Class

End Namespace
