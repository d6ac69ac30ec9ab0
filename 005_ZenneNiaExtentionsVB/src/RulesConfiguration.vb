' Keeps a list of rule items, loads and saves it as XML, and edits it in a WinForms DataGridView.
' init loads either the per-user copy or a named file, then stores the UIApplication and library
' location, so it must run before SetDataSource, the unit conversions or the category lookups.
' SetDataSource builds the lookup tables, adds one column per editable field and one row per item
' through AddRow. Serialize reads the rows back through InitItem, which matches cells to item
' fields by column name. Column names and AddRow's cell order must therefore stay aligned with
' RulesConfigurationItem's public fields. Length values pass through
' UnitUtilities.MyUnit.CovertFromAPI on the way into the grid or a RuleParameterSet, and through
' CovertToAPI on the way back.
Imports System.IO
Imports Autodesk.Revit.DB
Imports System.Windows.Forms
Imports System.Reflection
Imports ZenneNia.Extentions.Common.Controls
Imports Autodesk.Revit.UI
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports ZenneNia.Extentions.InsertElements.InsertElements
Imports ZenneNia.Extentions.InsertElements.ByCategory
Imports ZenneNia.Extentions.InsertElements.ByCategory.RulesConfiguration
Imports ZenneNia.Extentions.Common.Serializations.RuleParameters
Imports ZenneNia.Extentions.Utilities
Imports ZenneNia.Extentions.Common.Serializations
Imports Tallenex.Mui
Imports ZenneNia.Extentions.Common.StorageClasses

Public Class RulesConfiguration
    ''' <summary>
    ''' The list that is written to and read from XML; it stays Nothing when init had nothing to
    ''' load, and Serialize never writes grid edits back into it.
    ''' </summary>
    Public Items As List(Of RulesConfigurationItem)

    ''' <summary>
    ''' Lookup tables with an integer "Id" and a display "Name" column, filled only by
    ''' SetDataSource; AddRow, SetDefaultValues and GetRelatedCategoryName read them and fail if
    ''' SetDataSource has not run.
    ''' </summary>
    Private dtRelatedCategories As DataTable
    Private dtInsertFamilyType As DataTable
    Private dtRules As DataTable
    Private dtSEExtensionOptions As DataTable
    Private dtDistributionBys As DataTable
    Private dtDistributionOns As DataTable
    Private dtLayoutDirections As DataTable
    Private dtLayoutRules As DataTable
    Private dtJustifications As DataTable

    ''' <summary>
    ''' Set through SetCommandData; its active document is needed by every unit conversion in the
    ''' grid code, so a null value makes those steps throw.
    ''' </summary>
    Private _uiApp As UIApplication
    Private _libraryLocation As String
    ''' <summary>
    ''' Without a file name the per-user file is used and a missing file gives an empty
    ''' configuration, but an explicit file that fails to load returns Nothing with no fallback. Any
    ''' exception also returns Nothing.
    ''' </summary>
    Friend Shared Function init(uiApp As UIApplication, libraryLocation As String, Optional fileName As String = Nothing) As RulesConfiguration
        Try
            Dim config As RulesConfiguration = Nothing
            If fileName Is Nothing Then
                config = DeserializeWithDefaultCheck(libraryLocation)
            Else
                config = Deserialize(fileName)
                If config Is Nothing Then Return Nothing
            End If
            ' A new configuration has Items = Nothing, which SetDataSource and ToDataTable treat
            ' as an empty list.
            If config Is Nothing Then config = New RulesConfiguration
            config.SetCommandData(uiApp)
            config._libraryLocation = libraryLocation
            Return config
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    Friend Sub SetCommandData(uiApp As UIApplication)
        _uiApp = uiApp
    End Sub

