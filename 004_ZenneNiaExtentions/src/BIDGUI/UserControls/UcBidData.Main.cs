using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Tallenex.Gui.Controls.SearchControl.BackgroundGroupingProgress;
using Tallenex.Mui;
using TelveTor.ElementExtentions;
using TelveTor.ElementUtils;
using ZenneNia.Extentions.BIDGUI.BidDataFormInfoPersistance;
using ZenneNia.Extentions.BIDGUI.BidDataFormMultiConfiguration;
using ZenneNia.Extentions.BIDGUI.CommandsController;
using ZenneNia.Extentions.BIDGUI.ElementViewController;
using ZenneNia.Extentions.BIDGUI.Forms;
using ZenneNia.Extentions.BIDGUI.Utils;
using ZenneNia.Extentions.Common.Controls;
using ZenneNia.Extentions.Common.Controls.DataSerializations;
using ZenneNia.Extentions.Common.Controls.Modify2.Controllers.ModifyModlessFormControls;
using ZenneNia.Extentions.Common.Forms;

namespace ZenneNia.Extentions.BIDGUI.UserControls
{
    /// <summary>
    /// The BID data control: a tree that groups the shown elements by the configured fields and a
    /// grid of the rows under the selected tree node. The table of all rows (BidDataHolder.DT) is
    /// kept apart from the table the grid shows; _newOldRows pairs each shown row with its row in
    /// the table of all rows, _treeRows the tree's deepest nodes with their rows. Modeless, the
    /// control's model work is queued for the host's idle events (BidDataShowManger.EnqueueTask).
    /// </summary>
    public partial class UcBidData : UserControl
    {
        private const string ModelessTaskDomain = "ZenneNia.Extentions.BIDGUI.BidData_Modeless_Task_Executor";
        private const string ModalTaskDomain = "ZenneNia.Extentions.BIDGUI.BidData_Modal_Task_Executor";

        private bool _checkForScheduleColumns;
        private string _formCaption;

        /// <summary>The categories the elements were collected from; null when they came from the model selection.</summary>
        private HashSet<int> _extractedCategories;

        public event EventHandler OKClick;
        public event EventHandler CancelClick;

        public UcBidData()
        {
            InitializeComponent();
            _bidDataHolder = new BidDataHolder();
            _treeRows = new Dictionary<TreeNode, List<DataRow>>();
            _newOldRows = new Dictionary<DataRow, DataRow>();
            _groupFields = new List<string>();
            FilterAndSortControl = new InternalFilterAndSortControl(this);
            ModelessDomainName = ModalTaskDomain;
            // Values written into the grid by the control itself are no user edits; a user edit
            // starts with the cell's editing.
            dataGridView.CellBeginEdit += (s, e) => allowCellValueChanged = true;
            dataGridView.DataBindingComplete += (s, e) => HideObjectColumns();
        }

        public DocumentContainer DocumentHolder
        {
            get { return _docHolder; }
            set { _docHolder = value; }
        }

        public BidDataHolder BidDataHolder
        {
            get { return _bidDataHolder; }
        }

        public bool AllowMultiCategory
        {
            get { return _allowMultiCategory; }
            set { _allowMultiCategory = value; }
        }

        /// <summary>The caption of the tree's root; the project's name when not set.</summary>
        public string TreeViewRootName { get; set; }

        public Button ButtonOK
        {
            get { return buttonOK; }
        }

        public Button ButtonCancel
        {
            get { return buttonCancel; }
        }

        /// <summary>Whether the control is shown in a modeless window (its manager gives it the modeless configuration controller).</summary>
        public bool IsModeless
        {
            get { return FormMultiConfigurationController is MulticonfigurationController_Modless; }
        }

        private Document document
        {
            get { return _docHolder == null ? null : _docHolder.CurrentProjectDocument; }
        }

        #region Start

