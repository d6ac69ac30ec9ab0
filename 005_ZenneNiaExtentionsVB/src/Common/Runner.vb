Namespace Global.ZenneNia.Extentions.Common.Controls.Modify2.Controllers.ModifyModlessFormControls
    ''' <summary>
    ''' Tasks a modeless form queues for the Idling handler, which runs them one per call inside the
    ''' model's API context. Callers lock the queue while they use it.
    ''' </summary>
    Public NotInheritable Class Runner
        Private Shared ReadOnly _tasks As New Queue(Of Action)

        Public Shared ReadOnly Property Tasks As Queue(Of Action)
            Get
                Return _tasks
            End Get
        End Property
    End Class
End Namespace
