' Shows the model elements of one Revit category in a grid bound to the "Elements" table of a
' DataSet. A tree beside the grid holds a row-filter string in each node's Tag, built from the
' filter fields, so selecting a node narrows the grid. Editing an editable cell writes the new
' value to the element parameter that has the same name as the column. Many buttons only set
' ExitCode (and sometimes InsertComponents or a stored row filter) and close the form, leaving the
' next step to the caller, which may show a new instance. The row filter survives such round trips
' through _oldFilter and the AppDomain slot "PelreLiaRevitBid.elementFilter". Elements hidden
' through the lazily created ElementVisibilityControler are restored on close, except when the
' form closes to adjust the view.
Imports ZenneNia.Extentions.VB.PelreLiaSerialization
Imports ZenneNia.Extentions.VB.FormElementsBid
Imports ZenneNia.Extentions.VB.InsertElements
Imports System.IO
Imports ZenneNia.Extentions.Common
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Architecture
Imports Autodesk.Revit.UI
Imports Parameter = Autodesk.Revit.DB.Parameter
Imports ParameterType = Autodesk.Revit.DB.ParameterType


Partial Class FormElementsBidInsert
    Inherits System.Windows.Forms.Form
    Implements Utilities.F1Help
    Implements PelreLiaSerialization.ISettingsProvider

    ''' <summary>
    ''' Tells the caller why the form closed. OK, Cancel and a plain close leave it at None unless
    ''' another handler has already set it.
    ''' </summary>
    Public ExitCode As ExitCodes = ExitCodes.None
    Public RunAgain As Boolean
    Public SelectedElementIds As DataTable = Nothing
    ''' <summary>
    ''' Stays Nothing until miInsertComponents_Click fills it with one row per selected family
    ''' instance. Only the FamilySymbolId column gets a value; RoomFilter and FamilyAndType stay
    ''' empty.
    ''' </summary>
    Public InsertComponents As DataTable = Nothing

    ''' <summary>
    ''' When False, the next Load and Shown skip their setup. Shown then sets it back to True, so
    ''' only one showing is skipped.
    ''' </summary>
    Friend RefreshData As Boolean = True

    Private _zones As New List(Of Element)

    ''' <summary>
    ''' Only the splitter distance of the insert-elements control is kept, under the key
    ''' "InsertElementsSplitter". Exceptions on either side are swallowed, so a missing or bad value
    ''' leaves the splitter where it is.
    ''' </summary>
    Public Property Settings() As PelreLiaSerialization.SerializableDictionary(Of String, Object) _
        Implements ISettingsProvider.Settings
        Get
            ' A new dictionary is built on every get. If reading the splitter throws, the empty
            ' dictionary is returned.
            Dim formSettings As New SerializableDictionary(Of String, Object)()
            Try
                formSettings.Add("InsertElementsSplitter", Me.ControlInsertElements.splitContainerMain.SplitterDistance)
            Catch ex As Exception

            End Try
            Return formSettings
        End Get
        Set(value As SerializableDictionary(Of String, Object))
            Try
                If value Is Nothing Then Return
                ' CInt throws on a value that can't be converted, and the splitter throws on an
                ' out-of-range distance. Both are caught below, so the setting is simply ignored.
                If value.ContainsKey("InsertElementsSplitter") Then _
                    Me.ControlInsertElements.splitContainerMain.SplitterDistance = CInt(value("InsertElementsSplitter"))
            Catch ex As Exception

            End Try
        End Set
    End Property

    Private _data As DataSet
    Private _elements As DataTable
    Private _uiApp As UIApplication
    Private _category As Category
    Private _mainNode As TreeNode
    ''' <summary>
    ''' These three values are captured in CellBeginEdit and written back by the Catch of
    ''' CellValueChanged when the parameter write fails. There is one field per runtime type because
    ''' the rollback picks the field by the cell value's type.
    ''' </summary>
    Private _cellValueString As String = ""
    Private _cellValueDouble As Double = 0
    Private _cellValueInteger As Integer = 0
    ''' <summary>
    ''' Filled just before closing for PickElement or AdjustView. Shown applies it again when this
    ''' same instance is shown next, then clears it.
    ''' </summary>
    Private _oldFilter As String = ""
    ''' <summary>
    ''' Stays False until Load finishes. Grid and tree handlers check it, so the events raised while
    ''' binding and building the tree change no parameters, filters or model selection.
    ''' </summary>
    Private _isLoaded As Boolean = False
    Private _selectedComponentsIdList As Dictionary(Of Integer, Integer)
    Private _selectedComponentsIdListRefreshed As Boolean = False
    ''' <summary>
    ''' Set at the end of the parameterized constructor to the controller the insert-elements
    ''' control was given.
    ''' </summary>
    Private _insertElementsControler As InsertElementsControler

    Private _visibilityControl As ElementVisibilityControler
    ''' <summary>
    ''' Created on first use from the active UI document, after which the same instance is reused.
    ''' Elements isolated through it can therefore be unhidden later by the menu or on close. It
    ''' needs _uiApp, so it only works on a form built with the parameterized constructor.
    ''' </summary>
    Private ReadOnly Property VisibilityControl() As ElementVisibilityControler
        Get
            If _visibilityControl Is Nothing Then _
                _visibilityControl = New ElementVisibilityControler(_uiApp.ActiveUIDocument)
            Return _visibilityControl
        End Get
    End Property

    Private _roomList As List(Of Architecture.Room)
    Private _transactionGroupName As String

    ''' <summary>
    ''' Used by the designer, and first by the parameterized constructor. Localization, F1 help and
    ''' saved form data are only applied outside design mode. That means LoadFormData runs before
    ''' the data fields below are set.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        Try
            If Me.buttonDrawTable IsNot Nothing Then Me.buttonDrawTable.Visible = True
        Catch ex As Exception

        End Try

        If Not DesignMode Then
            Mui.Localization.SetControlsText(Me)

            AddHandler Me.HelpRequested, AddressOf OpenHelp
            FormSettingsManager.LoadFormData(Me)
        End If

    End Sub

    ''' <summary>
    ''' Preconditions: dsData must hold an "Elements" table with an "Id" column and, for Load, a
    ''' "Parameters" table. filterFields must not be empty, because FormFilterTree reads
    ''' filterFields(0).
    ''' </summary>
    Public Sub New(ByVal uiApp As UIApplication, _
                   ByVal dsData As DataSet, _
                   ByVal oCategory As Category, _
                   ByVal RunAgain As Boolean, _
                   ByVal oElement As Element, _
                   ByVal filterFields As IEnumerable(Of String), _
                   ByVal libraryLocation As String, _
                   ByVal transactionGroupName As String, _
                   ByVal ie As InsertElements.InsertElements, _
                   Optional ByVal oFormData As zaltezaFormData = Nothing, _
                   Optional ByVal selectedComponentsIdList As Dictionary(Of Integer, Integer) = Nothing, _
                   Optional ByVal expandAllNodes As Boolean = False)
        Me.New()
        ' This must come before the grid's DataSource is set. Binding adds columns, and
        ' dgElements_ColumnAdded reads filterFields while they are added.
        Me.filterFields = New List(Of String)(filterFields)
        _data = dsData
        _uiApp = uiApp
        _category = oCategory
        _transactionGroupName = transactionGroupName

        MyBase.Text = _transactionGroupName & " - " & _category.Name
        _elements = _data.Tables("Elements")
        ' Marks every row as unchanged. From here on, only edits made in this form show up as
        ' pending changes.
        _elements.AcceptChanges()
        dgElements.DataSource = _elements
        _selectedComponentsIdList = selectedComponentsIdList

        Dim dv = _data.Tables("Elements").DefaultView
        Dim dsName = "Document"
        ' The tree root takes the project name and falls back to "Document" when the document has
        ' no project information.
        If uiApp.ActiveUIDocument.Document.ProjectInformation IsNot Nothing Then _
            dsName = uiApp.ActiveUIDocument.Document.ProjectInformation.Name
        _mainNode = tvFilterData.Nodes.Add(dsName)
        ' An empty root Tag means "no parent condition" to FormFilterTree. Selecting the root
        ' therefore clears the row filter.
        _mainNode.Tag = ""
        ' While it recurses, FormFilterTree sets the view's RowFilter to each parent node's tag.
        ' That is why the filter is reset to empty just after the build.
        Me.FormFilterTree(Me.filterFields, 0, _mainNode)
        Me.tvFilterData.Sort()
        _mainNode.Expand()
        _data.Tables("Elements").DefaultView.RowFilter = ""
        _data.Tables("Elements").DefaultView.Sort = Utilities.DataSetUtilities.GetSortString(Me.filterFields)


        ' Rows listed in "SelectedElements" limit the view to their Ids. For example, Ids 12 and
        ' 57 build ", 12, 57". Substring(2) drops the leading comma and space, which gives "Id in
        ' (12, 57)".
        If _data.Tables.Contains("SelectedElements") AndAlso _data.Tables("SelectedElements").Rows.Count > 0 Then
            Dim filer4Del As String = ""
            For Each row As DataRow In _data.Tables("SelectedElements").Rows
                filer4Del = filer4Del & ", " & row("Id").ToString
            Next
            filer4Del = "Id in (" & filer4Del.Substring(2) & ")"
            _data.Tables("Elements").DefaultView.RowFilter = filer4Del
        End If

        Try
            ' A filter stored by btPickElement_Click on an earlier instance replaces the
            ' SelectedElements filter. The slot is cleared in Finally, so it is used only once,
            ' even when applying the string throws.
            Dim filter As String = CType(AppDomain.CurrentDomain.GetData("PelreLiaRevitBid.elementFilter"), String)
            If filter IsNot Nothing Then
                _data.Tables("Elements").DefaultView.RowFilter = filter
                AppDomain.CurrentDomain.SetData("PelreLiaRevitBid.elementFilter", Nothing)
            End If
        Catch ex As Exception

        Finally
            AppDomain.CurrentDomain.SetData("PelreLiaRevitBid.elementFilter", Nothing)
        End Try

        ' Restores the position and size the caller saved, if it passed any.
        If oFormData IsNot Nothing Then
            Me.Location = New System.Drawing.Point(oFormData.X, oFormData.Y)
            Me.Width = oFormData.Width
            Me.Height = oFormData.Height
        End If

        ' Each form gets a new controller. ExpandAllNodes and SelectedFamilySymbolsData are set
        ' before Init, so they are already in place when Init runs.
        Me.ControlInsertElements.InsertElementsControler = New InsertElementsControler

        Me.ControlInsertElements.InsertElementsControler.ExpandAllNodes = expandAllNodes
        ControlInsertElements.InsertElementsControler.SelectedFamilySymbolsData = ie.SelectedFamilySymbolsData
        ControlInsertElements.Init(_uiApp, dgElements, _category, libraryLocation)
        Me.ControlInsertElements.InsertElementsControler.TransactionGroupName = transactionGroupName
        _insertElementsControler = ControlInsertElements.InsertElementsControler
    End Sub

    ''' <summary>
    ''' Shows every row again and updates the row-count label.
    ''' </summary>
    Private Sub RemoveFilterToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) _
        Handles menuItemRemoveAllFilters.Click
        _data.Tables("Elements").DefaultView.RowFilter = ""
        TelveTor.Utilities.DgvUtils.SetDataGridViewRowCount(Me.dgElements, Me.labeNumberOfRowsValue)
    End Sub

    ''' <summary>
    ''' Selecting any cell counts its whole row. The matching elements replace the Revit selection,
    ''' the form hides while the view zooms to them, and then it closes.
    ''' </summary>
    Private Sub btShowSelectedElements_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim elemSet As ElementSet
        For Each cell As DataGridViewCell In dgElements.SelectedCells
            dgElements.Rows(cell.RowIndex).Selected = True
        Next
        If dgElements.SelectedRows.Count = 0 Then _
            Exit Sub
        elemSet = New ElementSet
        _uiApp.ActiveUIDocument.Selection.Elements.Clear()
        For Each row As DataGridViewRow In dgElements.SelectedRows
            Dim elem As Element = _
                TelveTor.ElementUtils.CollectorUtils.GetElement(_uiApp.ActiveUIDocument.Document, _
                                                              row.Cells("Id").Value)
            _uiApp.ActiveUIDocument.Selection.Elements.Add(elem)
            elemSet.Insert(elem)
        Next

        Me.Hide()
        _uiApp.ActiveUIDocument.ShowElements(elemSet)
        Me.Close()
    End Sub

    Private Sub buttonSelectParameters_Click(ByVal sender As Object, ByVal e As EventArgs) _
        Handles buttonSelectParameters.Click
        ExitCode = ExitCodes.Configuration
        Me.Close()
    End Sub

    ''' <summary>
    ''' The clipboard is cleared even when no cell is selected, so nothing stale is left to paste.
    ''' </summary>
    Private Sub CopyToClipboardToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        My.Computer.Clipboard.Clear()
        If dgElements.SelectedCells.Count > 0 Then _
            My.Computer.Clipboard.SetDataObject(dgElements.GetClipboardContent)
    End Sub

    Private Sub fElementsBid_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) _
        Handles Me.FormClosed
        ' Elements hidden or isolated through VisibilityControl are shown again on every close
        ' except AdjustView. Form data is saved in every case.
        If ExitCode <> ExitCodes.AdjustView Then
            VisibilityControl.UnhideHiddenElements()
        End If
        FormSettingsManager.SaveFormData(Me)
    End Sub

    Private Sub FormElementsBid_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        ' On the one showing where RefreshData is False, none of the load setup runs and _isLoaded
        ' is not set here.
        If Not RefreshData Then Exit Sub
        SetMultilanguage()

        ' Runs before _isLoaded becomes True, so changing column states does not start any
        ' parameter writes.
        SetElementsEditableColumns()

        If _category.Id.IntegerValue = -2000160 Then

        End If


        ' The root was already expanded in the constructor; the row-count label is filled for the
        ' first time here.
        _mainNode.Expand()
        TelveTor.Utilities.DgvUtils.SetDataGridViewRowCount(Me.dgElements, labeNumberOfRowsValue)
        _isLoaded = True
    End Sub

    Private Sub dgElements_CellBeginEdit(ByVal sender As Object, ByVal e As DataGridViewCellCancelEventArgs) _
        Handles dgElements.CellBeginEdit
        ' Stores the value before the edit, chosen by its runtime type. Boolean values are not
        ' stored, and a DBNull value has the type System.DBNull, which matches no case, so neither
        ' can be rolled back.
        If _isLoaded Then
            Dim editedDataType = dgElements.CurrentCell.Value.GetType().FullName
            Select Case editedDataType
                Case "System.String"
                    _cellValueString = dgElements.CurrentCell.Value
                Case "System.Double"
                    _cellValueDouble = dgElements.CurrentCell.Value
                Case "System.Boolean"
                Case "System.Int32"
                    _cellValueInteger = dgElements.CurrentCell.Value
            End Select
        End If
    End Sub

    Private Sub dgElements_DataError(ByVal sender As Object, ByVal e As DataGridViewDataErrorEventArgs) _
        Handles dgElements.DataError
    End Sub


    Private Sub fElementsBid_Deactivate(ByVal sender As Object, ByVal e As EventArgs) _
        Handles Me.Deactivate
        If buttonSelectParameters.Visible Then
            buttonSelectParameters.Focus()
        End If
    End Sub

    ''' <summary>
    ''' The current filter is saved twice. _oldFilter serves a new showing of this same instance
    ''' (Shown). The AppDomain slot serves the constructor of a new instance, which applies it and
    ''' clears it.
    ''' </summary>
    Private Sub btPickElement_Click(ByVal sender As Object, ByVal e As EventArgs)
        _oldFilter = _elements.DefaultView.RowFilter
        Me.DialogResult = DialogResult.OK
        ExitCode = FormElementsBid.ExitCodes.PickElement
        AppDomain.CurrentDomain.SetData("PelreLiaRevitBid.elementFilter", _data.Tables("Elements").DefaultView.RowFilter)
        Me.Close()
    End Sub

    Private Sub dgElements_CellDoubleClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) _
        Handles dgElements.CellDoubleClick
    End Sub

    Private Sub gClose_Click(ByVal sender As Object, ByVal e As EventArgs)
        Close()
    End Sub

    Private Sub miFilterBySelectedData_Click(ByVal sender As Object, ByVal e As EventArgs) Handles menuItemFilterBySelectedData.Click
        ' The filter helper works from the clicked menu item and the grid; afterwards the
        ' visible-row count is refreshed.
        MyDataSet.FilterBySelectedData(CType(sender, ToolStripMenuItem), Me.dgElements)
        TelveTor.Utilities.DgvUtils.SetDataGridViewRowCount(Me.dgElements, labeNumberOfRowsValue)
    End Sub

    Private Sub miDistinctFilter_Click(ByVal sender As Object, ByVal e As EventArgs) Handles menuItemDistinctValues.Click
        ' As with the selected-data filter, the row-count label is updated after the view changes.
        MyDataSet.DistinctFilter(CType(sender, ToolStripMenuItem), dgElements)
        TelveTor.Utilities.DgvUtils.SetDataGridViewRowCount(Me.dgElements, labeNumberOfRowsValue)
    End Sub

    ''' <summary>
    ''' Nodes built by FormFilterTree carry a row-filter string in Tag, and selecting one applies it
    ''' to the grid's view. Before Load finishes, selection changes are ignored.
    ''' </summary>
    Private Sub tvFilterData_AfterSelect(ByVal sender As Object, ByVal e As TreeViewEventArgs) _
        Handles tvFilterData.AfterSelect
        If Not _isLoaded Then Exit Sub
        If e.Node.Tag IsNot Nothing Then
            Dim filter = e.Node.Tag.ToString
            _data.Tables("Elements").DefaultView.RowFilter = filter
        End If

        If Me.checkBoxDynamicSectionBox.Checked Then
            ' fInfo is only non-Nothing when the node's tag is an ElementFilterInfo.
            Dim fInfo = TryCast(e.Node.Tag, ElementFilterInfo)
            Dim els As New List(Of Element)
            ' dgElements.Rows only lists the rows that pass the filter just applied, so the box is
            ' fitted to the elements now shown.
            For Each row As DataGridViewRow In Me.dgElements.Rows

                els.Add(CType(row.Cells("ElementObject").Value, Element))
            Next
            Dim elInfos = els.Select(Function(el) New ElementInfo(el))
            DynamicSectionBox.BoxLevelsWithSelectedElements(_uiApp.ActiveUIDocument, fInfo, elInfos)
        End If

        TelveTor.Utilities.DgvUtils.SetDataGridViewRowCount(Me.dgElements, labeNumberOfRowsValue)
    End Sub

    ''' <summary>
    ''' Selecting any cell counts its whole row. With no rows selected, the form stays open. Rows
    ''' whose element is not a FamilyInstance with a symbol add nothing, so the table can be empty
    ''' when the form closes.
    ''' </summary>
    Private Sub miInsertComponents_Click(ByVal sender As Object, ByVal e As EventArgs)
        For Each cell As DataGridViewCell In dgElements.SelectedCells
            dgElements.Rows(cell.RowIndex).Selected = True
        Next
        If dgElements.SelectedRows.Count = 0 Then _
            Exit Sub
        Me.InsertComponents = New DataTable
        Me.InsertComponents.Columns.Add("RoomFilter")
        Me.InsertComponents.Columns.Add("FamilyAndType")
        Me.InsertComponents.Columns.Add("FamilySymbolId", GetType(Integer))
        For Each row As DataGridViewRow In dgElements.SelectedRows
            Dim elem As Element = _
                TelveTor.ElementUtils.CollectorUtils.GetElement(_uiApp.ActiveUIDocument.Document, _
                                                              row.Cells("Id").Value)
            If elem IsNot Nothing AndAlso TypeOf elem Is FamilyInstance Then
                Dim famInstance = CType((elem), FamilyInstance)
                If famInstance.Symbol IsNot Nothing Then
                    Dim tRow = InsertComponents.NewRow
                    tRow("FamilySymbolId") = famInstance.Symbol.Id.IntegerValue
                    InsertComponents.Rows.Add(tRow)
                End If
            End If
        Next
        ExitCode = ExitCodes.InsertComponents
        Me.Close()

    End Sub

    ''' <summary>
    ''' Writes an edited cell to the parameter whose name matches the column name, on the element
    ''' from the row's Id. A DBNull cell resets the value: strings become "", doubles and integers
    ''' become 0, and Yes/No parameters are left as they are. Doubles are converted from display
    ''' units to API units using the parameter's DisplayUnitType, and Yes/No stores True as 1 and
    ''' anything else as 0.
    ''' </summary>
    Private Sub dgElements_CellValueChanged(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) _
        Handles dgElements.CellValueChanged
        If _isLoaded Then

            Try
                Me.Cursor = Cursors.WaitCursor

                Dim elem As Element = _
                    TelveTor.ElementUtils.CollectorUtils.GetElement(_uiApp.ActiveUIDocument.Document, _
                                                                  dgElements.Rows(dgElements.CurrentCell.RowIndex) _
                                                                  .Cells("Id").Value)
                Dim param = _
                    TelveTor.ElementUtils.ParameterUtils.GetParameter(elem, _
                                                                    dgElements.Columns(dgElements.CurrentCell.ColumnIndex). _
                                                                    Name)
                ' A column with no matching parameter on the element writes nothing. The Finally
                ' still restores the cursor.
                If param Is Nothing Then Exit Sub

                With param
                    If TypeOf dgElements.CurrentCell.Value Is DBNull Then
                        Select Case .StorageType
                            Case StorageType.String
                                .Set("")
                            Case StorageType.Double
                                .Set(CDbl(0))
                            Case StorageType.Integer
                                Select Case .Definition.ParameterType
                                    Case ParameterType.YesNo
                                    Case Else
                                        .Set(0)
                                End Select
                        End Select
                        Exit Sub
                    End If

                    Select Case .StorageType
                        Case StorageType.String
                            .Set(dgElements.CurrentCell.Value)
                        Case StorageType.Double
                            Dim value As Double = _
                                UnitUtilities.MyUnit.CovertToAPI(CDbl(dgElements.CurrentCell.Value), .DisplayUnitType)
                            .Set(value)
                        Case StorageType.Integer
                            Select Case .Definition.ParameterType
                                Case ParameterType.YesNo
                                    Dim value As Integer = If(dgElements.CurrentCell.Value = True, 1, 0)
                                    .Set(value)
                                Case Else
                                    .Set(dgElements.CurrentCell.Value)
                            End Select
                    End Select
                End With

            Catch ex As Exception
                ' On any failure, the message is shown and the grid cell gets back the value
                ' captured in CellBeginEdit. Boolean cells keep the new value.
                MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Select Case dgElements.CurrentCell.Value.GetType().FullName
                    Case "System.String"
                        dgElements.CurrentCell.Value = _cellValueString
                    Case "System.Double"
                        dgElements.CurrentCell.Value = _cellValueDouble
                    Case "System.Int32"
                        dgElements.CurrentCell.Value = _cellValueInteger
                End Select
            Finally
                Me.Cursor = Cursors.Default
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Runs each time the grid's context menu opens and sets which items are enabled. When none of
    ''' the selected cells is in a visible column, the items keep whatever state they had before.
    ''' </summary>
    Private Sub cmFilter_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles cmFilter.Opening
        Dim cellsRows = (From cell As DataGridViewCell In dgElements.SelectedCells.Cast(Of Object)() _
                        Select cell.OwningRow Distinct)
        Dim cellsColumns = (From cell As DataGridViewCell In dgElements.SelectedCells.Cast(Of Object)() _
                          Select cell.OwningColumn Distinct)
        Dim isEditOnlyOneCellParametersVisible As Boolean = Not cellsRows.Any(Function(row) row.ReadOnly)
        If cellsColumns.Any(Function(c) c.Visible) Then

            Dim key As Boolean = False
            If dgElements.SelectedCells.Count = 1 AndAlso Check4Material(dgElements.SelectedCells(0).RowIndex, _
                                                                         dgElements.SelectedCells(0).ColumnIndex) Then _
                key = True
            Dim dic As New Dictionary(Of Parameter, DataGridViewCell)
            ' Check4ChangeParametersVisible fills dic with each writable parameter behind the
            ' selected cells.
            Dim isChangeParametersVisible = Check4ChangeParametersVisible(dic)
            Dim cellsColumnsVisible = _
                    (From cell As DataGridViewCell In dgElements.SelectedCells.Cast(Of Object)() _
                     Where cell.OwningColumn.Visible _
                     Select cell.OwningColumn Distinct)
            Dim saveColumnVisible As Boolean = False

            If _category.Id.IntegerValue = -2000160 AndAlso cellsColumnsVisible.Count = 1 AndAlso _
                cellsColumnsVisible(0).Name = "Number" Then

            End If
            If _category.Id.IntegerValue = -2003600 OrElse _category.Id.IntegerValue = -2003200 Then
                If cellsColumnsVisible.Count = 1 AndAlso cellsColumnsVisible(0).Name <> "Name" AndAlso _
                    cellsColumnsVisible(0).Name = "Number" Then
                End If
            End If
            ' Selecting a column only makes sense when all selected visible cells are in one
            ' column.
            menuItemSelectColumn.Enabled = cellsColumnsVisible.Count = 1


            Dim dicFamilyType As Dictionary(Of Family, Dictionary(Of Element, DataGridViewCell)) = Nothing
            Dim isChangeFamilyTypeVisible = Check4ChangeFamilyTypeVisible(dicFamilyType)

            If _category.Id.IntegerValue = -2000014 OrElse _category.Id.IntegerValue = -2000023 Then

                For Each column As DataGridViewColumn In cellsColumnsVisible
                    If column.Name <> "K" AndAlso column.Name <> "U-w" AndAlso column.Name <> "g" Then _
                        Continue For
                Next

            End If
            ' Unhide is enabled only while the visibility controller is tracking hidden elements.
            menuItemUnhideHiddenElements.Enabled = VisibilityControl.HiddenElementCount > 0
        End If
    End Sub

    Private Sub dgElements_DataBindingComplete(ByVal sender As Object, _
                                               ByVal e As DataGridViewBindingCompleteEventArgs) _
        Handles dgElements.DataBindingComplete
        If _isLoaded Then
            SetElementsGridCellsColors()
        End If
    End Sub

    Private Sub fElementsBid_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Shown
        ' AdjustView is set by the adjust-view buttons before closing. When this instance is shown
        ' again, the controller refreshes once and the flag is cleared.
        If ControlInsertElements.InsertElementsControler.AdjustView Then
            ControlInsertElements.InsertElementsControler.Refresh()
            ControlInsertElements.InsertElementsControler.AdjustView = False
        End If

        ' A showing with RefreshData False leaves the filter and columns as they are and re-arms
        ' the flag.
        If RefreshData = False Then
            RefreshData = True
            Exit Sub
        End If
        If _oldFilter <> "" Then
            Try
                ' A saved filter that no longer parses is ignored, and the view keeps its current
                ' filter.
                _elements.DefaultView.RowFilter = _oldFilter
            Catch ex As Exception

            End Try

            _oldFilter = ""
        End If
        If filterFields.Contains("Id") Then
            Me.dgElements.Columns("Id").Visible = True
            ' The Id column is placed at its position among the filter fields. For example, with
            ' fields {"Level", "Id"} it gets DisplayIndex 1.
            Me.dgElements.Columns("Id").DisplayIndex = filterFields.IndexOf("Id")
        Else
            Me.dgElements.Columns("Id").Visible = False
        End If
        ' ElementObject holds Element objects for code use only, so it is always hidden.
        Me.dgElements.Columns("ElementObject").Visible = False


    End Sub

    Private Sub RoomNumberingToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        ExitCode = ExitCodes.RoomNumbering
        Me.Close()
    End Sub

    Private Sub SpaceNumberingToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        ExitCode = ExitCodes.SpaceNumbering
        Me.Close()
    End Sub