        /// <summary>
        /// The elements to show: those selected in the model, else those of the predefined
        /// categories, else those of the categories the user picks.
        /// </summary>
        public ElementsExtractResult ExtractDataFromModel()
        {
            List<Element> elements = SelectionUtils.GetElementsSelected(DocumentHolder.ActiveUiDocument);
            _extractedCategories = null;
            if (elements.Count == 0)
            {
                HashSet<int> categories = BidDataHolder.PredefinedCategories;
                if (categories == null || categories.Count == 0)
                    categories = SelectCategories();
                if (categories == null)
                    return ElementsExtractResult.Cancel;
                _extractedCategories = categories;
                elements = GetElementsOfCategories(categories);
            }
            BidDataHolder.AllElements = BidDataHolder.ConvertElementsToElementInfo(elements);
            return BidDataHolder.AllElements.Count == 0 ? ElementsExtractResult.EmptyData : ElementsExtractResult.Success;
        }

        private List<Element> GetElementsOfCategories(HashSet<int> categories)
        {
            return new FilteredElementCollector(document).WhereElementIsNotElementType().ToElements()
                .Where(e => e.Category != null && categories.Contains(e.Category.Id.IntegerValue)).ToList();
        }

        /// <summary>The model categories of the document's elements the user picks (several with CategoryMultiSelect); null when cancelled.</summary>
        private HashSet<int> SelectCategories()
        {
            DataTable table = new DataTable("Categories");
            table.Columns.Add("Name", typeof(string));
            table.Columns.Add("Id", typeof(int));
            IEnumerable<Category> categories = new FilteredElementCollector(document).WhereElementIsNotElementType().ToElements()
                .Where(e => e.Category != null && e.Category.CategoryType == CategoryType.Model).Select(e => e.Category)
                .GroupBy(c => c.Id.IntegerValue).Select(g => g.First()).OrderBy(c => c.Name);
            foreach (Category category in categories)
                table.Rows.Add(category.Name, category.Id.IntegerValue);
            using (FormShowData form = new FormShowData(table.DefaultView, Localization.GetString("buttonSelectCategories"), DataGridViewSelectionMode.FullRowSelect,
                new[] { true, false }, new[] { 300 }, new[] { Localization.GetString("globalCaptionCategory") }))
            {
                form.dataGrid.MultiSelect = CategoryMultiSelect;
                if (form.ShowDialog() != DialogResult.OK || form.dataGrid.SelectedRows.Count == 0)
                    return null;
                return new HashSet<int>(form.dataGrid.SelectedRows.Cast<DataGridViewRow>().Select(r => (int)r.Cells["Id"].Value));
            }
        }

        /// <summary>The form's caption followed by the shown categories.</summary>
        public void SetFormNameByCategories()
        {
            Form form = FindForm();
            if (form == null)
                return;
            if (_formCaption == null)
                _formCaption = form.Text;
            string categories = string.Join(", ", BidDataHolder.GetBidDataCategoryNames());
            form.Text = string.IsNullOrEmpty(categories) ? _formCaption : _formCaption + " - " + categories;
        }

        /// <summary>The grid's commands and context menu: those of the controller given, else the standard ones.</summary>
        public void InitializeCommandsManager(BidDataCommandsController commandsController)
        {
            CommandsController = commandsController ?? new BidDataCommandsController();
            CommandsController.BidData = this;
            CommandsController.InitializeCommands();
        }

