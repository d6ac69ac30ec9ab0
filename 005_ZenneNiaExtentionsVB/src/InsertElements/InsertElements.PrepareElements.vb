' Builds the data behind the parameter grid. It settles the category and element, loads that
' category's grouping settings and element viewer, and reads parameter definitions. It then puts
' the grouping fields into SelectedParameters and has the viewer fill the Elements table. WorkMode
' picks the entry point so later passes can skip selection, and the by-reference arguments return
' the settled state to the caller's fields. The RunConfiguration label is re-entered after the
' parameter dialog, rebuilding _dsData each time.
Imports System.IO
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI

Imports Tallenex.Mui
Imports ZenneNia.Extentions.Utilities

Namespace InsertElements
Partial Public Class InsertElements
    Private Function PrepareElements(ByRef bForceElementParameters As Boolean,
                                     ByRef oCategory As Category,
                                     ByRef bRunAgain As Boolean,
                                     ByRef oElement As Element,
                                     ByRef oFormData As PelreLiaSerialization.zaltezaFormData,
                                     ByRef rowFilter As String,
                                     ByRef groupingFileName As String,
                                     ByRef dtSelectedElements As DataTable,
                                     WorkMode As String) As Result
        Dim viewerFileName As String
        Dim viewer As PelreLiaSerialization.zaltezaElementViewer
        Dim isNewConfiguration As Boolean
        Dim parametersFound As Boolean
        Dim deleteRow As Boolean
        Dim dtParameters As DataTable
        Dim groupingParameters As List(Of PelreLiaSerialization.Parameter)
        Dim caption As String

        ' "RunAgain" runs the full path but keeps the AppDomain element filter, and "ShowElements"
        ' returns Succeeded at once. "RunConfiguration" keeps the current element, category and
        ' selected-elements table and rebuilds only the data. Any other value, such as "", clears
        ' the element filter and runs the full path.
        Select Case WorkMode
            Case "RunAgain"
            Case "ShowElements"
                GoTo ShowElements
            Case "RunConfiguration"
                GoTo RunConfiguration
            Case Else
                AppDomain.CurrentDomain.SetData("PelreLiaRevitBid.elementFilter", Nothing)
        End Select

        Dim elementsCount As Integer = 0
        dtSelectedElements = New DataTable("SelectedElements")
        dtSelectedElements.Columns.Add("Id", GetType(Integer))
        dtSelectedElements.Columns.Add("ElementObject", GetType(Element))
        ' Runs before the selection fallback so an invalid element is replaced or cleared before
        ' anything reads it.
        Check4BrokenElement(oElement, oCategory)

        ' Without a category or element, elements come from SelectedElementsInfo when given, else
        ' from the Revit selection. The first element sets the category, and any element of
        ' another category cancels with a message. Each element also becomes a row of
        ' dtSelectedElements.
        If oCategory Is Nothing OrElse oElement Is Nothing Then
            If SelectedElementsInfo IsNot Nothing Then
                SelectedElements = New ElementSet
                For Each selectedInfo In SelectedElementsInfo
                    If selectedInfo.Element IsNot Nothing Then
                        SelectedElements.Insert(selectedInfo.Element)
                    End If
                Next
            End If

            Dim iter As IEnumerator
            If SelectedElements Is Nothing Then
                iter = _uiApp.ActiveUIDocument.Selection.Elements.GetEnumerator()
            Else
                iter = SelectedElements.GetEnumerator()
            End If
            While iter.MoveNext()
                If TypeOf iter.Current Is Element Then
                    oElement = CType(iter.Current, Element)
                    If oCategory Is Nothing Then
                        oCategory = oElement.Category
                    ElseIf oCategory.Id.IntegerValue <> oElement.Category.Id.IntegerValue Then
                        Gui.Forms.Progress.Hide()
                        DynamicSectionBox.ResetSectionBox(_uiApp.ActiveUIDocument)
                        UtilitiesVB.ShowMessage("messageMultipleCategoriesSelected")
                        Return Result.Cancelled
                    End If
                    dtSelectedElements.Rows.Add(oElement.Id.IntegerValue, oElement)
                    _selectQualifyed = True
                End If
            End While
        End If

        ' Still no element: with a preset SelectedCategory none of it was found, so the run
        ' cancels; otherwise the user picks a category.
        If oElement Is Nothing Then
            Gui.Forms.Progress.Hide()
            If SelectedCategory IsNot Nothing Then
                UtilitiesVB.ShowMessage("messageNoElementsOfCategoryFound", New String() {SelectedCategory.Name})
                DynamicSectionBox.ResetSectionBox(_uiApp.ActiveUIDocument)
                Return Result.Cancelled
            End If
            oElement = ChooseCategory(, , , , Localization.GetString("labelSelectCategoryRelatedObject"))
            If oElement IsNot Nothing Then
                oCategory = oElement.Category
            Else
                DynamicSectionBox.ResetSectionBox(_uiApp.ActiveUIDocument)
                Return Result.Cancelled
            End If
        End If

        If oCategory Is Nothing Then
            Gui.Forms.Progress.Hide()
            DynamicSectionBox.ResetSectionBox(_uiApp.ActiveUIDocument)
            Return Result.Cancelled
        End If

        ' Grouping settings are stored per category, for example
        ' "ElementFiltering_Walls_ChoosenCategories.xml". When none load, the defaults are used
        ' without their "Category" field.
        groupingFileName = "ElementFiltering_" & oCategory.Name & "_ChoosenCategories.xml"
        categoriesAndGroups = PelreLiaSerialization.zaltezaChoosedCategories.init(groupingFileName)
        If categoriesAndGroups Is Nothing Then
            categoriesAndGroups = PelreLiaSerialization.zaltezaChoosedCategories.DefaultValue
            Dim categoryField = (From field In categoriesAndGroups.GroupingFields
                                 Where field.FieldName = "Category"
                                 Select field).SingleOrDefault
            If categoryField IsNot Nothing Then
                categoriesAndGroups.GroupingFields.Remove(categoryField)
            End If
        End If
        isNewConfiguration = True

