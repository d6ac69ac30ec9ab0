' Stand-in for the events the add-in registers (Revit API, not available here): UIApplication.Idling
' and DialogBoxShowing (Autodesk.Revit.UI.Events), Application.DocumentClosing/DocumentClosed and the
' document event arguments (Autodesk.Revit.DB.Events), and the add-in id they report. The host raises
' them through RevitStandIn.Session.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Events

Namespace Autodesk.Revit.DB.Events

    Public Class RevitAPIEventArgs
        Inherits EventArgs
    End Class

    Public Class DocumentClosingEventArgs
        Inherits RevitAPIEventArgs

        Friend Sub New(document As Document)
            Me.Document = document
        End Sub

        Public ReadOnly Property Document As Document
    End Class

    Public Class DocumentClosedEventArgs
        Inherits RevitAPIEventArgs
    End Class

    Public Class DocumentSavingEventArgs
        Inherits RevitAPIEventArgs
    End Class

    Public Class DocumentSavedEventArgs
        Inherits RevitAPIEventArgs
    End Class

End Namespace

Namespace Autodesk.Revit.UI.Events

    Public Class IdlingEventArgs
        Inherits RevitAPIEventArgs
    End Class

    Public Class DialogBoxShowingEventArgs
        Inherits RevitAPIEventArgs

        Friend Overridden As Boolean
        Friend Result As Integer

        Public Overridable ReadOnly Property HelpId As Integer = -1

        ''' <summary>Answers the dialog with the given result; it is then not shown.</summary>
        Public Function OverrideResult(resultCode As Integer) As Boolean
            Overridden = True
            Result = resultCode
            Return True
        End Function
    End Class

    Public Class TaskDialogShowingEventArgs
        Inherits DialogBoxShowingEventArgs

        Friend Sub New(dialogId As String, message As String)
            Me.DialogId = dialogId
            Me.Message = message
        End Sub

        Public ReadOnly Property DialogId As String
        Public ReadOnly Property Message As String
    End Class

End Namespace

Namespace Autodesk.Revit.DB

    Partial Public Class AddInId
        Private ReadOnly _guid As Guid

        Public Sub New(val As Guid)
            _guid = val
        End Sub

        Public Function GetGUID() As Guid
            Return _guid
        End Function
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

        Friend Sub OnDocumentClosing(document As Document)
            RaiseEvent DocumentClosing(Me, New DocumentClosingEventArgs(document))
        End Sub

        Friend Sub OnDocumentClosed()
            RaiseEvent DocumentClosed(Me, New DocumentClosedEventArgs())
        End Sub
    End Class

End Namespace