        /// <summary>
        /// Reads the saved columns and grouping of the shown categories, links the grid to the model
        /// view and the saved configurations (with their formula check box when
        /// includeFormulaRecalculate; full adds the configuration controls) and builds the context
        /// menu. Modeless, the control's model work is from now on queued for the host's idle events.
        /// </summary>
        public void InitializeContentControllers(bool checkForScheduleColumns, bool includeFormulaRecalculate, bool full)
        {
            _checkForScheduleColumns = checkForScheduleColumns;
            FormContentController = new ElementInfoBidDataController(GetConfigurationCategoryName());
            FormContentController.FormDefaultParameters = BidDataHolder.FormDefaultParameters;
            FormContentController.FormDefaultGrouping = BidDataHolder.FormDefaultGrouping;
            FormContentController.LibraryLocation = LibraryLocation;
            BidDataHolder.SelectedParameters = FormContentController.LoadSelectedParameters();
            LoadGroupFields();

            if (IsModeless)
            {
                ModelessDomainName = ModelessTaskDomain;
                TaskExecutor.SetModellesTaskExecutor(BidDataShowManger.EnqueueTask, ModelessDomainName);
                ExecuteUpdater = true;
            }

            _elementViewControl = new ElementViewControl(this, GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid, DocumentHolder);
            _elementViewControl.FormDialogType = IsModeless ? FormDialogType.modless : FormDialogType.modal;
            _elementViewControl.InitializeConroller();

            if (FormMultiConfigurationController != null)
                FormMultiConfigurationController.InitController(this, full, includeFormulaRecalculate);

            if (CommandsController != null)
                CommandsController.BuildContextMenu();
        }

        /// <summary>The name the settings are kept under: the category's, or one for several categories.</summary>
        private string GetConfigurationCategoryName()
        {
            List<string> names = BidDataHolder.GetBidDataCategoryNames();
            if (names.Count == 1)
                return names[0];
            return FormMultiConfigurationController != null ? FormMultiConfigurationController._multiCategoryName : "_MultiCategoryConfig";
        }

        private void LoadGroupFields()
        {
            Common.Controls.DataSerializations.ElementFilter filter;
            ElementFilterSelected filterSelected;
            FormContentController.GetFilter(out filter, out filterSelected);
            _groupFields = filterSelected != null && filterSelected.Fields != null ? new List<string>(filterSelected.Fields) : new List<string>();
        }

        /// <summary>A "dynamic section box" check box: while checked, the active 3D view is cut to the selected rows' elements.</summary>
        public void InitializeDynamicSectionBox()
        {
            _dynamicSectionBoxCreator = new DynamicSectionBoxCreator(tableLayoutPanelDynamic);
            dataGridView.SelectionChanged += (s, e) =>
            {
                if (!_dynamicSectionBoxCreator.IsActive)
                    return;
                List<Element> elements = BidDataUtils.GetSelectedElements(dataGridView);
                TaskExecutor.ExecuteTaskModalOrModless(() => DynamicSectionBoxCreator.SetSectionBox(document.ActiveView as View3D, elements), ModelessDomainName);
            };
        }

        #endregion

        #region Tree and grid

        /// <summary>Builds the tree from the table of all rows and shows the root's rows.</summary>
        public void UpdateTree()
        {
            treeView.BeginUpdate();
            treeView.Nodes.Clear();
            treeView.EndUpdate();
            _treeRows.Clear();
            if (BidDataHolder.DT == null)
                return;
            AddNewDataRowentryToTreeView();
            TreeNode root = treeView.Nodes[0];
            if (!string.IsNullOrEmpty(TreeViewRootName))
                root.Text = TreeViewRootName;
            root.Expand();
            treeView.SelectedNode = root;
        }

        /// <summary>
        /// Shows the rows of the node and the nodes under it, then the grid filter (cleared once when
        /// asked for) and the sort.
        /// </summary>
        public void ArrangeDataWithoutGrouping(object sender, TreeViewEventArgs e)
        {
            TreeNode node = e != null && e.Node != null ? e.Node : treeView.SelectedNode;
            if (node == null || BidDataHolder.DT == null)
                return;
            allowCellValueChanged = false;
            HashSet<DataRow> nodeRows = new HashSet<DataRow>(GetNodeRows(node));
            DataTable table = BidDataHolder.DT.Clone();
            _newOldRows.Clear();
            foreach (DataRow row in BidDataHolder.DT.Rows)
            {
                if (row.RowState == DataRowState.Deleted || !nodeRows.Contains(row))
                    continue;
                table.ImportRow(row);
                _newOldRows[table.Rows[table.Rows.Count - 1]] = row;
            }
            dataGridView.DataSource = table;
            HideObjectColumns();

            FilterAndSortControl.OnTreeNodeSelected(node);
            if (FilterAndSortControl._resetRowFilterGrid)
            {
                FilterAndSortControl.RowFilterGrid = null;
                FilterAndSortControl._resetRowFilterGrid = false;
            }
            FilterAndSortControl.FilterByCells(FilterAndSortControl.RowFilterGrid);
            FilterAndSortControl.SortDataGridView(FilterAndSortControl.Sort);
            ColorCells();
            UpdateSelectedItemsLabel();
        }

