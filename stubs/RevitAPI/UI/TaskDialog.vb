' Stand-in for Autodesk.Revit.UI.TaskDialog (Revit API, not available here): raises DialogBoxShowing,
' then shows a message box and prints the dialog on the console.
Imports System.Windows.Forms
Imports Autodesk.Revit.UI.Events
Imports RevitStandIn

Namespace Autodesk.Revit.UI

    Partial Public Class TaskDialog
        Private ReadOnly _title As String

        Public Sub New(title As String)
            _title = title
        End Sub

        Public Property MainInstruction As String = ""

        Public Sub Show()
            If Session.Application IsNot Nothing Then Session.Application.OnDialogBoxShowing(New DialogBoxShowingEventArgs())
            Console.WriteLine("[" & _title & "] " & MainInstruction)
            MessageBox.Show(MainInstruction, _title)
        End Sub

        Public Shared Sub Show(title As String, mainInstruction As String)
            Call New TaskDialog(title) With {.MainInstruction = mainInstruction}.Show()
        End Sub
    End Class

End Namespace
