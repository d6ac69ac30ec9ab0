' Runs one session of the element-parameter grid for a category. PrepareElements fills _dsData
' with an Elements table, and a FormElementsBidInsert is then built over it and shown either
' modally or modelessly. In the modal path the form's ExitCode decides what happens next: pick a
' new category, reconfigure grouping or parameters, or adjust the view. The first three rerun
' PrepareElements and jump back to build a fresh form, while AdjustView shows the same form again.
' The modeless path hands the form to the Idling handler and returns at once. Class fields such as
' oCategory, oElement, rowFilter and oFormData carry state between passes.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports TelveTor.DebugUtilities
Imports TelveTor.ElementUtils

Imports System.Windows.Forms

Imports Tallenex.Mui
Imports ZenneNia.Extentions.Common.Controls
Imports ZenneNia.Extentions.Utilities

Namespace InsertElements
Partial Public Class InsertElements
    Public Function ElementParametersInsert(Optional expandAllNodes As Boolean = False) As Result
        ' When a caller preset SelectedCategory, one element of that category seeds the run. A
        ' current Revit selection, if any, replaces it, and a failure reading the selection keeps
        ' the collector's element.
        If SelectedCategory IsNot Nothing Then
            oCategory = SelectedCategory
            oElement = CollectorUtils.GetElementSingleOfCategory(_uiApp.ActiveUIDocument.Document, oCategory)
            Try
                If _uiApp.ActiveUIDocument.Selection.Elements.Size > 0 Then
                    oElement = SelectionUtils.GetElementSelected(_uiApp)
                End If
            Catch ex As Exception

            End Try
        End If
        ' PrepareElements receives the class fields by reference, so the category, element, filter
        ' and selected-elements table it settles on are written back to those fields.
        Dim resultPrepare = PrepareElements(bForceElementParameters, oCategory, bRunAgain, oElement, oFormData, rowFilter, groupingFileName, dtSelectedElements, "")
Repeat:
        If resultPrepare <> Result.Succeeded Then
            Return resultPrepare
        End If


        ' A Succeeded result can still lack an Elements table; then there is nothing to show and
        ' the result is passed on unchanged.
        If Not _dsData.Tables.Contains("Elements") Then
            Return resultPrepare
        End If

        Dim frm As New FormElementsBidInsert(_uiApp, _dsData, oCategory, bRunAgain, oElement,
                    categoriesAndGroups.GroupingFields.Select(Function(f) f.FieldName), _libraryLocation, _transactionGroupName, Me, oFormData, selectedComponentsIdList, expandAllNodes)
        Try
            frm.TabPageRelatedElements.Text = oCategory.Name
        Catch ex As Exception

        End Try
        frm.ControlInsertElements.InsertElementsControler.CloseForm = CloseForm
        frm.ControlInsertElements.InsertElementsControler.LeaveSelectedComponents = LeaveSelectedComponents
        ' Reapplies the remembered row filter to the new Elements table, so a rerun keeps the
        ' user's filtering where its columns still exist.
        SetRowFilter()
