' Hosts a component tree, a selected-components grid and a rules grid for inserting elements into
' a Revit model, and hands almost all of their events to a shared InsertElementsControler that
' does the actual work. Init must run first. It records the Revit application, the target element
' grid, the category and the library folder. Only when the control sits inside a
' FormElementsBidInsert does Init create and bind the controller and read the insertable family
' symbols. The load button brings .rfa families into the active document and then re-reads the
' symbols, and a separate handler prepares a rule-parameter form's grid.
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Windows.Forms.DataGridView
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Electrical
Imports Autodesk.Revit.UI
Imports TelveTor.DebugUtilities
Imports TelveTor.ElementExtentions
Imports TelveTor.ElementUtils
Imports TelveTor.Geometry
Imports Tallenex.Mui
Imports TelveTor.MepUtils
Imports TelveTor.Utilities
Imports ZenneNia.UnitUtilities
Imports Tallenex.Gui
Imports ZenneNia.Extentions
Imports ZenneNia.Extentions.Common.Serializations
Imports ZenneNia.Extentions.Common.Serializations.RuleParameters

Partial Public Class InsertElementsControl
    Private _uiApp As UIApplication
    ''' <summary>
    ''' Grid supplied by the caller; Insert2Model receives it when the insert button is pressed.
    ''' </summary>
    Private _elements As System.Windows.Forms.DataGridView
    Private _category As Category
    ''' <summary>
    ''' Created lazily in Init. Every event handler below dereferences it, so they rely on Init
    ''' having run inside a FormElementsBidInsert.
    ''' </summary>
    Friend InsertElementsControler As InsertElementsControler

    Public Sub New()
        InitializeComponent()
        If Not Me.DesignMode Then
            Tallenex.Mui.Localization.SetControlsText(Me)
        End If
        AddHandler dataGridViewSelectedComponents.CellDoubleClick, AddressOf dgSelectedComponents_CellDoubleClick
    End Sub

    Public Sub Init(ByVal uiApp As UIApplication, ByRef Elements As System.Windows.Forms.DataGridView, ByVal category As Category, ByVal libraryLocation As String)
        _uiApp = uiApp
        _elements = Elements
        _category = category
        _libraryLocation = libraryLocation

        ' The controller needs the host form's dgElements grid, so with any other top-level
        ' control no controller is bound and no symbols are read.
        If TypeOf Me.TopLevelControl Is FormElementsBidInsert Then
            Dim form = DirectCast(Me.TopLevelControl, FormElementsBidInsert)
            ' A repeated Init reuses the existing controller and re-binds it to the new
            ' application, category and library.
            If InsertElementsControler Is Nothing Then
                InsertElementsControler = New InsertElementsControler
            End If
            InsertElementsControler.Init(_uiApp, Me, buttonRemovePlus, _category, labelInsertedElements, labelElementsInserted, form.dgElements, pbPicture, libraryLocation)

            'читаем все типоразмеры с точки вставки откуда можно вставить типоразмеры моделей
            InsertElementsControler.ReadInsertFamiliesSymbols()
        End If
    End Sub

    ''' <summary>
    ''' Tree selection and expansion pass the affected node straight to the controller.
    ''' </summary>
    Private Sub tvComponents_AfterSelect(ByVal sender As Object, e As TreeViewEventArgs) Handles tvComponents.AfterSelect
        InsertElementsControler.AfterSelect(e.Node)
    End Sub

    Private Sub tvComponents_BeforeExpand(ByVal sender As Object, ByVal e As TreeViewCancelEventArgs) Handles tvComponents.BeforeExpand
        InsertElementsControler.BeforeExpand(e.Node)
    End Sub

    Private Sub btRemovePlus_Click(sender As Object, e As EventArgs) Handles buttonRemovePlus.Click
        InsertElementsControler.Remove(False)
    End Sub

    Private Sub dgSelectedComponents_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles dataGridViewSelectedComponents.CellValueChanged
        InsertElementsControler.CellValueChanged(e.ColumnIndex, e.RowIndex)
    End Sub

    Private Sub btAdd2Model_Click(sender As Object, e As EventArgs) Handles buttonInsert2Model.Click
        InsertElementsControler.Insert2Model(_elements)
    End Sub

    ''' <summary>
    ''' Expects a FormRuleParameters as sender and adjusts its dgData grid. Caption gets a fixed
    ''' width, the remaining columns fill, rows for manually added rules become editable, and the
    ''' distribution, layout and group rows are hidden. Any exception, per row or overall, is
    ''' swallowed, so a malformed row cannot stop the form from opening.
    ''' </summary>
    Private Sub FormRuleParameters_Shown(sender As Object, e As EventArgs)
        Try
            Dim form As FormRuleParameters = DirectCast(sender, FormRuleParameters)

            form.dgData.Columns("Caption").Width = 100
            form.dgData.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill

            ' The value -1 means no such row was found, and the matching replay below is then
            ' skipped.
            Dim rowConnectionTypeIndex = -1
            Dim rowIntersectionCategoryIndex = -1
            Dim selectionRow = False
            For Each row As DataGridViewRow In form.dgData.Rows
                Try
                    ' A row with no RuleParameter, or with a value of another type, throws here or
                    ' on the next line and is skipped by the inner Catch.
                    Dim rule = DirectCast(row.Cells("RuleParameter").Value, Common.Serializations.RuleParameters.RuleParameter)
                    If rule.ManualyAdded Then
                        row.Cells("Value").ReadOnly = False
                    End If

                    ' If a name occurs in more than one row, the last row's index is kept.
                    Select Case rule.Name
                        Case "DistributionBy", "DistributionOn", "LayoutDirection", "Group"
                            row.Visible = False
                        Case "ConnectionType" 'расставляем подключения
                            rowConnectionTypeIndex = row.Index
                        Case "IntersectionCategory" 'расставляем пересечение категорий
                            rowIntersectionCategoryIndex = row.Index
                    End Select
                Catch ex As Exception
                End Try
            Next

            ' Raises a synthetic value change in column 0 of the connection-type row, so the
            ' controller applies the same dependent state as after a user edit. The
            ' intersection-category row follows, and formatting runs only after both replays.
            If rowConnectionTypeIndex >= 0 Then
                Dim args As New DataGridViewCellEventArgs(0, rowConnectionTypeIndex)
                InsertElementsControler.ParameterCellValueChanged(form.dgData, args)
            End If

            If rowIntersectionCategoryIndex >= 0 Then
                Dim args As New DataGridViewCellEventArgs(0, rowIntersectionCategoryIndex)
                InsertElementsControler.ParameterCellValueChanged(form.dgData, args)
            End If

            InsertElementsControler.SetParametersFormating(form.dgData)

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' An empty DataError handler suppresses the DataGridView's default error dialog for invalid
    ''' cell values.
    ''' </summary>
    Private Sub dgSelectedComponents_DataError(ByVal sender As Object, e As DataGridViewDataErrorEventArgs) Handles dataGridViewSelectedComponents.DataError
        Return
    End Sub

    Private Sub tvComponents_DoubleClick(sender As Object, e As EventArgs) Handles tvComponents.DoubleClick
        Return
    End Sub

    Private Sub dataGridViewSelectedComponents_SelectionChanged(sender As Object, e As EventArgs) Handles dataGridViewSelectedComponents.SelectionChanged
        InsertElementsControler.SelectedComponents_SelectionChanged()
    End Sub

    Private Sub btLoadPlus_Click(sender As Object, e As EventArgs) Handles buttonLoadPlus.Click
        ' Several families can be chosen at once, and the dialog does not enforce that the files
        ' exist.
        ofLoad.CheckFileExists = False
        ofLoad.Multiselect = True
        ofLoad.Filter = "Family|*.rfa;"
        Dim result As System.Windows.Forms.DialogResult = ofLoad.ShowDialog()

        If result = System.Windows.Forms.DialogResult.OK Then
            For Each fileName As String In ofLoad.FileNames
                Try
                    Dim familyResult As TelveTor.ElementExtentions.LoadFamilyResult = Nothing
                    TelveTor.ElementExtentions.FamilyLoaderUtilities.LoadFamily(_uiApp, fileName, False, familyResult, ZenneNia.Extentions.Common.ConfigAppDomain.GetComponentDisplayName(), False)
                    Try
                        ' When the family is newer than the installed one, the same file is loaded
                        ' again inside an explicit "Load Family" transaction. On failure the
                        ' transaction is rolled back if still started and the error rethrown. The
                        ' outer Catch blocks then absorb it, so the remaining files are still
                        ' tried.
                        If familyResult = TelveTor.ElementExtentions.LoadFamilyResult.NewerThanInstalled Then
                            Dim trans = ZenneNia.Extentions.Utilities.TransactionUtilities.Start(_uiApp.ActiveUIDocument.Document, "Load Family")
                            Try
                                TelveTor.ElementExtentions.FamilyLoaderUtilities.LoadFamily(_uiApp, fileName, False, familyResult, ZenneNia.Extentions.Common.ConfigAppDomain.GetComponentDisplayName(), False)
                                ZenneNia.Extentions.Utilities.TransactionUtilities.Commit(trans)
                            Catch
                                If trans IsNot Nothing AndAlso trans.GetStatus() = TransactionStatus.Started Then trans.RollBack()
                                Throw
                            End Try
                        End If

                        Dim ff = ""
                    Catch ex As Exception
                    End Try
                Catch ex As Exception
                End Try
            Next
        End If

        ' Runs whether the dialog was accepted or cancelled, refreshing the symbols after any
        ' loads.
        InsertElementsControler.ReadInsertFamiliesSymbols()
    End Sub

    Private Sub btConfigureRules_Click(sender As Object, e As EventArgs) Handles buttonConfigureRules.Click
        ' Uses the library folder stored by Init.
        InsertElementsControler.Configure(_libraryLocation)
    End Sub

    Private Sub btAddPlus1_Click(sender As Object, e As EventArgs) Handles buttonAddPlus1.Click
        InsertElementsControler.Add1()
    End Sub
    Private _libraryLocation As String

    ''' <summary>
    ''' Suppresses the default error dialog for the rules grid as well.
    ''' </summary>
    Private Sub dataGridViewRules_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles dataGridViewRules.DataError
        Return
    End Sub


End Class
