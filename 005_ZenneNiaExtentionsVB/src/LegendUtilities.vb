Imports Autodesk.Revit.DB

''' <summary>
''' Legend components: the view directions they can be shown in, and the category and view
''' direction of the components a legend block holds.
''' </summary>
Public NotInheritable Class LegendUtilities
    ''' <summary>Name and Value (the LEGEND_COMPONENT_VIEW number) of each view direction.</summary>
    Public Shared Function GetLegenComponentViews() As DataTable
        Dim views As New DataTable("LegendComponentViews")
        views.Columns.Add("Name")
        views.Columns.Add("Value", GetType(Integer))
        views.Rows.Add("Floor Plan", -8)
        views.Rows.Add("Elevation: Front", -7)
        views.Rows.Add("Elevation: Back", -6)
        views.Rows.Add("Elevation: Left", -5)
        views.Rows.Add("Elevation: Right", -4)
        Return views
    End Function

    ''' <summary>
    ''' The category of the type the first legend component of the set shows, and its view
    ''' direction. Both stay as given when the set holds no legend component.
    ''' </summary>
    Public Shared Sub GetLegendComponentCategoryData(ByVal document As Document, ByVal elements As ElementSet, ByRef categoryId As Integer, ByRef viewId As Integer)
        If elements Is Nothing Then Return
        For Each element As Element In elements
            Dim component = element.Parameter(BuiltInParameter.LEGEND_COMPONENT)
            If component Is Nothing Then Continue For
            Dim shown = document.GetElement(component.AsElementId())
            If shown IsNot Nothing AndAlso shown.Category IsNot Nothing Then categoryId = shown.Category.Id.IntegerValue
            Dim view = element.Parameter(BuiltInParameter.LEGEND_COMPONENT_VIEW)
            If view IsNot Nothing Then viewId = view.AsInteger()
            Return
        Next
    End Sub
End Class
