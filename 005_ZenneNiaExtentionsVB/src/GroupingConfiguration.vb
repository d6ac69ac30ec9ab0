' Supplies the grouping browser with a fixed list of nine selectable fields and with the set of
' fields shown by default. GetFilter builds the field list in code on each call, each field paired
' with a localization key. It then reads the saved selection for the filter. If there is none, it
' creates a default of three fields and saves it, so later calls read it back.
Imports System

Imports Tallenex.Gui
Imports ZenneNia.Extentions.Common.Controls

Friend Class GroupingConfiguration
    Inherits BidBrowserControler

    Public Sub New()

    End Sub
    ''' <summary>
    ''' Define default col names and serialization names for predefined Xml files
    ''' </summary>
    Public Overrides Sub GetFilter(ByRef filter As Common.Controls.DataSerializations.ElementFilter, ByRef filterSelected As Common.Controls.DataSerializations.ElementFilterSelected)
        ' Both outputs start as Nothing, so a failure before the filter is assigned returns
        ' Nothing for both.
        filter = Nothing
        filterSelected = Nothing

        Try
            Dim oFilter = New DataSerializations.ElementFilter()
            ' Groups stays empty; only fields are defined.
            oFilter.Fields = New List(Of Common.Controls.DataSerializations.Field)
            oFilter.Groups = New List(Of Common.Controls.DataSerializations.Group)
            ' The file name under which the filter saves and reads its selection.
            oFilter.SerializationName = "_InsertElementsGroupingConfiguration.xml"

            Dim field = New DataSerializations.Field()
            field.Name = "RelatedCategory"
            field.mlCode = "labelRelatedCategory"
            oFilter.Fields.Add(field)

            field = New DataSerializations.Field()
            field.Name = "InsertFamilyType"
            field.mlCode = "labelInsertFamilyType"
            oFilter.Fields.Add(field)

            field = New DataSerializations.Field()
            ' The field named Rule is shown under the labelFunctionName caption.
            field.Name = "Rule"
            field.mlCode = "labelFunctionName"
            oFilter.Fields.Add(field)

            field = New DataSerializations.Field()
            field.Name = "SEExtensionOption"
            field.mlCode = "labelSEExtensionOption"
            oFilter.Fields.Add(field)

            field = New DataSerializations.Field()
            field.Name = "DistributionBy"
            field.mlCode = "labelDistributionBy"
            oFilter.Fields.Add(field)

            field = New DataSerializations.Field()
            field.Name = "DistributionOn"
            field.mlCode = "labelDistributionOn"
            oFilter.Fields.Add(field)

            field = New DataSerializations.Field()
            field.Name = "LayoutDirection"
            field.mlCode = "labelLayoutDirection"
            oFilter.Fields.Add(field)

            field = New DataSerializations.Field()
            field.Name = "LayoutRule"
            field.mlCode = "labelLayoutRule"
            oFilter.Fields.Add(field)

            field = New DataSerializations.Field()
            field.Name = "Justification"
            field.mlCode = "labelJustification"
            oFilter.Fields.Add(field)

            filter = oFilter
            ' Only a missing saved selection causes the default to be built; a selection that
            ' exists is returned as stored.
            filterSelected = filter.DeserializeSelected()
            If filterSelected Is Nothing Then
                filterSelected = New DataSerializations.ElementFilterSelected()
                filterSelected.Fields = New List(Of String)()
                filterSelected.Groups = New List(Of String)()
                filterSelected.Fields.Add("RelatedCategory")
                filterSelected.Fields.Add("InsertFamilyType")
                filterSelected.Fields.Add("Rule")
                ' Saving the default means the next call reads it through DeserializeSelected
                ' instead of building it again.
                filter.SerializeSelected(filterSelected)
            End If

        Catch
        End Try
    End Sub
End Class