RunConfiguration:
        ' A new DataSet each pass lets the fixed table names be added again. A copy of
        ' dtSelectedElements goes in because RunConfig may move the original into another DataSet.
        _dsData = New DataSet("Data")
        If Not _dsData.Tables.Contains("SelectedElements") Then
            _dsData.Tables.Add(dtSelectedElements.Copy())
        End If

        viewerFileName = String.Empty
        ' A preset elementViewer serves one pass and is cleared, so a return to this label loads
        ' the viewer by file name. For Walls the name is "Walls.xml" in Normal mode and
        ' "Walls_ModifyEnergy.xml" otherwise; a preset viewer leaves the name empty.
        If elementViewer Is Nothing Then
            If modifyParametersMode = FormElementsBid.WorkMode.Normal Then
                viewerFileName = oCategory.Name & ".xml"
            Else
                viewerFileName = oCategory.Name & "_" & FormElementsBid.WorkMode.ModifyEnergy.ToString() & ".xml"
            End If
            isNewConfiguration = Not File.Exists(ApplicationData.GetFileName(viewerFileName, ApplicationData.FileExistsAction.None))
            viewer = PelreLiaSerialization.zaltezaElementViewer.init(viewerFileName)
        Else
            viewer = elementViewer
            elementViewer = Nothing
        End If

        Try
            viewer.AllowElementFilter = AllowElementFilter
        Catch ex As Exception
        End Try

        ' Callers giving SelectedElementsInfo get default grouping. If ParameterInfoList is also
        ' set, the viewer shows exactly those instance parameters.
        If SelectedElementsInfo IsNot Nothing Then
            categoriesAndGroups = PelreLiaSerialization.zaltezaChoosedCategories.DefaultValue
            If ParameterInfoList IsNot Nothing Then
                viewer = PelreLiaSerialization.zaltezaElementViewer.init("")
                viewer.Elements = New PelreLiaSerialization.ElementsViewer()
                viewer.Elements.Parameters = New List(Of PelreLiaSerialization.Parameter)
                For Each paramInfo In ParameterInfoList
                    viewer.Elements.Parameters.Add(New PelreLiaSerialization.Parameter(paramInfo.Name, False, PelreLiaSerialization.ParameterType.Instance,
                                                                                    paramInfo.ParameterGroup.ToString(), False,
                                                                                    paramInfo.DisplayUnitType.ToString(), paramInfo.StorageType.ToString()))
                Next
            End If
        End If

        ' A viewer without parameters gets "Mark", plus "Name" when the element has no Mark
        ' parameter. After this block viewer.Elements.Parameters is never Nothing, so only
        ' bForceElementParameters below leads to the parameter dialog.
        If viewer.Elements Is Nothing OrElse viewer.Elements.Parameters Is Nothing OrElse viewer.Elements.Parameters.Count = 0 Then
            If viewer.Elements Is Nothing Then
                viewer.Elements = New PelreLiaSerialization.ElementsViewer()
            End If
            If viewer.Elements.Parameters Is Nothing Then
                viewer.Elements.Parameters = New List(Of PelreLiaSerialization.Parameter)
            End If
            viewer.Elements.Parameters.Add(New PelreLiaSerialization.Parameter("Mark", False, PelreLiaSerialization.ParameterType.Instance, "", False, "", ""))
            If oElement.Parameter("Mark") Is Nothing Then
                viewer.Elements.Parameters.Add(New PelreLiaSerialization.Parameter("Name", False, PelreLiaSerialization.ParameterType.Instance, "", False, "", ""))
            End If
        End If

        InitParameters("InstanceParameters")
        InitParameters("TypeParameters")

        ' A placeholder row lets parameters be read when nothing was selected; it is removed
        ' straight after so dtSelectedElements stays empty.
        deleteRow = False
        If dtSelectedElements.Rows.Count = 0 Then
            dtSelectedElements.Rows.Add(oElement.Id.IntegerValue, oElement)
            deleteRow = True
        End If
        parametersFound = GetParameters(oElement, oCategory, dtSelectedElements)
        If deleteRow Then
            dtSelectedElements.Rows.Clear()
        End If
        If Not parametersFound Then
            DynamicSectionBox.ResetSectionBox(_uiApp.ActiveUIDocument)
            Return Result.Cancelled
        End If

        ' Missing grouping fields make the user configure them now, saved under groupingFileName.
        If categoriesAndGroups Is Nothing OrElse categoriesAndGroups.GroupingFields Is Nothing OrElse categoriesAndGroups.GroupingFields.Count = 0 Then
            ConfigureGrouping(, , groupingFileName)
        End If

        ' The forced path opens the parameter dialog, clears the flag, and returns to the label to
        ' rebuild without forcing.
        If Not bForceElementParameters AndAlso viewer.Elements IsNot Nothing AndAlso viewer.Elements.Parameters IsNot Nothing Then
            viewer.PrepareParameters(_dsData)
        Else
            caption = Localization.GetString("labelSelectParameters") & " - " & oCategory.Name
            RunConfig(oElement, dtSelectedElements, "", True, caption, viewerFileName)
            bForceElementParameters = False
            GoTo RunConfiguration
        End If

        ' Grouping fields are removed from SelectedParameters and reinserted at the front in
        ' grouping order as "System" rows. With grouping Level, Type and selected Mark, Level,
        ' removal leaves Mark and the inserts give Level, Type, Mark. The index advances only when
        ' nothing was removed, because a removal shifts the next row into the same index.
        dtParameters = _dsData.Tables("SelectedParameters")
        Dim rowIndex As Integer = 0
        While rowIndex < dtParameters.Rows.Count
            Dim row As DataRow = dtParameters.Rows(rowIndex)
            If categoriesAndGroups.GroupingFields.Any(Function(g) g.FieldName = row("Name")) Then
                dtParameters.Rows.Remove(row)
            Else
                rowIndex += 1
            End If
        End While

        groupingParameters = New List(Of PelreLiaSerialization.Parameter)
        For i As Integer = 0 To categoriesAndGroups.GroupingFields.Count - 1
            Try
                Dim newRow As DataRow = dtParameters.NewRow()
                Dim groupingField = categoriesAndGroups.GroupingFields(i)
                newRow("Name") = groupingField.FieldName
                newRow("ParameterType") = "System"
                newRow("ParameterGroup") = groupingField.FieldName
                Dim groupingParameter As New PelreLiaSerialization.Parameter(newRow)
                groupingParameters.Add(groupingParameter)
                dtParameters.Rows.InsertAt(newRow, i)
            Catch ex As Exception
            End Try
        Next

        Gui.Forms.Progress.Hide()
        ProgressUtilities.Show(Localization.GetString("messageReadingProject"))
        ' The viewer fills the Elements table using the grouping parameters; a missing or empty
        ' table cancels.
        viewer.PrepareData(_uiApp, oCategory, _dsData, groupingParameters, viewerFileName, _uiApp, SelectedElementsInfo)

        If _dsData.Tables.Contains("Elements") Then
            If _dsData.Tables("Elements").Rows.Count = 0 Then
                UtilitiesVB.ShowMessage("messageNoElementsOfCategoryFound", New String() {oCategory.Name})
                DynamicSectionBox.ResetSectionBox(_uiApp.ActiveUIDocument)
                Return Result.Cancelled
            End If
        Else
            Gui.Forms.Progress.Hide()
            DynamicSectionBox.ResetSectionBox(_uiApp.ActiveUIDocument)
            Return Result.Cancelled
        End If

        ' Filters on the Elements table compare text case-sensitively. Level-section rows are
        ' added only when LevelSection is a grouping field.
        _dsData.Tables("Elements").CaseSensitive = True
        If categoriesAndGroups.GetGroupingFieldsFieldNames().Contains("LevelSection") Then
            ZenneNia.Extentions.LevelSectionRowAddition.LevelSectionRowAddition.AddLevelSelectionRows(_dsData.Tables("Elements"), _uiApp)
        End If

' Every successful path ends here, clearing the force flag for the next call.
ShowElements:
        bForceElementParameters = False
        Return Result.Succeeded
    End Function
End Class
End Namespace