#Region "DataGridView"
    ''' <summary>
    ''' The lookup tables are built before any column or row because AddRow binds each combo cell to
    ''' them and ToDataTable(True) reads dtRelatedCategories to sort.
    ''' </summary>
    Public Sub SetDataSource(ByRef dataGridView As DataGridView)

        dtRelatedCategories = GetRelatedCategories()
        dtInsertFamilyType = FamilyInstanceHost.GetHostTypes
        dtRules = Rule.GetElementInserRulesTypes(_libraryLocation)
        dtSEExtensionOptions = GetSEExtensionOptions()
        dtDistributionBys = GetDistributionBys()
        dtDistributionOns = GetDistributionOns()
        dtLayoutDirections = GetLayoutDirections()
        dtLayoutRules = GetLayoutRules()
        dtJustifications = GetJustifications()

        ' A width of -10 or any other value not above zero leaves the column at its default width.
        ' The column order here must match the order in which AddRow appends cells, since rows are
        ' filled by position.
        AddTextBoxColumn(dataGridView, "RuleUID", "Rule UID", GetType(Guid), -10)
        AddTextBoxColumn(dataGridView, "RuleName", Localization.GetString("labelRuleName"), GetType(String), 400)
        AddComboBoxColumn(dataGridView, "RelatedCategory", Localization.GetString("labelRelatedCategory"), GetType(Integer), -10)
        AddComboBoxColumn(dataGridView, "InsertFamilyType", Localization.GetString("labelInsertFamilyType"), GetType(Integer), -10)
        AddComboBoxColumn(dataGridView, "Rule", Localization.GetString("labelFunctionName"), GetType(Integer), 200)
        AddTextBoxColumn(dataGridView, "Elevation", Localization.GetString("labelElevation"), GetType(Double), 75)
        AddTextBoxColumn(dataGridView, "Offset", Localization.GetString("labelSideOffset"), GetType(Double), 75)
        AddTextBoxColumn(dataGridView, "SEExtension", Localization.GetString("labelSEExtension"), GetType(Double), -10)
        AddComboBoxColumn(dataGridView, "SEExtensionOption", Localization.GetString("labelSEExtensionOption"), GetType(Integer), -10)
        AddComboBoxColumn(dataGridView, "DistributionBy", Localization.GetString("labelDistributionBy"), GetType(Integer), -10)
        AddComboBoxColumn(dataGridView, "DistributionOn", Localization.GetString("labelDistributionOn"), GetType(Integer), -10)
        AddComboBoxColumn(dataGridView, "LayoutDirection", Localization.GetString("labelLayoutDirection"), GetType(Integer), -10)
        AddComboBoxColumn(dataGridView, "LayoutRule", Localization.GetString("labelLayoutRule"), GetType(Integer), -10)
        AddTextBoxColumn(dataGridView, "LayoutRuleValue", Localization.GetString("labelLayoutValue"), GetType(Double), -10)
        AddComboBoxColumn(dataGridView, "Justification", Localization.GetString("labelJustification"), GetType(Integer), -10)
        AddCheckBoxColumn(dataGridView, "Group", Localization.GetString("labelGroup"), 50)

        Try
            If Items IsNot Nothing Then
                ' ToDataTable(True) adds a RelatedCategorySort column holding each item's category
                ' display name, so rows appear grouped alphabetically by category rather than in
                ' list order.
                Dim dt As DataTable = ToDataTable(True)
                dt.DefaultView.Sort = "RelatedCategorySort"
                For Each row As DataRowView In dt.DefaultView
                    ' ElementObject holds the item itself, so the sorted view hands back the
                    ' original objects instead of rebuilding them from columns.
                    Dim item As RulesConfigurationItem = row("ElementObject")
                    AddRow(dataGridView, item)
                Next

            End If

            ' Runs after the rows are added so widths can be measured against the real cell text.
            MyGUI.SetDataGridViewColumnsWidthByText(dataGridView)

        Catch ex As Exception

        End Try

        Try
            ' The UID column stays in the grid so InitItem and CheckRow can read it, but the user
            ' can neither see nor edit it.
            dataGridView.Columns("RuleUID").Visible = False
            dataGridView.Columns("RuleUID").ReadOnly = True
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Builds an item from the row's current cell values and gives it a fresh Guid so the copy and
    ''' the original stay distinct when saved or looked up by GetItem(uid).
    ''' </summary>
    Friend Sub CopyRow(row As DataGridViewRow)
        Dim item As RulesConfigurationItem = InitItem(row)
        item.RuleUID = Guid.NewGuid
        Dim rowIndex As Integer = AddRow(row.DataGridView, item)
        ' Column 1 is the name column; column 0 is the hidden UID, which cannot become the current
        ' cell. A result of 0 or -1 (AddRow failed) leaves the current cell unchanged.
        If rowIndex > 0 Then row.DataGridView.CurrentCell = row.DataGridView.Item(1, rowIndex)
    End Sub

    ''' <summary>
    ''' Appends cells strictly in the column order set up in SetDataSource and returns the new row
    ''' index, or -1 when any step throws.
    ''' </summary>
    Private Function AddRow(grid As DataGridView, item As RulesConfigurationItem) As Integer
        Try
            Dim row As New DataGridViewRow
            SetDataGridViewTextBoxCell(row, item.RuleUID)
            SetDataGridViewTextBoxCell(row, item.RuleName)
            SetDataGridViewComboBoxCell(row, item.RelatedCategory, dtRelatedCategories)
            SetDataGridViewComboBoxCell(row, item.InsertFamilyType, dtInsertFamilyType)
            SetDataGridViewComboBoxCell(row, item.Rule, dtRules)
            SetDataGridViewTextBoxCell(row, item.Elevation, UnitType.UT_Length)
            SetDataGridViewTextBoxCell(row, item.Offset, UnitType.UT_Length)
            SetDataGridViewTextBoxCell(row, item.SEExtension, UnitType.UT_Length)
            SetDataGridViewComboBoxCell(row, item.SEExtensionOption, dtSEExtensionOptions)
            SetDataGridViewComboBoxCell(row, item.DistributionBy, dtDistributionBys)
            SetDataGridViewComboBoxCell(row, item.DistributionOn, dtDistributionOns)
            SetDataGridViewComboBoxCell(row, item.LayoutDirection, dtLayoutDirections)
            SetDataGridViewComboBoxCell(row, item.LayoutRule, dtLayoutRules)
            ' FixedDistance values are lengths and go through unit conversion, while FixedNumber
            ' and AutoDistribute values are shown as stored. Any other layout rule adds no cell at
            ' this position.
            Select Case item.LayoutRule
                Case Is = LayoutRule.FixedDistance
                    SetDataGridViewTextBoxCell(row, item.LayoutRuleValue, UnitType.UT_Length)
                Case Is = LayoutRule.FixedNumber, LayoutRule.AutoDistribute
                    SetDataGridViewTextBoxCell(row, item.LayoutRuleValue)
            End Select
            SetDataGridViewComboBoxCell(row, item.Justification, dtJustifications)
            SetDataGridViewCheckBoxCell(row, item.Group)
            ' SetDistributionBy looks cells up by column name, which only works once the row
            ' belongs to the grid, so it must follow Rows.Add.
            Dim rowIndex As Integer = grid.Rows.Add(row)
            SetDistributionBy(row)
            Return rowIndex
        Catch ex As Exception

        End Try
        Return -1
    End Function

    ''' <summary>
    ''' Each cell gets its own DataView sorted by Name, so a RowFilter set later on one cell (see
    ''' SetDistributionBy) does not affect other rows.
    ''' </summary>
    Private Sub SetDataGridViewComboBoxCell(ByRef row As DataGridViewRow, value As Object, source As DataTable)
        Dim cmbCell As DataGridViewComboBoxCell = New DataGridViewComboBoxCell
        cmbCell.DataSource = New DataView(source, "", "Name", DataViewRowState.CurrentRows)
        cmbCell.DisplayMember = "Name"
        cmbCell.ValueMember = "Id"
        ' Enum values are stored as integers so they match the integer Id column used as
        ' ValueMember.
        cmbCell.Value = CInt(value)
        row.Cells.Add(cmbCell)
    End Sub

    Private Sub SetDataGridViewComboBoxCellString(ByRef row As DataGridViewRow, value As Object, source As DataTable)
        Dim cmbCell As DataGridViewComboBoxCell = New DataGridViewComboBoxCell
        cmbCell.DataSource = New DataView(source, "", "Name", DataViewRowState.CurrentRows)
        cmbCell.DisplayMember = "Name"
        cmbCell.ValueMember = "Id"
        cmbCell.Value = CStr(value)
        row.Cells.Add(cmbCell)
    End Sub

    Private Sub SetDataGridViewTextBoxCell(ByRef row As DataGridViewRow, value As Object, valueUnitType As UnitType)
        Dim textBoxCell As DataGridViewTextBoxCell = New DataGridViewTextBoxCell
        ' Converts the stored value for display and rounds it to 3 decimals; for example a
        ' converted 1.23456 shows as 1.235. InitItem converts the edited number back with
        ' CovertToAPI.
        textBoxCell.Value = Math.Round(UnitUtilities.MyUnit.CovertFromAPI(_uiApp.ActiveUIDocument.Document, valueUnitType, CDbl(value)), 3)
        row.Cells.Add(textBoxCell)
    End Sub

    Private Sub SetDataGridViewTextBoxCell(ByRef row As DataGridViewRow, value As Object)
        Dim textBoxCell As DataGridViewTextBoxCell = New DataGridViewTextBoxCell
        textBoxCell.Value = value
        row.Cells.Add(textBoxCell)
    End Sub

    Private Sub SetDataGridViewCheckBoxCell(ByRef row As DataGridViewRow, value As Boolean)
        Dim cmbCell As DataGridViewCheckBoxCell = New DataGridViewCheckBoxCell
        cmbCell.Value = value
        row.Cells.Add(cmbCell)
    End Sub

    ''' <summary>
    ''' Swaps a combo cell's list while keeping its selection; the value is cleared first so the
    ''' cell never holds a value missing from the list being attached, then restored afterward.
    ''' Failures are swallowed and leave the cell as it was at that point.
    ''' </summary>
    Private Sub SetCellDataSource(ByRef cell As DataGridViewCell, dv As DataView)
        Try
            Dim cmbCell As DataGridViewComboBoxCell = CType(cell, DataGridViewComboBoxCell)
            Dim value As Object = cell.Value
            cmbCell.Value = Nothing
            cmbCell.DataSource = Nothing
            cmbCell.DataSource = dv
            cmbCell.DisplayMember = "Name"
            cmbCell.ValueMember = "Id"
            cmbCell.Value = value
        Catch ex As Exception

        End Try
    End Sub

    Private Sub AddCheckBoxColumn(ByRef grid As DataGridView, name As String, headerText As String, Optional width As Integer = -10)
        Dim checkBoxColumn As New DataGridViewCheckBoxColumn
        checkBoxColumn.Name = name
        checkBoxColumn.HeaderText = headerText
        If 0 < width Then checkBoxColumn.Width = width
        grid.Columns.Add(checkBoxColumn)
    End Sub

    Private Sub AddTextBoxColumn(ByRef grid As DataGridView, name As String, headerText As String, valueType As Type, Optional width As Integer = -10)
        Dim textBoxColumn As New DataGridViewTextBoxColumn
        textBoxColumn.Name = name
        textBoxColumn.HeaderText = headerText
        textBoxColumn.ValueType = valueType
        If 0 < width Then textBoxColumn.Width = width
        grid.Columns.Add(textBoxColumn)
    End Sub

    Private Sub AddComboBoxColumn(ByRef grid As DataGridView, name As String, headerText As String, valueType As Type, Optional width As Integer = -10)
        Dim comboColumn As New DataGridViewComboBoxColumn
        comboColumn.Name = name
        comboColumn.HeaderText = headerText
        comboColumn.ValueType = valueType
        If 0 < width Then comboColumn.Width = width
        grid.Columns.Add(comboColumn)
    End Sub
#End Region
#Region "Serializations"
    ''' <summary>
    ''' Loads the per-user copy of the configuration, seeding it from the library's
    ''' RulesConfiguration.xml when the user file does not exist; returns Nothing when neither file
    ''' exists or any unexpected error occurs.
    ''' </summary>
    Public Shared Function DeserializeWithDefaultCheck(CoreLIBRARY_LOCATION As String) As RulesConfiguration
        Try
            Dim filePath As String
            Dim tryCount As Integer = 0
NextAttemp:
            Dim config As RulesConfiguration = Nothing
            ' The file name is resolved on every pass because the retry below may change what
            ' exists on disk.
            filePath = ApplicationData.GetFileName("_RulesConfiguration.xml")

            If Not System.IO.File.Exists(filePath) Then
                Dim Default_FilePath = System.IO.Path.Combine(CoreLIBRARY_LOCATION, "RulesConfiguration.xml")
                If Not System.IO.File.Exists(Default_FilePath) Then Return Nothing
                ' The True argument is the same call used again in the retry below; its result
                ' here is the path the default file is copied to.
                Dim newFilePath = ApplicationData.GetFileName("_RulesConfiguration.xml", True) 'create another one file
                System.IO.File.Copy(Default_FilePath, newFilePath)
            End If
            Try
                config = ApplicationData.DeserializeXml(GetType(RulesConfiguration), "_RulesConfiguration.xml")
            Catch ex As Exception
                ' A read failure triggers exactly one retry: tryCount goes from 0 to 1, control
                ' jumps back to the lookup, and a second failure falls through with config still
                ' Nothing.
                If tryCount <= 0 Then
                    ApplicationData.GetFileName("_RulesConfiguration.xml", True)
                    tryCount += 1
                    GoTo NextAttemp
                End If
            End Try
            Return config
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads an explicitly named XML file; any read or parse error yields Nothing instead of an
    ''' exception.
    ''' </summary>
    Public Shared Function Deserialize(fileName As String) As RulesConfiguration
        Dim item As RulesConfiguration = Nothing
        Try
            item = TelveTor.Utilities.SerializationUtils.Serializer.DeserializeXml(GetType(RulesConfiguration), fileName, False)
        Catch ex As Exception

        End Try
        Return item
    End Function

    ''' <summary>
    ''' Rebuilds a fresh configuration from the grid rows and writes it either to the per-user file
    ''' or to the given file. The rows are validated one by one, and a single incomplete row cancels
    ''' the whole save.
    ''' </summary>
    Friend Sub Serialize(dgData As DataGridView, Optional fileName As String = Nothing)
        Dim item As New RulesConfiguration
        item.Items = New List(Of RulesConfigurationItem)
        Dim allOk As Boolean = True
        ' Last valid row index; the loop stops early at the grid's new-row placeholder, which is
        ' always the last row when present.
        Dim RowsCount As Integer = dgData.Rows.Count - 1
        For rowIndex As Integer = 0 To RowsCount
            Dim row As DataGridViewRow = dgData.Rows(rowIndex)
            If row.IsNewRow Then Exit For
            ' CheckRow has already selected the offending cell, so the user is shown where the gap
            ' is and nothing is written.
            If Not CheckRow(row) Then allOk = False : Exit For
            Dim it As RulesConfigurationItem = InitItem(row)
            item.Items.Add(it)
        Next
        If allOk Then
            If fileName Is Nothing Then
                ApplicationData.SerializeXml(item, "_RulesConfiguration.xml")
            Else
                Serializer.SerializeXml(item, fileName)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fills a new item by reflection: every public field is read from the cell whose column has
    ''' the same name. A missing column or a failed conversion is swallowed and leaves that field at
    ''' its default.
    ''' </summary>
    Private Function InitItem(ByRef row As DataGridViewRow) As RulesConfigurationItem
        Dim item As New RulesConfigurationItem
        Dim fields() As FieldInfo = item.GetType.GetFields
        For Each fi As FieldInfo In fields
            Try
                If fi.IsPublic Then
                    ' Double fields need unit handling; a Double field not named in the Select
                    ' below is left at its default.
                    If fi.FieldType Is GetType(Double) Then
                        Select Case fi.Name
                            Case Is = "Elevation", "Offset", "SEExtension"
                                Dim value As Double = UnitUtilities.MyUnit.CovertToAPI(row.Cells(fi.Name).Value, _uiApp.ActiveUIDocument.Document, UnitType.UT_Length)
                                fi.SetValue(item, value)
                            Case Is = "LayoutRuleValue"
                                ' This branch reads item.LayoutRule, so the right unit choice
                                ' depends on LayoutRule having been set earlier in this same loop,
                                ' that is, on GetFields returning it before LayoutRuleValue.
                                If item.LayoutRule = LayoutRule.FixedNumber Or item.LayoutRule = LayoutRule.AutoDistribute Then
                                    fi.SetValue(item, row.Cells(fi.Name).Value)
                                Else
                                    Dim value As Double = UnitUtilities.MyUnit.CovertToAPI(row.Cells(fi.Name).Value, _uiApp.ActiveUIDocument.Document, UnitType.UT_Length)
                                    fi.SetValue(item, value)
                                End If
                        End Select

                    Else
                        ' Non-Double fields, including the Guid, the name, the Boolean and the
                        ' integer combo values, are copied from the cell as they are.
                        fi.SetValue(item, row.Cells(fi.Name).Value)
                    End If
                End If
            Catch ex As Exception

            End Try
        Next
        Return item
    End Function


    ''' <summary>
    ''' Fails on the first empty or DBNull cell. It clears the grid's current selection and selects
    ''' that cell alone so the user is pointed to it.
    ''' </summary>
    Public Function CheckRow(row As DataGridViewRow) As Boolean
        For Each cel As DataGridViewCell In row.Cells
            If cel.Value Is Nothing OrElse TypeOf cel.Value Is DBNull Then
                For Each celSelected As DataGridViewCell In cel.DataGridView.SelectedCells
                    celSelected.Selected = False
                Next
                cel.Selected = True
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Fills empty cells of a newly added row so CheckRow can pass. The name column is a String
    ''' column and matches none of the cases, so it stays empty until the user types a name.
    ''' </summary>
    Public Sub SetDefaultValues(ByRef row As DataGridViewRow)
        For Each cell As DataGridViewCell In row.Cells
            If cell.Value Is Nothing Then
                If cell.ValueType Is GetType(Double) Then
                    cell.Value = 0.0
                ElseIf cell.ValueType Is GetType(Boolean) Then
                    cell.Value = False
                ElseIf cell.ValueType Is GetType(Guid) Then
                    ' A new row gets its own UID here, as CopyRow does, so GetItem(uid) can tell
                    ' rows apart.
                    cell.Value = Guid.NewGuid

                ElseIf TypeOf cell Is DataGridViewComboBoxCell Then
                    Dim comboBoxCell As DataGridViewComboBoxCell = CType(cell, DataGridViewComboBoxCell)
                    Select Case row.DataGridView.Columns(cell.ColumnIndex).Name
                        ' DistributionOn gets a private DataView so that SetDistributionBy's
                        ' RowFilter below applies to this row alone.
                        Case Is = "RelatedCategory" : comboBoxCell.DataSource = dtRelatedCategories.DefaultView
                        Case Is = "SEExtensionOption" : comboBoxCell.DataSource = dtSEExtensionOptions.DefaultView
                        Case Is = "DistributionBy" : comboBoxCell.DataSource = dtDistributionBys.DefaultView
                        Case Is = "DistributionOn" : comboBoxCell.DataSource = New DataView(dtDistributionOns)
                        Case Is = "InsertFamilyType" : comboBoxCell.DataSource = dtInsertFamilyType.DefaultView
                        Case Is = "Justification" : comboBoxCell.DataSource = dtJustifications.DefaultView
                        Case Is = "LayoutDirection" : comboBoxCell.DataSource = dtLayoutDirections.DefaultView
                        Case Is = "LayoutRule" : comboBoxCell.DataSource = dtLayoutRules.DefaultView
                        Case Is = "Rule" : comboBoxCell.DataSource = dtRules.DefaultView
                    End Select

                    ' Each combo takes the first entry of its table's DefaultView, so the table
                    ' must have at least one row. RelatedCategory's DefaultView is sorted by Name,
                    ' so it starts with the first name in alphabetical order. These cells, except
                    ' DistributionOn, share the table's DefaultView instead of a per-cell DataView,
                    ' so a filter set on it applies to every cell bound this way.
                    comboBoxCell.Value = comboBoxCell.DataSource(0)("Id")
                    comboBoxCell.ValueMember = "Id"
                    comboBoxCell.DisplayMember = "Name"
                End If
            End If
        Next
        ' Narrows the DistributionOn choices to those matching the DistributionBy value just
        ' defaulted.
        SetDistributionBy(row)
    End Sub

    ''' <summary>
    ''' Each lookup table pairs an enum value (integer Id) with a localized caption; the combo cells
    ''' sort by Name. SetDefaultValues takes the first row of an unsorted DefaultView, so here
    ''' Clockwise becomes the default.
    ''' </summary>
    Public Shared Function GetLayoutDirections() As DataTable
        Dim dt As New DataTable("LayoutDirections")
        dt.Columns.Add("Id", GetType(Integer))
        dt.Columns.Add("Name")
        dt.Rows.Add(LayoutDirection.Clockwise, Localization.GetString("labelClockwise"))
        dt.Rows.Add(LayoutDirection.Counterclockwise, Localization.GetString("labelCounterclockwise"))
        Return dt
    End Function

    ''' <summary>
    ''' Start is the first row and therefore the default chosen by SetDefaultValues.
    ''' </summary>
    Public Shared Function GetJustifications() As DataTable
        Dim dt As New DataTable("Justifications")
        dt.Columns.Add("Id", GetType(Integer))
        dt.Columns.Add("Name")
        dt.Rows.Add(Justification.Start, Localization.GetString("labelStart"))
        dt.Rows.Add(Justification.Center, Localization.GetString("labelCenter"))
        dt.Rows.Add(Justification.End_, Localization.GetString("labelEnd"))
        dt.Rows.Add(Justification.StartEnd, Localization.GetString("labelStartEnd"))
        Return dt
    End Function

    ''' <summary>
    ''' FixedDistance is the first row and therefore the default for new rows.
    ''' </summary>
    Public Shared Function GetLayoutRules() As DataTable
        Dim dt As New DataTable("LayoutRules")
        dt.Columns.Add("Id", GetType(Integer))
        dt.Columns.Add("Name")
        dt.Rows.Add(LayoutRule.FixedDistance, Localization.GetString("labelFixedDistance"))
        dt.Rows.Add(LayoutRule.FixedNumber, Localization.GetString("labelFixedNumber"))
        Return dt
    End Function

    ''' <summary>
    ''' The Id values of these entries decide which ones survive the RowFilter ranges applied in
    ''' SetDistributionBy. XAxis is the first row of the unsorted view a new row receives.
    ''' </summary>
    Public Shared Function GetDistributionOns() As DataTable
        Dim dt As New DataTable("DistributionOns")
        dt.Columns.Add("Id", GetType(Integer))
        dt.Columns.Add("Name")
        dt.Rows.Add(DistributionOn.XAxis, Localization.GetString("labelXAxis"))
        dt.Rows.Add(DistributionOn.YAxis, Localization.GetString("labelYAxis"))
        dt.Rows.Add(DistributionOn.ZAxis, Localization.GetString("labelZAxis"))
        dt.Rows.Add(DistributionOn.XYPlan, Localization.GetString("labelXYPlan"))
        dt.Rows.Add(DistributionOn.XZPlan, Localization.GetString("labelXZPlan"))
        dt.Rows.Add(DistributionOn.YZPlan, Localization.GetString("labelYZPlan"))
        Return dt
    End Function

    ''' <summary>
    ''' Line is the first row, so new rows start with Line and the DistributionOn filter that goes
    ''' with it.
    ''' </summary>
    Public Shared Function GetDistributionBys() As DataTable
        Dim dt As New DataTable("DistributionBys")
        dt.Columns.Add("Id", GetType(Integer))
        dt.Columns.Add("Name")
        dt.Rows.Add(DistributionBy.Line, Localization.GetString("labelLine"))
        dt.Rows.Add(DistributionBy.Perimeter, Localization.GetString("labelPerimeter"))
        dt.Rows.Add(DistributionBy.Point, Localization.GetString("labelPoint"))
        Return dt
    End Function

    ''' <summary>
    ''' None is the first row and therefore the default for new rows.
    ''' </summary>
    Public Shared Function GetSEExtensionOptions() As DataTable
        Dim dt As New DataTable("SEExtensionOptions")
        dt.Columns.Add("Id", GetType(Integer))
        dt.Columns.Add("Name")
        dt.Rows.Add(SEExtensionOption.None, Localization.GetString("globalCaptionNone"))
        dt.Rows.Add(SEExtensionOption.StartEnd, Localization.GetString("labelStartEnd"))
        dt.Rows.Add(SEExtensionOption.Start, Localization.GetString("labelStart"))
        dt.Rows.Add(SEExtensionOption.End_, Localization.GetString("labelEnd"))
        Return dt
    End Function

    ''' <summary>
    ''' Uses the category list from the library location when one is available and otherwise the
    ''' fixed list below. The Name is the enum's text, and the default view is sorted by it.
    ''' </summary>
    Private Function GetRelatedCategories() As DataTable
        Dim dt As New DataTable("RelatedCategories")
        dt.Columns.Add("Id", GetType(Integer))
        dt.Columns.Add("Name")
        Dim li As CategoryList = InsertElementsControler.GetCategoryList(_libraryLocation)
        If li IsNot Nothing Then
            For Each cat As BuiltInCategory In li.Categories
                AddRelatedCategory(dt, cat)
            Next
        Else
            AddRelatedCategory(dt, BuiltInCategory.OST_Areas)
            AddRelatedCategory(dt, CType(-2005301, BuiltInCategory))
            AddRelatedCategory(dt, BuiltInCategory.OST_CableTray)
            AddRelatedCategory(dt, BuiltInCategory.OST_CableTrayFitting)
            AddRelatedCategory(dt, BuiltInCategory.OST_Casework)
            AddRelatedCategory(dt, BuiltInCategory.OST_Ceilings)
            AddRelatedCategory(dt, BuiltInCategory.OST_Columns)
            AddRelatedCategory(dt, BuiltInCategory.OST_Conduit)
            AddRelatedCategory(dt, BuiltInCategory.OST_ConduitFitting)
            AddRelatedCategory(dt, BuiltInCategory.OST_CommunicationDevices)
            AddRelatedCategory(dt, BuiltInCategory.OST_CurtainWallPanels)
            AddRelatedCategory(dt, BuiltInCategory.OST_CurtainWallMullions)
            AddRelatedCategory(dt, BuiltInCategory.OST_DataDevices)
            AddRelatedCategory(dt, BuiltInCategory.OST_Doors)
            AddRelatedCategory(dt, BuiltInCategory.OST_DuctAccessory)
            AddRelatedCategory(dt, BuiltInCategory.OST_DuctFitting)
            AddRelatedCategory(dt, BuiltInCategory.OST_DuctCurves)
            AddRelatedCategory(dt, BuiltInCategory.OST_ElectricalEquipment)
            AddRelatedCategory(dt, BuiltInCategory.OST_ElectricalFixtures)
            AddRelatedCategory(dt, BuiltInCategory.OST_Entourage)
            AddRelatedCategory(dt, BuiltInCategory.OST_FireAlarmDevices)
            AddRelatedCategory(dt, BuiltInCategory.OST_FlexDuctCurves)
            AddRelatedCategory(dt, BuiltInCategory.OST_FlexPipeCurves)
            AddRelatedCategory(dt, BuiltInCategory.OST_Floors)
            AddRelatedCategory(dt, BuiltInCategory.OST_Furniture)
            AddRelatedCategory(dt, BuiltInCategory.OST_FurnitureSystems)
            AddRelatedCategory(dt, BuiltInCategory.OST_GenericModel)
            AddRelatedCategory(dt, CType(-2008107, BuiltInCategory))
            AddRelatedCategory(dt, BuiltInCategory.OST_LightingDevices)
            AddRelatedCategory(dt, BuiltInCategory.OST_LightingFixtures)
            AddRelatedCategory(dt, BuiltInCategory.OST_Lines)
            AddRelatedCategory(dt, BuiltInCategory.OST_MechanicalEquipment)
            AddRelatedCategory(dt, BuiltInCategory.OST_PipeAccessory)
            AddRelatedCategory(dt, BuiltInCategory.OST_PipeFitting)
            AddRelatedCategory(dt, BuiltInCategory.OST_PipeCurves)
            AddRelatedCategory(dt, BuiltInCategory.OST_PlumbingFixtures)
            AddRelatedCategory(dt, BuiltInCategory.OST_Roofs)
            AddRelatedCategory(dt, BuiltInCategory.OST_Rooms)
            AddRelatedCategory(dt, BuiltInCategory.OST_MEPSpaces)
            AddRelatedCategory(dt, BuiltInCategory.OST_SecurityDevices)
            AddRelatedCategory(dt, BuiltInCategory.OST_SpecialityEquipment)
            AddRelatedCategory(dt, BuiltInCategory.OST_Sprinklers)
            AddRelatedCategory(dt, BuiltInCategory.OST_StructuralFramingSystem)
            AddRelatedCategory(dt, BuiltInCategory.OST_StructuralColumns)
            AddRelatedCategory(dt, CType(-2009030, BuiltInCategory))
            AddRelatedCategory(dt, BuiltInCategory.OST_StructuralFoundation)
            AddRelatedCategory(dt, BuiltInCategory.OST_StructuralFraming)
            AddRelatedCategory(dt, BuiltInCategory.OST_StructuralStiffener)
            AddRelatedCategory(dt, BuiltInCategory.OST_StructuralTruss)
            AddRelatedCategory(dt, BuiltInCategory.OST_TelephoneDevices)
            AddRelatedCategory(dt, BuiltInCategory.OST_Walls)
            AddRelatedCategory(dt, BuiltInCategory.OST_Windows)
            AddRelatedCategory(dt, BuiltInCategory.OST_Wire)
        End If
        ' Because of this sort, SetDefaultValues picks the alphabetically first category name as a
        ' new row's default.
        dt.DefaultView.Sort = "Name"
        Return dt
    End Function

    ''' <summary>
    ''' Stores the category's integer value as Id and its enum text as the displayed Name.
    ''' </summary>
    Private Sub AddRelatedCategory(ByRef dt As DataTable, cat As BuiltInCategory)
        dt.Rows.Add(cat, cat.ToString)
    End Sub

    ''' <summary>
    ''' Appends to the caller's dataTable every saved item whose category and insert type match,
    ''' optionally limited to the rule types in symbolData. The caller's table must accept three
    ''' values in the order UID, name and item object. It also writes the translated host-type name
    ''' into dataRow.
    ''' </summary>
    Friend Sub SetDefault(relatedCategoryId As Integer, insertFamilyType As Integer, dataRow As DataRow, hostType As HostType, ByRef dataTable As DataTable, Optional category As Category = Nothing, Optional sampleElement As Element = Nothing, Optional dgElements As DataGridView = Nothing, Optional symbolData As FamilySymbolsData = Nothing)
        dataRow("HostType") = ElementInserRules.TranslateHostTypeName(hostType)

        If dgElements IsNot Nothing AndAlso 0 < dgElements.Rows.Count Then
            sampleElement = dgElements.Rows(0).Cells("ElementObject").Value
        End If

        Dim dt As DataTable = ToDataTable()
        Dim dv As DataView
        ' With category 5 and insert type 2 this builds "RelatedCategory=5 AND
        ' InsertFamilyType=2"; the filter runs against ToDataTable's typed columns, not the grid.
        Dim _query As String = "RelatedCategory=" & relatedCategoryId.ToString & " AND InsertFamilyType=" & insertFamilyType.ToString

        Try
            If symbolData IsNot Nothing AndAlso symbolData.RuleTypes IsNot Nothing AndAlso 0 < symbolData.RuleTypes.Count Then
                Dim ruleTypes As String = " AND Rule IN("
                For Each ruleType As ElementInserRulesType In symbolData.RuleTypes
                    ' Builds the list from the integer value of each rule type; for values 3 and 7
                    ' the loop yields " AND Rule IN(3,7," before the trailing comma is cut.
                    ruleTypes &= CInt(ruleType).ToString & ","
                Next
                ruleTypes = ruleTypes.Substring(0, ruleTypes.Length - 1) 'remove last comma
                ruleTypes &= ")"
                ' An empty or missing RuleTypes list adds no Rule condition, so all rules for the
                ' category and insert type match.
                _query &= ruleTypes
            End If

        Catch ex As Exception

        End Try

        dv = New DataView(dt, _query, "", DataViewRowState.CurrentRows)
        For Each row In dv
            ' The item object travels with the row so a later lookup, such as GetItem(cell), can
            ' return it without another search.
            dataTable.Rows.Add(row("RuleUID"), row("RuleName"), row("ElementObject"))
        Next

    End Sub

    ''' <summary>
    ''' Takes a text snapshot of the grid with one string column per grid column plus __RowIndex, so
    ''' filtered or sorted results can be mapped back to grid rows.
    ''' </summary>
    Friend Function ToDataTable(dgData As DataGridView) As DataTable
        Dim dt As New DataTable("RulesConfiguration")
        dt.Columns.Add("__RowIndex", GetType(Integer))

        For Each col As DataGridViewColumn In dgData.Columns
            Dim column As New DataColumn
            column.ColumnName = col.Name
            dt.Columns.Add(column)
        Next

        For Each row As DataGridViewRow In dgData.Rows
            Dim dRow As DataRow = dt.NewRow
            dRow.Item("__RowIndex") = row.Index
            For Each col As DataGridViewColumn In dgData.Columns
                ' EditedFormattedValue is the text the cell currently shows, including an edit not
                ' yet committed, so combo cells yield their displayed name rather than their Id.
                dRow.Item(col.Name) = row.Cells(col.Name).EditedFormattedValue.ToString
            Next

            dt.Rows.Add(dRow)
        Next

        Return dt
    End Function

    ''' <summary>
    ''' Builds a table from Items with one typed column per public field of RulesConfigurationItem
    ''' plus ElementObject carrying the item itself. With addSortingData it also adds each row's
    ''' category display name for sorting.
    ''' </summary>
    Private Function ToDataTable(Optional addSortingData As Boolean = False) As DataTable
        Dim dt As New DataTable("RulesConfiguration")
        dt.Columns.Add("ElementObject", GetType(RulesConfigurationItem))
        Dim fields As FieldInfo() = GetType(RulesConfigurationItem).GetFields

        For Each fi As FieldInfo In fields
            If fi.IsPublic Then
                Dim column As New DataColumn
                column.ColumnName = fi.Name
                column.DataType = fi.FieldType
                dt.Columns.Add(column)
            End If
        Next

        If Items IsNot Nothing Then
            For Each it As RulesConfigurationItem In Items
                Dim dRow As DataRow = dt.NewRow
                dRow.Item("ElementObject") = it
                Dim fds As FieldInfo() = GetType(RulesConfigurationItem).GetFields
                For Each fi As FieldInfo In fds
                    If fi.IsPublic Then
                        ' Values are copied field by field in the same reflection order as the
                        ' columns, so a new public field on the item automatically gets a column
                        ' here.
                        dRow.Item(fi.Name) = fi.GetValue(it)
                    End If
                Next
                dt.Rows.Add(dRow)
            Next
        End If

        If addSortingData Then
            dt.Columns.Add("RelatedCategorySort")
            For Each row As DataRow In dt.Rows
                ' Needs dtRelatedCategories from SetDataSource; an id not in that table sorts
                ' under an empty name.
                row("RelatedCategorySort") = GetRelatedCategoryName(row("RelatedCategory"))
            Next
        End If
        Return dt
    End Function

    ''' <summary>
    ''' Returns the Name only when exactly one row has this Id; no match, or a duplicate Id, gives
    ''' an empty string.
    ''' </summary>
    Private Function GetRelatedCategoryName(id As Integer) As String
        Dim dv As New DataView(dtRelatedCategories, "Id=" & id.ToString, "", DataViewRowState.CurrentRows)
        If dv.Count = 1 Then
            Return dv(0)("Name")
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Expects a combo cell bound to a DataTable with a Guid "Id" column and a
    ''' "RulesConfigurationItem" column, and returns the item in the row whose Id equals the cell's
    ''' value. The last matching row wins, and no match, a different cell type or a different data
    ''' source gives Nothing.
    ''' </summary>
    Friend Shared Function GetItem(cell As DataGridViewCell) As RulesConfigurationItem
        Try
            Dim cmb As DataGridViewComboBoxCell = CType(cell, DataGridViewComboBoxCell)
            Dim resultItem As RulesConfigurationItem = Nothing
            Dim selectedId As Guid = cmb.Value
            Dim SourceTable As DataTable = cmb.DataSource
            For Each r In SourceTable.Rows
                Dim id As Guid = r("Id")
                If id = selectedId Then
                    resultItem = r("RulesConfigurationItem")
                End If
            Next
            Return resultItem
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Uses the item the caller passes in when there is one. Otherwise it looks the item up from a
    ''' combo cell and writes it back through the ByRef argument. Any other cell, or a failed
    ''' lookup, returns Nothing.
    ''' </summary>
    Friend Function GetParameterSet(cell As DataGridViewCell, ByRef item As RulesConfigurationItem) As RuleParameterSet
        Try
            If item IsNot Nothing Then

            ElseIf TypeOf cell Is DataGridViewComboBoxCell Then
                Dim cmb As DataGridViewComboBoxCell = CType(cell, DataGridViewComboBoxCell)
                item = GetItem(cell)
                If item Is Nothing Then Return Nothing

            Else
                Return Nothing
            End If
            Return GetRulearameterSetFromRule(item, _uiApp.ActiveUIDocument.Document)

        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds the read-only parameter view of one item in a fixed order, with lengths converted to
    ''' display units. Enum fields carry their full option list as key/value pairs, and caption and
    ''' value widths are set to 75 and 100.
    ''' </summary>
    Public Shared Function GetRulearameterSetFromRule(item As RulesConfigurationItem, doc As Document) As RuleParameterSet
        Dim oRuleParameterSet As New RuleParameterSet
        oRuleParameterSet.RuleParameters = New List(Of RuleParameter)

        AddRuleParameterDouble(oRuleParameterSet, "Elevation", Localization.GetString("labelElevation"), item.Elevation, UnitType.UT_Length, doc)

        AddRuleParameterDouble(oRuleParameterSet, "Offset", Localization.GetString("labelSideOffset"), item.Offset, UnitType.UT_Length, doc)

        AddRuleParameterDouble(oRuleParameterSet, "SEExtension", Localization.GetString("labelSEExtension"), item.SEExtension, UnitType.UT_Length, doc)

        AddRuleParameterWithKeyValues(oRuleParameterSet, "SEExtensionOption", Localization.GetString("labelSEExtensionOption"), item.SEExtensionOption, GetSEExtensionOptions)

        AddRuleParameterWithKeyValues(oRuleParameterSet, "DistributionBy", Localization.GetString("labelDistributionBy"), item.DistributionBy, GetDistributionBys)

        AddRuleParameterWithKeyValues(oRuleParameterSet, "DistributionOn", Localization.GetString("labelDistributionOn"), item.DistributionOn, GetDistributionOns)

        AddRuleParameterWithKeyValues(oRuleParameterSet, "LayoutDirection", Localization.GetString("labelLayoutDirection"), item.LayoutDirection, GetLayoutDirections)

        AddRuleParameterWithKeyValues(oRuleParameterSet, "LayoutRule", Localization.GetString("labelLayoutRule"), item.LayoutRule, GetLayoutRules)

        ' Mirrors AddRow and InitItem: count-type layout rules are shown unconverted and all
        ' others as lengths, so the three places must change together.
        If item.LayoutRule = LayoutRule.FixedNumber Or item.LayoutRule = LayoutRule.AutoDistribute Then
            AddRuleParameterDouble(oRuleParameterSet, "LayoutRuleValue", Localization.GetString("labelLayoutValue"), item.LayoutRuleValue)
        Else
            AddRuleParameterDouble(oRuleParameterSet, "LayoutRuleValue", Localization.GetString("labelLayoutValue"), item.LayoutRuleValue, UnitType.UT_Length, doc)
        End If


        AddRuleParameterWithKeyValues(oRuleParameterSet, "Justification", Localization.GetString("labelJustification"), item.Justification, GetJustifications)

        AddRuleParameterBoolean(oRuleParameterSet, "Group", Localization.GetString("labelGroup"), item.Group)
        oRuleParameterSet.CaptionWidth = 75
        oRuleParameterSet.ValueWidth = 100
        Return oRuleParameterSet
    End Function

    ''' <summary>
    ''' The Boolean arrives already turned into a string by the caller's implicit conversion;
    ''' SetDataType records that it is to be read back as Boolean.
    ''' </summary>
    Public Shared Sub AddRuleParameterBoolean(ByRef oRuleParameterSet As RuleParameterSet, name As String, caption As String, valueString As String)
        Dim parameter As New RuleParameter
        parameter.Name = name
        parameter.Caption = caption
        parameter.ValueString = valueString
        parameter.SetDataType(GetType(Boolean))
        oRuleParameterSet.RuleParameters.Add(parameter)
    End Sub

    ''' <summary>
    ''' Converts to display units and rounds to 3 decimals before storing as text; a converted
    ''' 2.54321 is stored as 2.543.
    ''' </summary>
    Public Shared Sub AddRuleParameterDouble(ByRef oRuleParameterSet As RuleParameterSet, name As String, caption As String, value As Double, unitType As UnitType, document As Document)
        Dim parameter As New RuleParameter
        parameter.Name = name
        parameter.Caption = caption
        Dim value2 As Double = UnitUtilities.MyUnit.CovertFromAPI(document, unitType, value)
        parameter.ValueString = Math.Round(value2, 3)
        parameter.SetDataType(GetType(Double))
        oRuleParameterSet.RuleParameters.Add(parameter)
    End Sub

    ''' <summary>
    ''' Same as the overload above but with no unit conversion, for plain numeric values such as
    ''' counts.
    ''' </summary>
    Public Shared Sub AddRuleParameterDouble(ByRef oRuleParameterSet As RuleParameterSet, name As String, caption As String, value As Double)
        Dim parameter As New RuleParameter
        parameter.Name = name
        parameter.Caption = caption
        parameter.ValueString = Math.Round(value, 3)
        parameter.SetDataType(GetType(Double))
        oRuleParameterSet.RuleParameters.Add(parameter)
    End Sub

    ''' <summary>
    ''' Stores the selected value as a string and attaches every Id/Name pair of the source table,
    ''' so the viewer can show the caption that belongs to the stored Id.
    ''' </summary>
    Public Shared Sub AddRuleParameterWithKeyValues(ByRef oRuleParameterSet As RuleParameterSet, name As String, caption As String, valueString As String, source As DataTable)
        Dim parameter As New RuleParameter
        parameter.Name = name
        parameter.Caption = caption
        parameter.ValueString = valueString
        parameter.SetDataType(GetType(String))
        SetRuleParametersKeyValues(parameter, source)
        oRuleParameterSet.RuleParameters.Add(parameter)
    End Sub

    ''' <summary>
    ''' Adds one key/value pair per table row in table order.
    ''' </summary>
    Public Shared Sub SetRuleParametersKeyValues(ByRef ruleParameter As RuleParameter, data As DataTable)
        For Each row In data.Rows
            ruleParameter.AddKeyValue(row("Id"), row("Name"))
        Next

    End Sub

    ''' <summary>
    ''' Restricts the DistributionOn choices in this row according to DistributionBy: Line keeps Ids
    ''' from 10 to 14, Perimeter and Point keep Ids from 20 to 24, and any other value leaves the
    ''' current filter as it is.
    ''' </summary>
    Friend Sub SetDistributionBy(ByRef row As DataGridViewRow)
        'Find Selected Item
        Dim selectedDistributionBy As DistributionBy = row.Cells("DistributionBy").Value
        Dim cmb As DataGridViewComboBoxCell = row.Cells("DistributionOn")
        ' Edits the cell's own DataView, which AddRow and SetDefaultValues create per cell, so the
        ' filter does not spread to other rows.
        Dim dv As DataView = cmb.DataSource
        Select Case selectedDistributionBy
            Case Is = DistributionBy.Line
                dv.RowFilter = "Id>=10 AND Id<15"
            Case Is = DistributionBy.Perimeter, DistributionBy.Point
                dv.RowFilter = "Id>=20 AND Id<25"
        End Select
    End Sub
#End Region
#Region "Debug serializers"
    ''' <summary>
    ''' Loads the given file and collects the distinct categories and rule types its items use into
    ''' local sequences; nothing is written.
    ''' </summary>
    Public Shared Sub Serialize4Debug(folder As String, fileName As String)
        Dim filePath As String = System.IO.Path.Combine(folder, fileName)
        'Deserialize the reset Fitting
        Dim fitting As New RulesConfiguration
        fitting = TelveTor.Utilities.SerializationUtils.Serializer.DeserializeXml(fitting.GetType, filePath, False)
        Dim cats As IEnumerable(Of Autodesk.Revit.DB.BuiltInCategory) = fitting.Items.Select(Function(item) item.RelatedCategory).Distinct
        Dim ruleTypes As IEnumerable(Of ElementInserRulesType) = fitting.Items.Select(Function(item) item.Rule).Distinct

    End Sub

    ''' <summary>
    ''' Splits the items of folder\RulesConfiguration.xml into Good.xml, for items whose category
    ''' appears in CategoryList.xml, and Deleted.xml for all others, both in the same folder.
    ''' </summary>
    Public Shared Sub SeparateByCategoryList(folder As String)
        Dim filePath As String = System.IO.Path.Combine(folder, "RulesConfiguration.xml")
        Dim filePath2 As String = System.IO.Path.Combine(folder, "CategoryList.xml")
        Dim filePath_ok As String = System.IO.Path.Combine(folder, "Good.xml")
        Dim filePath_delete As String = System.IO.Path.Combine(folder, "Deleted.xml")
        'Deserialize the reset Fitting
        Dim fitting As New RulesConfiguration
        fitting = TelveTor.Utilities.SerializationUtils.Serializer.DeserializeXml(fitting.GetType, filePath, False)
        Dim oCategoryList As New CategoryList
        oCategoryList = TelveTor.Utilities.SerializationUtils.Serializer.DeserializeXml(oCategoryList.GetType, filePath2, False)
        Dim oFitting_OK As New RulesConfiguration
        oFitting_OK.Items = New List(Of RulesConfigurationItem)
        Dim oFitting_deleted As New RulesConfiguration
        oFitting_deleted.Items = New List(Of RulesConfigurationItem)
        For Each item As RulesConfigurationItem In fitting.Items
            Dim added As Boolean = False
            For Each cat As BuiltInCategory In oCategoryList.Categories
                ' The inner loop stops at the first category match, so each item goes to exactly
                ' one of the two output lists.
                If cat = item.RelatedCategory Then
                    added = True
                    Exit For
                End If
            Next
            If added Then
                oFitting_OK.Items.Add(item)
            Else
                oFitting_deleted.Items.Add(item)
            End If

        Next

        Serializer.SerializeXml(oFitting_OK, filePath_ok)
        Serializer.SerializeXml(oFitting_deleted, filePath_delete)



    End Sub

#End Region

    ''' <summary>
    ''' Linear search of Items by UID returning the first match. An Items list of Nothing makes the
    ''' loop throw, which is caught here and gives Nothing, as no match does.
    ''' </summary>
    Friend Function GetItem(uid As Guid) As RulesConfigurationItem
        Try
            For Each item As RulesConfigurationItem In Items
                If item.RuleUID = uid Then
                    Return item
                End If
            Next
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

End Class