        /// <summary>
        /// Only the text and number columns are shown (the element, its info and its parameters stay
        /// hidden); also after the grid makes its columns anew once it is shown.
        /// </summary>
        private void HideObjectColumns()
        {
            DataTable table = dataGridView.DataSource as DataTable;
            if (table == null)
                return;
            foreach (DataGridViewColumn column in dataGridView.Columns)
            {
                if (!table.Columns.Contains(column.DataPropertyName))
                    continue;
                Type type = table.Columns[column.DataPropertyName].DataType;
                column.Visible = type == typeof(string) || type.IsPrimitive;
            }
        }

        private IEnumerable<DataRow> GetNodeRows(TreeNode node)
        {
            List<DataRow> rows;
            if (_treeRows.TryGetValue(node, out rows))
            {
                foreach (DataRow row in rows)
                    yield return row;
            }
            foreach (TreeNode child in node.Nodes)
            {
                foreach (DataRow row in GetNodeRows(child))
                    yield return row;
            }
        }

        /// <summary>Shows how many rows the grid shows.</summary>
        public void UpdateSelectedItemsLabel()
        {
            labelSelectedItems.Text = string.Format(Localization.GetString("labelSelectedItems", "{0} items"), dataGridView.Rows.Count);
        }

        /// <summary>With colouring on, the columns that schedules can show get a coloured header.</summary>
        public void ColorCells()
        {
            if (!performColoring || !_checkForScheduleColumns || BidDataHolder.SchedulableFields == null)
                return;
            HashSet<string> names = new HashSet<string>(BidDataHolder.SchedulableFields.Select(f => f.GetName(document)));
            dataGridView.EnableHeadersVisualStyles = false;
            foreach (DataGridViewColumn column in dataGridView.Columns)
                column.HeaderCell.Style.BackColor = names.Contains(column.Name) ? Color.PaleGreen : Color.Empty;
        }

        /// <summary>Whether the saved formulas are to be recalculated when the form opens.</summary>
        public bool RecalculateAvailable()
        {
            if (FormMultiConfigurationController == null || FormMultiConfigurationController._formulasController == null)
                return false;
            var formulas = FormMultiConfigurationController._formulasController.AvailableFormulasForParameters;
            return formulas != null && formulas.automaticRecalculateOnLoad && formulas.Formulas != null && formulas.Formulas.Count > 0;
        }

        #endregion

        #region Refresh

