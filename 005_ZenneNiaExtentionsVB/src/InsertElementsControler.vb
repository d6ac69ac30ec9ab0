' Lets the user pick family types and model group types from the active document, give each one an
' insertion rule with editable parameters, and insert elements into the model. Init binds the host
' control's grids and hooks their events. ReadInsertFamiliesSymbols builds the component tables
' and the category tree. BeforeExpand fills tree levels on demand from the grouping table, and
' AfterSelect sets the row filter that Add1 consumes when it moves rows into the selected grid.
' Parameter edits are built by InitParameterSet, saved to _configurationChanges on validation, and
' Insert2Model runs the insertion. Call Init first, then ReadInsertFamiliesSymbols, then Add1,
' because each step relies on the tables and columns the one before creates.
Imports System.ComponentModel
Imports ZenneNia.Extentions.Common.Serializations
Imports ZenneNia.Extentions.Common.Serializations.RuleParameters
Imports ZenneNia.Extentions.Common.Controls.Modify2.Controllers.ModifyModlessFormControls
Imports ZenneNia.Extentions.InsertElements.ByCategory.RulesConfiguration
Imports ZenneNia.Extentions.InsertElements.InsertElements
Imports ZenneNia.Extentions.InsertElements.InsertElements.InsertElementsControler
Imports ZenneNia.UnitUtilities
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports TelveTor.ElementUtils
Imports TelveTor.ElementExtentions
Imports ZenneNia.Extentions.InsertElements
Imports ZenneNia.Extentions.Utilities
Imports ZenneNia.Extentions.BIDGUI.Forms
Imports ZenneNia.Extentions.Common.Controls
Imports TelveTor.Utilities
Imports Tallenex.Mui


