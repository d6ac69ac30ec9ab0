' Runs a dialog for picking the parameters of a Revit element: two grids are bound to the
' ParametersList and SelectedParameters tables of a caller's DataSet, and rows move between them
' with the add and remove buttons. The full constructor must first bind the tables and add their
' TypeMl column (init), then preselect the parameters the element viewer already holds
' (initSystemProperties1), then fill the translated type labels (init2). Rows in the selected list
' can be reordered with the move buttons, whose enabled state follows the selection. OK and Cancel
' set DialogResult, and F1 or the caption help button opens the shared help.
Imports ZenneNia.Extentions
Imports ZenneNia.Extentions.Utilities

Friend Class FormElementParameters : Implements F1Help

#Region " Properties "
    ''' <summary>
    ''' The tables are taken from this DataSet and edited in place, so the caller reads the user's
    ''' choice from the same DataSet after the dialog closes.
    ''' </summary>
    Private _data As DataSet
    Private _availableParameters As DataTable
    Private _selectedParameters As DataTable
    ''' <summary>
    ''' Supplies the parameters that are already chosen; initSystemProperties1 reads them once at
    ''' construction.
    ''' </summary>
    Private _elementViewer As PelreLiaSerialization.zaltezaElementViewer
#End Region

#Region " Construtors "

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        If Not Me.DesignMode Then
            Mui.Localization.SetControlsText(Me) ' Изменяем текст элементов на локализованный

            ' настраиваем вкладки
            Me.groupBoxMain.Text = ""

            ' задаем вызов справки для формы
            AddHandler Me.HelpRequested, AddressOf OpenHelp
        End If

    End Sub

    ''' <summary>
    ''' oElement is used only for its category name as the caption, so its Category must not be
    ''' Nothing. Neither ByRef argument is reassigned here.
    ''' </summary>
    Public Sub New(ByVal oDataSet As DataSet, ByRef _elementViewer As PelreLiaSerialization.zaltezaElementViewer, ByRef oElement As Autodesk.Revit.DB.Element)
        Me.New()
        Me._data = oDataSet
        Me._elementViewer = _elementViewer
        ' Order matters: init adds the TypeMl column and binds the tables that init2 then
        ' labels, and initSystemProperties1 needs _availableParameters already set.
        Me.init()
        Me.initSystemProperties1()
        Me.init2()
        Me.Text = oElement.Category.Name

        Me.StartPosition = FormStartPosition.Manual
        ' Runs after initSystemProperties1, so the available list ends up unfiltered and sorted
        ' whatever filter that step left.
        SetControls()

    End Sub

    Private Sub SetControls()

        Me._availableParameters.DefaultView.RowFilter = ""
        Me._availableParameters.DefaultView.Sort = "Name, Description, ParameterType"

    End Sub

    Protected Sub initSystemProperties1()
        ' The loop overwrites RowFilter for each parameter, so the old filter is kept here and put
        ' back at the end.
        Dim prevFilter As String = _availableParameters.DefaultView.RowFilter
        Dim currFilter As String = ""
        If Not Me._elementViewer.Elements Is Nothing AndAlso Not Me._elementViewer.Elements.Parameters Is Nothing Then
            For Each parameter As PelreLiaSerialization.Parameter In Me._elementViewer.Elements.Parameters
                ' Rows.Contains looks rows up by the primary key, so ParametersList needs a
                ' primary key whose value is the parameter name. A system parameter with no such
                ' row is skipped.
                If parameter.IsSystem = True AndAlso Not Me._availableParameters.Rows.Contains(parameter.Name) Then
                    Continue For
                Else
                    ' Single quotes are doubled for the filter literal, e.g. the name O'Brien with
                    ' type Instance gives Name = 'O''Brien' AND ParameterType='Instance'.
                    currFilter = "Name = '" & Replace(parameter.Name, "'", "''") & "' AND ParameterType='" & parameter.ParameterType.ToString & "'"

                    Me._availableParameters.DefaultView.RowFilter = currFilter

                    ' With exactly one matching row, that available row is moved to the selected
                    ' list. With no match or several, a new selected row is built from the
                    ' viewer's data instead.
                    If _availableParameters.DefaultView.Count = 1 Then
                        Dim rowToMove As DataRow = _availableParameters.DefaultView.Item(0).Row
                        MyDataSet.MoveDataRow(rowToMove, Me._selectedParameters)
                    Else
                        Dim newRow As DataRow = _selectedParameters.NewRow()
                        ' System rows get their own name as the group and leave the unit, storage
                        ' and read-only columns empty.
                        If parameter.ParameterType = PelreLiaSerialization.ParameterType.System Then
                            newRow("Name") = parameter.Name
                            newRow("ParameterGroup") = parameter.Name
                            newRow("ParameterType") = parameter.ParameterType
                        Else
                            newRow("Name") = parameter.Name
                            newRow("ParameterGroup") = parameter.ParameterGroup
                            newRow("DisplayUnitType") = parameter.DisplayUnitType
                            newRow("StorageType") = parameter.StorageType
                            newRow("IsReadOnly") = parameter.IsReadOnly
                            newRow("ParameterType") = parameter.ParameterType
                            newRow("Description") = parameter.ParameterGroup
                        End If
                        _selectedParameters.Rows.Add(newRow)
                    End If
                End If

            Next
        End If
        Me._availableParameters.DefaultView.RowFilter = prevFilter
    End Sub

    Protected Sub init()
        ' Columns.Add throws DuplicateNameException if TypeMl already exists, so a DataSet can
        ' back this form only once unless the column is removed in between.
        Me._availableParameters = Me._data.Tables("ParametersList")
        Me._availableParameters.Columns.Add("TypeMl")
        Me.dgAvailableParameters.DataSource = Me._availableParameters

        Me._selectedParameters = Me._data.Tables("SelectedParameters")
        Me._selectedParameters.Columns.Add("TypeMl")
        Me.dgSelectedParameters.DataSource = Me._selectedParameters

    End Sub

    Protected Sub init2()

        'add column with mutilanguage names
        ' The available list translates only Instance and Type. System rows are only ever created
        ' in the selected list.
        MyDataSet.TranslateColumnValues(Me._availableParameters, "label", New String() {"Instance", "Type"}, "ParameterType", "TypeMl")
        MyDataSet.TranslateColumnValues(Me._selectedParameters, "label", New String() {"Instance", "Type", "System"}, "ParameterType", "TypeMl")
    End Sub

    ''' <summary>
    ''' Sets a grid's columns up after each binding: the grid also makes its columns anew once it is shown.
    ''' </summary>
    Private Sub dgParameters_DataBindingComplete(ByVal sender As Object, ByVal e As DataGridViewBindingCompleteEventArgs) Handles dgAvailableParameters.DataBindingComplete, dgSelectedParameters.DataBindingComplete
        ' Both tables must carry every column named here, including TypeMl from init. Description
        ' gets the group header, while ParameterGroup itself stays hidden.
        Dim grid As DataGridView = CType(sender, DataGridView)
        grid.Columns("Name").HeaderText = Mui.Localization.GetString("labelName")
        grid.Columns("Description").HeaderText = Mui.Localization.GetString("labelGroup")
        grid.Columns("TypeMl").HeaderText = Mui.Localization.GetString("labelType")
        grid.Columns("ParameterType").Visible = False
        grid.Columns("ParameterGroup").Visible = False
        grid.Columns("ParameterGroupEnum").Visible = False
        grid.Columns("DisplayUnitType").Visible = False
        grid.Columns("StorageType").Visible = False
        grid.Columns("IsReadOnly").Visible = False

        'disable of sorting only for selected parameter
        If grid Is Me.dgSelectedParameters Then
            ' The move buttons use a grid row index as the index into _selectedParameters.Rows.
            ' Sorting this grid by a header would break that match.
            grid.Columns("Name").SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
            grid.Columns("ParameterGroup").SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
            grid.Columns("Description").SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
            grid.Columns("ParameterType").SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        End If
    End Sub

#End Region

#Region " EventHandlers "

    Private Sub ForWorkToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ForWorkToolStripMenuItem.Click
        ' Marks each selected available row through its Selected cell, so ParametersList needs a
        ' Selected column. The three menu handlers differ only in the value written.
        For i As Integer = 0 To dgAvailableParameters.SelectedRows.Count - 1
            dgAvailableParameters.SelectedRows(i).Cells("Selected").Value = "ForWork"
        Next
    End Sub

    Private Sub ForInfoToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ForInfoToolStripMenuItem.Click
        For i As Integer = 0 To dgAvailableParameters.SelectedRows.Count - 1
            dgAvailableParameters.SelectedRows(i).Cells("Selected").Value = "ForInfo"
        Next
    End Sub

    Private Sub NotSelectedToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles NotSelectedToolStripMenuItem.Click
        For i As Integer = 0 To dgAvailableParameters.SelectedRows.Count - 1
            dgAvailableParameters.SelectedRows(i).Cells("Selected").Value = "NotSelected"
        Next
    End Sub

    ''' <summary>
    ''' Overridable so a derived form can check or store the choice before closing. The OK result
    ''' tells the caller to read the DataSet.
    ''' </summary>
    Protected Overridable Sub btRun_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles buttonOK.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles buttonCancel.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Protected Sub dgInstanceParameters_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dgAvailableParameters.SelectionChanged
        ' Add is enabled only while at least one available row is selected.
        If Me.dgAvailableParameters.SelectedRows.Count > 0 Then
            Me.buttonAddPlus1.Enabled = True
        Else
            Me.buttonAddPlus1.Enabled = False
        End If

    End Sub

    Private Sub dgSelectedParameters_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dgSelectedParameters.SelectionChanged
        If Me.dgSelectedParameters.SelectedRows.Count > 0 Then
            Me.buttonRemovePlus.Enabled = True
            ' Remove needs just a selection, but each move button also needs every selected row to
            ' have room in its direction.
            Me.buttonMoveDown.Enabled = CanMoveDown()
            Me.buttonMoveUp.Enabled = CanMoveUp()
        Else
            Me.buttonRemovePlus.Enabled = False
            Me.buttonMoveDown.Enabled = False
            Me.buttonMoveUp.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Returns False as soon as any selected row is the top one, so btMoveUp_Click never computes
    ''' index -1.
    ''' </summary>
    Private Function CanMoveUp() As Boolean
        For Each row As DataGridViewRow In Me.dgSelectedParameters.SelectedRows
            If row.Index = 0 Then
                Return False
            End If
        Next
        Return True
    End Function

    Private Function CanMoveDown() As Boolean
        ' With RowCount 5 the last index is 4, so a selection that includes row 4 disables Move
        ' Down.
        Dim lastRowIndex As Int32 = Me.dgSelectedParameters.RowCount - 1
        For Each row As DataGridViewRow In Me.dgSelectedParameters.SelectedRows
            If row.Index >= lastRowIndex Then
                Return False
            End If
        Next
        Return True
    End Function

    Protected Overridable Sub btAdd_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles buttonAddPlus1.Click
        ' Each selected available row is moved only if the selected list has no row with the same
        ' name yet.
        For Each row As DataGridViewRow In Me.dgAvailableParameters.SelectedRows

            Dim drv As DataRowView = CType(row.DataBoundItem, DataRowView)

            With Me._selectedParameters.DefaultView
                Dim row2 As DataRow
                row2 = drv.Row
                ' Matches on the first column alone, so a name already selected with another
                ' ParameterType still blocks the add.
                .RowFilter = "Name = '" & Replace(row2(0).ToString, "'", "''") & "'"
                If .Count = 0 Then
                    MyDataSet.MoveDataRow(row2, Me._selectedParameters)
                End If

            End With

        Next
        ' Clears the filter used for the duplicate check, so the selected grid shows all its rows
        ' again.
        Me._selectedParameters.DefaultView.RowFilter = ""
    End Sub

    Protected Overridable Sub btRemove_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles buttonRemovePlus.Click
        For Each row As DataGridViewRow In Me.dgSelectedParameters.SelectedRows

            Dim drv As DataRowView = CType(row.DataBoundItem, DataRowView)

            Dim row2 As DataRow
            row2 = drv.Row
            ' Rows go back to the available list with no duplicate check.
            MyDataSet.MoveDataRow(row2, Me._availableParameters)

        Next
    End Sub

    ''' <summary>
    ''' New rows can change which row is last, so the move buttons are checked again.
    ''' </summary>
    Private Sub dgSelectedParameters_RowsAdded(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewRowsAddedEventArgs) Handles dgSelectedParameters.RowsAdded
        Me.buttonMoveDown.Enabled = CanMoveDown()
        Me.buttonMoveUp.Enabled = CanMoveUp()
    End Sub

    Private Sub btMoveUp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles buttonMoveUp.Click

        'getting selected rows
        Dim rows As New List(Of Int32)
        ' SelectedRows is not guaranteed to be in index order, so the indices are collected here
        ' and sorted below.
        For Each row As DataGridViewRow In Me.dgSelectedParameters.SelectedRows
            Dim rowIndex As Int32 = row.Index
            rows.Add(rowIndex)
        Next

        'define, which of the selected rows is the first row
        'after this first row selected rows will be focused in datagridview
        Dim firstSelectedRowIndex As Int32 = Me.dgSelectedParameters.SelectedRows(0).Index
        For i As Int32 = 0 To Me.dgSelectedParameters.SelectedRows.Count - 1
            If firstSelectedRowIndex > Me.dgSelectedParameters.SelectedRows(i).Index Then
                firstSelectedRowIndex = Me.dgSelectedParameters.SelectedRows(i).Index
            End If
        Next

        'sort rows cause first should be row with min index
        rows.Sort()

        ' Lowest index first: with rows 2 and 3 selected, row 2 goes to slot 1, then row 3 goes to
        ' slot 2, so their order is kept.
        For Each rowIndex As Int32 In rows
            Dim row As DataRow = Me._selectedParameters.Rows(rowIndex)
            Dim rowE As DataRow = Me._selectedParameters.NewRow

            ' A field-by-field copy is inserted and the original deleted, because a DataRow that
            ' belongs to a table cannot be inserted again at a new position.
            For Each column As DataColumn In row.Table.Columns
                rowE(column.ColumnName) = row(column.ColumnName)
            Next

            row.Delete()
            Me._selectedParameters.Rows.InsertAt(rowE, rowIndex - 1)
        Next

        'deselect all rows in datagridview
        Me.dgSelectedParameters.ClearSelection()

        'select rows and move it up
        For Each rowIndex As Int32 In rows
            ' Selects the rows again at their new positions, one above where they were.
            Me.dgSelectedParameters.Rows(rowIndex - 1).Selected = True
        Next

        ' Scrolls so the topmost moved row is the first visible one. CanMoveUp keeps this value at
        ' 0 or more.
        Me.dgSelectedParameters.FirstDisplayedScrollingRowIndex = firstSelectedRowIndex - 1
    End Sub

    Private Sub btMoveDown_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles buttonMoveDown.Click

        'getting selected rows
        Dim rows As New List(Of Int32)
        For Each row As DataGridViewRow In Me.dgSelectedParameters.SelectedRows
            Dim rowIndex As Int32 = row.Index
            rows.Add(rowIndex)
        Next

        'define, which of the selected rows is the first row
        'after this first row selected rows will be focused in datagridview
        Dim firstSelectedRowIndex As Int32 = Me.dgSelectedParameters.SelectedRows(0).Index
        For i As Int32 = 0 To Me.dgSelectedParameters.SelectedRows.Count - 1
            If firstSelectedRowIndex > Me.dgSelectedParameters.SelectedRows(i).Index Then
                firstSelectedRowIndex = Me.dgSelectedParameters.SelectedRows(i).Index
            End If
        Next

        'sort rows cause first should be row with max index
        rows.Sort()

        ' Highest index first: with rows 2 and 3 selected, row 3 goes to slot 4, then row 2 to
        ' slot 3, so no moved row lands in a slot still to be handled.
        For i As Int32 = rows.Count - 1 To 0 Step -1 'downto for
            Dim row As DataRow = Me._selectedParameters.Rows(rows(i))
            Dim rowE As DataRow = Me._selectedParameters.NewRow

            For Each column As DataColumn In row.Table.Columns
                rowE(column.ColumnName) = row(column.ColumnName)
            Next

            row.Delete()
            ' CanMoveDown allows no selected row at the last index, so rows(i) + 1 is still a row
            ' of the grid.
            Me._selectedParameters.Rows.InsertAt(rowE, rows(i) + 1)
        Next

        'deselect all rows in datagridview
        Me.dgSelectedParameters.ClearSelection()

        'select rows and move it down
        For Each rowIndex As Int32 In rows
            ' Selects the rows again one below their old positions.
            Me.dgSelectedParameters.Rows(rowIndex + 1).Selected = True
        Next

        ' Keeps the topmost moved row first in view after the shift down.
        Me.dgSelectedParameters.FirstDisplayedScrollingRowIndex = firstSelectedRowIndex + 1
    End Sub

#End Region

#Region "Реализация интерфейса F1Help - открытие справки по F1 и по клику на знак вопроса в названии формы"
    ' по клику на знак вопроса в названии формы
    Public Sub OpenHelp(ByVal sender As Object, ByVal hlpevent As HelpEventArgs) Implements F1Help.OpenHelp
        ' Uses neither the sender nor the event data: both F1 and the caption help button open the
        ' same shared help.
        Common.ConfigAppDomain.ShowHelp()
    End Sub
#End Region

End Class