        /// <summary>
        /// Reads the elements' rows anew: the named columns (all when null) in the table of all rows and
        /// in the grid. With rebuild (a column was added) the table is built anew; when a grouping
        /// field changed, the tree is built anew. The node, filter and sort shown are kept.
        /// </summary>
        public void RefreshDataLIGHT(List<Element> elements, List<string> parameterNames, bool rebuild)
        {
            allowCellValueChanged = false;
            List<ElementInfoCS> infos = GetInfos(elements);
            foreach (ElementInfoCS info in infos)
                info.Init(info.Element);
            if (rebuild || BidDataHolder.DT == null)
            {
                BidDataHolder.BuildTable(false);
                RefreshView();
                return;
            }

            Dictionary<DataRow, DataRow> shownRows = new Dictionary<DataRow, DataRow>();
            foreach (KeyValuePair<DataRow, DataRow> pair in _newOldRows)
                shownRows[pair.Value] = pair.Key;
            foreach (DataRow row in BidDataHolder.DT.Rows)
            {
                if (row.RowState == DataRowState.Deleted || !infos.Contains(row[GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid] as ElementInfoCS))
                    continue;
                ElementInfoCS info = (ElementInfoCS)row[GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid];
                DataRow shown;
                shownRows.TryGetValue(row, out shown);
                foreach (DataColumn column in BidDataHolder.DT.Columns)
                {
                    if (column.DataType != typeof(string) || (parameterNames != null && !parameterNames.Contains(column.ColumnName)))
                        continue;
                    string value = ElementInfoCS.GetValueString(info, column.ColumnName, null);
                    object cellValue = string.IsNullOrEmpty(value) ? (object)DBNull.Value : value;
                    row[column] = cellValue;
                    if (shown != null && shown.RowState != DataRowState.Deleted && shown.RowState != DataRowState.Detached)
                        shown[column.ColumnName] = cellValue;
                }
            }
            if (parameterNames == null || parameterNames.Any(n => _groupFields.Contains(n)))
                RefreshView();
        }

        /// <summary>Builds the tree anew and shows the node, grid filter and sort shown before.</summary>
        private void RefreshView()
        {
            FilterAndSortControl.CollectUiData();
            UpdateTree();
            FilterAndSortControl.SetUiData();
        }

        /// <summary>The shown elements' infos, each of these elements once.</summary>
        private List<ElementInfoCS> GetInfos(List<Element> elements)
        {
            if (elements == null)
                return new List<ElementInfoCS>();
            HashSet<int> ids = new HashSet<int>(elements.Where(BidDataUtils.IsValid).Select(e => e.Id.IntegerValue));
            return BidDataHolder.AllElements.Where(i => i.Element != null && ids.Contains(i.Element.Id.IntegerValue)).ToList();
        }

        /// <summary>Refreshes the named columns of the elements still in the model; elements deleted are taken out of the list.</summary>
        public void RefreshDataTable(ref List<Element> elements, List<string> parameterNames)
        {
            if (elements == null)
                return;
            elements = elements.Where(BidDataUtils.IsValid).ToList();
            if (elements.Count > 0)
                RefreshDataLIGHT(elements, parameterNames, false);
        }

        /// <summary>Reads the elements' rows anew, every column; rows of deleted elements are taken out.</summary>
        public void RefreshElementInfoCS(List<Element> elements)
        {
            if (elements != null && elements.Any(e => !BidDataUtils.IsValid(e)))
                RefreshTreeByEliminatingDestryedElementsInMainTable();
            RefreshDataLIGHT(elements, null, false);
        }

        public void RefreshDataLightByUpdatingInfoAndSavedParameters(List<Element> elements)
        {
            RefreshElementInfoCS(elements);
        }

        /// <summary>After elements were replaced: rows of deleted elements are taken out, the others read anew.</summary>
        public void CheckBidDataElementsForClean(List<Element> elements)
        {
            RefreshElementInfoCS(elements);
        }

        /// <summary>Takes the rows of elements no longer in the model out of the tables and the tree.</summary>
        public void RefreshTreeByEliminatingDestryedElementsInMainTable()
        {
            BidDataHolder.AllElements = BidDataHolder.AllElements.Where(i => BidDataUtils.IsValid(i.Element)).ToList();
            if (BidDataHolder.DT != null)
            {
                foreach (DataRow row in BidDataHolder.DT.Rows.Cast<DataRow>().Where(r => r.RowState != DataRowState.Deleted && BidDataUtils.GetElement(r) == null).ToList())
                    BidDataHolder.DT.Rows.Remove(row);
            }
            RefreshView();
        }

