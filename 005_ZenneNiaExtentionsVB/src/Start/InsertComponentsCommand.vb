Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI

Namespace Start
    ''' <summary>
    ''' The same table opened on its insert tab, to place components by rules at the listed
    ''' elements, configure the rules and load families.
    ''' </summary>
    <Transaction(TransactionMode.Manual)>
    Public Class InsertComponentsCommand
        Implements IExternalCommand

        Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements IExternalCommand.Execute
            Return InsertElementsCommand.Run(commandData.Application, 1)
        End Function
    End Class
End Namespace
