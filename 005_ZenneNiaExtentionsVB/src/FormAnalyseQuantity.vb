' Shows a quantity table for Revit elements in a Windows form. Each row of the ElementCounts table
' is one combination of grouping-field values, and each later integer column counts elements with
' a given Name; the Elements table holds Id, Element, Name and Category rows that those counts
' expand back into. Filters travel as DataView RowFilter strings: tree nodes carry them and build
' them lazily, and GetDataGridCellFilter turns a grid cell into a filter on Elements that
' selection, isolation and section-box actions use. _core owns the data set, so after any
' regrouping or category change it must reload, count and refill before InitForm rebinds the grid
' and rebuilds the tree. Legend commands array the current Revit selection and write grid values
' into the copies in row-major order, and ExitCode tells the caller how the form closed.
Imports System.Text.RegularExpressions

Imports Autodesk.Revit
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Architecture
Imports Autodesk.Revit.DB.Mechanical
Imports Autodesk.Revit.UI
Imports Parameter = Autodesk.Revit.DB.Parameter

Imports HWND = System.IntPtr

Imports TelveTor.ElementExtentions
Imports TelveTor.ElementUtils
Imports TelveTor.Geometry
Imports TelveTor.MepUtils
Imports TelveTor.Utilities

Imports ZenneNia.UnitUtilities
Imports ZenneNia.Extentions.Utilities
Imports ZenneNia.Extentions.Common
Imports ZenneNia.Extentions.Export
Imports ZenneNia.Extentions.VB.PelreLiaSerialization


Friend Class FormAnalyseQuantity
    Inherits System.Windows.Forms.Form 'Form , implements interface F1Help
    Implements F1Help