        /// <summary>Reads every shown element anew with the saved columns; rows of deleted elements are taken out.</summary>
        public void RefreshAllDataByUpdatingInfoAndSavedParameters()
        {
            allowCellValueChanged = false;
            List<ElementInfoCS> infos = BidDataHolder.AllElements.Where(i => BidDataUtils.IsValid(i.Element)).ToList();
            foreach (ElementInfoCS info in infos)
                info.Init(info.Element);
            BidDataHolder.AllElements = infos;
            if (FormContentController != null)
                BidDataHolder.SelectedParameters = FormContentController.LoadSelectedParameters();
            BidDataHolder.BuildTable(false);
            RefreshView();
        }

        /// <summary>Reads the model anew: the shown categories' elements (new ones too), else the shown elements.</summary>
        public void RefreshBidControllWithData()
        {
            if (_extractedCategories != null)
                BidDataHolder.AllElements = BidDataHolder.ConvertElementsToElementInfo(GetElementsOfCategories(_extractedCategories));
            RefreshAllDataByUpdatingInfoAndSavedParameters();
        }

        /// <summary>Shows the saved columns and grouping anew (after another configuration was opened or the grouping changed).</summary>
        public void RefreshConfiguration()
        {
            allowCellValueChanged = false;
            BidDataHolder.SelectedParameters = FormContentController.LoadSelectedParameters();
            LoadGroupFields();
            BidDataHolder.BuildTable(false);
            UpdateTree();
        }

        #endregion

        #region Parameters

        /// <summary>
        /// Adds the elements' parameter of that name to the shown columns unless it is one; true when
        /// the table needs a new column for it.
        /// </summary>
        public bool AddToSelectedAndAllParametersIfNotExist(string parameterName, List<Element> elements)
        {
            if (string.IsNullOrEmpty(parameterName) || elements == null || BidDataHolder.SelectedParameters.Any(p => p.Name == parameterName))
                return false;
            foreach (Element element in elements)
            {
                Parameter parameter = BidDataUtils.GetParameterByName(element, parameterName);
                if (parameter != null)
                    return AddToSelectedAndAllParametersIfNotExist(new ParameterInfo(parameter, parameter.Element.Id == element.Id));
            }
            return false;
        }

        public bool AddToSelectedAndAllParametersIfNotExist(ParameterInfo parameterInfo)
        {
            string name = ParameterInfo.GetParameterInfoName(parameterInfo);
            if (string.IsNullOrEmpty(name) || BidDataHolder.SelectedParameters.Any(p => p.Name == name))
                return false;
            BidDataHolder.SelectedParameters.Add(parameterInfo);
            if (!BidDataHolder.AllParameters.Any(p => p.Name == name))
                BidDataHolder.AllParameters.Add(parameterInfo);
            if (FormContentController != null)
                FormContentController.SaveSelectedParameters(BidDataHolder.SelectedParameters);
            return BidDataHolder.DT == null || !BidDataHolder.DT.Columns.Contains(name);
        }

        public List<Category> ExtractAvailableCategoriesFromElements(List<Element> elements)
        {
            return CategoryUtils.ExtractAvailableCategoriesFromElements(elements);
        }

        #endregion

        #region Control events

        private void buttonOK_Click(object sender, EventArgs e)
        {
            if (OKClick != null)
                OKClick(sender, e);
        }

        private void buttonCancel_Click(object sender, EventArgs e)
        {
            if (CancelClick != null)
                CancelClick(sender, e);
        }

        /// <summary>A double click on a row shows its element in the model.</summary>
        private void dataGridView_CellDoubleClick(object sender, DataGridViewCellEventArgs e)
        {
            if (e.RowIndex >= 0 && _elementViewControl != null)
                _elementViewControl.ShowElement();
        }

        /// <summary>A sort by a column header is kept as the grid's sort.</summary>
        private void dataGridView_Sorted(object sender, EventArgs e)
        {
            if (dataGridView.SortedColumn != null)
                FilterAndSortControl.Sort = new List<string> { dataGridView.SortedColumn.Name };
        }

        #endregion
    }
}
