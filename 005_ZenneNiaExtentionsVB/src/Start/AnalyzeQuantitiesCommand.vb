Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI

Namespace Start
    ''' <summary>
    ''' The family types of the selected elements' categories counted per grouping; in a legend
    ''' view the form also builds the quantity legend. Kept when the form closes with OK.
    ''' </summary>
    <Transaction(TransactionMode.Manual)>
    Public Class AnalyzeQuantitiesCommand
        Implements IExternalCommand

        Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements IExternalCommand.Execute
            Dim uiApp = commandData.Application
            Using transaction As New Transaction(uiApp.ActiveUIDocument.Document, "Analyse Quantities")
                transaction.Start()
                Dim result = New AnalyzeQuantities(uiApp, "Analyse Quantities").InformationDetailing()
                If result = Result.Succeeded Then transaction.Commit() Else transaction.RollBack()
                Return result
            End Using
        End Function
    End Class
End Namespace
