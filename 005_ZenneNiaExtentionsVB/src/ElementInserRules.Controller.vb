Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports TelveTor.ElementUtils

Partial Public Class ElementInserRules
    ''' <summary>The rules of the insert dialog, run for its controller.</summary>
    Friend Shared Function init(ByVal uiApp As UIApplication, ByVal controler As InsertElementsControler) As ElementInserRules
        Dim rules As New ElementInserRules
        rules._uiApp = uiApp
        rules._controler = controler
        Return rules
    End Function

    ''' <summary>Id and Name of the placement rules the controller's rules library lists.</summary>
    Friend Function GetElementInserRulesTypes() As DataTable
        Return Rule.GetElementInserRulesTypes(_controler._rulesConfiguration.LibraryLocation)
    End Function

    ''' <summary>
    ''' The elements the components are placed for are the rows of the elements grid. Rows whose
    ''' element was deleted from its model since the grid was filled are dropped; when none is
    ''' left the user is told that nothing can be placed.
    ''' </summary>
    Friend Sub CheckRelatedElements(ByVal selectedComponents As DataTable, ByVal relatedElements As DataGridView, ByVal uiApp As UIApplication)
        Dim table = TryCast(relatedElements.DataSource, DataTable)
        If table Is Nothing OrElse selectedComponents Is Nothing OrElse selectedComponents.Rows.Count = 0 Then Return
        For Each row As DataRow In table.Rows.Cast(Of DataRow)().ToList()
            Dim element = TryCast(row("ElementObject"), Element)
            If element Is Nothing OrElse CollectorUtils.GetElement(element.Document, element.Id) Is Nothing Then
                table.Rows.Remove(row)
            End If
        Next
        If table.Rows.Count = 0 Then UtilitiesVB.ShowMessage("messageNoRelatedElements")
    End Sub
End Class