#Region "Select Column Time"

    ''' <summary>
    ''' Takes the first visible column among the selected cells and adds that column's cell in every
    ''' displayed row to the selection.
    ''' </summary>
    Private Sub miSelectColumn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles menuItemSelectColumn.Click
        Dim cellColumn = (From cell As DataGridViewCell In dgElements.SelectedCells.Cast(Of Object)() _
                  Where cell.OwningColumn.Visible _
                  Select cell.OwningColumn Distinct).FirstOrDefault
        If cellColumn IsNot Nothing Then
            For Each row As DataGridViewRow In dgElements.Rows
                row.Cells(cellColumn.Index).Selected = True
            Next
        End If

    End Sub

#End Region

    Private Sub btConfigureGrouping_Click(ByVal sender As Object, ByVal e As EventArgs) _
        Handles buttonConfigureGrouping.Click
        ' The caller receives ConfigureGrouping and decides how to regroup.
        ExitCode = FormElementsBid.ExitCodes.ConfigureGrouping
        Me.Close()
    End Sub

    Private Sub dgElements_ColumnAdded(ByVal sender As Object, ByVal e As DataGridViewColumnEventArgs) _
        Handles dgElements.ColumnAdded
        ' Columns named in filterFields get a pale yellow background (alpha 255, red 255, green
        ' 255, blue 128). This runs as binding adds each column.
        If (From f In filterFields Where f = e.Column.Name).Count > 0 Then _
            e.Column.DefaultCellStyle.BackColor = System.Drawing.Color.FromArgb(255, 255, 255, 128)
    End Sub

    Private Sub miAnalyseAreas_Click(ByVal sender As Object, ByVal e As EventArgs)
        ExitCode = ExitCodes.AnalyseAreas
        Me.Close()
    End Sub

    ''' <summary>
    ''' Replaces the Revit selection with the elements of the rows that have a selected cell in a
    ''' visible column. Unlike ShowSelectedElements, it neither hides the form nor zooms.
    ''' </summary>
    Private Sub miSelectElements_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim elemSet As New ElementSet
        _uiApp.ActiveUIDocument.Selection.Elements.Clear()
        Dim ids = GetSelectedElementIds()
        For Each id In ids
            Dim elem As Element = TelveTor.ElementUtils.CollectorUtils.GetElement(_uiApp.ActiveUIDocument.Document, id)
            _uiApp.ActiveUIDocument.Selection.Elements.Add(elem)
        Next
    End Sub


    Private Sub miShowSelectedElements_Click(ByVal sender As Object, ByVal e As EventArgs) Handles menuItemShowElementById.Click
        ShowSelectedElements()
    End Sub

    ''' <summary>
    ''' Isolates through VisibilityControl, so the same instance can unhide the elements from the
    ''' menu or on close.
    ''' </summary>
    Private Sub miIsolateSelected_Click(ByVal sender As Object, ByVal e As EventArgs) Handles menuItemIsolateSelectedElementsInActiveView.Click
        Dim ids = GetSelectedElementIds()
        Dim els = ids.Select(Function(id) TelveTor.ElementUtils.CollectorUtils.GetElement(_uiApp.ActiveUIDocument.Document, id))
        Dim elSet As New ElementSet
        For Each el In els
            elSet.Insert(el)
        Next
        VisibilityControl.IsolateElements(elSet)
    End Sub

    Private Sub miUnhideElements_Click(ByVal sender As Object, ByVal e As EventArgs) Handles menuItemUnhideHiddenElements.Click
        VisibilityControl.UnhideHiddenElements()
    End Sub