#Region "Properties"
	''' <summary>
	''' Empty for a plain close, "AdjustView" to keep model visibility changes (FormClosed then
	''' skips unhiding), "ArrayTable" from the legend commands. It is public so the code that shows
	''' the form can read it after Close.
	''' </summary>
	Public ExitCode As String = ""
	''' <summary>
	''' Filled by initInsertComponents with one row per matching family symbol, or with a
	''' room-filter-only row for a selected cell whose column matches no symbol.
	''' </summary>
	Public InsertComponents As System.Data.DataTable = Nothing

	''' <summary>
	''' Becomes True only at the end of Load, so SelectionChanged events raised while the grid is
	''' bound during construction do not reach the model.
	''' </summary>
	Protected _isLoaded As Boolean = False
	''' <summary>
	''' Holds the data set, categoriesAndGroups, the UI application and the transaction group name;
	''' its LoadElementsFromModel, CountElements and FillGlobalDataSet must all run before InitForm
	''' reads the tables again.
	''' </summary>
	Protected _core As AnalyzeQuantities
	Protected _uiApp As UIApplication
	''' <summary>
	''' Elements table of _core._dsData; every element lookup in this form filters it and reads its
	''' Id or Element column.
	''' </summary>
	Protected _elements As System.Data.DataTable
	Protected _callFromDl As Boolean = False
	''' <summary>
	''' Supplies the grouping fields, their sort string and grid translations; it is replaced
	''' whenever the core's categoriesAndGroups change.
	''' </summary>
	Protected _choosedCategories As zaltezaChoosedCategories


	Private _data As DataSet
	Private _dsData As DataSet 'document's data set
	Private _dataTable As DataTable
	''' <summary>
	''' The same object as _dataTable.DefaultView, so RowFilter or Sort set through either name
	''' changes what dgData shows.
	''' </summary>
	Private _dataView As DataView
	''' <summary>
	''' Distinct grouping-value combinations; the tree reads only its column order and column count
	''' to decide which field each level expands.
	''' </summary>
	Private _groupingFields As DataTable
	''' <summary>
	''' Root of tvFilterData; its tag carries an empty filter and a request to expand grouping level
	''' 0.
	''' </summary>
	Private _mainNode As TreeNode

	''' <summary>
	''' Created lazily by the VisibilityControl property; use the property, not this field.
	''' </summary>
	Private _visibilityControl As ElementVisibilityControler
#End Region

#Region "Form"
	''' <summary>
	''' The designer and the main constructor both pass through here; the main constructor calls it
	''' first, so saved window settings load before any explicit position is applied.
	''' </summary>
	Public Sub New()
		MyBase.New()

		'This call is required by the designer.
		InitializeComponent()

		' Add any initialization after the InitializeComponent() call.
		Try
			If Me.buttonDrawTable IsNot Nothing Then
				Me.buttonDrawTable.Visible = True
			End If
		Catch
		End Try

		' Localization, the F1 hook and saved window settings run only at run time, never inside
		' the designer.
		If Not Me.DesignMode Then
			Tallenex.Mui.Localization.SetControlsText(Me)

			AddHandler Me.HelpRequested, AddressOf Me.OpenHelp

			FormSettingsManager.LoadFormData(Me)
		End If
	End Sub

	''' <summary>
	''' Binds the form to the core's data, optionally narrows the grid to the rows of up to nine
	''' selected elements or to a given filter, and sets up the legend button and window geometry.
	''' </summary>
	Public Sub New(ByVal oCore As AnalyzeQuantities, ByVal oChoosedCategories As zaltezaChoosedCategories,
				   ByVal Capture As String, Optional ByVal dtSelectedElementIds As System.Data.DataTable = Nothing,
				   Optional ByVal Filter As String = "",
				   Optional ByVal oFormData As zaltezaFormData = Nothing, Optional ByVal oLegendBlock As jalleTiaLegendBlock = Nothing)
		Me.New()

		Me.Text = Capture
		_core = oCore
		_dsData = oCore._dsData
		_data = oCore._dsData.Copy()
		_uiApp = oCore._uiApp
		_choosedCategories = oChoosedCategories

		' InitForm clears the view's RowFilter, so both filters below must come after it; when
		' both are given, the Filter argument replaces the one SetFilter built.
		InitForm()

		' SetFilter adds one OR group per id; with 10 or more ids no selection filter is applied
		' and all rows show.
		If dtSelectedElementIds IsNot Nothing AndAlso dtSelectedElementIds.Rows.Count < 10 Then
			SetFilter(dtSelectedElementIds)
		End If
		If Filter <> "" Then
			_dataTable.DefaultView.RowFilter = Filter
		End If

		' Only in legend views is the legend button set here: it is disabled when the legend block
		' reports the active view as a duplicate, enabled otherwise; in other views it keeps its
		' designer state.
		If _uiApp.ActiveUIDocument.Document.ActiveView IsNot Nothing Then
			If _uiApp.ActiveUIDocument.Document.ActiveView.ViewType = DB.ViewType.Legend Then
				If oLegendBlock IsNot Nothing AndAlso oLegendBlock.CheckDuplicateView(_uiApp.ActiveUIDocument.Document.ActiveView) Then
					Me.buttonUpdateLegend.Enabled = False
				Else
					Me.buttonUpdateLegend.Enabled = True
				End If
			End If
		End If

		' Me.New() already restored saved settings, so explicit form data overrides them.
		If oFormData IsNot Nothing Then
			Me.Location = New System.Drawing.Point(oFormData.X, oFormData.Y)
			Me.Width = oFormData.Width
			Me.Height = oFormData.Height
		End If

	End Sub
	''' <summary>
	''' Any exit except AdjustView restores elements hidden or isolated through the context menu, so
	''' closing normally leaves the model view as it was.
	''' </summary>
	Private Sub fAnalyseData_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
		If ExitCode <> "AdjustView" Then
			Me.VisibilityControl.UnhideHiddenElements()
		End If
	End Sub

	Private Sub FormAnalyseQuantity_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
		FormSettingsManager.SaveFormData(Me)
	End Sub

	''' <summary>
	''' The root node is expanded again and the row-count label set before _isLoaded lets selection
	''' changes reach the model.
	''' </summary>
	Private Sub fvz001_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
		Me._mainNode.Expand()

		SetMultilanguage()

		TelveTor.Utilities.DgvUtils.SetDataGridViewRowCount(Me.dgData, Me.labeNumberOfRowsValue)

		Me._isLoaded = True
	End Sub

	Private Sub btExport2Excel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles buttonExport2Excel.Click
		Excel.ExportToExcel(Me.dgData)

	End Sub

	''' <summary>
	''' Rows added or removed can change which count columns hold values, so column visibility is
	''' recomputed on both events.
	''' </summary>
	Private Sub dgData_RowsAdded(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewRowsAddedEventArgs) Handles dgData.RowsAdded
		HideEmptyColumns()
	End Sub

	Private Sub dgData_RowsRemoved(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewRowsRemovedEventArgs) Handles dgData.RowsRemoved
		HideEmptyColumns()

	End Sub

	''' <summary>
	''' When ConfigureGrouping confirms, the new groups go to the core, which reloads, counts and
	''' refills its data set in that order before InitForm rebinds the grid and rebuilds the tree.
	''' </summary>
	Protected Overridable Sub btConfigureGrouping_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles buttonConfigureGrouping.Click

		Dim aInsertElements1 As InsertElements.InsertElements = New InsertElements.InsertElements(_uiApp, Me._core._transactionGroupName, "")
		aInsertElements1.categoriesAndGroups = _core.categoriesAndGroups
        If aInsertElements1.ConfigureGrouping(0, 0, "", Nothing) Then
            _core.categoriesAndGroups = aInsertElements1.categoriesAndGroups
            _choosedCategories = _core.categoriesAndGroups
            Me._core.LoadElementsFromModel()
            Me._core.CountElements()
            Me._core.FillGlobalDataSet()
            InitForm()
        End If

	End Sub

	''' <summary>
	''' Wired to buttonOK; an empty ExitCode means FormClosed will unhide elements.
	''' </summary>
	Private Sub btCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles buttonOK.Click
		Me.ExitCode = ""
		Me.Close()
	End Sub

	''' <summary>
	''' Cancels the menu unless a visible column is among the selected cells, then enables each item
	''' only when its action has something to act on.
	''' </summary>
	Private Sub cmFilter_Opening(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles cmFilter.Opening
		If (From cell As DataGridViewCell In dgData.SelectedCells
			Select cell.OwningColumn).Distinct().Any(Function(c) c.Visible) Then

			'Testing from ver9.x
			Dim cellCategory As String = String.Empty
            Dim allSameCategories As Boolean = True

            For i As Integer = 0 To dgData.SelectedCells.Count - 1
                If TypeOf (dgData.SelectedCells(i).Value) Is Integer Then
                    Dim filter As String = _choosedCategories.GetDataGridCellFilter(dgData.SelectedCells(i))
                    Dim dv As DataView = New DataView(_elements, filter, "", DataViewRowState.CurrentRows)

                    Dim categories As IEnumerable(Of String) = (From r As DataRowView In dv Select CStr(r("Category"))).Distinct()
                    If categories.Count > 1 Then
                        allSameCategories = False
                        Exit For
                    ElseIf categories.Count = 1 Then
                        If String.IsNullOrEmpty(cellCategory) Then
                            cellCategory = categories.Single()
                        ElseIf cellCategory <> categories.Single() Then
                            allSameCategories = False
                            Exit For
                        End If
                    End If
                End If
            Next

            ' Selected cells that sit in a grouping column; the three filter items need at least
            ' one of these.
            Dim cellsCount As IEnumerable(Of DataGridViewCell) = From cell As DataGridViewCell In dgData.SelectedCells
                                                                Where _choosedCategories.GroupingFields.AsEnumerable().Count(Function(f) f.FieldName = cell.OwningColumn.Name) <> 0
                                                                Select cell

            If cellsCount.Count > 0 Then
                miFilterBySelectedData.Enabled = True
                miDistinctFilter.Enabled = True
                miRemoveFilter.Enabled = True
            Else
                miFilterBySelectedData.Enabled = False
                miDistinctFilter.Enabled = False
                miRemoveFilter.Enabled = False
            End If


            ' Unhide is offered only while the visibility controller still tracks hidden elements.
            miUnhideElements.Enabled = Me.VisibilityControl.HiddenElementCount > 0

            If Me.GetSelectedElementIds().Count > 0 Then
                Dim els As IEnumerable(Of DB.Element) = Me.GetSelectedElements()

                Dim docs As IEnumerable(Of DB.Document) = (From el In els Select el.Document).Distinct()

                ' Elements are compared by document PathName; selection, isolation and zoom are
                ' enabled only when every element comes from one document, the active one.
                ' Elements from any other document disable them.
                Dim containsCurrentDoc As Boolean = (docs.Count = 1 AndAlso
                                                     docs.Single().PathName = _uiApp.ActiveUIDocument.Document.PathName)
                miSelectElements.Enabled = containsCurrentDoc
                miIsolateSelected.Enabled = containsCurrentDoc
                miShowSelectedElements.Enabled = containsCurrentDoc
            Else
                miSelectElements.Enabled = False
                miIsolateSelected.Enabled = False
                miShowSelectedElements.Enabled = False
            End If
        Else
            e.Cancel = True
        End If

		' This runs even when opening was cancelled above, so the Select Column state always
		' matches the current selection.
		Dim selectedColumns = (From cell As DataGridViewCell In dgData.SelectedCells
					   Where cell.OwningColumn.Visible
					   Select cell.OwningColumn).Distinct()

		miSelectColumn.Enabled = (selectedColumns.Count = 1)

	End Sub

	''' <summary>
	''' Grouping columns are tinted pale yellow (alpha 255, blue 128) to set them apart from count
	''' columns as the grid builds its columns.
	''' </summary>
	Private Sub dgData_ColumnAdded(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewColumnEventArgs) Handles dgData.ColumnAdded
		'Testing change style
		If (From f As zaltezaChoosedCategoryGroupingField In _choosedCategories.GroupingFields
			Where f.FieldName = e.Column.Name
			Select f.FieldName).Count() > 0 Then

			e.Column.DefaultCellStyle.BackColor = System.Drawing.Color.FromArgb(255, 255, 255, 128)

		End If
	End Sub
#End Region

#Region "Function"

	''' <summary>
	''' Rebinds the grid and resets the filter tree from the core's current tables; callers run it
	''' after the core refreshes its data set.
	''' </summary>
	Protected Sub InitForm()
		' Clearing columns first stops columns from an earlier grouping staying beside the new
		' ones, mainly when columns are built by hand.
		Me.dgData.Columns.Clear()

		Me._elements = Me._core._dsData.Tables("Elements")

		Me._dataTable = Me._core._dsData.Tables("ElementCounts")

		Me._dataView = Me._dataTable.DefaultView
		Me._dataView.RowFilter = ""
		' The same sort string orders the grid rows and _groupingFields, so tree levels and grid
		' rows follow one field order.
		Me._dataView.Sort = Me._choosedCategories.GetGroupingFieldsSortString()

		Dim fieldNames As String() = Me._choosedCategories.GetGroupingFieldsFieldNames()

		' ToTable with distinct=True keeps one row per combination of grouping values; its columns
		' follow the order of GetGroupingFieldsFieldNames.
		Me._groupingFields = Me._dataView.ToTable(True, fieldNames)
		Me._groupingFields.DefaultView.Sort = Me._choosedCategories.GetGroupingFieldsSortString()
		Me._groupingFields.TableName = "GroupingFields"


		Me.tvFilterData.Nodes.Clear()

		Dim projectName As String = "Document"

		If _uiApp.ActiveUIDocument.Document.ProjectInformation IsNot Nothing Then
			projectName = _uiApp.ActiveUIDocument.Document.ProjectInformation.Name
		End If

		' The root is labelled with the project name, or "Document" when the document has no
		' ProjectInformation.
		Me._mainNode = Me.tvFilterData.Nodes.Add(projectName)
		Dim fCommand As New TreeViewNodeCommands(TreeViewNodeCommandType.Filter, "")
		fCommand.AddCommand(TreeViewNodeCommandType.GetChildFields, 0)
		Me._mainNode.Tag = fCommand

		' The "*****" placeholder gives the root an expand arrow; BeforeExpand clears it and adds
		' the real children.
		Dim newNode As TreeNode = Me._mainNode.Nodes.Add("*****")

		Me._mainNode.Expand()


		If _dataTable.Columns.Count < 650 Then
			Me.dgData.DataSource = _dataTable
		Else
			Me.SetDataSourceManual(dgData, _dataTable)
		End If

		Me.SetMultilanguage()
	End Sub

	''' <summary>
	''' Turns selected element ids into a grid filter showing only the grouping rows those elements
	''' belong to. With grouping fields Level and Type and ids 5 and 9, the result is "(Level5 AND
	''' Type5) OR (Level9 AND Type9)", each clause made by GetString4RowFilter from that element's
	''' values.
	''' </summary>
	Private Sub SetFilter(ByVal dtSelectedElementIds As System.Data.DataTable)
		Dim dvElements As DataView = Me._elements.DefaultView
		Dim rowFilter As String = ""
		For Each r As System.Data.DataRow In dtSelectedElementIds.Rows
			' dvElements is the Elements table's DefaultView, shared with other code, so its
			' filter is cleared again at the end.
			dvElements.RowFilter = "Id=" & r("Id").ToString()

			' Ids missing from the Elements table add nothing to the filter.
			If dvElements.Count = 1 Then
				Dim filter As String = ""
				For Each grouping As zaltezaChoosedCategoryGroupingField In Me._choosedCategories.GroupingFields
					filter &= " AND " &
						MyDataSet.GetString4RowFilter(grouping.FieldName, dvElements(0)(grouping.FieldName))
				Next
				' Substring(5) strips the leading " AND " (five characters) left by the loop.
				rowFilter &= " OR (" & filter.Substring(5) & ")"
			End If
		Next

		If rowFilter = "" Then
			' No element added in Element table (due to internal menu of Revit) >>> No filter
		Else
			' Substring(4) strips the leading " OR " (four characters); when nothing matched, the
			' empty filter shows every row.
			rowFilter = rowFilter.Substring(4)
		End If
		Me._dataTable.DefaultView.RowFilter = rowFilter
		dvElements.RowFilter = ""
	End Sub

	''' <summary>
	''' Builds an Elements filter for one grid cell: one clause per grouping field using that row's
	''' values, plus [Name] equal to the cell's column name, because count columns are named after
	''' element Names. A cell in column "Door A" on row Level=L1 gives the clause for Level L1 AND
	''' Name "Door A".
	''' </summary>
	Protected Function GetDataGridCellFilter(ByVal oCell As DataGridViewCell) As String
		Dim numElements As Integer = oCell.Value
		Dim filter As String = ""

		For Each grouping As zaltezaChoosedCategoryGroupingField In Me._choosedCategories.GroupingFields
			filter &= " AND " &
				MyDataSet.GetString4RowFilter(grouping.FieldName,
											  Me.dgData.Rows(oCell.RowIndex).Cells(grouping.FieldName).Value)
		Next

		filter &= " AND " &
			MyDataSet.GetString4RowFilter("Name",
										  Me.dgData.Columns(oCell.ColumnIndex).Name)

		' Removes the " AND " in front of the first clause; at least the Name clause always
		' exists, so the string is never shorter than five characters here.
		filter = filter.Substring(5)

		Return filter
	End Function

	''' <summary>
	''' Same idea as GetDataGridCellFilter without the Name clause, keeping only grouping fields
	''' that roomsTable also has; an empty string means no shared field.
	''' </summary>
	Private Function GetRoomFilterWithoutId(ByVal oCell As DataGridViewCell, ByVal roomsTable As DataTable) As String

		Dim filter As String = ""
		For Each grouping As zaltezaChoosedCategoryGroupingField In Me._choosedCategories.GroupingFields
			If roomsTable.Columns.Contains(grouping.FieldName) Then
				If String.IsNullOrEmpty(filter) Then
					filter = MyDataSet.GetString4RowFilter(grouping.FieldName, Me.dgData.Rows(oCell.RowIndex).Cells(grouping.FieldName).Value)
				Else
					filter &= " AND " & MyDataSet.GetString4RowFilter(grouping.FieldName, Me.dgData.Rows(oCell.RowIndex).Cells(grouping.FieldName).Value)
				End If

			End If
		Next

		Return filter
	End Function


	''' <summary>
	''' Keeps only the grouping fields in the fixed room field list, so the filter describes a room
	''' location rather than an element name.
	''' </summary>
	Private Function GetRoomFilterWithoutId(ByVal oCell As DataGridViewCell) As String

		Dim filter As String = ""
		For Each grouping As zaltezaChoosedCategoryGroupingField In Me._choosedCategories.GroupingFields
			Dim fieldNames() As String = {"RoomNumber", "RoomName", "Level", "Department"}
			If fieldNames.Contains(grouping.FieldName) Then
				Dim filterString As String = MyDataSet.GetString4RowFilter(grouping.FieldName, Me.dgData.Rows(oCell.RowIndex).Cells(grouping.FieldName).Value)
				If String.IsNullOrEmpty(filter) Then
					filter = filterString
				Else
					filter &= " AND " & filterString
				End If
			End If
		Next

		' The plain text "[Level]" is renamed to "[LevelName]" across the whole filter; this only
		' has an effect if GetString4RowFilter writes field names in brackets.
		filter = filter.Replace("[Level]", "[LevelName]")

		Return filter
	End Function

	''' <summary>
	''' Rebuilds InsertComponents from the selected cells. Each cell's column name is looked up as a
	''' FamilyAndType in the symbol table; each match adds a row with the symbol id and element, and
	''' a cell with no match adds one row holding only its room filter.
	''' </summary>
	Private Sub initInsertComponents()
		Me.InsertComponents = New System.Data.DataTable
		Me.InsertComponents.Columns.Add("RoomFilter")
		Me.InsertComponents.Columns.Add("FamilyAndType")
		Me.InsertComponents.Columns.Add("FamilySymbolId", GetType(Integer))
		Me.InsertComponents.Columns.Add("ElementObject", GetType(Element))

		Dim symbolsTable As System.Data.DataTable = MyBid.GetFamilySymbolsData(_uiApp)

		symbolsTable.AcceptChanges()

		Dim r As DataRow
		For i As Integer = 0 To Me.dgData.SelectedCells.Count - 1
			Dim roomFilter As String = GetRoomFilterWithoutId(Me.dgData.SelectedCells(i))
			' The column name is encoded with SqlEncode before it goes inside quotes, so names
			' with quotes stay valid in the filter.
			Dim dvSymbols As New DataView(symbolsTable, "FamilyAndType = '" & DataSetUtilities.SqlEncode(Me.dgData.Columns(Me.dgData.SelectedCells(i).ColumnIndex).Name) & "'", "", DataViewRowState.CurrentRows)
			If dvSymbols.Count > 0 Then
				For Each drv As System.Data.DataRowView In dvSymbols
					r = Me.InsertComponents.NewRow
					r("FamilyAndType") = Me.dgData.Columns(Me.dgData.SelectedCells(i).ColumnIndex).Name
					r("FamilySymbolId") = drv.Row("Id")
					r("ElementObject") = drv("ElementObject")
					Me.InsertComponents.Rows.Add(r)
				Next
			Else
				Dim r1 As DataRow = Me.InsertComponents.NewRow
				r1("RoomFilter") = roomFilter
				Me.InsertComponents.Rows.Add(r1)
			End If
		Next
	End Sub

	''' <summary>
	''' Writes a "Total" row into the legend text slots, with blank rows before and after.
	''' textObjectNum is a running slot index increased before each write. With 2 grouping fields
	''' and 5 columns, starting at 0: two blank rows reach 10, the labels take 11 to 13, the three
	''' count values 14 to 16, and two more blank rows end at 26.
	''' </summary>
	Private Sub SetTotal(ByRef TextList As Dictionary(Of Integer, Element), ByRef textObjectNum As Integer,
						 ByRef dtTotal As System.Data.DataTable)
		ClearRow(TextList, textObjectNum)
		ClearRow(TextList, textObjectNum)
		textObjectNum += 1
		AnalyzeQuantities.SetLegendAnnotationParameters(TextList, textObjectNum, "")
		textObjectNum += 1
		AnalyzeQuantities.SetLegendAnnotationParameters(TextList, textObjectNum, "Total")
		textObjectNum += 1
		AnalyzeQuantities.SetLegendAnnotationParameters(TextList, textObjectNum, "")

		For iColumn As Integer = Me._choosedCategories.GroupingFields.Count To Me._dataTable.Columns.Count - 1
			textObjectNum += 1

			Dim columnName As String = Me._dataTable.Columns(iColumn).ColumnName
			' Values come from the first row of dtTotal by column name; GetStringValue is given
			' "0" as the text for an empty value.
			AnalyzeQuantities.SetLegendAnnotationParameters(TextList, textObjectNum, DataSetUtilities.GetStringValue(dtTotal.Rows(0)(columnName), "0"))
		Next
		ClearRow(TextList, textObjectNum)
		ClearRow(TextList, textObjectNum)
	End Sub

	''' <summary>
	''' Like SetTotal but labelled "Subtotal", taking values from the dtLevels row whose Level
	''' equals oldLevel.
	''' </summary>
	Private Sub SetLevelSubtotal(ByRef TextList As Dictionary(Of Integer, Element), ByRef textObjectNum As Integer,
								 ByRef dtLevels As DataTable, ByRef oldLevel As String)
		ClearRow(TextList, textObjectNum)
		ClearRow(TextList, textObjectNum)
		textObjectNum += 1
		AnalyzeQuantities.SetLegendAnnotationParameters(TextList, textObjectNum, "")
		textObjectNum += 1
		AnalyzeQuantities.SetLegendAnnotationParameters(TextList, textObjectNum, "Subtotal")
		textObjectNum += 1
		AnalyzeQuantities.SetLegendAnnotationParameters(TextList, textObjectNum, "")
		Dim dv As DataView = New DataView(dtLevels, "[Level]='" & DataSetUtilities.SqlEncode(oldLevel) & "'", "", DataViewRowState.CurrentRows)
		' Unless exactly one level row matches, no value slots are written or counted, so later
		' slots shift by the number of count columns.
		If dv.Count = 1 Then
			For iColumn As Integer = Me._choosedCategories.GroupingFields.Count To Me._dataTable.Columns.Count - 1
				textObjectNum += 1
				Dim columnName As String = Me._dataTable.Columns(iColumn).ColumnName
				AnalyzeQuantities.SetLegendAnnotationParameters(TextList, textObjectNum, DataSetUtilities.GetStringValue(dv(0)(columnName), "0"))
			Next
		End If
		ClearRow(TextList, textObjectNum)
		ClearRow(TextList, textObjectNum)
	End Sub

	''' <summary>
	''' Blanks one full table row: one slot per grouping field plus one per later column, so with 5
	''' columns the index advances by 5.
	''' </summary>
	Private Sub ClearRow(ByRef TextList As Dictionary(Of Integer, Element), ByRef textObjectNum As Integer)
		For Each grouping As zaltezaChoosedCategoryGroupingField In Me._choosedCategories.GroupingFields
			textObjectNum += 1
			AnalyzeQuantities.SetLegendAnnotationParameters(TextList, textObjectNum, "")
		Next

		For iColumn As Integer = Me._choosedCategories.GroupingFields.Count To Me._dataTable.Columns.Count - 1
			textObjectNum += 1
			AnalyzeQuantities.SetLegendAnnotationParameters(TextList, textObjectNum, "")
		Next

	End Sub
#End Region

#Region "Utility Sub"
	''' <summary>
	''' Applies translated headers to the grid and translated texts to the context menu.
	''' </summary>
	Private Sub SetMultilanguage()
		_choosedCategories.SetMultilanguage(dgData)
		ZenneNia.Extentions.Utilities.TranslationUtilities.Translate(Me.cmFilter)
	End Sub

	''' <summary>
	''' Count columns are hidden when no row has a value in them; grouping columns (the first
	''' GroupingFields.Count columns) are left as they are.
	''' </summary>
	Private Sub HideEmptyColumns()
		For i As Integer = Me._choosedCategories.GroupingFields.Count To Me.dgData.ColumnCount - 1
			Dim c As DataGridViewColumn = Me.dgData.Columns(i)
			Dim showColumn As Boolean = False
			For Each r As DataGridViewRow In Me.dgData.Rows
				' A DBNull value gives an empty ToString, so the condition is true only for a
				' non-DBNull value, and the column stays visible if any row has one.
				If Not TypeOf (r.Cells(c.Name).Value) Is DBNull _
						OrElse Not String.IsNullOrEmpty(r.Cells(c.Name).Value.ToString()) Then
					showColumn = True
					Exit For
				End If
			Next
			c.Visible = showColumn
		Next
	End Sub

	''' <summary>
	''' Zooms the active view to the elements under the selected cells, only when they all belong to
	''' the active document.
	''' </summary>
	Private Sub ShowSelectedElements()
		Dim els As IEnumerable(Of DB.Element) = Me.GetSelectedElements()

		' Distinct documents are reduced to a single one; with no elements this gives Nothing and
		' nothing is shown.
		Dim doc As Autodesk.Revit.DB.Document = (From el In els Select el.Document).Distinct().SingleOrDefault()
		If doc IsNot Nothing _
				AndAlso doc.PathName = _uiApp.ActiveUIDocument.Document.PathName Then
			' The document containing selected elements is different from current document: 
			' Can not display elements by ID when current document is different from current document


			Dim eSet As New ElementSet()

			_uiApp.ActiveUIDocument.Selection.Elements.Clear()

			For Each el As Autodesk.Revit.DB.Element In els
				eSet.Insert(el)
			Next

			' The form is hidden first so the model view is visible while Revit moves to the
			' elements.
			Me.Hide()

			Me._uiApp.ActiveUIDocument.ShowElements(eSet)
		End If

	End Sub
#End Region

#Region "DataGridView"

	Private Sub dgData_CellDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) _
			Handles dgData.CellDoubleClick
		Try

			' Test for DBNull.Value
			If TypeOf dgData.Rows(e.RowIndex).Cells(e.ColumnIndex).Value Is System.DBNull Then
				Exit Sub
			End If

			Dim message As String = ""

		Catch ex As System.Exception
		End Try
    End Sub

	''' <summary>
	''' The clipboard is cleared even when nothing is selected, so an empty selection leaves it
	''' empty.
	''' </summary>
	Private Sub miCopyToClipboard_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
		My.Computer.Clipboard.Clear()
		If Me.dgData.SelectedCells.Count > 0 Then
			My.Computer.Clipboard.SetDataObject(Me.dgData.GetClipboardContent())
		End If
	End Sub

	''' <summary>
	''' Applies the selected node's filter to the grid, optionally fits a section box to the visible
	''' grid elements, and refreshes the row count.
	''' </summary>
	Private Sub tvFilterData_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvFilterData.AfterSelect
		If e.Node.Tag IsNot Nothing Then
			If TypeOf e.Node.Tag Is TreeViewNodeCommands Then
				Dim command As TreeViewNodeCommands = CType(e.Node.Tag, TreeViewNodeCommands)
				If command.Commands IsNot Nothing Then
					For Each nodeCommand As TreeViewNodeCommand In command.Commands
						If nodeCommand.Type = TreeViewNodeCommandType.Filter Then
							' A node's filter combines all ancestor values, so selecting a leaf
							' narrows the grid to one combination of values.
							Me._dataView.RowFilter = CStr(nodeCommand.Value)
							HideEmptyColumns()
						End If
					Next
				End If
			End If

			' The section box is built from the grid elements after the filter above is applied;
			' filterInfo is Nothing when the tag is not an ElementFilterInfo.
			If Me.checkBoxDynamicSectionBox.Checked Then
				Dim filterInfo As ElementFilterInfo = TryCast(e.Node.Tag, ElementFilterInfo)
				Dim gridElements As List(Of Element) = Me.GetGridElements()
				Dim infos As IEnumerable(Of ElementInfo) = From el In gridElements Select New ElementInfo(el, True, Nothing, Nothing)
				DynamicSectionBox.BoxLevelsWithSelectedElements(Me._uiApp.ActiveUIDocument, filterInfo, infos)
			End If
		End If

		TelveTor.Utilities.DgvUtils.SetDataGridViewRowCount(Me.dgData, Me.labeNumberOfRowsValue)
	End Sub
#End Region

#Region "ContextMenu of Filter TreeView"
    ''' <summary>
    ''' The shared filter helpers change the grid's filter, so the row-count label is refreshed
    ''' after each.
    ''' </summary>
    Private Sub FilterBySelectedDataToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miFilterBySelectedData.Click
        MyDataSet.FilterBySelectedData(CType(sender, ToolStripMenuItem), Me.dgData)

		TelveTor.Utilities.DgvUtils.SetDataGridViewRowCount(Me.dgData, Me.labeNumberOfRowsValue)
	End Sub
	Private Sub DistinctFilterToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miDistinctFilter.Click
		MyDataSet.DistinctFilter(CType(sender, ToolStripMenuItem), Me.dgData)

		TelveTor.Utilities.DgvUtils.SetDataGridViewRowCount(Me.dgData, Me.labeNumberOfRowsValue)
	End Sub

	Private Sub RemoveFilterToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miRemoveFilter.Click
		' This clears the ElementCounts view bound to dgData.
		Me._dataTable.DefaultView.RowFilter = ""

		TelveTor.Utilities.DgvUtils.SetDataGridViewRowCount(Me.dgData, Me.labeNumberOfRowsValue)
	End Sub
#End Region

#Region "Control of Element in Model"
	Protected Overridable Sub btClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
		Me.ExitCode = ""
		Me.Close()
	End Sub

	''' <summary>
	''' Closing with "AdjustView" keeps hidden and isolated elements as they are, because FormClosed
	''' skips unhiding for this code.
	''' </summary>
	Protected Overridable Sub btAdjustView_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles buttonAdjustView.Click
		Me.ExitCode = "AdjustView"
		Me.Close()
	End Sub

	''' <summary>
	''' When a category is chosen, the core takes the new groups and reloads, counts and refills its
	''' data before the form reads _choosedCategories back and rebinds.
	''' </summary>
	Protected Overridable Sub btElementFilter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles buttonSelectCategory.Click
		Dim aInsertElements As New InsertElements.InsertElements(Me._uiApp, "vz", "")

		aInsertElements.categoriesAndGroups = Me._choosedCategories

        Dim selectedCategory As Autodesk.Revit.DB.Element = aInsertElements.ChooseCategory(Nothing, Nothing, True, True, Nothing)
        If selectedCategory IsNot Nothing Then
            Me._core.categoriesAndGroups = aInsertElements.categoriesAndGroups
            Me._choosedCategories = Me._core.categoriesAndGroups
            Me._core.LoadElementsFromModel()
            Me._core.CountElements()
            Me._core.FillGlobalDataSet()
            Me._choosedCategories = Me._core.categoriesAndGroups
            InitForm()
        End If

    End Sub

	''' <summary>
	''' Expands each selected integer (count) cell into its elements through GetDataGridCellFilter;
	''' grouping cells and empty cells add nothing.
	''' </summary>
	Friend Function GetSelectedElements() As IEnumerable(Of DB.Element)
		Dim els As New List(Of Autodesk.Revit.DB.Element)

		For i As Integer = 0 To Me.dgData.SelectedCells.Count - 1

			If TypeOf (Me.dgData.SelectedCells(i).Value) Is Integer Then
				Dim filter As String = GetDataGridCellFilter(Me.dgData.SelectedCells(i))
				Dim dv As New DataView(Me._elements, filter, "", DataViewRowState.CurrentRows)
				For Each r As DataRowView In dv
					els.Add(CType(r.Row("Element"), Autodesk.Revit.DB.Element))
				Next

			End If

		Next
		Return els
	End Function

	''' <summary>
	''' Takes every row with a visible selected cell and collects the elements of all integer cells
	''' in those rows, so selecting one cell selects the whole row's elements.
	''' </summary>
	Private Function GetSelectedElementsByRow() As IEnumerable(Of DB.Element)
		Dim els As New List(Of Autodesk.Revit.DB.Element)

		Dim rows As IEnumerable(Of DataGridViewRow) = (
			From cell As DataGridViewCell In Me.dgData.SelectedCells
			Where cell.OwningColumn.Visible
			Select cell.OwningRow).Distinct()


		For j As Integer = 0 To rows.Count - 1
			Dim iRow As Integer = rows(j).Index
			For iColumn As Integer = 0 To Me.dgData.Rows(iRow).Cells.Count - 1
				If TypeOf (Me.dgData.Rows(iRow).Cells(iColumn).Value) Is Integer Then

					Dim filter As String = GetDataGridCellFilter(
						Me.dgData.Rows(iRow).Cells(iColumn))
					Dim dv As New DataView(Me._elements, filter, "", DataViewRowState.CurrentRows)
					For Each r As DataRowView In dv
						els.Add(CType(r.Row("Element"), Autodesk.Revit.DB.Element))
					Next

				End If
			Next
		Next

		Return els
	End Function

	''' <summary>
	''' Collects elements for every integer cell of every row the grid currently shows, so the
	''' result follows the active filter.
	''' </summary>
	Public Function GetGridElements() As List(Of Autodesk.Revit.DB.Element)
		Dim els As New List(Of Autodesk.Revit.DB.Element)

		For iRow As Integer = 0 To Me.dgData.Rows.Count - 1
			For iColumn As Integer = 0 To Me.dgData.Rows(iRow).Cells.Count - 1
				If TypeOf (Me.dgData.Rows(iRow).Cells(iColumn).Value) Is Integer Then

					Dim filter As String = GetDataGridCellFilter(
						Me.dgData.Rows(iRow).Cells(iColumn))
					Dim dv As New DataView(Me._elements, filter, "", DataViewRowState.CurrentRows)
					For Each r As DataRowView In dv
						els.Add(CType(r.Row("Element"), Autodesk.Revit.DB.Element))
					Next

				End If
			Next
		Next

		Return els
	End Function

	''' <summary>
	''' Same expansion as GetSelectedElements but returns the Id column, which lets isolation look
	''' elements up in the active document.
	''' </summary>
	Private Function GetSelectedElementIds() As IEnumerable(Of Integer)
		Dim infos As New List(Of Integer)

		For i As Integer = 0 To Me.dgData.SelectedCells.Count - 1

			If TypeOf (Me.dgData.SelectedCells(i).Value) Is Integer Then
				Dim filter As String = GetDataGridCellFilter(Me.dgData.SelectedCells(i))
				Dim dv As New DataView(Me._elements, filter, "", DataViewRowState.CurrentRows)
				For Each r As DataRowView In dv
					infos.Add(CInt(r.Row("Id")))
				Next

			End If

		Next
		Return infos
	End Function

#End Region

#Region "Filter by Grouping Condition"
	''' <summary>
	''' Builds tree children only when a node is first expanded. A GetChildFields command makes one
	''' child per distinct value of the next grouping field among rows matching the node's filter.
	''' With grouping Level then Type, the root gives L1 and L2; expanding L1 gives the Types found
	''' on L1, with a filter for L1 and that Type.
	''' </summary>
	Private Sub tvFilterData_BeforeExpand(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles tvFilterData.BeforeExpand
		If e.Node.Tag IsNot Nothing _
				AndAlso TypeOf e.Node.Tag Is TreeViewNodeCommands Then
			Dim command As TreeViewNodeCommands = CType(e.Node.Tag, TreeViewNodeCommands)
			If command.Commands IsNot Nothing Then
				Dim filter As String = ""

				Dim filterCommand As TreeViewNodeCommand = command.GetCommand(TreeViewNodeCommandType.Filter)
				If filterCommand IsNot Nothing Then
					filter = CStr(filterCommand.Value)
				End If

				Dim childFieldCommand As TreeViewNodeCommand = command.GetCommand(TreeViewNodeCommandType.GetChildFields)
				If childFieldCommand IsNot Nothing Then
					Dim dv As New System.Data.DataView()
					dv.Table = Me._dataTable
					dv.RowFilter = filter

					e.Node.Nodes.Clear()
					Dim groupingFieldLevel As Integer = CInt(childFieldCommand.Value)
					' The command value is the index of a grouping level, so the _groupingFields
					' column order sets the tree's field order.
					Dim childFieldName As String = Me._groupingFields.Columns(groupingFieldLevel).ColumnName

					Dim dt As New DataTable()
					dt = dv.ToTable(True, childFieldName)
					dt.DefaultView.Sort = childFieldName

					For Each r As DataRowView In dt.DefaultView
						' Each distinct value becomes a filter clause; DBNull values are labelled
						' "<Empty>" but still get their own clause.
						Dim row_Filter As String = MyDataSet.GetString4RowFilter(childFieldName, r(childFieldName))

						dv.RowFilter = row_Filter

						Dim text As String

						If TypeOf (r(childFieldName)) Is DBNull Then
							text = "<Empty>"
						Else
							text = CType(r(childFieldName), String)
						End If

						' The child filter is the parent's filter plus this value, joined with AND
						' only when the parent already has one.
						Dim child_Filer As String = filter
						If filter <> "" Then
							child_Filer &= " AND "
						End If
						child_Filer &= row_Filter

						Dim newNode As TreeNode = e.Node.Nodes.Add(text)


						Dim newCommand As New TreeViewNodeCommands(TreeViewNodeCommandType.Filter, child_Filer)
						' Only levels above the last get another expand command and a placeholder;
						' nodes on the last level are leaves.
						If groupingFieldLevel < Me._groupingFields.Columns.Count - 1 Then
							newCommand.AddCommand(TreeViewNodeCommandType.GetChildFields, groupingFieldLevel + 1)
							Dim childNode As TreeNode = newNode.Nodes.Add("*****")
						End If
						newNode.Tag = newCommand
					Next


					' Removing the command keeps the children built here from being rebuilt on
					' later expands.
					command.RemoveCommand(childFieldCommand)
				Else
					'Room Number nodes
					Dim childRoomNumberCommand As TreeViewNodeCommand = command.GetCommand(TreeViewNodeCommandType.GetChildRoomNumbers)
					If childRoomNumberCommand IsNot Nothing Then
						e.Node.Nodes.Clear()

						' The command value is a filter on the count table; each integer cell of a
						' matching row is expanded through the Elements table to its rooms, whose
						' numbers become child nodes.
						Dim dv As DataView = New DataView(Me._dataTable, CStr(childRoomNumberCommand.Value), "", DataViewRowState.CurrentRows)
						Dim el As DB.Element
						For Each r As DataRowView In dv
                            Dim dr As System.Data.DataRow
                            dr = r.Row
                            For Each c As DataColumn In dr.Table.Columns
                                ' Empty cells hold DBNull, whose type name differs, so only
                                ' integer count columns are expanded.
                                If dr(c.ColumnName).GetType().ToString() = "System.Int32" Then
                                    Dim roomFilter As Object = childRoomNumberCommand.Value & " AND [Name]='" & DataSetUtilities.SqlEncode(c.ColumnName) & "'"

                                    Dim dv1 As DataView = New DataView(Me._elements, roomFilter, "", DataViewRowState.CurrentRows)
                                    For Each r1 As DataRowView In dv1
                                        Dim dr1 As DataRow = r1.Row

                                        ' Elements are fetched again by Id from the active
                                        ' document; ids that do not resolve there, non-rooms and
                                        ' rooms without a string number add no node.
                                        el = TelveTor.ElementUtils.CollectorUtils.GetElement(Me._uiApp.ActiveUIDocument.Document, CInt(dr1("Id")))

                                        If el IsNot Nothing Then
                                            Dim room As Autodesk.Revit.DB.Architecture.Room = TryCast(el, Autodesk.Revit.DB.Architecture.Room)
                                            If room IsNot Nothing Then
                                                Dim rNumber As DB.Parameter = room.Parameter(Autodesk.Revit.DB.BuiltInParameter.ROOM_NUMBER)
                                                If rNumber IsNot Nothing AndAlso rNumber.StorageType = StorageType.String Then
                                                    Dim newNode1 As TreeNode = e.Node.Nodes.Add(rNumber.AsString())
                                                End If
                                            End If
                                        End If
                                    Next

                                End If


                            Next
                        Next


						command.RemoveCommand(childRoomNumberCommand)
					End If
				End If
			End If
		End If

	End Sub

	''' <summary>
	''' Returns the type element of the element with the given id in oDocument, or Nothing when
	''' GetObjectTypeAsElement finds none.
	''' </summary>
	Private Function GetElementObjectType(ByVal oDocument As Document, ByVal id As Integer) As Element
		Dim el As Element = TelveTor.ElementUtils.CollectorUtils.GetElement(oDocument, id)

		Dim eltype As Element = ElementInfoUtils.GetObjectTypeAsElement(el, Nothing)

		If eltype IsNot Nothing Then
			Return eltype
		End If
		Return Nothing
	End Function

#End Region

	''' <summary>
	''' Both legend commands close the form with "ArrayTable" for the caller to act on.
	''' </summary>
	Private Sub miArrayFromForm_Click(sender As Object, e As EventArgs) Handles miArrayFromForm.Click
		ExitCode = "ArrayTable"
		Me.Close()
	End Sub

	Private Sub btUpdateLegend_Click(sender As Object, e As EventArgs) Handles buttonUpdateLegend.Click
		ExitCode = "ArrayTable"
		Me.Close()
	End Sub

	''' <summary>
	''' Replaces the Revit selection with the selected cells' elements, dropping any that belong to
	''' another document by PathName.
	''' </summary>
	Private Sub miSelectElements_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miSelectElements.Click
		Dim els As IEnumerable(Of DB.Element) = Me.GetSelectedElements()
		els = From el In els Where el.Document.PathName = _uiApp.ActiveUIDocument.Document.PathName Select el

		_uiApp.ActiveUIDocument.Selection.Elements.Clear()
		For Each selectedElement As DB.Element In els
			_uiApp.ActiveUIDocument.Selection.Elements.Add(selectedElement)
		Next
	End Sub

	Private Sub miShowSelectedElements_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miShowSelectedElements.Click
		ShowSelectedElements()
	End Sub

	''' <summary>
	''' Ids are resolved in the active document and handed to the visibility controller, which
	''' tracks the change so it can be undone by unhide or on close.
	''' </summary>
	Private Sub miIsolateSelected_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miIsolateSelected.Click
		Dim ids As IEnumerable(Of Integer) = Me.GetSelectedElementIds()
		Dim els As IEnumerable(Of DB.Element) = From id In ids Select TelveTor.ElementUtils.CollectorUtils.GetElement(_uiApp.ActiveUIDocument.Document, id)
		Dim eSet As New ElementSet()
		For Each el As DB.Element In els
			eSet.Insert(el)
		Next
		Me.VisibilityControl.IsolateElements(eSet)
	End Sub

	Private Sub miUnhideElements_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miUnhideElements.Click
		Me.VisibilityControl.UnhideHiddenElements()
	End Sub

	''' <summary>
	''' Selects every row's cell in the one visible column among the selected cells.
	''' </summary>
	Private Sub miSelectColumn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miSelectColumn.Click
		Dim column As DataGridViewColumn = (From cell As DataGridViewCell In dgData.SelectedCells
											Where cell.OwningColumn.Visible
											Select cell.OwningColumn).Distinct().FirstOrDefault()
		If column IsNot Nothing Then
			For Each r As DataGridViewRow In dgData.Rows
				r.Cells(column.Index).Selected = True
			Next
		End If
	End Sub

	Private Sub dgData_CellContentClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgData.CellContentClick

	End Sub

	''' <summary>
	''' Each selection change selects in the model the elements of every row the grid selection
	''' touches.
	''' </summary>
	Private Sub dgData_SelectionChanged(sender As Object, e As EventArgs) Handles dgData.SelectionChanged
		If Me._isLoaded Then
			Me.VisibilityControl.SelectElementInModel(GetSelectedElementsByRow())
		End If
	End Sub

	Private Sub miRefreshView_Click(sender As Object, e As EventArgs) Handles miRefreshView.Click
		_uiApp.ActiveUIDocument.RefreshActiveView()
	End Sub

	Private Sub btDrawTable_Click(sender As Object, e As EventArgs) Handles buttonDrawTable.Click
		ZenneNia.Extentions.BidInterface.BidInterface.DrawTableModal(Me.dgData, Me._uiApp, Me.buttonDrawTable.Text)
	End Sub

	Public Sub OpenHelp(sender As Object, hlpevent As System.Windows.Forms.HelpEventArgs) Implements F1Help.OpenHelp
		ConfigAppDomain.ShowHelp()
	End Sub

	''' <summary>
	''' The controller is created on first use with whatever UI document is active then, and reused
	''' for the rest of the form's life.
	''' </summary>
	Private ReadOnly Property VisibilityControl() As ElementVisibilityControler
		Get
			If Me._visibilityControl Is Nothing Then
				Me._visibilityControl = New ElementVisibilityControler(Me._uiApp.ActiveUIDocument)
			End If
			Return Me._visibilityControl
		End Get
	End Property

	Private Sub SetDataSourceManual(ByRef dataGridView As DataGridView, ByVal dataTable As DataTable)
		dataGridView.AutoGenerateColumns = False
		dataGridView.DataSource = dataTable

		For i As Integer = 0 To dataTable.Columns.Count - 1
			Dim dgvT As New DataGridViewTextBoxColumn()
			dgvT.Name = dataTable.Columns(i).ColumnName
			dgvT.DataPropertyName = dataTable.Columns(i).ColumnName
			dgvT.HeaderText = dataTable.Columns(i).ColumnName
			dgvT.FillWeight = 1.0
			dataGridView.Columns.Add(dgvT)
		Next

	End Sub

	''' <summary>
	''' Copies the current Revit selection sideways once per count column, then puts the count
	''' column names into the copied text notes and sets the copied legend components to the
	''' matching element types.
	''' </summary>
	Private Sub miArrayFields_Click(sender As Object, e As EventArgs) Handles miArrayFields.Click
		Dim activeView As View = Me._uiApp.ActiveUIDocument.Document.ActiveView
		Dim elementSet As ElementSet = Me._uiApp.ActiveUIDocument.Selection.Elements
		Dim oUnitSystem As String = MyUnit.GetUnitSystem(_uiApp.ActiveUIDocument.Document)

		' One copy per count column: with 2 grouping fields and 7 columns, 5 copies are made.
		Dim arrayNum As Integer = _dataTable.Columns.Count - _choosedCategories.GroupingFields.Count

		' 3000 user units are converted to feet, the internal length unit, for the spacing between
		' copies.
		Dim step1 As Double = MyUnit.UserUnitsToFeet(3000.0, oUnitSystem)
		Dim direction As String = "H"
		Dim ArrayElements As ElementSet = Nothing

		Select Case direction
			Case "H"
				ArrayElements = TransformationUtils.ArrayElementsWithoutAssociation(Me._uiApp.ActiveUIDocument.ActiveView, elementSet, arrayNum, New XYZ(step1, 0, 0))
			Case "V"
				ArrayElements = TransformationUtils.ArrayElementsWithoutAssociation(Me._uiApp.ActiveUIDocument.ActiveView, elementSet, arrayNum, New XYZ(0, -step1, 0))
		End Select

		'----------------------Set Caption
		arrayNum = _choosedCategories.GroupingFields.Count
		' Text notes receive column names in turn, starting at the first count column; a failure
		' on one element is caught so the rest are still processed.
		For Each el As Element In ArrayElements
			Try
				If TypeOf el Is DB.TextNote Then
					Dim TextNote As DB.TextNote = el
					TextNote.Text = _dataTable.Columns(arrayNum).ColumnName
					arrayNum += 1
				End If
			Catch ex As Exception
				' Go on the next loop
			End Try
		Next

		'----------------------------Set Text Type
		Dim catID As Integer = -2000575

		arrayNum = _choosedCategories.GroupingFields.Count
		For Each el As Element In ArrayElements

			Try
				' Only elements whose category id equals catID and that have a LEGEND_COMPONENT
				' parameter are changed, and the column index advances only for them.
				If el.Category IsNot Nothing AndAlso el.Category.Id.IntegerValue = catID Then
					Dim TextNoteType As Parameter = el.Parameter(BuiltInParameter.LEGEND_COMPONENT)
					If TextNoteType IsNot Nothing Then
						Dim ColumnName As String = _dataTable.Columns(arrayNum).ColumnName

						Dim dv As DataView = New DataView(Me._elements,
										"[Name] = '" & DataSetUtilities.SqlEncode(ColumnName) & "'",
										"", DataViewRowState.CurrentRows)
						' The first element with this Name whose type can be found sets the legend
						' component; the rest are skipped.
						For Each drv As DataRowView In dv

							Dim eltype As Element = GetElementObjectType(activeView.Document, drv.Row("Id"))

							If eltype IsNot Nothing Then

								TextNoteType.Set(eltype.Id)

								Exit For
							End If
						Next

						arrayNum += 1
					End If
				End If
			Catch ex As Exception
				' Go on the next loop
			End Try

		Next

	End Sub

	''' <summary>
	''' Copies the current selection down once per visible grid row, then writes the grid's cells,
	''' in the order they are shown, into the caption slots of the copies.
	''' </summary>
	Private Sub miArrayTableFiltered_Click(sender As Object, e As EventArgs) Handles miArrayTableFiltered.Click
		Dim activeView As View = Me._uiApp.ActiveUIDocument.Document.ActiveView
		Dim elementSet As ElementSet = Me._uiApp.ActiveUIDocument.Selection.Elements

		Dim oUnitSystem As String = MyUnit.GetUnitSystem(_uiApp.ActiveUIDocument.Document)
		' Rows are counted from the grid, so the current tree or menu filter limits how many
		' copies are made.
		Dim rowsCount As Integer = Me.dgData.Rows.Count

		' Copies are spaced 500 user units apart, converted to feet; since direction is "V", each
		' copy moves down along negative Y.
		Dim step1 As Double = MyUnit.UserUnitsToFeet(500.0, oUnitSystem)
		Dim direction As String = "V"
		Dim ArrayElements As ElementSet = Nothing
		Select Case direction
			Case "H"
				ArrayElements = TransformationUtils.ArrayElementsWithoutAssociation(_uiApp.ActiveUIDocument.ActiveView, elementSet, rowsCount, New XYZ(step1, 0, 0))
			Case "V"
				ArrayElements = TransformationUtils.ArrayElementsWithoutAssociation(_uiApp.ActiveUIDocument.ActiveView, elementSet, rowsCount, New XYZ(0, -step1, 0))
		End Select

		If ArrayElements IsNot Nothing Then
			Dim TextList As Dictionary(Of Integer, Element) = New Dictionary(Of Integer, Element)
			Dim TextCaptionList As Dictionary(Of Integer, Element) = New Dictionary(Of Integer, Element)
			Dim TextTypeList As Dictionary(Of Integer, Element) = New Dictionary(Of Integer, Element)

			' GetLegendElements sorts the arrayed elements into the text, caption and type
			' dictionaries; only the caption dictionary is filled below.
			AnalyzeQuantities.GetLegendElements(_uiApp, ArrayElements, TextList, TextCaptionList, TextTypeList)

			'Sort dataView
			Me._dataView.Sort = _choosedCategories.GetGroupingFieldsSortString()

			' Merge DataGridView to Table
			Dim textObjectNum As Integer = 0

			' Slots are numbered row by row from 1: with 2 grouping fields and 5 columns, row 0
			' uses 1 to 5 and row 1 uses 6 to 10. This assumes the grouping fields are the first
			' columns.
			For Each r As DataGridViewRow In Me.dgData.Rows

				For Each grouping As zaltezaChoosedCategoryGroupingField In Me._choosedCategories.GroupingFields
					textObjectNum += 1
					AnalyzeQuantities.SetLegendAnnotationParameters(TextCaptionList, textObjectNum,
														DataSetUtilities.GetStringValue(r.Cells(grouping.FieldName).Value, ""))
				Next

				For iColumn As Integer = Me._choosedCategories.GroupingFields.Count To Me._dataTable.Columns.Count - 1
					textObjectNum += 1

					AnalyzeQuantities.SetLegendAnnotationParameters(TextCaptionList, textObjectNum, DataSetUtilities.GetStringValue(r.Cells(iColumn).Value, ""))
				Next

			Next

		End If

	End Sub

	''' <summary>
	''' Like miArrayTableFiltered, but it clears the filter and uses every row of the count table,
	''' so the legend covers all rows whatever the grid shows.
	''' </summary>
	Private Sub miArrayTable_Click(sender As Object, e As EventArgs) Handles ArrayTableToolStripMenuItem.Click
		Dim activeView As View = Me._uiApp.ActiveUIDocument.Document.ActiveView
		Dim elementSet As ElementSet = Me._uiApp.ActiveUIDocument.Selection.Elements
		Dim oUnitSystem As String = MyUnit.GetUnitSystem(_uiApp.ActiveUIDocument.Document)
		Dim rowsCount As Integer = _dataTable.Rows.Count


		Dim step1 As Double = MyUnit.UserUnitsToFeet(500.0, oUnitSystem)
		Dim direction As String = "V"
		Dim ArrayElements As ElementSet = Nothing
		Select Case direction
			Case "H"
				ArrayElements = TransformationUtils.ArrayElementsWithoutAssociation(_uiApp.ActiveUIDocument.ActiveView, elementSet, rowsCount, New XYZ(step1, 0, 0))
			Case "V"
				ArrayElements = TransformationUtils.ArrayElementsWithoutAssociation(_uiApp.ActiveUIDocument.ActiveView, elementSet, rowsCount, New XYZ(0, -step1, 0))
		End Select


		If ArrayElements IsNot Nothing Then
			Dim TextList As Dictionary(Of Integer, Element) = New Dictionary(Of Integer, Element)
			Dim TextCaptionList As Dictionary(Of Integer, Element) = New Dictionary(Of Integer, Element)
			Dim TextTypeList As Dictionary(Of Integer, Element) = New Dictionary(Of Integer, Element)

			AnalyzeQuantities.GetLegendElements(_uiApp, ArrayElements, TextList, TextCaptionList, TextTypeList)

			'Sort dataView
			Me._dataView.RowFilter = ""
			' Clearing the filter also changes the bound grid, which shows all rows after this
			' command.
			Me._dataView.Sort = _choosedCategories.GetGroupingFieldsSortString()

			' Merge DataGridView to Table
			Dim textObjectNum As Integer = 0
			' Rows are walked in the grouping sort order and slots are numbered row by row from 1,
			' one per column, in the same layout as the filtered command.
			For Each r As DataRowView In Me._dataView
				Dim rowBidCode As DataRow = r.Row
				For Each grouping As zaltezaChoosedCategoryGroupingField In Me._choosedCategories.GroupingFields
					textObjectNum += 1
					AnalyzeQuantities.SetLegendAnnotationParameters(TextCaptionList, textObjectNum,
														DataSetUtilities.GetStringValue(rowBidCode(grouping.FieldName), ""))
				Next
				For iColumn As Integer = Me._choosedCategories.GroupingFields.Count To Me._dataTable.Columns.Count - 1
					textObjectNum += 1

					AnalyzeQuantities.SetLegendAnnotationParameters(TextCaptionList, textObjectNum, DataSetUtilities.GetStringValue(rowBidCode(iColumn), ""))
				Next
			Next
		End If

	End Sub


End Class