''' <summary>
''' Specializes the base insert controller. Members that are not declared here, such as
''' tvComponents, dtElements, lbInsertedElements and _dataGridViewSelectedComponents, are inherited
''' and are assigned in Init before any other method uses them.
''' </summary>
Public Class InsertElementsControler
  Inherits Extentions.InsertElements.InsertElements.InsertElementsControler

  ''' <summary>
  ''' When True, RefreshNodes and ReadInsertFamiliesSymbols expand the whole tree and select the
  ''' first child of the first category.
  ''' </summary>
  Public ExpandAllNodes As Boolean = False
  Friend AdjustView As Boolean = False
  ''' <summary>
  ''' Passed to Transaction.Start in Insert2Model_new, and only when the host form is not modal.
  ''' </summary>
  Friend TransactionGroupName As String = "Insert Elements"
  ''' <summary>
  ''' Replaced as a whole by InitRulesConfiguration. Supplies default rule lists, parameter sets and
  ''' the configuration items that GetRulesConfigurationItem searches.
  ''' </summary>
  Friend _rulesConfiguration As RulesConfiguration
  ''' <summary>
  ''' When True, Insert2Model_new keeps the selected rows after insertion instead of moving them
  ''' back to _availableComponents.
  ''' </summary>
  Friend LeaveSelectedComponents As Boolean

  Private _mainControl As InsertElementsControl

  ''' <summary>
  ''' Starts as Undefined and becomes Configuration on the first Add1 call. Read through
  ''' ControlerInsertType.
  ''' </summary>
  Private _insertType As InsertType = InsertType.Undefined

  Friend ReadOnly Property ControlerInsertType() As InsertType
    Get
      Return _insertType
    End Get
  End Property

  ''' <summary>
  ''' Holds one row per family symbol or model group type, with Id, Family, Type, CategoryId and
  ''' CategoryName, plus the rule columns added later. Its DefaultView.RowFilter is the working
  ''' selection: AfterSelect sets it, Add1 moves whatever it shows, and "1=2" means nothing is
  ''' selected.
  ''' </summary>
  Private _availableComponents As DataTable
  ''' <summary>
  ''' Distinct CategoryName, CategoryId, Family and Type combinations, in that column order. Tree
  ''' levels refer to these columns by index: 2 is Family and 3 is Type.
  ''' </summary>
  Private _availableComponentsGroupingFields As DataTable
  ''' <summary>
  ''' Has the same schema as _availableComponents and is bound to the selected-components grid. Rows
  ''' move between the two tables only through MyDataSet.MoveDataRow.
  ''' </summary>
  Private _selectedComponents As DataTable

  ''' <summary>
  ''' One row per category (Id, Name), shown as the top tree level. Categories without any component
  ''' row are deleted in ReadInsertFamiliesSymbols.
  ''' </summary>
  Private _components As DataTable

  Private _uiApp As UIApplication
  ''' <summary>
  ''' Created in ReadInsertFamiliesSymbols with this controller. Provides the rule type list, checks
  ''' related elements, and performs the insertion.
  ''' </summary>
  Private _inserRules As ElementInserRules
  Private _category As Category

  Private _pictureBox As PictureBox
  Private _formProgressTitle As String


  ''' <summary>
  ''' Result of the last insertion. The count of its Items is written to lbInsertedElements.
  ''' </summary>
  Private _insertedElementSet As TelveTor.ElementExtentions.StorageClasses.InsertedElementData


  ''' <summary>
  ''' The parameter editor control taken from the host. Its dgData grid is the same grid as
  ''' _dataGridViewParameters.
  ''' </summary>
  Private _ruleParametersData As UserControlRuleParameters

  ''' <summary>
  ''' Runs the same sequence as Init with the same arguments, so both entry points leave the
  ''' controller in the same state.
  ''' </summary>
  Sub New_130202(ByVal uiApp As UIApplication, ByRef mainControl As InsertElementsControl,
                ByRef btRemovePlus As System.Windows.Forms.Button, ByRef category As Autodesk.Revit.DB.Category, ByRef lbInsertedElements As Label, ByRef labelElementsInserted As Label,
                ByRef dgElements As DataGridView, ByRef pictureBox As PictureBox, ByVal libraryLocation As String)

    _mainControl = mainControl

    _uiApp = uiApp
    _category = category
    _pictureBox = pictureBox
    InitRulesConfiguration(libraryLocation)

    tvComponents = _mainControl.tvComponents
    _dataGridViewSelectedComponents = _mainControl.dataGridViewSelectedComponents
    _dataGridViewRules = _mainControl.dataGridViewRules

    _ruleParametersData = _mainControl.userControlRuleParametersData()
    _dataGridViewParameters = _mainControl.userControlRuleParametersData.dgData

    Me.btRemovePlus = btRemovePlus


    Me.lbInsertedElements = lbInsertedElements
    Me.labelElementsInserted = labelElementsInserted
    Me.dgElements = dgElements
    dtElements = dgElements.DataSource

    _configurationChanges = RulesConfigurationChanges.Deserialize

    SetControls()

    Rules_HeaderText = Localization.GetString("labelRules")

  End Sub

  ''' <summary>
  ''' Order matters. _uiApp must be set before InitRulesConfiguration, which reads it. All grids
  ''' must be taken from mainControl before SetControls attaches handlers to _dataGridViewRules,
  ''' _dataGridViewParameters and the parameter editor grid.
  ''' </summary>
  Friend Sub Init(ByVal uiApp As UIApplication, ByRef mainControl As InsertElementsControl,
                ByRef btRemovePlus As System.Windows.Forms.Button, ByRef revitCategory As Autodesk.Revit.DB.Category, ByRef lbInsertedElements As Label, ByRef labelElementsInserted As Label,
                ByRef dgElements As DataGridView, ByRef oPictureBox As PictureBox, ByVal libraryLocation As String)

    _mainControl = mainControl

    _uiApp = uiApp
    _category = revitCategory
    _pictureBox = oPictureBox
    InitRulesConfiguration(libraryLocation)

    tvComponents = _mainControl.tvComponents
    _dataGridViewSelectedComponents = _mainControl.dataGridViewSelectedComponents
    _dataGridViewRules = _mainControl.dataGridViewRules

    _ruleParametersData = _mainControl.userControlRuleParametersData()
    _dataGridViewParameters = _mainControl.userControlRuleParametersData.dgData

    Me.btRemovePlus = btRemovePlus


    Me.lbInsertedElements = lbInsertedElements
    Me.labelElementsInserted = labelElementsInserted
    Me.dgElements = dgElements
    ' The DataTable bound to dgElements. Add1 reads its first row's ElementObject to choose
    ' default rules for family symbols.
    dtElements = dgElements.DataSource

    ' Loads the saved per-rule parameter edits. InitParameterSet checks them before it falls back
    ' to _rulesConfiguration.
    _configurationChanges = RulesConfigurationChanges.Deserialize

    ' Must come last, because it subscribes to grids that are only known after the assignments
    ' above.
    SetControls()

    Rules_HeaderText = Localization.GetString("labelRules")

  End Sub

  ''' <summary>
  ''' Called from Init and again after the Configure dialog closes. It builds a fresh configuration
  ''' from the library location and passes Nothing as the third argument.
  ''' </summary>
  Friend Sub InitRulesConfiguration(ByVal libraryLocation As String)
    _rulesConfiguration = RulesConfiguration.init(_uiApp, libraryLocation, Nothing)
  End Sub

  ''' <summary>
  ''' Rebuilds the top tree level from _components.DefaultView, which ReadInsertFamiliesSymbols
  ''' sorts by Name. Each node's tag holds a Filter command and a GetChildFields command that
  ''' BeforeExpand consumes. For example, a category row with Id 42 gets the filter "CategoryId=42"
  ''' and child field index 2, so its children list the distinct Family values of that category.
  ''' </summary>
  Public Sub RefreshNodes()

    tvComponents.Nodes.Clear()

    Dim data As DataView = _components.DefaultView
    Dim oDataRowView As DataRowView
    For Each oDataRowView In data
      Dim oTreeNode As TreeNode = tvComponents.Nodes.Add(oDataRowView.Row("Name"))
      Dim oCommands As New TreeViewNodeCommands(TreeViewNodeCommandType.Filter, "CategoryId=" & oDataRowView.Row("Id").ToString)
      oCommands.AddCommand(TreeViewNodeCommandType.GetChildFields, 2)
      oTreeNode.Tag = oCommands
      ' The placeholder child gives the node an expand button, so BeforeExpand runs and replaces
      ' it with real children.
      Dim oEmptyNode = oTreeNode.Nodes.Add("*****")
    Next
    ' Errors while expanding or selecting are ignored, so the tree stays as built.
    Try

      If ExpandAllNodes = True Then
        tvComponents.ExpandAll()
        If tvComponents.Nodes.Count > 0 AndAlso tvComponents.Nodes(0).Nodes.Count > 0 Then
          tvComponents.SelectedNode = tvComponents.Nodes(0).Nodes(0)
        End If
      End If
    Catch ex As Exception
    End Try


  End Sub

  ''' <summary>
  ''' Builds every table the dialog works with. Components come from the document, plus model group
  ''' types when no SelectedFamilySymbolsData is set. Categories with no component are pruned before
  ''' the tree is drawn, and the distinct grouping table is taken before the rule columns exist. The
  ''' selected-components grid is bound and its Rule column is replaced by a combo column, and the
  ''' tree is optionally pre-expanded.
  ''' </summary>
  Public Sub ReadInsertFamiliesSymbols()

    ' Shared key that links model group rows to their tree category. The same value is the
    ' CategoryId of each group row and the Id of the extra category row added below.
    Dim modelFamilyRowId As Integer = -2000095
    Dim GroupsAndModel As String = Localization.GetString("labelGroups")
    Dim modelFamilyName As String = Localization.GetString("labelModel")
    ' Fills the component table from the document, with SelectedFamilySymbolsData passed through.
    _availableComponents = MyBid.GetFamilies(_uiApp, SelectedFamilySymbolsData)

    Dim modelGroups As New HashSet(Of Element)
    ' Model group types are only added when SelectedFamilySymbolsData is Nothing; otherwise
    ' modelGroups stays empty and the loop below adds nothing.
    If SelectedFamilySymbolsData Is Nothing Then
      modelGroups = CollectorUtils.GetElementsByTypeAndCategory(_uiApp.ActiveUIDocument.Document, GetType(GroupType), BuiltInCategory.OST_IOSModelGroups)
    End If

    For Each m As Element In modelGroups
      Dim oGroupType As GroupType = CType(m, GroupType)
      Dim oGroupRow As DataRow = _availableComponents.NewRow
      oGroupRow("Id") = oGroupType.Id.IntegerValue
      ' Group rows put the localized model label in Family and the localized groups label in
      ' CategoryName, so they group under one tree node.
      oGroupRow("Family") = modelFamilyName
      oGroupRow("Type") = oGroupType.Name
      oGroupRow("CategoryId") = modelFamilyRowId
      oGroupRow("CategoryName") = GroupsAndModel
      _availableComponents.Rows.Add(oGroupRow)
    Next


    If SelectedFamilySymbolsData Is Nothing Then
      _components = MyCategories.GetCategories4ElementInsert(_uiApp.ActiveUIDocument.Document, False, False)
    Else
      ' With SelectedFamilySymbolsData set, categories are looked up by each item's Category name
      ' in the document's category settings. Any item whose lookup or row add throws is skipped.
      _components = MyCategories.GetCategories4ElementInsert(_uiApp.ActiveUIDocument.Document, False, True)
      Dim collitm = _uiApp.ActiveUIDocument.Document.Settings.Categories

      For Each cat In SelectedFamilySymbolsData.Items
        Try

          Dim rev_category = collitm.Item(cat.Category)
          _components.Rows.Add(rev_category.Id.IntegerValue, rev_category.Name)

        Catch ex As Exception

        End Try

      Next
    End If


    ' The group category is always added here. The pruning loop below removes it again when no
    ' component row carries modelFamilyRowId.
    _components.Rows.Add(modelFamilyRowId, GroupsAndModel)

    ' Category rows whose Id equals this fixed value are deleted before the tree is built.
    Dim oView As New DataView(_components, "Id=-2005301", "", DataViewRowState.CurrentRows)
    For Each ov As DataRowView In oView
      ov.Delete()
    Next
    ' Committing the deletion here also leaves every remaining row Unchanged. That matters for the
    ' loop below, where Delete then only marks a row instead of removing it mid-enumeration.
    _components.AcceptChanges()

    _components.DefaultView.Sort = "Name"

    ' Drops every category that has no component. The filter is applied to
    ' _availableComponents.DefaultView; for example, if no row has CategoryId=42, category 42 is
    ' marked deleted and removed by the next AcceptChanges.
    Dim oFamilySymbolsView As DataView = _availableComponents.DefaultView
    For Each dr As DataRow In _components.Rows
      oFamilySymbolsView.RowFilter = "CategoryId=" & dr("Id")
      If oFamilySymbolsView.Count = 0 Then
        dr.Delete()
      End If
    Next
    _components.AcceptChanges()

    RefreshNodes()

    ' ToTable with distinct=True collapses rows that share all four values. Two symbols with the
    ' same category, family and type names yield one grouping row.
    Dim oView1 As New DataView(_availableComponents, "", "CategoryName, Family, Type", DataViewRowState.CurrentRows)
    _availableComponentsGroupingFields = oView1.ToTable(True, "CategoryName", "CategoryId", "Family", "Type")
    ' A filter that is never true empties the view, so nothing is selected for Add1 until
    ' AfterSelect sets a real filter.
    _availableComponents.DefaultView.RowFilter = "1=2"

    ' Clone copies only the schema. It runs before the rule columns are added, which is why they
    ' are added to both tables separately below.
    _selectedComponents = _availableComponents.Clone
    _selectedComponents.TableName = "SelectedComponets"

    _inserRules = ElementInserRules.init(_uiApp, Me)

    ' Rule type table with Id and Name columns, used as the data source of the grid-wide Rule
    ' combo column.
    Dim rt As DataTable = _inserRules.GetElementInserRulesTypes
    ' Rule starts as Integer. Add1 switches it to Guid in both tables on its first call.
    _selectedComponents.Columns.Add("Rule", GetType(Integer))
    _selectedComponents.Columns.Add("RuleParameters")
    _selectedComponents.Columns.Add("RuleParametersObject", GetType(RuleParameters.RuleParameterSet))

    _dataGridViewSelectedComponents.DataSource = _selectedComponents
    _dataGridViewSelectedComponents.Columns.Remove("Rule")
    Dim oRuleCombo As New DataGridViewComboBoxColumn()
    oRuleCombo.Name = "Rule"
    oRuleCombo.HeaderText = "Rule"
    oRuleCombo.DataPropertyName = "Rule"
    oRuleCombo.DataSource = rt
    oRuleCombo.DisplayMember = "Name"
    oRuleCombo.ValueMember = "Id"

    _dataGridViewSelectedComponents.Columns.Add(oRuleCombo)

    _availableComponents.Columns.Add("Rule", GetType(Integer))
    _availableComponents.Columns.Add("RuleParameters")
    _availableComponents.Columns.Add("RuleParametersObject", GetType(RuleParameters.RuleParameterSet))

    _dataGridViewSelectedComponents.Columns("Id").Visible = False
    _dataGridViewSelectedComponents.Columns("CategoryId").Visible = False
    _dataGridViewSelectedComponents.Columns("CategoryName").Visible = False
    _dataGridViewSelectedComponents.Columns("RuleParametersObject").Visible = False

    ' Rule and RuleParameters are hidden here but remain configured below. Only the Rule column is
    ' made editable.
    _dataGridViewSelectedComponents.Columns("Rule").Visible = False
    _dataGridViewSelectedComponents.Columns("RuleParameters").Visible = False

    _dataGridViewSelectedComponents.SelectionMode = DataGridViewSelectionMode.CellSelect

    _dataGridViewSelectedComponents.ReadOnly = False
    ' Makes every column read-only and unsortable before Rule is unlocked again. Sorting is kept
    ' off because Add1 addresses the newest row by position.
    For Each oColumn As DataGridViewColumn In _dataGridViewSelectedComponents.Columns
      oColumn.ReadOnly = True
      oColumn.SortMode = DataGridViewColumnSortMode.NotSortable
    Next
    _dataGridViewSelectedComponents.Columns("Rule").ReadOnly = False

    _dataGridViewSelectedComponents.Columns("Rule").Width = 400
    _dataGridViewSelectedComponents.Columns("RuleParameters").Width = 200
    ' Columns such as TypeMark and HostType only exist if GetFamilies created them. The first
    ' missing column throws and skips every header assignment after it.
    Try


      _dataGridViewSelectedComponents.Columns("Family").HeaderText = Localization.GetString("globalCaptionFamily")
      _dataGridViewSelectedComponents.Columns("Type").HeaderText = Localization.GetString("globalCaptionType")
      _dataGridViewSelectedComponents.Columns("TypeMark").HeaderText = Localization.GetString("globalCaptionTypeMark")
      _dataGridViewSelectedComponents.Columns("HostType").HeaderText = Localization.GetString("globalCaptionHostType")

      _dataGridViewSelectedComponents.Columns("Rule").HeaderText = Localization.GetString("labelRules")
      _dataGridViewSelectedComponents.Columns("RuleParameters").HeaderText = Localization.GetString("labelRuleParameters")
    Catch ex As Exception

    End Try

    Try

      ' Expands the first category, expands and selects each of its children through BeforeExpand
      ' and AfterSelect, and ends with the first grandchild selected. An empty tree throws at
      ' Nodes(0) and is ignored.
      If ExpandAllNodes Then
        BeforeExpand(tvComponents.Nodes(0))
        For Each nd In tvComponents.Nodes(0).Nodes
          BeforeExpand(nd)
          AfterSelect(nd)
        Next

        tvComponents.ExpandAll()
        If tvComponents.Nodes.Count > 0 AndAlso tvComponents.Nodes(0).Nodes.Count > 0 Then
          tvComponents.SelectedNode = tvComponents.Nodes(0).Nodes(0)
          AfterSelect(tvComponents.Nodes(0).Nodes(0))
        End If
      End If
    Catch ex As Exception
    End Try


  End Sub

  ''' <summary>
  ''' Lazily replaces a node's placeholder with real children. The parent filter selects grouping
  ''' rows, and the distinct values of the column at the GetChildFields index become children. Each
  ''' child's filter is the parent filter joined by AND to the condition from
  ''' MyDataSet.GetString4RowFilter. Children above the last column get the next index and a
  ''' placeholder; children of the last column (index 3) get ShowChildFieldsData instead.
  ''' </summary>
  Public Sub BeforeExpand(ByRef oTreeNode As TreeNode)
    If oTreeNode.Tag Is Nothing Then Exit Sub
    If TypeOf oTreeNode.Tag Is TreeViewNodeCommands Then
      Dim oCommands As TreeViewNodeCommands = oTreeNode.Tag
      If oCommands.Commands Is Nothing = True Then Exit Sub
      Dim sFilter As String = ""
      Dim oFilterCommand = oCommands.GetCommand(TreeViewNodeCommandType.Filter)
      If oFilterCommand Is Nothing = False Then
        sFilter = oFilterCommand.Value
      End If
      Dim oGetFieldsCommand = oCommands.GetCommand(TreeViewNodeCommandType.GetChildFields)
      If oGetFieldsCommand Is Nothing = False Then
        Dim oView As New DataView(_availableComponentsGroupingFields, sFilter, "", DataViewRowState.CurrentRows)
        ' Clearing removes the "*****" placeholder that RefreshNodes or an earlier BeforeExpand
        ' added.
        oTreeNode.Nodes.Clear()
        Dim nSubfieldIndex As Integer = oGetFieldsCommand.Value
        Dim sSubfieldName As String = _availableComponentsGroupingFields.Columns(nSubfieldIndex).ColumnName
        Dim data As DataTable = oView.ToTable(True, sSubfieldName)
        For Each dr As DataRow In data.Rows
          Dim sSubfieldValue As String = MyDataSet.GetString4RowFilter(sSubfieldName, dr(sSubfieldName))
          oView.RowFilter = sSubfieldValue
          Dim sFieldValue As String
          ' DBNull values are labelled "<Empty>". The filter for that child still comes from
          ' GetString4RowFilter with the DBNull value.
          If TypeOf dr(sSubfieldName) Is System.DBNull Then
            sFieldValue = "<Empty>"
          Else
            sFieldValue = dr(sSubfieldName)
          End If
          Dim sCommandFilter As String = sFilter
          ' Example: the parent filter "CategoryId=42" plus a Family condition becomes
          ' "CategoryId=42 AND " followed by that condition. A node without a parent filter uses
          ' only the condition.
          If sFilter <> "" Then
            sCommandFilter &= " AND "
          End If
          sCommandFilter &= sSubfieldValue

          Dim oNewNode = oTreeNode.Nodes.Add(sFieldValue)
          Dim oCommand As New TreeViewNodeCommands(TreeViewNodeCommandType.Filter, sCommandFilter)

          ' The grouping table has four columns, so index 2 children get index 3 and a
          ' placeholder, while index 3 children become leaves marked ShowChildFieldsData.
          If nSubfieldIndex < _availableComponentsGroupingFields.Columns.Count - 1 Then
            oCommand.AddCommand(TreeViewNodeCommandType.GetChildFields, nSubfieldIndex + 1)
            Dim oEmptyNode = oNewNode.Nodes.Add("*****")
          Else
            oCommand.AddCommand(TreeViewNodeCommandType.ShowChildFieldsData, True)
          End If
          oNewNode.Tag = oCommand
        Next
        ' Removing GetChildFields makes later expansions of the same node keep the children
        ' already built instead of rebuilding them.
        oCommands.RemoveCommand(oGetFieldsCommand)
      End If
    End If
  End Sub

  ''' <summary>
  ''' Clears the preview, then applies the node's Filter to _availableComponents so the first
  ''' matching element's preview can be shown. Nodes without ShowChildFieldsData (category and
  ''' family levels) have the filter reset to "1=2" afterwards, so Add1 finds nothing. Leaf nodes
  ''' keep the filter, so Add1 moves exactly those rows.
  ''' </summary>
  Public Sub AfterSelect(ByVal oTreeNode As TreeNode)
    _pictureBox.Image = Nothing

    If oTreeNode.Tag Is Nothing Then Exit Sub
    If TypeOf oTreeNode.Tag Is TreeViewNodeCommands Then
      Dim oCommands As TreeViewNodeCommands = oTreeNode.Tag
      If oCommands.Commands Is Nothing = True Then Exit Sub
      Dim oShowDataComand = oCommands.GetCommand(TreeViewNodeCommandType.ShowChildFieldsData)
      If oShowDataComand Is Nothing = True Then
        _availableComponents.DefaultView.RowFilter = "1=2"
        ' Buttons are updated while the view is empty, so for non-leaf nodes they reflect that
        ' there is nothing to add.
        SetButtonsEnabled()
        For Each oCommand As TreeViewNodeCommand In oCommands.Commands
          If oCommand.Type = TreeViewNodeCommandType.Filter Then
            _availableComponents.DefaultView.RowFilter = oCommand.Value
            Try
              If _availableComponents.DefaultView.Count > 0 Then
                Dim oFamilySymbol = CollectorUtils.GetElement(_uiApp.ActiveUIDocument.Document, _availableComponents.DefaultView(0)("ID"))
                ' The preview is requested at 128 by 128 pixels. Any failure, such as the element
                ' not being found, leaves the picture box empty.
                Dim oImage As Bitmap = oFamilySymbol.GetPreviewImage(New Drawing.Size(128, 128))
                _pictureBox.Image = oImage

              End If

            Catch ex As Exception

            End Try
          End If
        Next
        _availableComponents.DefaultView.RowFilter = "1=2"
        Exit Sub
      End If
      ' Leaf path: the last Filter command stays on the view and becomes the selection for Add1.
      For Each oCommand As TreeViewNodeCommand In oCommands.Commands
        If oCommand.Type = TreeViewNodeCommandType.Filter Then
          _availableComponents.DefaultView.RowFilter = oCommand.Value
          Try
            If _availableComponents.DefaultView.Count > 0 Then
              Dim oFamilySymbol = CollectorUtils.GetElement(_uiApp.ActiveUIDocument.Document, _availableComponents.DefaultView(0)("ID"))
              Dim oImage As Bitmap = oFamilySymbol.GetPreviewImage(New Drawing.Size(128, 128))
              _pictureBox.Image = oImage

            End If

          Catch ex As Exception

          End Try
        End If
      Next

    End If
    ' Runs only on the leaf path; the non-leaf path exits earlier.
    SetButtonsEnabled()
  End Sub

  ''' <summary>
  ''' Any exception, including a plan view without an area scheme, makes the result False.
  ''' </summary>
  Friend Shared Function IsGrossBuilding(ByVal oViewPlan As ViewPlan) As Boolean
    Try
      Return oViewPlan.AreaScheme.IsGrossBuildingArea
    Catch ex As Exception
    End Try
    Return False
  End Function


  ''' <summary>
  ''' The net effect is that _showDataError is False afterwards, whatever it was before.
  ''' </summary>
  Public Sub ShowDataError()
    If _showDataError = True Then
      _showDataError = False
    End If
  End Sub


  ''' <summary>
  ''' Moves every row currently shown by _availableComponents.DefaultView into _selectedComponents.
  ''' For each row it builds that row's own rule list, selects a rule and attaches a parameter set.
  ''' The view's filter, set by AfterSelect or Refresh, decides which rows move. An exception on one
  ''' row skips only that row, but finding no rules ends the whole call.
  ''' </summary>
  Public Sub Add1()
    _insertType = InsertType.Configuration
    Me._showDataError = True
    ' On the first call the available table's Rule column is dropped and re-added as Guid, which
    ' discards stored Integer values. The selected table's column type is changed in place.
    If _availableComponents.Columns("Rule").DataType Is GetType(Guid) Then
    Else
      _availableComponents.Columns.Remove("Rule")
      _availableComponents.Columns.Add("Rule", GetType(Guid))
      _availableComponents.AcceptChanges()
    End If

    If _selectedComponents.Columns("Rule").DataType Is GetType(Guid) Then
    Else
      _selectedComponents.Columns("Rule").DataType = GetType(Guid)
    End If

    For Each item As DataRowView In _availableComponents.DefaultView
      Try
        Dim oRow As DataRow = item.Row

        'getting current definition of rules
        Dim familyHostType As HostType = HostType.Undefined
        ' A fresh rule table per row, because each row's combo cell gets its own list from
        ' SetDefault.
        Dim rulesTypes As New DataTable("ElementInserRulesTypes")
        rulesTypes.Columns.Add("Id", GetType(Guid))
        rulesTypes.Columns.Add("Name")
        rulesTypes.Columns.Add("RulesConfigurationItem", GetType(RulesConfigurationItem))

        ' A row that comes back with a stored Rule keeps that rule when it is reselected below.
        ' Refresh relies on this to preserve each component's chosen rule.
        Dim ruleUid As Guid = Guid.Empty
        If TypeOf oRow("Rule") Is DBNull Then
        Else
          ruleUid = oRow("Rule")
        End If

        ' Positive Ids are document elements; other Ids take the branch that passes Nothing as the
        ' element.
        If CInt(oRow("Id")) > 0 Then
          Dim oFamilySymbol As Element = CollectorUtils.GetElement(_uiApp.ActiveUIDocument.Document, oRow("Id"))
          If TypeOf oFamilySymbol Is FamilySymbol Then
            Dim fs As FamilySymbol = CType(oFamilySymbol, FamilySymbol)
            If fs.Family IsNot Nothing Then
              familyHostType = FamilyInstanceHost.GetFamilyHostType(_uiApp.ActiveUIDocument.Document, fs)
              'FamilySymbol
              If dtElements IsNot Nothing AndAlso dtElements.Rows.Count > 0 Then

                Dim el As Element = dtElements.Rows.Item(0).Item("ElementObject")

                _rulesConfiguration.SetDefault(_category.Id.IntegerValue, familyHostType, oRow, familyHostType, rulesTypes, _category, el, dgElements, SelectedFamilySymbolsData)
                If rulesTypes.Rows.Count = 0 Then
                  ' Exit Sub ends Add1 entirely. Remaining rows stay in _availableComponents and
                  ' the final SetButtonsEnabled is skipped.
                  UtilitiesVB.ShowMessage("labeNoRules")
                  Exit Sub
                End If

              End If

            End If
          ElseIf TypeOf oFamilySymbol Is GroupType Then

            'Model Groups
            _rulesConfiguration.SetDefault(_category.Id.IntegerValue, familyHostType, oRow, familyHostType, rulesTypes, _category, oFamilySymbol, dgElements, Nothing)

          End If
        Else
          _rulesConfiguration.SetDefault(_category.Id.IntegerValue, familyHostType, oRow, familyHostType, rulesTypes, _category, Nothing, dgElements, Nothing)
        End If

        MyDataSet.MoveDataRow(oRow, _selectedComponents)
        ' The grid row is located by position, assuming the row just moved is the last row of
        ' _selectedComponents and of the grid. Setting DataSource on the cell gives this row its
        ' own rule list, separate from the column's list.
        Dim ruleCell As DataGridViewComboBoxCell = CType(_dataGridViewSelectedComponents.Rows(_selectedComponents.Rows.Count - 1).Cells("Rule"), DataGridViewComboBoxCell)
        ruleCell.DataSource = rulesTypes   'getRules must be here !!!
        ruleCell.DisplayMember = "Name"
        ruleCell.ValueMember = "Id"
        Try
          ' Guid.Empty means no earlier choice, so the first rule is taken. An empty rule table
          ' throws here and leaves the cell without a value.
          If ruleUid = Guid.Empty Then
            _dataGridViewSelectedComponents.Rows(_selectedComponents.Rows.Count - 1).Cells("Rule").Value = rulesTypes.Rows(0)("Id")
          Else
            _dataGridViewSelectedComponents.Rows(_selectedComponents.Rows.Count - 1).Cells("Rule").Value = ruleUid
          End If
        Catch ex As Exception

        End Try


        Dim configurationItem As RulesConfigurationItem = Nothing
        ' configurationItem is filled by GetParameterSet for the selected rule and then drives
        ' RefreshInsertRules.
        Dim oParameterSet = _rulesConfiguration.GetParameterSet(_dataGridViewSelectedComponents.Rows(_selectedComponents.Rows.Count - 1).Cells("Rule"), configurationItem)

        Dim familySymbolId As Integer = _dataGridViewSelectedComponents.Rows(_selectedComponents.Rows.Count - 1).Cells("ID").Value

        If GlobalConstantsIE.ShowAdditionalParameters Then
          RefreshInsertRules(configurationItem, familySymbolId, oParameterSet, _uiApp.ActiveUIDocument.Document)
        End If
        ' The object is kept in a hidden cell for insertion, and its text form is shown in
        ' RuleParameters.
        _dataGridViewSelectedComponents.Rows(_selectedComponents.Rows.Count - 1).Cells("RuleParametersObject").Value = oParameterSet
        _dataGridViewSelectedComponents.Rows(_selectedComponents.Rows.Count - 1).Cells("RuleParameters").Value = oParameterSet.ToString

        ' Runs over the whole selected table on every iteration, not only over the new row.
        _inserRules.CheckRelatedElements(_selectedComponents, dgElements, _uiApp)


        'Cell index may be out of range
        Try
          ' Making the new row current lets SelectedComponents_SelectionChanged load that row's
          ' parameters.
          _dataGridViewSelectedComponents.CurrentCell = _dataGridViewSelectedComponents.Rows(_dataGridViewSelectedComponents.Rows.Count - 1).Cells("Family")
        Catch ex As Exception

        End Try

        SelectedComponents_SelectionChanged()
      Catch ex As Exception

      End Try
    Next

    Try
      SetButtonsEnabled()
    Catch ex As Exception

    End Try
  End Sub

  'insert elements for selected(available) components
  Public Sub Refresh()

    Try

      ' Moves every selected row back to available, then re-adds each one by Id so that rule lists
      ' and parameter sets are rebuilt against the current configuration. Ids are captured first
      ' because rows leave the grid as they move. Example: selected Ids 101 and 205 are both moved
      ' back, then Add1 runs with filter "ID = 101" and again with "ID = 205".
      Dim AvailableComponntsCls As New Dictionary(Of Integer, DataGridViewRow)
      Dim availableComponntsIndexList As New List(Of Integer)

      For Each row As DataGridViewRow In _dataGridViewSelectedComponents.Rows
        ' Keyed by grid row index, so each row is taken once.
        If Not (AvailableComponntsCls.Keys.Contains(row.Index)) Then
          Dim dgRow As DataGridViewRow = _dataGridViewSelectedComponents.Rows(row.Index)
          AvailableComponntsCls.Add(row.Index, dgRow)
          availableComponntsIndexList.Add(dgRow.Cells("ID").Value)
        End If
      Next

      For Each dgRow In AvailableComponntsCls.Values
        Dim rowView As DataRowView = CType(dgRow.DataBoundItem, DataRowView)
        MyDataSet.MoveDataRow(rowView.Row, _availableComponents)
      Next

      For Each rowid As Integer In availableComponntsIndexList
        _availableComponents.DefaultView.RowFilter = "ID = " + rowid.ToString
        ' Each Add1 call moves only the rows matching this Id. An early exit in Add1 stops only
        ' that call, not the loop.
        Me.Add1()
      Next

    Catch ex As Exception

    End Try

    SetButtonsEnabled()
  End Sub


  'remove elements
  Public Sub Remove(Optional ByVal removeAll As Boolean = False)
    Try
      ' Rows are collected first and moved afterwards, because moving rows changes the grid's row
      ' collection during enumeration.
      Dim selectedComponntsCls As New Dictionary(Of Integer, DataGridViewRow)

      'remove all rows or only rows selected
      If removeAll Then
        For Each row As DataGridViewRow In _dataGridViewSelectedComponents.Rows
          selectedComponntsCls.Add(row.Index, row)
        Next
      Else
        ' Several selected cells in one row add that row only once, through the index check.
        For Each cell As DataGridViewCell In _dataGridViewSelectedComponents.SelectedCells
          If Not (selectedComponntsCls.Keys.Contains(cell.RowIndex)) Then
            Dim dgRow As DataGridViewRow = _dataGridViewSelectedComponents.Rows(cell.RowIndex)
            selectedComponntsCls.Add(cell.RowIndex, dgRow)
          End If
        Next
      End If


      For Each dgRow In selectedComponntsCls.Values
        Dim rowView As DataRowView = CType(dgRow.DataBoundItem, DataRowView)
        MyDataSet.MoveDataRow(rowView.Row, _availableComponents)
      Next

      SetButtonsEnabled()
    Catch ex As Exception

    End Try
  End Sub

  ''' <summary>
  ''' Any edit sets _showDataError. Only edits to the Rule column of a data row that hold a Guid
  ''' rebuild the row's parameter set; header row indexes and non-Guid values are ignored.
  ''' </summary>
  Public Sub CellValueChanged(ColumnIndex As Integer, RowIndex As Integer)
    Try
      _showDataError = True
      If _dataGridViewSelectedComponents.Columns(ColumnIndex).Name = "Rule" Then
        If RowIndex >= 0 Then
          If TypeOf _dataGridViewSelectedComponents.Rows(RowIndex).Cells(ColumnIndex).Value Is Guid Then
            Dim oParameterSet As RuleParameters.RuleParameterSet = Nothing
            ' Passes no configuration item, so InitParameterSet skips saved changes and takes the
            ' set from _rulesConfiguration for this cell.
            InitParameterSet(oParameterSet, ColumnIndex, RowIndex, Nothing)
            _dataGridViewSelectedComponents.Rows(RowIndex).Cells("RuleParametersObject").Value = oParameterSet
            _dataGridViewSelectedComponents.Rows(RowIndex).Cells("RuleParameters").Value = oParameterSet.ToString
          End If

        End If
      End If

      SetButtonsEnabled()
    Catch ex As Exception
    End Try
  End Sub

  Public Sub Insert2Model(ByRef Elements As DataGridView)
    ' Copied into a local because a VB lambda cannot use a ByRef parameter.
    Dim elementsGrid As DataGridView = Elements
    TaskExecutor.ExecuteTaskModalOrModless(Sub() Me.Insert2Model_new(elementsGrid))
  End Sub


  ''' <summary>
  ''' Inserts the selected components against the elements grid. A modeless form gets its own
  ''' transaction here. Rows are moved back unless LeaveSelectedComponents is set, the inserted
  ''' count is shown, and the transaction is committed; any exception rolls it back. The progress
  ''' display is hidden on every path except the empty-selection exit, which returns before progress
  ''' is shown.
  ''' </summary>
  Public Sub Insert2Model_new(ByRef Elements As DataGridView)


    Dim tx As Transaction = Nothing

    lbInsertedElements.Text = "0"

    Try
      Try

#Region "Unmodal window inside transaction"
        ' A modal form opens no transaction here. If the check or Start throws, tx stays Nothing
        ' and the insertion runs without a local transaction.
        _inserRules.Modless = Not _dataGridViewSelectedComponents.FindForm.Modal
        If _inserRules.Modless Then
          tx = New Transaction(_uiApp.ActiveUIDocument.Document)
          tx.Start(TransactionGroupName)
        End If
#End Region

      Catch ex As Exception

      End Try

      ' An empty selection rolls back the just-started transaction and returns before any progress
      ' is shown.
      If _selectedComponents.Rows.Count = 0 Then
        UtilitiesVB.ShowMessage("messageNoElementsSelected")
        If tx IsNot Nothing AndAlso tx.GetStatus = TransactionStatus.Started Then
          tx.RollBack()
        End If
        Exit Sub
      End If

      UtilitiesVB.ShowProgress("messgeUpdatingProject")

      '------------------------------------ Checking Additional Data Basic INSERT

      If _inserRules IsNot Nothing Then
        ' May rebind Elements to elements taken from another form stored in the AppDomain, before
        ' insertion reads it.
        CheckExternalData(Elements)
        _insertedElementSet = _inserRules.InsetElements_new(_dataGridViewSelectedComponents, Elements, _uiApp)
      End If

      Dim RowCount As Integer = _selectedComponents.Rows.Count - 1
      If LeaveSelectedComponents Then
      Else
        ' Walks backwards so moving a row out does not shift the indexes still to be visited.
        For i As Integer = RowCount To 0 Step -1
          Dim datarow As DataRow
          datarow = _selectedComponents.Rows(i)
          MyDataSet.MoveDataRow(datarow, _availableComponents)
        Next
      End If

      SetButtonsEnabled()
      ' The label is reset first, so it reads 0 when no result set exists or reading its count
      ' fails.
      lbInsertedElements.Text = "0"

      Try
        If _insertedElementSet IsNot Nothing Then
          lbInsertedElements.Text = (_insertedElementSet.Items.Count).ToString
        End If
      Catch ex As Exception

      End Try

      ' Commits only if the transaction is still Started; a modal run has tx Nothing and skips
      ' this.
      If tx IsNot Nothing AndAlso tx.GetStatus = TransactionStatus.Started Then
        tx.Commit()
      End If
    Catch ex As Exception
      If tx IsNot Nothing AndAlso tx.GetStatus = TransactionStatus.Started Then
        tx.RollBack()
      End If
    End Try

    UtilitiesVB.HideProgress()


    ' Hides the form before showing the message, so the message is not covered by it, then closes
    ' the form. The message joins the count and the label text, for example "3 " followed by the
    ' label.
    If CloseForm Then
      Try
        Try

          _dataGridViewSelectedComponents.FindForm.Hide()

        Catch ex As Exception

        End Try

        Dim message As String = lbInsertedElements.Text + " " + labelElementsInserted.Text
        MessageBoxUtilities.ShowMessage1(message, MessageBoxIcon.Asterisk, True, False)

        _dataGridViewSelectedComponents.FindForm.Close()
      Catch ex As Exception

      End Try
    End If

  End Sub


  ''' <summary>
  ''' Adds or removes parameters on a rule's set according to item.Rule, keeping values that already
  ''' exist. A Nothing item, or any exception, stops the remaining steps silently and leaves the set
  ''' as far as it got.
  ''' </summary>
  Public Shared Sub RefreshInsertRules(ByVal item As RulesConfigurationItem, ByVal familySymbolId As Integer, ByRef oParameterSet As RuleParameters.RuleParameterSet, ByVal doc As Document)
    Try

      ' "Case Is = 14" matches the same values as "Case 14"; rules 14, 15 and 21 share the
      ' location-line parameters.
      Select Case item.Rule

        '---------------------------- Location Line
        Case Is = 14, 15, 21 'ElementInserRulesType
          RefreshParameters4LocationLine(oParameterSet, doc)

        Case 20
          Dim r = oParameterSet.GetRuleParameter("Rotation")
          ' Rotation is only added when missing, with default 0, so a saved value survives.
          If r Is Nothing Then
            oParameterSet.AddRuleParameterDouble("Rotation", "Rotation", 0)
          End If

        Case 22, 23 'Distribute Along Line / Hangers (Rods) along Line

          oParameterSet.RemoveRuleParameter("DistributionBy")
          oParameterSet.RemoveRuleParameter("DistributionOn")
          oParameterSet.RemoveRuleParameter("LayoutDirection")
          oParameterSet.RemoveRuleParameter("LayoutRule")
          oParameterSet.RemoveRuleParameter("LayoutRuleValue")
          oParameterSet.RemoveRuleParameter("Group")

          Try
            Dim oFamilySymbol = CType(CollectorUtils.GetElement(doc, familySymbolId), FamilySymbol)
            Dim hostingBehavior = HostUtils.GetFamilyHostingBehavior(oFamilySymbol)

            ' Wall-hosted families also lose Offset. A family symbol Id that does not resolve
            ' throws and skips only this check.
            If hostingBehavior = FamilyHostingBehavior.Wall Then
              oParameterSet.RemoveRuleParameter("Offset")
            End If

          Catch ex As Exception

          End Try

          Dim paramPowerWattage As RuleParameters.RuleParameter
          Dim paramWidth As RuleParameters.RuleParameter
          paramPowerWattage = oParameterSet.GetRuleParameter("PowerParameter")

          ' PowerParameter is offered only when missing. Its choices are the names of the symbol's
          ' HVAC power parameters, used as both key and caption. The default is the first name in
          ' sorted order: parameters "Power B" and "Power A" default to "Power A".
          If paramPowerWattage Is Nothing Then
            Dim oElement As Element = CollectorUtils.GetElement(doc, familySymbolId)
            Dim parameters As List(Of Parameter) = Nothing
            parameters = ParameterUtils.GetElementParameters(oElement, ParameterType.HVACPower)
            If parameters IsNot Nothing AndAlso parameters.Count > 0 Then

              Dim dataTableCoefficients As DataTable = RuleParameterSet.GetKeyValuesDataTable
              For Each param As Parameter In parameters
                dataTableCoefficients.Rows.Add(param.Definition.Name, param.Definition.Name)
              Next

              dataTableCoefficients.DefaultView.Sort = "Name"

              Dim p As RuleParameters.RuleParameter
              p = oParameterSet.AddRuleParameterWithKeyValues("PowerParameter", Localization.GetString("labelPowerParameterName"), dataTableCoefficients.DefaultView(0)(0).ToString, dataTableCoefficients, True)
              p.ManualyAdded = True

            End If
          End If

          paramWidth = oParameterSet.GetRuleParameter("MinimalWidth")
          ' These adjustments run only when MinimalWidth is newly added, so a saved value is not
          ' reset. Rule 23 then forces the value to "-100", sets SEExtension to "0", and hides
          ' both.
          If paramWidth Is Nothing Then
            Dim p As RuleParameters.RuleParameter
            p = oParameterSet.AddRuleParameterDouble("MinimalWidth", Localization.GetString("labelMinimalRatio"), 0.75)
            p.ManualyAdded = True

            If item.Rule = 23 Then

              p.ValueString = "-100"
              p.Hidden = True

              Dim paramSEExtension As RuleParameters.RuleParameter
              paramSEExtension = oParameterSet.GetRuleParameter("SEExtension")
              If paramSEExtension IsNot Nothing Then
                paramSEExtension.ValueString = "0"
                paramSEExtension.Hidden = True
              End If
            End If
          End If

        ' Rules 16 to 19 leave the set unchanged.
        Case 16, 17, 18, 19 'Distribute Along Line

      End Select


    Catch ex As Exception
    End Try


  End Sub


  ''' <summary>
  ''' The doc argument is not read. "V" gives T and B, "H" gives A, R and L, and any other mode
  ''' returns an empty key/value table with Id and Name columns.
  ''' </summary>
  Friend Shared Function GetConnectionDirection(ByVal doc As Document, ByVal mode As String) As DataTable
    Dim data As DataTable = RuleParameterSet.GetKeyValuesDataTable()

    Select Case mode
      Case "V"
        data.Rows.Add("T", Localization.GetString("labelTop"))
        data.Rows.Add("B", Localization.GetString("labelBottom"))
      Case "H"
        data.Rows.Add("A", Localization.GetString("labelBoth"))
        data.Rows.Add("R", Localization.GetString("labelRight"))
        data.Rows.Add("L", Localization.GetString("labelLeft"))
    End Select
    Return data
  End Function

  ''' <summary>
  ''' Always starts with a "-1" None row, and onlyNone returns just that row. Otherwise it appends
  ''' the distinct line styles used by model lines in the document, keyed by the style's element Id
  ''' as text and sorted by name. Two model lines with the same style yield one row. Any exception
  ''' returns Nothing.
  ''' </summary>
  Private Shared Function GetLineStyles(doc As Autodesk.Revit.DB.Document,
                                        Optional ByVal onlyNone As Boolean = False) As DataTable
    Try
      '----------------------
      Dim data1 As DataTable = RuleParameterSet.GetKeyValuesDataTable()
      data1.Rows.Add(CStr(-1), TranslationUtilities.GetMessageText("globalCaptionNone"))
      If onlyNone Then
        Return data1
      End If
      '-------------------------
      Dim collector = TelveTor.ElementUtils.FilteredElementCollectorUtils.GetFilteredElementCollectorByClass(doc, GetType(CurveElement))

      Dim dic As New Dictionary(Of String, String)
      For Each elem In collector
        If TypeOf elem Is ModelLine Then
          Dim oModelLine As ModelLine = elem
          If oModelLine.LineStyle IsNot Nothing Then
            If Not (dic.ContainsKey(oModelLine.LineStyle.Id.IntegerValue.ToString)) Then
              dic.Add(oModelLine.LineStyle.Id.IntegerValue.ToString, oModelLine.LineStyle.Name)
            End If
          End If
        End If
      Next
      '---------------------------------------
      Dim data1_sort As DataTable = RuleParameterSet.GetKeyValuesDataTable()
      For Each kv As KeyValuePair(Of String, String) In dic
        data1_sort.Rows.Add(kv.Key, kv.Value)
      Next

      ' Sorting happens in a separate table so that None stays first in the result.
      data1_sort.DefaultView.Sort = "Name"

      For Each drv In data1_sort.DefaultView
        data1.Rows.Add(drv(0), drv(1))
      Next
      '-----------------------------
      Return data1
    Catch ex As Exception

    End Try
    Return Nothing
  End Function

  ''' <summary>
  ''' Returns the parent category Id of a non-view-specific style. It returns -1 for Nothing, a
  ''' style without category, a category without parent, a view-specific style, or any exception.
  ''' </summary>
  Function GetGraphicsStyleCategoryParentId(gs As GraphicsStyle) As Integer
    Try
      If gs Is Nothing Then Return -1
      If gs.GraphicsStyleCategory Is Nothing Then Return -1
      If gs.GraphicsStyleCategory.Parent Is Nothing Then Return -1
      If gs.ViewSpecific Then Return -1
      Return gs.GraphicsStyleCategory.Parent.Id.IntegerValue
    Catch ex As Exception

    End Try
    Return -1
  End Function

  Private Function GetModelLine(ByVal elem As Element) As ModelLine
    Try
      If TypeOf elem Is ModelLine Then Return CType(elem, ModelLine)
    Catch ex As Exception
    End Try
    Return Nothing
  End Function


  ''' <summary>
  ''' Replaces the elements grid's data with elements taken from a form stored in an AppDomain slot.
  ''' If the stored object is not a MODIFY2_TEST, the implicit cast throws, mForm stays Nothing, and
  ''' a FormBidData is tried instead. When neither is found, Elements is left unchanged.
  ''' </summary>
  Private Sub CheckExternalData(ByRef Elements As DataGridView)
    Dim mForm As MODIFY2_TEST = Nothing
    Try

      mForm = AppDomain.CurrentDomain.GetData(GlobalConstantsBid.InsertElementsSelectedForm_Global)

    Catch ex As Exception
    End Try

    If mForm IsNot Nothing Then
      Dim ElementsBrowser As ElementBrowserModify2 = mForm.elementBrowser
      Dim selColContainer As List(Of DataGridViewColumn) = ElementsBrowser.GetSelectedColumns
      Dim BidBrowser As BidBrowserModify2 = ElementsBrowser.GetBidBrowser
      Dim dtBid As DataTable = BidBrowser.GetDataGridView.DataSource
      Dim dtEl As DataTable = Elements.DataSource
      ' Clone copies only the schema, so the new table starts empty. Only Id and ElementObject are
      ' filled, from the ElementInfoCS object held in each source row's hidden column.
      Dim dtElTemp As DataTable = dtEl.Clone
      dtElTemp.Rows.Clear()
      dtElTemp.AcceptChanges()
      For Each row As DataRow In dtBid.Rows
        Try
          Dim tempClass As ElementInfoCS = row(GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid)
          Dim nrow As DataRow = dtElTemp.NewRow
          nrow.Item("Id") = tempClass.Element.Id.IntegerValue
          nrow.Item("ElementObject") = tempClass.Element
          dtElTemp.Rows.Add(nrow)
        Catch ex As Exception
        End Try
      Next
      dtElTemp.AcceptChanges()
      Dim f As Form = _dataGridViewSelectedComponents.FindForm
      f.SuspendLayout()
      ' The grid is detached, hidden and rebound, then added back as a direct child of the form.
      ' It stays hidden while its data is used for insertion.
      Elements.Parent = Nothing
      Elements.Visible = False
      Elements.DataSource = Nothing
      Elements.DataSource = dtElTemp
      f.Controls.Add(Elements)
      f.ResumeLayout()
    Else
      ' Same rebuild as above, for a form whose elements sit in its bidData control.
      Dim mForm1 As BIDGUI.Forms.FormBidData = Nothing
      Try
        mForm1 = AppDomain.CurrentDomain.GetData(GlobalConstantsBid.InsertElementsSelectedForm_Global)
      Catch ex As Exception
      End Try
      If mForm1 IsNot Nothing Then
        Dim ElementsBrowser As BIDGUI.UserControls.UcBidData = mForm1.bidData
        Dim selColContainer As List(Of DataGridViewColumn) = TelveTor.Utilities.DgvUtils.GetSelectedColumns(ElementsBrowser.dataGridView)
        Dim dgView As DataGridView = ElementsBrowser.dataGridView
        Dim dtBid As DataTable = dgView.DataSource
        Dim dtEl As DataTable = Elements.DataSource
        Dim dtElTemp As DataTable = dtEl.Clone
        dtElTemp.Rows.Clear()
        dtElTemp.AcceptChanges()
        For Each row As DataRow In dtBid.Rows
          Try
            Dim tempClass As ElementInfoCS = row(GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid)
            Dim nrow As DataRow = dtElTemp.NewRow
            nrow.Item("Id") = tempClass.Element.Id.IntegerValue
            nrow.Item("ElementObject") = tempClass.Element
            dtElTemp.Rows.Add(nrow)
          Catch ex As Exception
          End Try
        Next
        dtElTemp.AcceptChanges()
        Dim f As Form = _dataGridViewSelectedComponents.FindForm
        f.SuspendLayout()
        Elements.Parent = Nothing
        Elements.Visible = False
        Elements.DataSource = Nothing
        Elements.DataSource = dtElTemp
        f.Controls.Add(Elements)
        f.ResumeLayout()
      End If
    End If

  End Sub

  '---------------------------------------------------------------------------------------------------
  Friend Sub ParameterCellValueChanged(dgv As DataGridView, e As DataGridViewCellEventArgs)
    ' Reacts to edits in the parameters grid, keyed by the row's Name cell. ConnectionType "H" or
    ' "V" refills the dependent lists and "" locks them. IntersectionCategory refills the family
    ' type list. Every data-row edit then recolors the grid. Header rows (index -1) are ignored,
    ' and a Nothing Value throws and is swallowed.
    Try
      If e.RowIndex >= 0 Then
        Dim row As DataGridViewRow = dgv.Rows(e.RowIndex)
        Dim cellValue As String = row.Cells("Name").Value
        If cellValue = "ConnectionType" Then
          Dim val As String = dgv.Rows(e.RowIndex).Cells("Value").Value.ToString
          If val = "H" Then SetData(dgv, "H")
          If val = "V" Then SetData(dgv, "V")
          If val = "" Then SetDataReadOnly(dgv)
        End If

        If cellValue = "IntersectionCategory" Then
          SetDataIntersectionCategory(row)
        End If
        SetParametersFormating(dgv)
      End If
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' Locks the four dependent rows and hides their drop-down buttons. Rows whose Value cell is not
  ''' a combo cell throw on the cast and are left as they are.
  ''' </summary>
  Private Sub SetDataReadOnly(ByRef dgv As DataGridView)
    For Each row As DataGridViewRow In dgv.Rows
      Dim cellValue As String = row.Cells("Name").Value.ToString
      If cellValue = "ConnectionDirection" OrElse _
        cellValue = "Connect2Category" OrElse cellValue = "IntersectionCategory" OrElse cellValue = "IntersectionFamilyType" Then
        Try
          Dim cell As DataGridViewComboBoxCell = row.Cells("Value")
          cell.ReadOnly = True
          cell.DisplayStyle = DataGridViewComboBoxDisplayStyle.Nothing
        Catch ex As Exception
        End Try
      End If
    Next
  End Sub

  ''' <summary>
  ''' Rebinds ConnectionDirection and Connect2Category to the lists for mode, defaulting to the
  ''' first entry and then restoring the stored ValueString if it is in the list. Example: mode "H"
  ''' with stored "R" selects R, while a stored "T" from the V list falls back to A. The family type
  ''' and category rows are unlocked.
  ''' </summary>
  Private Sub SetData(ByRef dgv As DataGridView, ByVal mode As String)

    Dim dt_direction As DataTable = GetConnectionDirection(_uiApp.ActiveUIDocument.Document, mode)
    Dim dt_connect2Category As DataTable = GetConnect2CategoryData(_uiApp.ActiveUIDocument.Document, mode)

    For Each row As DataGridViewRow In dgv.Rows
      Dim cellValue As String = row.Cells("Name").Value.ToString

      If cellValue = "ConnectionDirection" Then
        Dim cell As DataGridViewComboBoxCell = CType(row.Cells("Value"), DataGridViewComboBoxCell)
        cell.ReadOnly = False
        cell.DataSource = Nothing
        cell.DataSource = dt_direction
        cell.ValueMember = "Id"
        cell.DisplayMember = "Name"
        ' The default is set before the stored value is looked up, so a missing or empty
        ' RuleParameter leaves the first entry selected.
        cell.Value = dt_direction.Rows(0)(0)
        cell.DisplayStyle = DataGridViewComboBoxDisplayStyle.DropDownButton

        Try
          Dim oParameter As RuleParameters.RuleParameter = CType(row.Cells("RuleParameter").Value, RuleParameters.RuleParameter)


          If String.IsNullOrEmpty(oParameter.ValueString) = False Then
            For Each d In dt_direction.Rows
              If d("Id").ToString = oParameter.ValueString Then
                cell.Value = d("Id")
                Exit For
              End If
            Next
          End If


        Catch ex As Exception
        End Try

      End If

      If cellValue = "Connect2Category" Then
        Dim cell As DataGridViewComboBoxCell = CType(row.Cells("Value"), DataGridViewComboBoxCell)
        cell.ReadOnly = False
        cell.DataSource = Nothing
        cell.DataSource = dt_connect2Category
        cell.ValueMember = "Id"
        cell.DisplayMember = "Name"
        cell.Value = dt_connect2Category.Rows(0)(0)
        cell.DisplayStyle = DataGridViewComboBoxDisplayStyle.DropDownButton

        Try
          Dim oParameter As RuleParameters.RuleParameter = CType(row.Cells("RuleParameter").Value, RuleParameters.RuleParameter)
          If String.IsNullOrEmpty(oParameter.ValueString) = False Then
            For Each c In dt_connect2Category.Rows
              If c("Id").ToString = oParameter.ValueString Then
                cell.Value = c("Id")
                Exit For
              End If
            Next
          End If

        Catch ex As Exception
        End Try
      End If

      If cellValue = "IntersectionFamilyType" Then
        Try
          Dim cell As DataGridViewComboBoxCell = CType(row.Cells("Value"), DataGridViewComboBoxCell)
          cell.ReadOnly = False
          cell.DisplayStyle = DataGridViewComboBoxDisplayStyle.DropDownButton
        Catch ex As Exception
        End Try
      End If

      If cellValue = "IntersectionCategory" Then
        Try
          Dim cell As DataGridViewComboBoxCell = CType(row.Cells("Value"), DataGridViewComboBoxCell)
          cell.ReadOnly = False
          cell.DisplayStyle = DataGridViewComboBoxDisplayStyle.DropDownButton
          SetDataIntersectionCategory(row)
        Catch ex As Exception
        End Try
      End If
    Next

    ' Reapplies the category's effect after the first loop. If IntersectionFamilyType comes after
    ' IntersectionCategory, the first loop unlocks it again, and this pass restores the lock or
    ' list that matches the chosen category.
    For Each row As DataGridViewRow In dgv.Rows
      Dim cellValue As String = row.Cells("Name").Value.ToString
      If cellValue = "IntersectionCategory" Then
        Try
          Dim cell As DataGridViewComboBoxCell = CType(row.Cells("Value"), DataGridViewComboBoxCell)
          cell.ReadOnly = False
          cell.DisplayStyle = DataGridViewComboBoxDisplayStyle.DropDownButton
          SetDataIntersectionCategory(row)
        Catch ex As Exception
        End Try
      End If
    Next

  End Sub

  ''' <summary>
  ''' Grays Caption and Value in rows whose Value cell is read-only, and sets them back to black
  ''' otherwise, so locks set by SetData or SetDataReadOnly are visible.
  ''' </summary>
  Friend Sub SetParametersFormating(ByVal dgv As DataGridView)
    Try
      For Each row As DataGridViewRow In dgv.Rows
        If row.Cells("Value").ReadOnly Then
          For Each cell As DataGridViewCell In row.Cells
            If cell.OwningColumn.Name = "Caption" OrElse cell.OwningColumn.Name = "Value" Then
              cell.Style.ForeColor = Color.Gray
            End If
          Next
        Else
          For Each cell As DataGridViewCell In row.Cells
            If cell.OwningColumn.Name = "Caption" OrElse cell.OwningColumn.Name = "Value" Then
              cell.Style.ForeColor = Color.Black
            End If
          Next
        End If
      Next
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' Returns None ("-1") followed by the Lines and Structural Framing categories, sorted by name.
  ''' Keys are category Ids as text, which SetDataIntersectionCategory converts back with CInt. Any
  ''' exception returns Nothing.
  ''' </summary>
  Private Shared Function GetIntersectCategories(ByVal doc As Document) As DataTable
    Try
      Dim data1 As DataTable = RuleParameterSet.GetKeyValuesDataTable()
      data1.Rows.Add(CStr(-1), TranslationUtilities.GetMessageText("globalCaptionNone"))
      '-------------------------
      Dim data1_sort As DataTable = RuleParameterSet.GetKeyValuesDataTable()
      Dim oCategory = CategoryUtils.GetCategory(doc, BuiltInCategory.OST_Lines)
      data1_sort.Rows.Add(CStr(oCategory.Id.IntegerValue), oCategory.Name)
      oCategory = CategoryUtils.GetCategory(doc, BuiltInCategory.OST_StructuralFraming)
      data1_sort.Rows.Add(CStr(oCategory.Id.IntegerValue), oCategory.Name)
      data1_sort.DefaultView.Sort = "Name"
      For Each drv In data1_sort.DefaultView
        data1.Rows.Add(drv(0), drv(1))
      Next
      '-----------------------------
      Return data1
    Catch ex As Exception
    End Try
    Return Nothing
  End Function

  ''' <summary>
  ''' Adds each of six location-line parameters only when it is missing, marking it ManualyAdded.
  ''' Every default is the first row of its list: ConnectionType "" (None), ConnectionDirection "T",
  ''' Connect2Category from the V list, IntersectionCategory "-1", and IntersectionFamilyType "-1".
  ''' The family type list holds only None until SetDataIntersectionCategory fills it for a chosen
  ''' category.
  ''' </summary>
  Private Shared Sub RefreshParameters4LocationLine(ByVal oParameterSet As RuleParameters.RuleParameterSet, ByVal doc As Document)
    Dim p1 As RuleParameters.RuleParameter = oParameterSet.GetRuleParameter("ConnectionType")
    If p1 Is Nothing Then
      Dim data As DataTable = RuleParameterSet.GetKeyValuesDataTable()
      data.Rows.Add("", TranslationUtilities.GetMessageText("globalCaptionNone"))
      data.Rows.Add("V", TranslationUtilities.GetMessageText("globalCaptionVertical"))
      data.Rows.Add("H", TranslationUtilities.GetMessageText("globalCaptionHorizontal"))
      ' The empty default matches ParameterCellValueChanged, where "" locks the dependent rows.
      p1 = oParameterSet.AddRuleParameterWithKeyValues("ConnectionType", Localization.GetString("labelConnectionType"), data.DefaultView(0)(0).ToString, data, False)
      p1.ManualyAdded = True
    End If

    Dim p2 As RuleParameters.RuleParameter = oParameterSet.GetRuleParameter("ConnectionDirection")
    If p2 Is Nothing Then
      Dim data_1 As DataTable = GetConnectionDirection(doc, "V")
      p2 = oParameterSet.AddRuleParameterWithKeyValues("ConnectionDirection", Localization.GetString("labelConnectionDirection"), _
    data_1.DefaultView(0)(0).ToString, data_1, False)
      p2.ManualyAdded = True
    End If

    Dim p3 As RuleParameters.RuleParameter = oParameterSet.GetRuleParameter("Connect2Category")

    If p3 Is Nothing Then
      Dim data_1 As DataTable = GetConnect2CategoryData(doc, "V")
      p3 = oParameterSet.AddRuleParameterWithKeyValues("Connect2Category", Localization.GetString("labelConnect2Category"),
                                                       data_1.DefaultView(0)(0).ToString, data_1, False)
      p3.ManualyAdded = True
    End If

    Dim p4 As RuleParameters.RuleParameter = oParameterSet.GetRuleParameter("IntersectionCategory")

    If p4 Is Nothing Then

      Dim data_1 As DataTable = GetIntersectCategories(doc)
      p4 = oParameterSet.AddRuleParameterWithKeyValues("IntersectionCategory", Localization.GetString("labelIntersectionCategory"),
                                                       data_1.DefaultView(0)(0).ToString, data_1, False)
      p4.ManualyAdded = True
    End If

    Dim p5 As RuleParameters.RuleParameter = oParameterSet.GetRuleParameter("IntersectionFamilyType")

    If p5 Is Nothing Then
      Dim data_1 As DataTable = GetLineStyles(doc, True)
      p5 = oParameterSet.AddRuleParameterWithKeyValues("IntersectionFamilyType", Localization.GetString("labelIntersectionFamilyType"),
                                                       data_1.DefaultView(0)(0).ToString, data_1, False)
      p5.ManualyAdded = True
    End If

    Dim p6 As RuleParameters.RuleParameter = oParameterSet.GetRuleParameter("IntersectionMaxDistance")

    If p6 Is Nothing Then

      Dim d6 As Double = 0.0

      ' Imperial documents use the literal values directly, and metric documents pass the literal
      ' through MyUnit.CovertFromAPI as a length. Any other unit system keeps 0.0.
      Select Case doc.DisplayUnitSystem
        Case DisplayUnit.IMPERIAL

          ' feet
          If GlobalConstantsIE.IsSmartHangers Then
            d6 = 10000
          Else
            d6 = 3000
          End If


        Case DisplayUnit.METRIC
          ' meters
          If GlobalConstantsIE.IsSmartHangers Then
            d6 = MyUnit.CovertFromAPI(doc, UnitType.UT_Length, 32.808399)
          Else
            d6 = MyUnit.CovertFromAPI(doc, UnitType.UT_Length, 10)
          End If
      End Select

      Dim p As RuleParameters.RuleParameter
      p = oParameterSet.AddRuleParameterDouble("IntersectionMaxDistance",
                                              Localization.GetString("labelIntersectionMaxDistance"), d6)
      p.ManualyAdded = True

    End If
  End Sub

  ''' <summary>
  ''' Drives the IntersectionFamilyType row from the chosen category. "-1" locks that row. The Lines
  ''' category lists line styles, and any other value lists family types of that category. The first
  ''' entry is the default, and an earlier choice is restored by matching the stored
  ''' ObjectDisplayName against the Name column. A missing family type row throws and is swallowed.
  ''' </summary>
  Private Sub SetDataIntersectionCategory(ByVal row As DataGridViewRow)
    Try
      Dim dgv As DataGridView = row.DataGridView
      Dim cat As String = row.Cells("Value").Value

      Dim famRow = GetRow(dgv, "IntersectionFamilyType")

      If cat = "-1" Then
        Dim cell1 As DataGridViewComboBoxCell
        famRow.Cells("Value").ReadOnly = True
        Try
          cell1 = CType(famRow.Cells("Value"), DataGridViewComboBoxCell)
          cell1.DisplayStyle = DataGridViewComboBoxDisplayStyle.Nothing
        Catch ex As Exception
        End Try
      Else
        famRow.Cells("Value").ReadOnly = False
        Dim catid As Integer = CInt(cat)
        Dim data_1 As DataTable = Nothing
        If catid = GlobalConstantsCategories.Lines Then
          data_1 = GetLineStyles(_uiApp.ActiveUIDocument.Document)
        Else
          data_1 = GetFamilyTypes(CType(catid, BuiltInCategory))
        End If

        Dim cell1 As DataGridViewComboBoxCell = CType(famRow.Cells("Value"), DataGridViewComboBoxCell)
        cell1.ReadOnly = False
        cell1.DataSource = Nothing
        cell1.DataSource = data_1
        cell1.ValueMember = "Id"
        cell1.DisplayMember = "Name"
        ' Row 0 is the "-1" None entry that both list builders put first.
        cell1.Value = data_1.Rows(0)(0)
        cell1.DisplayStyle = DataGridViewComboBoxDisplayStyle.DropDownButton

        Try
          Dim oParameter As RuleParameters.RuleParameter = CType(famRow.Cells("RuleParameter").Value, RuleParameters.RuleParameter)
          ' Matching by display name works with UpdateElementsData, which stores "Family : Type"
          ' text. For example, a stored "Beam : W10" selects the Id of the row named "Beam : W10".
          If String.IsNullOrEmpty(oParameter.ObjectDisplayName) = False Then
            For Each d In data_1.Rows
              If d("Name").ToString = oParameter.ObjectDisplayName Then
                cell1.Value = d("Id")
                Exit For
              End If
            Next
          End If

        Catch ex As Exception
        End Try

      End If

    Catch ex As Exception
    End Try

  End Sub

  ''' <summary>
  ''' Matches on the RuleParameter object's Name, not on the grid's Name cell. Rows without a
  ''' RuleParameter object are skipped, and Nothing is returned when no row matches.
  ''' </summary>
  Private Function GetRow(dgv As DataGridView, name As String) As DataGridViewRow
    Try
      For Each row As DataGridViewRow In dgv.Rows
        Try
          Dim oParameter As RuleParameters.RuleParameter = CType(row.Cells("RuleParameter").Value, RuleParameters.RuleParameter)
          If oParameter.Name = name Then
            Return row
          End If
        Catch ex As Exception
        End Try

      Next
    Catch ex As Exception
    End Try
    Return Nothing
  End Function

  ''' <summary>
  ''' Returns None ("-1") followed by the distinct element types of the category's elements, keyed
  ''' by type Id and named "Family : Type", sorted by name. Ten beams of two types give two rows
  ''' after None. Elements whose type cannot be read are skipped.
  ''' </summary>
  Private Function GetFamilyTypes(ByVal bic As BuiltInCategory) As DataTable
    Try
      '----------------------
      Dim data1 As DataTable = RuleParameterSet.GetKeyValuesDataTable()
      data1.Rows.Add(CStr(-1), TranslationUtilities.GetMessageText("globalCaptionNone"))
      '-----------------------------------
      Dim elements = CollectorUtils.GetElementsOfCategory(_uiApp.ActiveUIDocument.Document, bic)

      Dim dic As New Dictionary(Of String, String)
      For Each e In elements
        Try
          Dim elemType = ElementInfoUtils.GetObjectTypeAsElementType(e)
          If Not (dic.ContainsKey(elemType.Id.IntegerValue.ToString)) Then
            Dim elemTypeName As String = GetFamilyType(e)
            dic.Add(elemType.Id.IntegerValue.ToString, elemTypeName)
          End If
        Catch ex As Exception
        End Try
      Next

      '------------------------
      Dim data1_sort As DataTable = RuleParameterSet.GetKeyValuesDataTable()
      For Each kv As KeyValuePair(Of String, String) In dic
        data1_sort.Rows.Add(kv.Key, kv.Value)
      Next

      data1_sort.DefaultView.Sort = "Name"

      For Each drv In data1_sort.DefaultView
        data1.Rows.Add(drv(0), drv(1))
      Next
      '------------------------
      Return data1
    Catch ex As Exception
    End Try
    Return Nothing
  End Function


  Private Sub SetControls()
    ' Selecting a rule in the rules grid loads its parameters for the current component into the
    ' editor.
    AddHandler Me._dataGridViewRules.SelectionChanged, AddressOf _dataGridViewRules_SelectionChanged0

    ' Leaving the parameters grid saves the edited set through _dataGridViewParameters_Validating.
    AddHandler Me._dataGridViewParameters.Validating, AddressOf _dataGridViewParameters_Validating

    ' Value changes drive the dependent combo lists through ParameterCellValueChanged.
    AddHandler Me._ruleParametersData.dgData.CellValueChanged, AddressOf FormRuleParameters_CellValueChanged
    AddHandler _ruleParametersData.dgData.CellClick, AddressOf DgvUtils.DataGridViewComboBox_CellClick
    AddHandler Me._ruleParametersData.dgData.CurrentCellDirtyStateChanged, AddressOf DgvUtils.DataGridViewComboBox_CurrentCellDirtyStateChanged
    DgvUtils.SetComboBoxCellMembers(Me._ruleParametersData.dgData)
    AddHandler Me._ruleParametersData.dgData.CellFormatting, AddressOf FormRuleParameters_CellFormatting

    SetControls1()
  End Sub

  ''' <summary>
  ''' Builds the parameter set for the selected component's current cell, using the chosen rule's
  ''' configuration item, and loads it into the editor before calling the base handler. With no
  ''' current cell in the rules grid, the exception skips the base handler as well.
  ''' </summary>
  Private Sub _dataGridViewRules_SelectionChanged0(sender As Object, e As EventArgs)
    Try
      Dim cell As DataGridViewCell = Me._dataGridViewRules.CurrentCell
      Dim rci As RulesConfigurationItem = cell.OwningRow.Cells("RulesConfigurationItem").Value
      Dim rpc As DataGridViewCell = Me._dataGridViewSelectedComponents.CurrentCell
      If rpc IsNot Nothing Then
        Dim ci As Integer = rpc.ColumnIndex
        Dim ri As Integer = rpc.RowIndex
        Dim oParameterSet As RuleParameters.RuleParameterSet = Nothing
        Me.InitParameterSet(oParameterSet, ci, ri, rci)
        _ruleParametersData.Init(oParameterSet, Me, Nothing, True, True)
      End If
      Me._dataGridViewRules_SelectionChanged(sender, e)
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' A saved change for rci in _configurationChanges wins and is returned without
  ''' RefreshInsertRules. Otherwise the set comes from _rulesConfiguration for the given grid cell,
  ''' and RefreshInsertRules runs when additional parameters are shown. In smart hangers mode both
  ''' paths get translated captions, a hidden Elevation, the fixed rule order, a visible
  ''' IntersectionMaxDistance and the resource manager.
  ''' </summary>
  Private Sub InitParameterSet(ByRef oParameterSet As RuleParameters.RuleParameterSet, ByVal ColumnIndex As Integer, ByVal RowIndex As Integer, Optional rci As RulesConfigurationItem = Nothing)
    Dim ins_rule As Integer
    If rci IsNot Nothing Then
      oParameterSet = _configurationChanges.GetParameterSet(rci)
      If oParameterSet Is Nothing = False Then
        If GlobalConstantsIE.IsSmartHangers Then

          SetParameterSetTranslations(oParameterSet)

          oParameterSet.SetHidden("Elevation")

          oParameterSet.SetRulesOrder(GlobalConstantsIE.SmartHangersRulesOrder)

          Dim r As RuleParameters.RuleParameter = oParameterSet.GetRuleParameter("IntersectionMaxDistance")
          If Not (r Is Nothing) Then r.Hidden = False

          oParameterSet.Resource = New RuleParameters.RuleParameterSetResourceManager("test", New System.Resources.ResourceManager(GetType(My.Resources.SmartHangers)))

        End If
        Return
      End If
    End If
    oParameterSet = _rulesConfiguration.GetParameterSet(_dataGridViewSelectedComponents.Rows(RowIndex).Cells(ColumnIndex), rci)

    ' Despite its name, this holds the component's ID, which RefreshInsertRules uses as the family
    ' symbol Id.
    ins_rule = _dataGridViewSelectedComponents.Rows(RowIndex).Cells("ID").Value

    If GlobalConstantsIE.ShowAdditionalParameters Then
      RefreshInsertRules(rci, ins_rule, oParameterSet, _uiApp.ActiveUIDocument.Document)
    End If

    If GlobalConstantsIE.IsSmartHangers Then

      SetParameterSetTranslations(oParameterSet)

      oParameterSet.SetHidden("Elevation")

      oParameterSet.SetRulesOrder(GlobalConstantsIE.SmartHangersRulesOrder)

      Dim r As RuleParameters.RuleParameter = oParameterSet.GetRuleParameter("IntersectionMaxDistance")
      If Not (r Is Nothing) Then r.Hidden = False

      oParameterSet.Resource = New RuleParameters.RuleParameterSetResourceManager("test", New System.Resources.ResourceManager(GetType(My.Resources.SmartHangers)))

    End If


  End Sub

  ''' <summary>
  ''' Sets localized captions and tooltips by parameter name. The first failure stops all remaining
  ''' assignments.
  ''' </summary>
  Friend Sub SetParameterSetTranslations(ByRef oParameterSet As RuleParameters.RuleParameterSet)
    Try

      oParameterSet.SetCaption("Elevation", Localization.GetString("labelElevation"))
      oParameterSet.SetCaption("Offset", Localization.GetString("labelSideOffset"))
      oParameterSet.SetCaption("SEExtension", Localization.GetString("labelSEExtension"))
      oParameterSet.SetCaption("SEExtensionOption", Localization.GetString("labelSEExtensionOption"))
      oParameterSet.SetCaption("DistributionBy", Localization.GetString("labelDistributionBy"))
      oParameterSet.SetCaption("DistributionOn", Localization.GetString("labelDistributionOn"))
      oParameterSet.SetCaption("LayoutDirection", Localization.GetString("labelElevation"))
      oParameterSet.SetCaption("LayoutRule", Localization.GetString("labelLayoutRule"))
      oParameterSet.SetCaption("LayoutRuleValue", Localization.GetString("labelLayoutValue"))
      oParameterSet.SetCaption("Justification", Localization.GetString("labelJustification"))

      oParameterSet.SetCaption("IntersectionFamilyType", Localization.GetString("labelIntersectionFamilyType"))


      oParameterSet.SetToolTip("Offset", Localization.GetString("tpSideOffset"))
      oParameterSet.SetToolTip("SEExtension", Localization.GetString("tpStartEndExtension"))
      oParameterSet.SetToolTip("SEExtensionOption", Localization.GetString("tpInsertAtStartEnd"))
      oParameterSet.SetToolTip("LayoutRule", Localization.GetString("tpLayoutRule"))
      oParameterSet.SetToolTip("LayoutRuleValue", Localization.GetString("tpLayoutValue"))
      oParameterSet.SetToolTip("Justification", Localization.GetString("tpJustification"))

      oParameterSet.SetToolTip("ConnectionType", Localization.GetString("tpConnectionType"))
      oParameterSet.SetToolTip("ConnectionDirection", Localization.GetString("tpConnectionDirection"))
      oParameterSet.SetToolTip("Connect2Category", Localization.GetString("tpConnectToCategory"))
      oParameterSet.SetToolTip("IntersectionCategory", Localization.GetString("tpIntersectionCategory"))
      oParameterSet.SetToolTip("IntersectionFamilyType", Localization.GetString("tpIntersectionFamilyType"))
      oParameterSet.SetToolTip("IntersectionMaxDistance", Localization.GetString("tpIntersectionMaximalDistance"))

    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' A sender that is not a DataGridView throws on the cast and is ignored.
  ''' </summary>
  Friend Sub FormRuleParameters_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs)
    Try

      Dim dgv As DataGridView = CType(sender, DataGridView)

      If dgv IsNot Nothing Then
        Me.ParameterCellValueChanged(dgv, e)
      End If
    Catch ex As Exception
    End Try
  End Sub

  Friend Sub FormRuleParameters_CellFormatting(sender As Object, e As EventArgs)
  End Sub

  Private Sub _dataGridViewParameters_Validating(sender As Object, e As CancelEventArgs)
    ' Order matters here. Grid edits are pulled into the set, IntersectionFamilyType gets its
    ' display name, the set is saved against the current rule, and _configurationChanges is
    ' reloaded so later lookups read what was saved. A current cell in the rules grid is
    ' required. With no component's rule shown there is nothing to keep.
    If _ruleParametersData.ParameterSet Is Nothing Then Return
    _ruleParametersData.RefreshParameterSet()
    Dim rci As RulesConfigurationItem = _dataGridViewRules.CurrentCell.OwningRow.Cells("RulesConfigurationItem").Value
    ' Must run before Update, so that the saved set carries the display name that
    ' SetDataIntersectionCategory later matches.
    UpdateElementsData(_ruleParametersData.ParameterSet)
    _configurationChanges.Update(_ruleParametersData.ParameterSet, rci)
    _configurationChanges = RulesConfigurationChanges.Deserialize
  End Sub

  ''' <summary>
  ''' Reads the selected IntersectionFamilyType key as an element Id and stores that element's
  ''' "Family : Type" text as ObjectDisplayName. An Id that resolves to no element gives Nothing.
  ''' </summary>
  Private Sub UpdateElementsData(ByRef ParameterSet As ZenneNia.Extentions.Common.Serializations.RuleParameters.RuleParameterSet)
    Dim p As Common.Serializations.RuleParameters.RuleParameter = ParameterSet.GetRuleParameter("IntersectionFamilyType")
    If p IsNot Nothing Then
      Dim e As Element = CollectorUtils.GetElement(_uiApp.ActiveUIDocument.Document, CInt(p.ValueString))
      p.ObjectDisplayName = GetFamilyType(e)
    End If

  End Sub

  ''' <summary>
  ''' Returns text such as "Beam : W10" from the element's family and type names, or Nothing for a
  ''' Nothing element or any exception.
  ''' </summary>
  Private Function GetFamilyType(ByVal elem As Element) As String
    Try
      If elem IsNot Nothing Then
        Dim el As New ElementInfoCS(elem, True)
        Dim res As String = el.Family & " : " & el.Type
        Return res
      End If

    Catch ex As Exception
    End Try
    Return Nothing
  End Function

  ''' <summary>
  ''' A saved change for the item is returned when one exists. Otherwise row 0, column 0 of the
  ''' selected-components grid is the source, and with an empty grid the exception gives Nothing.
  ''' </summary>
  Public Function GetParameterSetFromRulesConfiguration(item As RulesConfigurationItem) As ZenneNia.Extentions.Common.Serializations.RuleParameters.RuleParameterSet
    Try
      Dim oParameterSet As RuleParameters.RuleParameterSet = Nothing
      InitParameterSet(oParameterSet, 0, 0, item)
      Return oParameterSet

    Catch ex As Exception
    End Try
    Return Nothing
  End Function

  ''' <summary>
  ''' Maps id through RulesSelection to a rule UID and returns the configuration item only when
  ''' exactly one item has that UID; none or several give Nothing.
  ''' </summary>
  Public Function GetRulesConfigurationItem(id As Integer) As ZenneNia.Extentions.InsertElements.ByCategory.RulesConfiguration.RulesConfigurationItem
    Try
      Dim item = RulesSelection.Item(id)
      Dim l As List(Of RulesConfigurationItem) = (From i As RulesConfigurationItem In _rulesConfiguration.Items Where i.RuleUID = item Select i).ToList
      If l.Count = 1 Then
        Return l.Item(0)
      End If
    Catch ex As Exception

    End Try
    Return Nothing
  End Function

  ''' <summary>
  ''' Saved per-rule parameter edits, reloaded from storage after every Update in
  ''' _dataGridViewParameters_Validating.
  ''' </summary>
  Private _configurationChanges As RulesConfigurationChanges

  ''' <summary>
  ''' Shows the configuration dialog modally, disposes it, and rebuilds _rulesConfiguration. If any
  ''' saved change fails Check against the new configuration, all selected components are moved back
  ''' and checking stops. If all checks pass, selected rows keep their current parameter sets.
  ''' </summary>
  Public Sub Configure(ByVal libraryLocation As String)
    Dim configurationModal As String = Localization.GetString("buttonConfigureRules")
    Dim ConfigureForm = New ConfigureRulesForm(_uiApp, configurationModal, libraryLocation)
    ConfigureForm.ShowDialog()
    ConfigureForm.Dispose()
    InitRulesConfiguration(libraryLocation)

    Try
      For Each item As RulesConfigurationChangesItem In _configurationChanges.Items
        If item.Check(_rulesConfiguration) = False Then
          Remove(True)
          Return
        End If
      Next
    Catch ex As Exception
    End Try

  End Sub


  ''' <summary>
  ''' Leaves every field at its default; Init must run before any other member is used.
  ''' </summary>
  Public Sub New()

    MyBase.New()

  End Sub

  ''' <summary>
  ''' Undefined until Add1 sets Configuration.
  ''' </summary>
  Friend Enum InsertType As Integer
    Undefined = 0
    Configuration = 2
  End Enum

End Class