#Region "private functions"

    ''' <summary>
    ''' Set only by the parameterized constructor. ColumnAdded, SetMultilanguage, Shown and
    ''' FormFilterTree all read it.
    ''' </summary>
    Private filterFields As List(Of String)

    ''' <summary>
    ''' For the field at fieldIndex, adds one child per distinct value among the rows that match the
    ''' parent's tag. Each child's tag is the parent's tag joined by " And " to the condition on
    ''' this field and value. The recursion stops after the last field. For fields {"Level",
    ''' "Type"}, a Type node's tag is the Level condition followed by " And " and the Type
    ''' condition.
    ''' </summary>
    Private Sub FormFilterTree(ByVal filterFields As List(Of String), ByVal fieldIndex As Integer, _
                               ByVal currentNode As TreeNode)
        ' Restricting the view to the parent's condition makes ToTable(True, ...) return only the
        ' values that exist under that parent.
        _data.Tables("Elements").DefaultView.RowFilter = currentNode.Tag
        Dim dv = _data.Tables("Elements").DefaultView
        Dim dtNodesData = _data.Tables("Elements").DefaultView.ToTable(True, filterFields(fieldIndex))
        dtNodesData.DefaultView.Sort = filterFields(fieldIndex)
        ' Rows are read in the order of the table, not of its sorted view. The tree is put in
        ' order by tvFilterData.Sort after the build.
        For Each row As DataRow In dtNodesData.Rows
            ' Null or empty values appear as "<Empty>". The node key equals the displayed text.
            Dim value As String = Utilities.DataSetUtilities.GetStringValue(row(filterFields(fieldIndex)), "<Empty>")
            Dim node As TreeNode = currentNode.Nodes.Add(value, value)
            node.Tag = If(String.IsNullOrEmpty(currentNode.Tag), "", currentNode.Tag & " And ") & _
                       MyDataSet.GetString4RowFilter(filterFields(fieldIndex), row(filterFields(fieldIndex)))
            If fieldIndex + 1 < filterFields.Count Then
                FormFilterTree(filterFields, fieldIndex + 1, node)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Translates the headers of the filter-field columns. A missing column or a failed translation
    ''' keeps the old header.
    ''' </summary>
    Private Sub SetMultilanguage()
        For Each f In filterFields
            Try
                dgElements.Columns(f).HeaderText = PelreLiaSerialization.zaltezaChoosedCategories.Translate(f)
            Catch ex As Exception

            End Try

        Next
        Utilities.TranslationUtilities.Translate(Me.cmFilter)
    End Sub

    ''' <summary>
    ''' Every column starts read-only. A column becomes editable only when the Parameters table has
    ''' a column of the same name; the grid itself (read-only in the designer) must allow edits for that.
    ''' </summary>
    Private Sub SetElementsEditableColumns()
        dgElements.ReadOnly = False
        For Each column As DataGridViewColumn In dgElements.Columns
            column.ReadOnly = True
        Next

        For Each column As DataColumn In _data.Tables("Parameters").Columns
            If _data.Tables("Elements").Columns.Contains(column.ColumnName) Then _
                dgElements.Columns(column.ColumnName).ReadOnly = False
        Next
    End Sub

    ''' <summary>
    ''' Returns the Id value of each distinct row that has a selected cell in a visible column, in
    ''' the order the rows are first met among the selected cells.
    ''' </summary>
    Private Function GetSelectedElementIds() As IEnumerable(Of Integer)
        Dim ids As New List(Of Integer)
        Dim rows = (From cell As DataGridViewCell In dgElements.SelectedCells.Cast(Of Object)() _
            Where cell.OwningColumn.Visible _
            Select cell.OwningRow Distinct)
        For Each row In rows
            ids.Add(row.Cells("Id").Value)
        Next
        Return ids
    End Function

    ''' <summary>
    ''' Selecting any cell counts its whole row. Returns Nothing when no row is selected; otherwise
    ''' returns a "Selection" table with one untyped Id column filled from the selected rows.
    ''' </summary>
    Private Function GetSelectionIds() As DataTable
        For Each cell As DataGridViewCell In dgElements.SelectedCells
            dgElements.Rows(cell.RowIndex).Selected = True
        Next
        If dgElements.SelectedRows.Count = 0 Then _
            Return Nothing
        Dim rSelection As New DataTable("Selection")
        rSelection.Columns.Add("Id")
        For Each row As DataGridViewRow In dgElements.SelectedRows
            rSelection.Rows.Add(row.Cells("Id").Value)
        Next
        Return rSelection
    End Function

    ''' <summary>
    ''' True only when every selected cell is in the "Type" column and every resolved family-symbol
    ''' type belongs to the same family. dic then maps that family to each element and its cell.
    ''' Cells whose element or type is not a family symbol are skipped. Any exception gives False.
    ''' </summary>
    Private Function Check4ChangeFamilyTypeVisible(ByRef dic As Dictionary(Of Family, Dictionary(Of Element, DataGridViewCell))) As Boolean
        Try
            If dgElements.SelectedCells.Count > 0 Then
                Dim columnName As String = dgElements.Columns(dgElements.SelectedCells(0).ColumnIndex).Name
                Dim fam As Family = Nothing
                dic = New Dictionary(Of Family, Dictionary(Of Element, DataGridViewCell))
                Dim dic4Family As New Dictionary(Of Element, DataGridViewCell)
                ' -1 means no family seen yet. The first family found sets it, and any later
                ' family with a different Id ends the check with False.
                Dim id4Family As Integer = -1
                For i As Integer = 0 To dgElements.SelectedCells.Count - 1

                    If dgElements.Columns(dgElements.SelectedCells(i).ColumnIndex).Name <> columnName Then _
                        Return False

                    If columnName = "Type" Then
                        Dim elem As Element = _
                            TelveTor.ElementUtils.CollectorUtils.GetElement(_uiApp.ActiveUIDocument.Document, _
                                                                          dgElements.Rows(dgElements.SelectedCells(i). _
                                                                                          RowIndex).Cells("Id").Value)
                        Dim elementType = _
                            TelveTor.ElementUtils.ElementInfoUtils.GetObjectTypeAsElement(elem, Nothing)
                        If elem Is Nothing Then _
                            Continue For
                        If elementType Is Nothing OrElse Not TypeOf elementType Is FamilySymbol Then _
                            Continue For
                        Dim symbol As FamilySymbol = CType(elementType, FamilySymbol)
                        If symbol.Family Is Nothing Then _
                            Continue For
                        fam = symbol.Family
                        If id4Family = -1 Then id4Family = fam.Id.IntegerValue
                        If id4Family <> fam.Id.IntegerValue Then _
                            Return False
                        dic4Family.Add(elem, dgElements.SelectedCells(i))
                    Else
                        Return False
                    End If
                Next
                If fam IsNot Nothing AndAlso dic4Family.Count > 0 Then
                    dic.Add(fam, dic4Family)
                    Return True
                End If
            End If
        Catch ex As Exception

        End Try
        Return False
    End Function

    ''' <summary>
    ''' True when all selected cells share one column name and value type, all parameters found
    ''' share one storage type, and at least one writable parameter was added to oElementSet.
    ''' ElementId parameters are added only when the element they point to is in the Materials
    ''' category. oElementSet must be a dictionary passed in by the caller.
    ''' </summary>
    Private Function Check4ChangeParametersVisible(ByRef oElementSet As Dictionary(Of Parameter, DataGridViewCell)) As Boolean
        Try
            If dgElements.SelectedCells.Count > 0 Then
                Dim columnName As String = dgElements.Columns(dgElements.SelectedCells(0).ColumnIndex).Name
                Dim columnType = dgElements.Columns(dgElements.SelectedCells(0).ColumnIndex).ValueType.ToString
                ' StorageType.None has the value 0, so 0 here means no parameter has been seen
                ' yet. The first parameter found sets the type the others must match.
                Dim oStorageType As StorageType = 0
                For i As Integer = 0 To dgElements.SelectedCells.Count - 1
                    If dgElements.Columns(dgElements.SelectedCells(i).ColumnIndex).Name <> columnName Then _
                        Return False
                    If dgElements.Columns(dgElements.SelectedCells(i).ColumnIndex).ValueType.ToString <> columnType Then _
                        Return False
                    Dim elem As Element = _
                        TelveTor.ElementUtils.CollectorUtils.GetElement(_uiApp.ActiveUIDocument.Document, _
                                                                      dgElements.Rows(dgElements.SelectedCells(i). _
                                                                                      RowIndex).Cells("Id").Value)
                    If elem IsNot Nothing Then
                        Dim param = TelveTor.ElementUtils.ParameterUtils.GetParameter(elem, dgElements.Columns(dgElements.SelectedCells(i).ColumnIndex).Name)
                        If param IsNot Nothing Then
                            If oStorageType = 0 Then _
                                oStorageType = param.StorageType
                            If param.StorageType <> oStorageType Then _
                                Return False
                            If Not param.IsReadOnly Then
                                If param.StorageType = StorageType.ElementId Then
                                    Dim categoryElement As Element = TelveTor.ElementUtils.CollectorUtils.GetElement(elem.Document, param.AsElementId.IntegerValue)
                                    ' -2000700 is BuiltInCategory.OST_Materials
                                    If categoryElement IsNot Nothing AndAlso categoryElement.Category IsNot Nothing AndAlso categoryElement.Category.Id.IntegerValue = -2000700 Then _
                                        oElementSet.Add(param, dgElements.SelectedCells(i))
                                Else
                                    oElementSet.Add(param, dgElements.SelectedCells(i))
                                End If
                            End If
                        End If
                    End If
                Next
            End If
            If oElementSet.Count = 0 Then _
                Return False
            Return True
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' True when the cell's parameter is writable, stores an ElementId, and points to an element in
    ''' the Materials category. Any exception gives False.
    ''' </summary>
    Private Function Check4Material(ByVal RowIndex As Integer, ByVal ColumnIndex As Integer) As Boolean
        Try
            Dim elem As Element = _
                        TelveTor.ElementUtils.CollectorUtils.GetElement(_uiApp.ActiveUIDocument.Document, _
                                                                      dgElements.Rows(RowIndex).Cells("Id").Value)
            If elem IsNot Nothing Then
                Dim param = TelveTor.ElementUtils.ParameterUtils.GetParameter(elem, dgElements.Columns(ColumnIndex).Name)
                If param IsNot Nothing AndAlso Not param.IsReadOnly AndAlso param.StorageType = StorageType.ElementId Then

                    Dim categoryElement As Element = TelveTor.ElementUtils.CollectorUtils.GetElement(elem.Document, param.AsElementId.IntegerValue)
                    If categoryElement IsNot Nothing AndAlso categoryElement.Category IsNot Nothing AndAlso categoryElement.Category.Id.IntegerValue = -2000700 Then _
                            Return True ' BuiltInCategory.OST_Materials
                End If
            End If
        Catch ex As Exception

        End Try
        Return False
    End Function

    Private Sub SetElementsGridCellsColors()
    End Sub

    ''' <summary>
    ''' Replaces the Revit selection and zooms to the elements of the selected visible rows. The
    ''' form is hidden but not closed.
    ''' </summary>
    Private Sub ShowSelectedElements()
        Dim elemSet As New ElementSet
        _uiApp.ActiveUIDocument.Selection.Elements.Clear()
        Dim ids = GetSelectedElementIds()
        For Each id In ids
            Dim elem As Element = TelveTor.ElementUtils.CollectorUtils.GetElement(_uiApp.ActiveUIDocument.Document, id)
            _uiApp.ActiveUIDocument.Selection.Elements.Add(elem)
            elemSet.Insert(elem)
        Next
        Me.Hide()
        _uiApp.ActiveUIDocument.ShowElements(elemSet)

    End Sub

    ''' <summary>
    ''' Saves the filter for the next showing and sets the controller's AdjustView flag for Shown.
    ''' ExitCode AdjustView also keeps hidden elements hidden on close.
    ''' </summary>
    Private Sub btAdjustView_Click(ByVal sender As Object, ByVal e As EventArgs)
        _oldFilter = _elements.DefaultView.RowFilter
        ExitCode = FormElementsBid.ExitCodes.AdjustView
        ControlInsertElements.InsertElementsControler.AdjustView = True
        Me.Close()
    End Sub

    Private Sub ButtonCollectElements_Click(ByVal sender As Object, ByVal e As EventArgs) _
        Handles buttonSelectCategory.Click
        ExitCode = FormElementsBid.ExitCodes.ChooseCategory
        Me.Close()
    End Sub

#End Region

    Public Sub LoadFamilies()
        ' Public, so other code can close the form and tell the caller to load families.
        ExitCode = FormElementsBid.ExitCodes.Loading
        Me.Close()
    End Sub

    ''' <summary>
    ''' Returns the Element objects stored in the hidden ElementObject column of each distinct row
    ''' that has a selected cell in a visible column. No document lookup is needed.
    ''' </summary>
    Friend Function GetSelectedElements() As IEnumerable(Of Element)
        Dim elements As New List(Of Element)
        Dim rows = (From cell As DataGridViewCell In dgElements.SelectedCells.Cast(Of Object)() _
            Where cell.OwningColumn.Visible _
            Select cell.OwningRow Distinct)
        For Each row In rows
            elements.Add(CType(row.Cells("ElementObject").Value, Element))
        Next
        Return elements
    End Function

    Private Sub dgElements_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs) _
        Handles dgElements.SelectionChanged
        ' Ignored before Load finishes, so the initial binding does not change the model
        ' selection.
        If Not _isLoaded Then Exit Sub
        VisibilityControl.SelectElementInModel(GetSelectedElements())
    End Sub

    Private Sub miRefreshView_Click(ByVal sender As Object, ByVal e As EventArgs) Handles menuItemRefreshView.Click
        ' Only redraws the active Revit view; the grid data is not reloaded.
        _uiApp.ActiveUIDocument.RefreshActiveView()
    End Sub

    Private Sub DrawTable_Click(ByVal sender As Object, ByVal e As EventArgs) Handles buttonDrawTable.Click
        Dim dataFormatForm As New DrawDataTable.TableDataFormatForm(Me.dgElements, _uiApp, Nothing)
    End Sub

    ''' <summary>
    ''' Only IOException from the export is caught and reported; other exceptions propagate.
    ''' </summary>
    Private Sub btExport2Excel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles buttonExport2Excel.Click
        Try
            Export.Excel.ExportToExcel(Me.dgElements)
        Catch ex As IOException
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try

    End Sub

    Private Sub btDrawTable_Click(ByVal sender As Object, ByVal e As EventArgs) Handles buttonDrawTable.Click
        ' Passes the grid, the application and the button's caption to the table-drawing routine.
        BidInterface.BidInterface.DrawTable(Me.dgElements, _uiApp, buttonDrawTable.Text)

    End Sub

    Public Sub OpenHelp(ByVal sender As Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs) Implements Utilities.F1Help.OpenHelp
        ' Wired to HelpRequested in the default constructor, so F1 anywhere on the form opens the
        ' help.
        Common.ConfigAppDomain.ShowHelp()
    End Sub

    Private Sub buttonCancel_Click(sender As Object, e As EventArgs) Handles buttonCancel.Click
        ' Cancel and OK leave ExitCode unchanged, so after a plain close it is still None.
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub buttonOK_Click(sender As Object, e As EventArgs) Handles buttonOK.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    ''' <summary>
    ''' Does the same as btAdjustView_Click: the filter is saved and AdjustView is passed to both
    ''' the caller and the controller.
    ''' </summary>
    Private Sub buttonAdjustView_Click(sender As Object, e As EventArgs) Handles buttonAdjustView.Click
        _oldFilter = _elements.DefaultView.RowFilter
        ExitCode = FormElementsBid.ExitCodes.AdjustView
        Me.ControlInsertElements.InsertElementsControler.AdjustView = True
        Me.Close()

    End Sub

End Class