' Target of the AdjustView exit code: the same form and data are shown again, so the setup above
' this label runs once per form.
Show:
        Gui.Forms.Progress.Hide()

        ' Both AppDomain slots are cleared on every display so a value left by an earlier session
        ' is not seen by this form; the modeless path below may refill them.
        System.AppDomain.CurrentDomain.SetData(GlobalConstantsBid.InsertElementsSelectedFields_Global, Nothing)
        System.AppDomain.CurrentDomain.SetData(GlobalConstantsBid.InsertElementsSelectedForm_Global, Nothing)

        If HideRelatedElementsTab Then
            frm.TabControlMain.TabPages.Remove(frm.TabPageRelatedElements)
        End If
        Try
            ' Index 0 is the tab a new form starts on, so only a later tab needs selecting. An
            ' index the form lacks, for example after the related-elements tab was removed, is
            ' ignored.
            If TabControlMainSelectedIndex > 0 Then
                frm.TabControlMain.SelectedIndex = TabControlMainSelectedIndex
            End If
        Catch ex As Exception

        End Try
        ' In modeless mode the form is not shown here. It is parked in modifyFormModless with
        ' CanShowForm set, and the next Idling event shows it. Buttons that need the modal loop
        ' are hidden, and a "Show Selected Elements" item is added at the top of the filter menu.
        If Modless Then
            revitApp = _uiApp
            AddHandler revitApp.Idling, New EventHandler(Of Autodesk.Revit.UI.Events.IdlingEventArgs)(AddressOf Me.revitApp_Idling)
            Dim showModeless As Boolean = True
            Me.modifyFormModless = frm
            frm.buttonAdjustView.Visible = False
            frm.buttonSelectCategory.Visible = False
            frm.buttonOK.Visible = False
            frm.buttonCancel.Text = Localization.GetString("buttonClose")
            frm.menuItemRefreshView.Visible = False
            frm.ToolStripSeparator1.Visible = False

            frm.menuItemShowElementById.Visible = False
            frm.menuItemIsolateSelectedElementsInActiveView.Visible = False
            frm.menuItemUnhideHiddenElements.Visible = False

            Dim filterSelected As New ToolStripMenuItem
            filterSelected.Name = "miFilterSelected"
            filterSelected.Text = "Show Selected Elements"
            AddHandler filterSelected.Click, AddressOf miFilterSelected_Click
            frm.cmFilter.Items.Insert(0, New ToolStripSeparator)
            frm.cmFilter.Items.Insert(0, filterSelected)


            If showModeless Then
                CanShowForm = True
            Else
                CanShowForm = False
            End If

            If SelectedElementsInfo IsNot Nothing Then
                Try
                    System.AppDomain.CurrentDomain.SetData(GlobalConstantsBid.InsertElementsSelectedFields_Global, SelectedColumnsNames)
                    If SelectedColumnsNames IsNot Nothing AndAlso SelectedColumnsNames.Count > 0 Then
                        Try
                            frm.dgElements.CurrentCell = frm.dgElements.Rows(0).Cells(SelectedColumnsNames.Item(0))
                        Catch ex As Exception

                        End Try
                        For Each ColumnName In SelectedColumnsNames
                            Try
                                frm.dgElements.Rows(0).Cells(ColumnName).Selected = True
                            Catch ex As Exception

                            End Try
                        Next
                    End If
                    ' When both source forms are set, FormFromBidData is written last and so is
                    ' the one stored.
                    If FormFrom IsNot Nothing Then
                        System.AppDomain.CurrentDomain.SetData(GlobalConstantsBid.InsertElementsSelectedForm_Global, FormFrom)
                    End If

                    If FormFromBidData IsNot Nothing Then
                        System.AppDomain.CurrentDomain.SetData(GlobalConstantsBid.InsertElementsSelectedForm_Global, FormFromBidData)
                    End If
                Catch ex As Exception

                End Try
            End If
            If SelectedCategory IsNot Nothing Then
                miFilterSelected_Click(Nothing, Nothing)
            End If

            ' Cancelled only ends the command; the session continues in the modeless form.
            Return Result.Cancelled
        End If
        frm.ShowDialog()
        Me.rowFilter = _dsData.Tables("Elements").DefaultView.RowFilter
        ' Rows come from the selected cells, ordered by grid index and de-duplicated, so a row
        ' with several selected cells counts once.
        Dim selectedRows As IEnumerable(Of DataGridViewRow) =
            (From cell As DataGridViewCell In frm.dgElements.SelectedCells
             Order By cell.OwningRow.Index Select cell.OwningRow).Distinct
        Dim columnList As IEnumerable(Of DataGridViewColumn) =
            (From cell As DataGridViewCell In frm.dgElements.SelectedCells
             Where cell.OwningColumn.Visible Select cell.OwningColumn).Distinct

        Dim selectedElementsIdList As New List(Of Integer)
        Dim gridSelectedElements = frm.GetSelectedElements()
        For Each selectedRow In selectedRows
            selectedElementsIdList.Add(CInt(selectedRow.Cells("ID").Value))
        Next
        Select Case frm.ExitCode
            ' Each reconfiguring exit disposes the form, rebuilds the data with PrepareElements
            ' and jumps back to Repeat to build a new form.
            Case FormElementsBid.ExitCodes.ChooseCategory
                Dim elementRelated = ChooseCategory(, , , , Localization.GetString("labelSelectCategoryRelatedObject"))
                If elementRelated IsNot Nothing Then
                    oElement = elementRelated
                    oCategory = elementRelated.Category
                    ' The kept filter names the previous category's rows.
                    rowFilter = ""
                End If
                frm.Dispose()
                PrepareElements(bForceElementParameters, oCategory, bRunAgain, oElement, oFormData, rowFilter, groupingFileName, dtSelectedElements, "RunAgain")
                GoTo Repeat
            Case FormElementsBid.ExitCodes.ConfigureGrouping
                ConfigureGrouping(, , groupingFileName)
                frm.Dispose()
                PrepareElements(bForceElementParameters, oCategory, bRunAgain, oElement, oFormData, rowFilter, groupingFileName, dtSelectedElements, "RunAgain")
                GoTo Repeat
            Case FormElementsBid.ExitCodes.Configuration
                ' Captures the closing form's state for the rebuild. The force flag makes
                ' PrepareElements open the parameter dialog.
                oFormData = New ZenneNia.Extentions.VB.PelreLiaSerialization.zaltezaFormData(frm)
                frm.Dispose()
                frm = Nothing
                bForceElementParameters = True
                PrepareElements(bForceElementParameters, oCategory, bRunAgain, oElement, oFormData, rowFilter, groupingFileName, dtSelectedElements, "RunConfiguration")
                GoTo Repeat
            ' Lets the user pick in the model, then shows the same form again without reloading
            ' data. The exit code is reset so the next close is judged afresh.
            Case FormElementsBid.ExitCodes.AdjustView
                SelectionUtils.PickOne(_uiApp.ActiveUIDocument)
                frm.RefreshData = False
                frm.ExitCode = FormElementsBid.ExitCodes.None
                GoTo Show
        End Select

        ' Only a plain close reaches here; OK maps to Succeeded, anything else to Cancelled.
        DynamicSectionBox.ResetSectionBox(_uiApp.ActiveUIDocument)

        Dim formResult As DialogResult = frm.DialogResult
        frm.Dispose()
        If formResult = DialogResult.OK Then
            Return Result.Succeeded
        Else
            Return Result.Cancelled
        End If
    End Function
End Class
End Namespace
