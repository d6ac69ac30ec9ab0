' Stand-in for the events the add-in registers (Revit API, not available here): UIApplication.Idling
' and DialogBoxShowing (Autodesk.Revit.UI.Events), Application.DocumentClosing/DocumentClosed and the
' document event arguments (Autodesk.Revit.DB.Events), and the add-in id they report. The host raises
' them through RevitStandIn.Session.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Events

Namespace Autodesk.Revit.DB.Events

    Public Class DocumentClosingEventArgs
        Inherits EventArgs
    End Class

    Public Class DocumentClosedEventArgs
        Inherits EventArgs
    End Class

    Public Class DocumentSavingEventArgs
        Inherits EventArgs
    End Class

    Public Class DocumentSavedEventArgs
        Inherits EventArgs
    End Class

End Namespace

Namespace Autodesk.Revit.UI.Events

    Public Class IdlingEventArgs
        Inherits EventArgs
    End Class

    Public Class DialogBoxShowingEventArgs
        Inherits EventArgs

        ''' <summary>The result the dialog gives without being shown (the stand-in shows it anyway).</summary>
        Public Function OverrideResult(resultCode As Integer) As Boolean
            Return True
        End Function
    End Class

    Public Class TaskDialogShowingEventArgs
        Inherits DialogBoxShowingEventArgs

        Public Property DialogId As String
    End Class

End Namespace

Namespace Autodesk.Revit.DB

    Partial Public Class AddInId
        Public Sub New(val As Guid)
        End Sub
    End Class

End Namespace

Namespace Autodesk.Revit.ApplicationServices

    Partial Public Class Application
        Friend ActiveAddIn As AddInId

        ''' <summary>The add-in whose application or command runs now (the host sets it).</summary>
        Public ReadOnly Property ActiveAddInId As AddInId
            Get
                Return ActiveAddIn
            End Get
        End Property

        Public Event DocumentClosing As EventHandler(Of DocumentClosingEventArgs)
        Public Event DocumentClosed As EventHandler(Of DocumentClosedEventArgs)

        Friend Sub OnDocumentClosing()
            RaiseEvent DocumentClosing(Me, New DocumentClosingEventArgs())
        End Sub

        Friend Sub OnDocumentClosed()
            RaiseEvent DocumentClosed(Me, New DocumentClosedEventArgs())
        End Sub
    End Class

End Namespace
