' Event handlers for the modeless session. The "Show Selected Elements" item narrows the grid to
' the selected elements of the current category. The Idling handler drives the modeless form's
' whole life: it shows the form once CanShowForm is set, and runs queued actions while the form is
' visible. After the form closes, the handler acts on its ExitCode, removes the Idling hook and
' the updater, and may start ElementParametersInsert again.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports TelveTor.DebugUtilities

Imports System.Windows.Forms
Imports Tallenex.Mui
Imports ZenneNia.Extentions.Common.Controls
Imports ZenneNia.Extentions.Utilities

Namespace InsertElements
Partial Public Class InsertElements
    ''' <summary>
    ''' Builds an "Id IN (...)" filter from the Revit selection, keeping elements whose category id
    ''' equals oCategory's. For ids 5 and 7 the loop gives ", 5, 7"; dropping the first character
    ''' gives " 5, 7", so the filter is "Id IN ( 5, 7)". Elements without a category are skipped,
    ''' and if nothing matches the current filter stays.
    ''' </summary>
    Private Sub miFilterSelected_Click(sender As Object, e As EventArgs)
        Try
            Dim selElements As Autodesk.Revit.UI.Selection.SelElementSet = _uiApp.ActiveUIDocument.Selection.Elements
            Dim categoryId As Integer = oCategory.Id.IntegerValue
            Dim filter As String = ""
            For Each selectedElement As Element In selElements
                Try
                    If selectedElement.Category.Id.IntegerValue = categoryId Then
                        filter = filter & ", " & selectedElement.Id.IntegerValue.ToString()
                    End If
                Catch ex As Exception
                End Try
            Next
            If Not String.IsNullOrEmpty(filter) Then
                filter = filter.Substring(1)
                filter = "Id IN (" & filter & ")"
                _dsData.Tables("Elements").DefaultView.RowFilter = filter
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub revitApp_Idling(ByVal sender As Object, ByVal e As Autodesk.Revit.UI.Events.IdlingEventArgs)
        If modifyFormModless Is Nothing Then Return
        ' A hidden form is either not yet shown (CanShowForm still set) or closed by the user.
        If modifyFormModless.Visible = False Then
            If Me.CanShowForm Then
                ' Cleared before showing so the form is shown once; any later hidden state is read
                ' as closed.
                Me.CanShowForm = False
                modifyFormModless.Show(New FormWrapper())
                Dim myTriger As New Common.MyTriger
                myTriger.RegisterUpdater(_uiApp, Me.updaterIDGuid, modifyFormModless)

                Return
            End If
            Dim runAgain = False
            If TypeOf modifyFormModless Is FormElementsBidInsert Then
                Dim frm As FormElementsBidInsert = CType(modifyFormModless, FormElementsBidInsert)

                Select Case frm.ExitCode
                    Case FormElementsBid.ExitCodes.ConfigureGrouping
                        ConfigureGrouping(, , groupingFileName)
                        runAgain = True
                    Case FormElementsBid.ExitCodes.Configuration
                        oFormData = New ZenneNia.Extentions.VB.PelreLiaSerialization.zaltezaFormData(frm)
                        frm = Nothing
                        bForceElementParameters = True
                        Try
                            rowFilter = _dsData.Tables("Elements").DefaultView.RowFilter
                        Catch ex As Exception
                        End Try
                        PrepareElements(bForceElementParameters, oCategory, bRunAgain, oElement, oFormData, rowFilter, groupingFileName, dtSelectedElements, "RunConfiguration")
                        SetRowFilter()
                        runAgain = True
                    Case FormElementsBid.ExitCodes.ChooseCategory
                        Dim elementRelated = ChooseCategory(, , , , Localization.GetString("labelSelectCategoryRelatedObject"))
                        If elementRelated IsNot Nothing Then
                            oElement = elementRelated
                            oCategory = elementRelated.Category
                            runAgain = True
                        End If
                End Select
            End If

            ' Teardown runs for every exit code, so a rerun below starts from a clean state.
            modifyFormModless = Nothing

            rowFilter = Nothing
            RemoveHandler revitApp.Idling, AddressOf revitApp_Idling
            If _uiApp IsNot Nothing Then
                Try
                    Common.MyTriger.UnregisterUpdater(_uiApp.Application.ActiveAddInId, updaterIDGuid)
                Catch ex As Exception
                End Try
            End If

            Gui.Forms.Progress.Hide()
            ' A rerun takes the current Elements filter as rowFilter and calls
            ' ElementParametersInsert, which opens a new modeless session while Modless stays set.
            If runAgain Then
                Try
                    rowFilter = _dsData.Tables("Elements").DefaultView.RowFilter
                Catch ex As Exception
                End Try
                ElementParametersInsert()
            End If
            Return
        Else
            ' Idling runs in Revit's API context, so actions queued by the modeless form run here,
            ' one per Idling event, under a lock on the shared queue. A failure is shown in a
            ' dialog.
            Try
                SyncLock Modify2.Controllers.ModifyModlessFormControls.Runner.Tasks
                    If Modify2.Controllers.ModifyModlessFormControls.Runner.Tasks.Count > 0 Then
                        Dim pendingTask As System.Action
                        pendingTask = Modify2.Controllers.ModifyModlessFormControls.Runner.Tasks.Dequeue
                        pendingTask.Invoke()
                    End If
                End SyncLock

            Catch ex As Exception
                TaskDialog.Show("Error", ex.Message)
            Finally
            End Try
        End If
    End Sub
End Class
End Namespace
