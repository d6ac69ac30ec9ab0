Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI

Namespace Start
    ''' <summary>
    ''' The elements of the selected elements' category (or of a category the user picks) in a
    ''' grouped table, to filter and edit. The edits are kept when the table is closed with OK.
    ''' </summary>
    <Transaction(TransactionMode.Manual)>
    Public Class InsertElementsCommand
        Implements IExternalCommand

        Friend Const Caption As String = "Insert Elements"

        Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements IExternalCommand.Execute
            Return Run(commandData.Application, 0)
        End Function

        ''' <summary>One transaction holds the run: committed on OK, rolled back otherwise.</summary>
        Friend Shared Function Run(ByVal uiApp As UIApplication, ByVal tabIndex As Integer) As Result
            Using transaction As New Transaction(uiApp.ActiveUIDocument.Document, Caption)
                transaction.Start()
                Dim insert As New InsertElements.InsertElements(uiApp, Caption, ZenneNia.Extentions.Start.AddinSettings.LibraryPath)
                insert.TabControlMainSelectedIndex = tabIndex
                Dim result = insert.ElementParametersInsert()
                If result = Result.Succeeded Then transaction.Commit() Else transaction.RollBack()
                Return result
            End Using
        End Function
    End Class
End Namespace
