' Stand-in for Autodesk.Revit.UI.TaskDialog (Revit API, not available here): raises DialogBoxShowing,
' then, unless a handler answered it, shows a message box and prints the dialog on the console.
Imports System.Windows.Forms
Imports Autodesk.Revit.UI.Events
Imports RevitStandIn

Namespace Autodesk.Revit.UI

    Public Enum TaskDialogResult
        None = 0
        Ok = 1
        Cancel = 2
        Close = 8
    End Enum

    Partial Public Class TaskDialog
        Private ReadOnly _title As String

        Public Sub New(title As String)
            _title = title
        End Sub

        Public ReadOnly Property Title As String
            Get
                Return _title
            End Get
        End Property

        Public Property Id As String = ""
        Public Property MainInstruction As String = ""

        Public Shared Function Show(title As String, mainInstruction As String) As TaskDialogResult
            Return New TaskDialog(title) With {.MainInstruction = mainInstruction}.Show()
        End Function

        Public Function Show() As TaskDialogResult
            Dim e As New TaskDialogShowingEventArgs(Id, MainInstruction)
            If Session.Application IsNot Nothing Then Session.Application.OnDialogBoxShowing(e)
            Console.WriteLine("[" & _title & "] " & MainInstruction & If(e.Overridden, " (answered: " & e.Result & ")", ""))
            If e.Overridden Then Return CType(e.Result, TaskDialogResult)
            MessageBox.Show(MainInstruction, _title)
            Return TaskDialogResult.Close
        End Function
    End Class

End Namespace
