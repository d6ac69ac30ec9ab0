/*
 * A Windows Forms control that shows Revit elements as a table in a grid and a grouping tree
 * (bidBrowser), with a row count and the dynamic section panel above them. Init loads the
 * parameter column list from the selected-parameters XML file and seeds it with defaults when
 * absent. BuildData then turns the elements into a DataTable through ElementsToDataTable, and the
 * table, the visible column names and the grouping controller go to bidBrowser. An edited cell is
 * written to the element's parameter: in its own Transaction when the host form is modeless,
 * directly under a modal host. Afterwards the stored value is read back into every table row of
 * that element. RefreshDataLIGHT refills rows in place, while RefreshDataHEAVY collects or prunes
 * the elements and rebuilds everything. Init has to run first, because it sets uiApp, _dataTable
 * and controler, which the refresh, edit and selection methods use.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Tallenex.Mui;
using TelveTor.ElementExtentions;
using TelveTor.ElementUtils;
using TelveTor.Utilities;
using ZenneNia.Extentions.Common.Controls.Modify2.Controllers;
using ZenneNia.Extentions.Common.Forms;
using ZenneNia.Extentions.Utilities;
using ZenneNia.UnitUtilities;
using Form = System.Windows.Forms.Form;
using GCBID = ZenneNia.Extentions.Common.Controls.GlobalConstantsBid;

namespace ZenneNia.Extentions.Common.Controls
{
    /// <summary>
    /// The element browser: the grid and tree of its elements (bidBrowser) with the row count and the
    /// dynamic section box above them. The parameter columns shown are kept per category in the
    /// selected-parameters file (a list of ParameterInfo), the grouping in the controller's file.
    /// A cell changed in the grid writes the element's parameter; a transaction is opened for it only
    /// when the form is modeless (a modal host holds one).
    /// </summary>
    public partial class ElementBrowserModify2
    {
        /// <summary>The dynamic section box choice, kept for the session.</summary>
        public static bool dynamicCheckboxCheckedSessionVar;

        /// <summary>
        /// The grouping controller. Init creates one for the file "grouping_" +
        /// SelectedParametersFileName only when none was assigned before, so a host that wants its
        /// own must set it before Init.
        /// </summary>
        public ElementInfoControler controler;
        /// <summary>
        /// When this controller has a _formulasController, Calculate value uses the variant that
        /// keeps formulas per configuration.
        /// </summary>
        public MultiConfigurationController2 FormMultiConfigurationController;
        /// <summary>
        /// Created once, by the first Init that runs without useModlessBem. Every later Init only
        /// calls GenerateElementSelectionFunction on it again.
        /// </summary>
        public BidBrowserElementManagerModify2 _bem;
        public string BidLibraryLocation;
        /// <summary>
        /// The XML file holding the chosen parameter columns. Init(string) replaces it only with a
        /// non-empty name, so null or "" keeps this default.
        /// </summary>
        public string SelectedParametersFileName = GCBID.File_sp_Default;
        /// <summary>
        /// Columns supplied by the host. They are added to the table but never written to an
        /// element: edits to them stay in the table rows, and CellBeginEdit does not check them
        /// against the row's editable set.
        /// </summary>
        public List<DataColumn> AdditionalSpecialColumns;

        /// <summary>
        /// Replaced by every BuildData. It stays null until the first successful build, and
        /// RefreshDataLIGHT does nothing while it is null.
        /// </summary>
        public DataTable _dataTable;
        /// <summary>
        /// Every element the table is built from. A heavy refresh replaces it with the elements of
        /// _selectedCategories, or prunes it of deleted elements.
        /// </summary>
        public List<ElementInfoCS> _allElements = new List<ElementInfoCS>();
        public List<Document> _allDocuments = new List<Document>();
        /// <summary>The elements the grid shows; empty shows all.</summary>
        public HashSet<ElementInfoCS> selectedElements = new HashSet<ElementInfoCS>();
        /// <summary>The elements of the rows selected when the grouping was last changed.</summary>
        public HashSet<ElementInfoCS> selectedElementsFromCurrentGridView;
        /// <summary>
        /// Drives RefreshDataHEAVY's collection of elements. When it is empty, a heavy refresh can
        /// only prune and reread the current elements.
        /// </summary>
        public List<Category> _selectedCategories = new List<Category>();

        /// <summary>
        /// Filled by ElementsToDataTable.BuildTable (by ref) and keyed by column name. Columns
        /// whose info has StorageType.ElementId become read-only in the grid.
        /// </summary>
        public Dictionary<string, ParameterInfo> allParameters = new Dictionary<string, ParameterInfo>();
        public Dictionary<string, ParameterInfo> commonParameters = new Dictionary<string, ParameterInfo>();
        public Dictionary<string, ParameterInfo> groupingParameters = new Dictionary<string, ParameterInfo>();
        /// <summary>
        /// Passed to BuildTable, listed first among the visible columns and then hidden once the
        /// grid is bound.
        /// </summary>
        public HashSet<string> hiddenColumns = new HashSet<string>();
        /// <summary>
        /// The names of SelectedParametersInfoList, in the same order. Every code path that changes
        /// one of the two rebuilds the other.
        /// </summary>
        public List<string> selectedParameters = new List<string>();
        public List<ParameterInfo> SelectedParametersInfoList;

        /// <summary>Whether a changed cell is written to its element.</summary>
        public bool ExecuteUpdater = true;
        /// <summary>
        /// These four flags are read only once, in the first BuildMenu, so a change after the first
        /// Init has no effect.
        /// </summary>
        public bool IncludeCopy = true;
        public bool IncludePaste = true;
        public bool IncludeCopyValue = true;
        public bool IncludeCalculateValue = true;

        /// <summary>
        /// The strip above the grid: pnDynamicSection, then the row-count label and its value, on
        /// one line (WrapContents false).
        /// </summary>
        public FlowLayoutPanel pnDynamicSection123;
        public FlowLayoutPanel pnDynamicSection;
        public Label labelNumberOfRows;
        public Label labelNumberOfRowsValue;
        public ToolStripMenuItem menuItemPaste;
        public ToolStripMenuItem miCalculateValue;

        /// <summary>Raised with the names of the chosen categories as sender.</summary>
        public event EventHandler SelectedCategoriesChanged;
        public event EventHandler AfterSelectParameters;
        public event DataGridViewCellFormattingEventHandler CellFormatting;
        public event DataGridViewCellCancelEventHandler CellBeginEdit;

        /// <summary>
        /// Makes BuildMenu insert its menu items once, even though Init may run many times.
        /// </summary>
        private bool _menuBuilt;
        /// <summary>
        /// Set while CellValueChanged writes the read-back value into the cell. The
        /// CellValueChanged raised by that write then returns at once instead of writing to the
        /// parameter again.
        /// </summary>
        private bool _writingCells;

        public ElementBrowserModify2()
        {
            // A table layout with one column and two rows: an auto-sized row for the strip and a
            // filling row for bidBrowser.
            bidBrowser = new BidBrowserModify2 { Name = "bidBrowser", Dock = DockStyle.Fill, Margin = new Padding(0) };
            labelNumberOfRows = new Label { Name = "labelNumberOfRows", Text = Localization.GetString("labelNumberOfRows", "Rows:"), AutoSize = true, TextAlign = System.Drawing.ContentAlignment.MiddleLeft };
            labelNumberOfRowsValue = new Label { Name = "labelNumberOfRowsValue", Text = "0", AutoSize = true, TextAlign = System.Drawing.ContentAlignment.MiddleLeft };
            pnDynamicSection = new FlowLayoutPanel { Name = "pnDynamicSection", AutoSize = true, AutoSizeMode = AutoSizeMode.GrowAndShrink, Margin = new Padding(0) };
            pnDynamicSection123 = new FlowLayoutPanel { Name = "pnDynamicSection123", AutoSize = true, AutoSizeMode = AutoSizeMode.GrowAndShrink, WrapContents = false };
            pnDynamicSection123.Controls.AddRange(new System.Windows.Forms.Control[] { pnDynamicSection, labelNumberOfRows, labelNumberOfRowsValue });
            TableLayoutPanel main = new TableLayoutPanel { Name = "tableLayoutPanelElementBrowser", Dock = DockStyle.Fill, ColumnCount = 1, RowCount = 2, Margin = new Padding(0) };
            main.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
            main.RowStyles.Add(new RowStyle(SizeType.AutoSize));
            main.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
            main.Controls.Add(pnDynamicSection123, 0, 0);
            main.Controls.Add(bidBrowser, 0, 1);
            Controls.Add(main);
            Size = new System.Drawing.Size(800, 400);

            bidBrowser.TreeAfterSelect += bidBrowser_TreeAfterSelect;
            bidBrowser.AfterConfigure += bidBrowser_AfterConfigure;
            bidBrowser.GridDataSourceChanged += bidBrowser_GridDataSourceChanged;
            bidBrowser.btGeneric.Click += GenericButton_Click;
            bidBrowser.btGeneric1.Click += buttonSelectCategories_Click;
            bidBrowser.buttonSelectParameters.Click += buttonSelectParameters_Click;
            // Forwards the grid's CellFormatting to this control's event, so a host can format
            // cells without reaching into bidBrowser.
            bidBrowser.dataGridView.CellFormatting += (sender, e) => { if (CellFormatting != null) CellFormatting(sender, e); };
            bidBrowser.dataGridView.CellBeginEdit += dataGridView_CellBeginEdit;
            bidBrowser.dataGridView.CellValueChanged += dataGridView_CellValueChanged;
            // A value the grid cannot convert or display raises no exception from the grid.
            bidBrowser.dataGridView.DataError += (sender, e) => e.ThrowException = false;
            // GetMethod on the runtime type returns the most derived override. Its DeclaringType
            // differs from this class only when a subclass overrides GenericButton_Click, so the
            // button shows only for such a subclass.
            bidBrowser.btGeneric.Visible = GetType().GetMethod("GenericButton_Click").DeclaringType != typeof(ElementBrowserModify2);
        }

        /// <summary>Names the selected-parameters file of the browser (the parameter columns it shows).</summary>
        public void Init(string selectedParametersFileName)
        {
            // An empty or null name keeps the current file.
            if (!string.IsNullOrEmpty(selectedParametersFileName))
                SelectedParametersFileName = selectedParametersFileName;
        }

        public bool Init(UIApplication uiApp, List<Document> allDocuments, List<ElementInfoCS> elements, HashSet<ElementInfoCS> selectedElements)
        {
            // No category ids and temp true: the categories come from those set before, else from
            // the elements.
            string selectedCategory = null;
            return Init(uiApp, allDocuments, elements, selectedElements, null, true, ref selectedCategory);
        }

        /// <summary>
        /// Shows the elements, grouped by the controller's fields. The categories are those of
        /// categoryIds, else those set before, else those of the elements; selectedCategory gets their
        /// names. False when there is no table to show.
        /// </summary>
        public virtual bool Init(UIApplication uiApp, List<Document> allDocuments, List<ElementInfoCS> elements, HashSet<ElementInfoCS> selectedElements,
            HashSet<int> categoryIds, bool temp, ref string selectedCategory, bool useModlessBem = false)
        {
            // Kept for the later refresh, selection and transaction code.
            this.uiApp = uiApp;
            // Null documents are gathered again from the active document; null elements and
            // selection become empty collections.
            _allDocuments = allDocuments ?? DocumentUtils.GetAllDocuments(uiApp.ActiveUIDocument.Document);
            _allElements = elements ?? new List<ElementInfoCS>();
            this.selectedElements = selectedElements ?? new HashSet<ElementInfoCS>();
            // Each id is cast to BuiltInCategory and looked up in the active document's
            // categories; ids that give no category are dropped.
            if (categoryIds != null && categoryIds.Count > 0)
                _selectedCategories = categoryIds.Select(id => uiApp.ActiveUIDocument.Document.Settings.Categories[(BuiltInCategory)id]).Where(c => c != null).ToList();
            else if (_selectedCategories.Count == 0)
                _selectedCategories = GetAllElementsCategories().Values.ToList();
            // For example, with Walls and Doors chosen, selectedCategory becomes "Walls, Doors".
            selectedCategory = CategoryName;
            if (controler == null)
                controler = new ElementInfoControlerModify2("grouping_" + SelectedParametersFileName, SelectedParametersFileName);
            // With no table, the menu, grid and selection manager are left untouched and the
            // caller gets false.
            if (!BuildData())
                return false;
            BuildMenu();
            bidBrowser.Init(uiApp, _dataTable, GetVisibleColumns(), controler, _allElements, _allDocuments);
            // useModlessBem only prevents creating a manager; an existing one still gets its
            // selection function rebuilt below.
            if (_bem == null && !useModlessBem)
                _bem = new BidBrowserElementManagerModify2(bidBrowser, GCBID.BidBrowserField_ZALTEZAElementHid, uiApp, pnDynamicSection);
            if (_bem != null)
                _bem.GenerateElementSelectionFunction();
            return true;
        }

        /// <summary>The names of the browser's categories, comma separated.</summary>
        public string CategoryName
        {
            // Joins the names in list order, so an empty list gives "".
            get { return string.Join(", ", _selectedCategories.Select(c => c.Name)); }
        }

        public List<Category> SelectedCategories
        {
            get { return _selectedCategories; }
        }

        public BidBrowserModify2 GetBidBrowser()
        {
            return bidBrowser;
        }

        /// <summary>Reads the selected parameters and builds the table of the elements.</summary>
        private bool BuildData()
        {
            // When the file yields no List<ParameterInfo> (the cast gives null), the defaults are
            // used and saved, so the next load finds them.
            SelectedParametersInfoList = LoadSelectedParameters();
            if (SelectedParametersInfoList == null)
            {
                SelectedParametersInfoList = DefaultColumnsInitialization(null);
                SaveSelectedParameters(SelectedParametersInfoList);
            }
            selectedParameters = SelectedParametersInfoList.Select(x => x.Name).ToList();
            // Fresh dictionaries on each build, so parameters of elements no longer shown do not
            // stay. BuildTable fills them by ref.
            allParameters = new Dictionary<string, ParameterInfo>();
            commonParameters = new Dictionary<string, ParameterInfo>();
            groupingParameters = new Dictionary<string, ParameterInfo>();
            _dataTable = new ElementsToDataTable(false).BuildTable(_allElements, hiddenColumns, ref allParameters, ref commonParameters, _allDocuments,
                true, true, ref groupingParameters);
            if (_dataTable == null)
                return false;
            // Host columns are added only after the table exists, because they are attached to it.
            AddSpecialColumns();
            // The grid's parameter data is rebuilt from the new allParameters each time.
            bidBrowser.ParameterData = new ParameterDataManager(allParameters);
            return true;
        }

        public List<ParameterInfo> LoadSelectedParameters()
        {
            return ApplicationData.DeserializeXml(typeof(List<ParameterInfo>), SelectedParametersFileName, true) as List<ParameterInfo>;
        }

        public void SaveSelectedParameters(List<ParameterInfo> parameters)
        {
            ApplicationData.SerializeXml(parameters, SelectedParametersFileName);
        }

        /// <summary>The columns shown when none were chosen yet: Mark.</summary>
        public virtual List<ParameterInfo> DefaultColumnsInitialization(List<ParameterInfo> list)
        {
            // The base ignores the list passed in and starts the columns with Mark only.
            return new List<ParameterInfo> { ParameterInfo.GetMarkParameterInfo() };
        }

        /// <summary>Adds the host's extra columns to the table.</summary>
        public void AddSpecialColumns()
        {
            if (AdditionalSpecialColumns == null || _dataTable == null)
                return;
            foreach (DataColumn column in AdditionalSpecialColumns)
            {
                // A DataColumn can belong to one table only, and adding one twice by name fails.
                // So only unattached columns whose names are not yet in the table are added.
                if (column.Table == null && !_dataTable.Columns.Contains(column.ColumnName))
                    _dataTable.Columns.Add(column);
            }
        }

        /// <summary>The columns the grid gets after the grouping fields: the hidden ones, the host's extra ones and the selected parameters.</summary>
        private List<string> GetVisibleColumns()
        {
            // The order is hidden columns, then host columns, then the chosen parameters;
            // bidBrowser receives this list after the grouping fields.
            List<string> columns = new List<string>(hiddenColumns);
            if (AdditionalSpecialColumns != null)
                columns.AddRange(AdditionalSpecialColumns.Select(c => c.ColumnName));
            columns.AddRange(selectedParameters);
            return columns;
        }

        private void BuildMenu()
        {
            if (_menuBuilt)
                return;
            _menuBuilt = true;
            // The menu items below go into the grid's own context menu, placed relative to its
            // Copy and Delete rows items.
            ToolStripItemCollection items = bidBrowser.GridContextMenu.Items;
            bidBrowser.menuItemCopy.Visible = IncludeCopy;
            menuItemPaste = new ToolStripMenuItem { Name = "menuItemPaste", Text = Localization.GetString("menuItemPaste", "Paste"), Visible = IncludePaste };
            menuItemPaste.Click += menuItemPaste_Click;
            // Paste goes right after Copy.
            items.Insert(items.IndexOf(bidBrowser.menuItemCopy) + 1, menuItemPaste);
            menuItemCopyValue = new ToolStripMenuItem { Name = "menuItemCopyValue", Text = Localization.GetString("menuItemCopyValue", "Copy value from parameter"), Visible = IncludeCopyValue };
            menuItemCopyValue.Click += menuItemCopyValue_ClickCutOpening;
            miCalculateValue = new ToolStripMenuItem { Name = "miCalculateValue", Text = Localization.GetString("menuItemCalculateValue", "Calculate value"), Visible = IncludeCalculateValue };
            miCalculateValue.Click += miCalculateValue_Click;
            // Each insert at the same index pushes the earlier ones down, so the result reads Copy
            // value, Calculate value, separator, then Delete rows.
            int index = items.IndexOf(bidBrowser.menuItemDeleteRows);
            items.Insert(index, new ToolStripSeparator());
            items.Insert(index, miCalculateValue);
            items.Insert(index, menuItemCopyValue);
        }

        /// <summary>The calculator with the formulas kept per configuration when the configuration controller keeps them, else the plain one.</summary>
        private void miCalculateValue_Click(object sender, EventArgs e)
        {
            // Without a configuration controller that keeps formulas, the plain calculator runs
            // through TaskExecutor.ExecuteTaskModalOrModless.
            if (FormMultiConfigurationController != null && FormMultiConfigurationController._formulasController != null)
                miCalculateValue_Click_WithFormulasPersistance(sender, e);
            else
                Modify2.Controllers.ModifyModlessFormControls.TaskExecutor.ExecuteTaskModalOrModless(() => miCalculateValue_Click_NEW(sender, e));
        }

        public void bidBrowser_TreeAfterSelect(object sender, EventArgs e)
        {
            // A non-empty selectedElements limits the rows to those elements; an empty one removes
            // the filter.
            if (selectedElements != null && selectedElements.Count > 0)
            {
                // The lambda captures this local, not the field, so replacing selectedElements
                // later does not change this filter.
                HashSet<ElementInfoCS> shown = selectedElements;
                // Each row's element object sits in the BidBrowserField_ZALTEZAElementHid column
                // and is matched by set membership.
                bidBrowser.FilterRows(row => shown.Contains(((DataRow)row)[GCBID.BidBrowserField_ZALTEZAElementHid] as ElementInfoCS));
            }
            else
            {
                bidBrowser.FilterRows(null);
            }
        }

        /// <summary>Keeps the elements of the selected rows, for a browser that shows only them after a new grouping.</summary>
        protected virtual void bidBrowser_AfterConfigure(object sender, EventArgs e)
        {
            selectedElementsFromCurrentGridView = GetSelectedElementInfoCSs();
        }

        /// <summary>The generic button's action; a browser that has one overrides it (the button shows only then).</summary>
        public virtual void GenericButton_Click(object sender, EventArgs e)
        {
        }

        private void bidBrowser_GridDataSourceChanged(object sender, EventArgs e)
        {
            // Runs after each new data source, because rebinding recreates the grid's columns with
            // default visibility and editability.
            foreach (DataGridViewColumn column in bidBrowser.dataGridView.Columns)
            {
                ParameterInfo info;
                // Hidden columns are hidden. ElementId columns become read-only because
                // SetCellValue has no case for that storage type.
                if (hiddenColumns.Contains(column.Name))
                    column.Visible = false;
                else if (allParameters.TryGetValue(column.Name, out info) && info.StorageType == StorageType.ElementId)
                    column.ReadOnly = true;
                // A column the browser computes is named by its resource key ("res_..."): its header shows the text.
                if (column.Name.StartsWith("res_"))
                    column.HeaderText = Localization.GetString(column.Name);
            }
            // The row count reflects the rows after the data source changed.
            SetRowsCountCallBack(bidBrowser.dataGridView.RowCount, null);
        }

        public void SetRowsCountCallBack(int rowsCount, object state)
        {
            labelNumberOfRowsValue.Text = rowsCount.ToString();
        }

        public System.Windows.Forms.Control GetControlByName(string name)
        {
            // Searches all nested controls and returns the first match, or null.
            return Controls.Find(name, true).FirstOrDefault();
        }

        #region Rows and elements

        public List<DataGridViewRow> GetSelectedRows()
        {
            return DgvUtils.GetSelectedRows(bidBrowser.dataGridView);
        }

        public List<DataGridViewRow> GetAllRows()
        {
            return bidBrowser.dataGridView.Rows.Cast<DataGridViewRow>().ToList();
        }

        /// <summary>The table row the grid row shows.</summary>
        public DataRow GetBoundRow(DataGridViewRow row)
        {
            // Gives null for a null row or one not bound to a DataRowView.
            DataRowView view = row == null ? null : row.DataBoundItem as DataRowView;
            return view == null ? null : view.Row;
        }

        public List<DataGridViewColumn> GetSelectedColumns()
        {
            return DgvUtils.GetSelectedColumns(bidBrowser.dataGridView);
        }

        public List<string> GetSelectedColumnsNames()
        {
            return DgvUtils.GetSelectedColumnsNames(bidBrowser.dataGridView);
        }

        /// <summary>A table of names (Parameter_Name) and their objects (Parameter), for a pick list.</summary>
        public DataTable PrepareDataTable(List<KeyValuePair<string, object>> items)
        {
            // A two-column table for pick lists, one row per pair, kept in the items' order.
            DataTable table = new DataTable();
            table.Columns.Add(GCBID.ColumnName_Parameter_Name, typeof(string));
            table.Columns.Add(GCBID.ColumnName_Parameter, typeof(object));
            foreach (KeyValuePair<string, object> item in items)
                table.Rows.Add(item.Key, item.Value);
            return table;
        }

        public List<ElementInfoCS> GetSelectedElementInfoCSList(bool allRowsIfNoneSelected = false)
        {
            // With nothing selected and allRowsIfNoneSelected set, every grid row is used instead.
            List<DataGridViewRow> rows = GetSelectedRows();
            if (rows.Count == 0 && allRowsIfNoneSelected)
                rows = GetAllRows();
            List<ElementInfoCS> infos = new List<ElementInfoCS>();
            foreach (DataGridViewRow row in rows)
            {
                // Rows without an element object are skipped, and an element seen before is not
                // added twice, so the first-seen order is kept.
                ElementInfoCS info = row.Cells[GCBID.BidBrowserField_ZALTEZAElementHid].Value as ElementInfoCS;
                if (info != null && !infos.Contains(info))
                    infos.Add(info);
            }
            return infos;
        }

        public HashSet<ElementInfoCS> GetSelectedElementInfoCSs()
        {
            return new HashSet<ElementInfoCS>(GetSelectedElementInfoCSList());
        }

        public List<Element> GetSelectedElements()
        {
            // Infos whose Element is null are left out.
            return GetSelectedElementInfoCSList().Where(i => i.Element != null).Select(i => i.Element).ToList();
        }

        public List<Element> GetSelectedElementsCategory(int categoryId)
        {
            // Compares the category's integer id, so elements without a category never match.
            return GetSelectedElements().Where(e => e.Category != null && e.Category.Id.IntegerValue == categoryId).ToList();
        }

        public List<Element> GetAllElementsAsElements()
        {
            return _allElements.Where(i => i.Element != null).Select(i => i.Element).ToList();
        }

        public List<Element> GetAllElementsAsElementsForCategory(int categoryId)
        {
            return GetAllElementsAsElements().Where(e => e.Category != null && e.Category.Id.IntegerValue == categoryId).ToList();
        }

        /// <summary>The categories of the browser's elements by id.</summary>
        public Dictionary<int, Category> GetAllElementsCategories()
        {
            // Keyed by category id: the first element of each category supplies the Category
            // object, and elements without a category are skipped.
            Dictionary<int, Category> categories = new Dictionary<int, Category>();
            foreach (ElementInfoCS info in _allElements)
            {
                if (info.Element != null && info.Element.Category != null && !categories.ContainsKey(info.Element.Category.Id.IntegerValue))
                    categories.Add(info.Element.Category.Id.IntegerValue, info.Element.Category);
            }
            return categories;
        }

        public List<string> GetAllElementsCategoriesNames()
        {
            // Distinct also merges different ids that share a name.
            return GetAllElementsCategories().Values.Select(c => c.Name).Distinct().ToList();
        }

        public void SetSelectedCategories(List<Document> allDocuments, HashSet<ElementId> categoryIds)
        {
            // Categories are looked up in the first document, or in the active one when none are
            // given.
            Document document = allDocuments != null && allDocuments.Count > 0 ? allDocuments[0] : uiApp.ActiveUIDocument.Document;
            // Each ElementId's integer is cast to BuiltInCategory; ids that find no category are
            // dropped.
            _selectedCategories = categoryIds.Select(id => document.Settings.Categories[(BuiltInCategory)id.IntegerValue]).Where(c => c != null).ToList();
        }

        public void SelectAllElementsInRevit()
        {
            // Only elements of the active document are selected, since the selection belongs to
            // its UIDocument.
            SelectionUtils.SelectElements(uiApp.ActiveUIDocument, GetAllElementsAsElements().Where(e => e.Document.Equals(uiApp.ActiveUIDocument.Document)).ToList(), true);
        }

        public void SelectGridViewElementsInRevit()
        {
            // Takes the grid's current rows, not _allElements, and keeps only elements of the
            // active document.
            List<Element> elements = new List<Element>();
            foreach (DataGridViewRow row in GetAllRows())
            {
                ElementInfoCS info = row.Cells[GCBID.BidBrowserField_ZALTEZAElementHid].Value as ElementInfoCS;
                if (info != null && info.Element != null && info.Element.Document.Equals(uiApp.ActiveUIDocument.Document))
                    elements.Add(info.Element);
            }
            SelectionUtils.SelectElements(uiApp.ActiveUIDocument, elements, true);
        }

        #endregion

        #region Columns and refresh

        /// <summary>Adds the parameter's column when the table lacks it, with the elements' values.</summary>
        public void AddToAllParametersIfNeeded(string parameterName, List<Element> elements)
        {
            // Does nothing when the name is empty, the column is already known, or no elements are
            // given.
            if (string.IsNullOrEmpty(parameterName) || allParameters.ContainsKey(parameterName) || elements == null)
                return;
            foreach (Element element in elements)
            {
                // The first element that has the parameter, as instance or type parameter, defines
                // the column.
                Parameter parameter = ParameterUtils.GetParameter_InstanceOrType(element, parameterName);
                if (parameter == null)
                    continue;
                // The second argument is true when the parameter belongs to the element itself,
                // and false when it belongs to its type.
                ParameterInfo info = new ParameterInfo(parameter, parameter.Element.Id.Equals(element.Id));
                allParameters[parameterName] = info;
                ElementsToDataTable.AddColumn(_dataTable, info);
                // Fills the new column for every row without rereading element info, then returns:
                // one element is enough to define it.
                RefreshDataLIGHT(parameterName, null, false, true, false);
                return;
            }
        }

        /// <summary>Shows the parameter's column and keeps it in the selected-parameters file.</summary>
        public void AddToSelectedParameters(string parameterName)
        {
            // A name already shown is ignored, so the file gets no duplicates.
            if (string.IsNullOrEmpty(parameterName) || selectedParameters.Contains(parameterName))
                return;
            ParameterInfo info;
            // A name unknown to the table still gets a String-typed ParameterInfo, so it can be
            // saved and shown.
            if (!allParameters.TryGetValue(parameterName, out info))
                info = new ParameterInfo(parameterName, StorageType.String, parameterName);
            SelectedParametersInfoList.Add(info);
            selectedParameters.Add(parameterName);
            SaveSelectedParameters(SelectedParametersInfoList);
            ShowColumns();
        }

        private void ShowColumns()
        {
            // CollectUiData before the new Init and SetUiData after it keep the tree node, grid
            // filter and sort across the rebinding.
            bidBrowser.CollectUiData();
            bidBrowser.Init(uiApp, _dataTable, GetVisibleColumns(), controler);
            bidBrowser.SetUiData();
        }

        /// <summary>
        /// Reads the parameter's values (all columns when the name is empty) of the elements (all when
        /// null) again into the table and the grid; refreshElementInfo first reads the elements' data
        /// (family, type, host...) again, updateTree regroups the tree.
        /// </summary>
        public void RefreshDataLIGHT(string parameterName, List<Element> elements, bool refreshElementInfo = true, bool keepSelection = true, bool updateTree = false)
        {
            if (_dataTable == null)
                return;
            ElementsToDataTable builder = new ElementsToDataTable(false);
            // For one parameter, that column and the row's editable-parameters column are
            // refilled. For example, "Comments" gives ["Comments",
            // ZALTEZAElementHIDParameters_ParameterName].
            List<string> columns = string.IsNullOrEmpty(parameterName)
                ? _dataTable.Columns.Cast<DataColumn>().Select(c => c.ColumnName).ToList()
                : new List<string> { parameterName, GCBID.ZALTEZAElementHIDParameters_ParameterName };
            // The element-object column is never refilled, so each row keeps the ElementInfoCS
            // that identifies it.
            columns.Remove(GCBID.BidBrowserField_ZALTEZAElementHid);
            // Element ids are compared as integers; null elements means every row.
            HashSet<int> ids = elements == null ? null : new HashSet<int>(elements.Select(e => e.Id.IntegerValue));
            foreach (DataRow row in _dataTable.Rows)
            {
                ElementInfoCS info = row[GCBID.BidBrowserField_ZALTEZAElementHid] as ElementInfoCS;
                if (info == null || info.Element == null || (ids != null && !ids.Contains(info.Id)))
                    continue;
                if (refreshElementInfo)
                    info.Init(info.Element);
                // Only names that exist as table columns are filled.
                builder.FillRow(row, info, ElementsToDataTable.GetParameters(info.Element, true), columns.Where(c => _dataTable.Columns.Contains(c)));
            }
            // Regrouping the tree rebuilds the grid and keeps its state through CollectUiData and
            // SetUiData, so the filtering and selection steps below are skipped.
            if (updateTree)
            {
                bidBrowser.CollectUiData();
                bidBrowser.UpdateTree();
                bidBrowser.SetUiData();
                return;
            }
            // The selection is read before refiltering, because the filter rebuilds the grid rows.
            List<ElementInfoCS> selected = keepSelection ? GetSelectedElementInfoCSList() : new List<ElementInfoCS>();
            // Clears the filter, then applies the selectedElements filter again.
            bidBrowser.FilterRows(null);
            bidBrowser_TreeAfterSelect(null, null);
            if (selected.Count > 0)
            {
                // Rows are selected again when they show one of the earlier elements, matched by
                // the same ElementInfoCS object.
                bidBrowser.dataGridView.ClearSelection();
                foreach (DataGridViewRow row in GetAllRows())
                {
                    if (selected.Contains(row.Cells[GCBID.BidBrowserField_ZALTEZAElementHid].Value as ElementInfoCS))
                        row.Selected = true;
                }
            }
        }

        /// <summary>
        /// Builds the table and tree again: with reloadElements from the elements of the browser's
        /// categories now in the documents (those shown stay shown), else from the elements it has,
        /// read again (deleted ones dropped); keepTreeSelection keeps the tree node, grid filter and sort.
        /// </summary>
        public void RefreshDataHEAVY(bool keepTreeSelection = false, bool reloadElements = true)
        {
            // Tree node, filter and sort are collected before anything is rebuilt.
            if (keepTreeSelection)
                bidBrowser.CollectUiData();
            if (reloadElements && _selectedCategories.Count > 0)
            {
                // New ElementInfoCS objects replace the old ones, so the shown set is carried over
                // by FullId strings rather than by object.
                HashSet<string> shown = new HashSet<string>(selectedElements.Select(i => i.FullId));
                _allElements = new List<ElementInfoCS>();
                foreach (Document document in _allDocuments)
                {
                    foreach (Category category in _selectedCategories)
                    {
                        // Each document is scanned for each chosen category, taking instances
                        // only, not element types.
                        foreach (Element element in new FilteredElementCollector(document).OfCategoryId(category.Id).WhereElementIsNotElementType().ToElements())
                            _allElements.Add(new ElementInfoCS(element, _allDocuments, true, null));
                    }
                }
                // Only new infos whose FullId was shown before stay shown.
                selectedElements = new HashSet<ElementInfoCS>(_allElements.Where(i => shown.Contains(i.FullId)));
            }
            else
            {
                // Drops infos whose element is gone: a null Element, or one its document no longer
                // returns by id.
                _allElements.RemoveAll(i => i.Element == null || i.Element.Document.GetElement(i.Element.Id) == null);
                selectedElements.RemoveWhere(i => !_allElements.Contains(i));
                // The remaining infos reread their element's data before the table is rebuilt.
                _allElements.ForEach(i => i.Init(i.Element));
            }
            // When no table can be built, the grid keeps its old data.
            if (!BuildData())
                return;
            bidBrowser.Init(uiApp, _dataTable, GetVisibleColumns(), controler, _allElements, _allDocuments);
            if (keepTreeSelection)
                bidBrowser.SetUiData();
        }

        /// <summary>Shows the saved configuration that was copied in place of the browser's files.</summary>
        public void RefreshConfiguration()
        {
            // Builds from the current elements without collecting new ones; the new column and
            // grouping files are read by BuildData and the controller.
            RefreshDataHEAVY(false, false);
        }

        #endregion

        #region Grid editing

        private void dataGridView_CellBeginEdit(object sender, DataGridViewCellCancelEventArgs e)
        {
            DataGridView grid = bidBrowser.dataGridView;
            // The table row gives the row's editable-parameter set and its element; a missing
            // column or row yields null for each.
            DataRow row = GetBoundRow(grid.Rows[e.RowIndex]);
            string column = grid.Columns[e.ColumnIndex].DataPropertyName;
            // Holds the names of the parameters the row's element allows to edit.
            HashSet<string> editable = row == null || !row.Table.Columns.Contains(GCBID.ZALTEZAElementHIDParameters_ParameterName)
                ? null : row[GCBID.ZALTEZAElementHIDParameters_ParameterName] as HashSet<string>;
            ElementInfoCS info = row == null || !row.Table.Columns.Contains(GCBID.BidBrowserField_ZALTEZAElementHid)
                ? null : row[GCBID.BidBrowserField_ZALTEZAElementHid] as ElementInfoCS;
            // A column of the host's own is the host's to allow (its CellBeginEdit).
            if ((editable == null || info == null || info.ReadOnly || !editable.Contains(column)) && !IsSpecialColumn(column))
                e.Cancel = true;
            // The host's handler runs after the decision above, so it can still cancel or allow
            // the edit.
            if (CellBeginEdit != null)
                CellBeginEdit(sender, e);
        }

        /// <summary>The cell's value; for a combo box cell whose value came back as an item's text (as under Mono), that item.</summary>
        private static object ComboBoxItem(DataGridViewCell cell)
        {
            // For example, with DisplayMember "Name" and the value "Steel", the data-source item
            // whose Name is "Steel" is returned.
            DataGridViewComboBoxCell comboBox = cell as DataGridViewComboBoxCell;
            string text = cell.Value as string;
            System.Collections.IEnumerable items = comboBox == null ? null : comboBox.DataSource as System.Collections.IEnumerable;
            if (text == null || items == null || string.IsNullOrEmpty(comboBox.DisplayMember))
                return cell.Value;
            // Reads the DisplayMember property by reflection; items without it never match.
            object item = items.Cast<object>().FirstOrDefault(i => Equals(i.GetType().GetProperty(comboBox.DisplayMember)?.GetValue(i), text));
            return item ?? cell.Value;
        }

        private bool IsSpecialColumn(string column)
        {
            // Matches host columns by exact name.
            return AdditionalSpecialColumns != null && AdditionalSpecialColumns.Any(c => c.ColumnName == column);
        }

        /// <summary>Writes a changed cell to its element's parameter and to the table; a value the parameter refuses is read back.</summary>
        private void dataGridView_CellValueChanged(object sender, DataGridViewCellEventArgs e)
        {
            // Header cells (index -1), a disabled updater and the write-back of the read value are
            // all ignored.
            if (!ExecuteUpdater || _writingCells || e.RowIndex < 0 || e.ColumnIndex < 0)
                return;
            DataGridViewRow gridRow = bidBrowser.dataGridView.Rows[e.RowIndex];
            // The bound table column name, which is the parameter name used for the lookup.
            string column = bidBrowser.dataGridView.Columns[e.ColumnIndex].DataPropertyName;
            ElementInfoCS info = gridRow.Cells[GCBID.BidBrowserField_ZALTEZAElementHid].Value as ElementInfoCS;
            if (info == null || info.Element == null)
                return;
            // The parameter is looked up on the element, then on its type.
            Parameter parameter = ParameterUtils.GetParameter_InstanceOrType(info.Element, column);
            if (parameter == null)
            {
                // A column of the host's own keeps the value in the element's row of the table.
                if (IsSpecialColumn(column))
                {
                    object cellValue = ComboBoxItem(gridRow.Cells[e.ColumnIndex]);
                    // Rows are matched to the element by reference to the same ElementInfoCS
                    // object; a null value is stored as DBNull.
                    foreach (DataRow row in _dataTable.Rows.Cast<DataRow>().Where(r => r[GCBID.BidBrowserField_ZALTEZAElementHid] == info))
                        row[column] = cellValue ?? DBNull.Value;
                }
                return;
            }
            object value = gridRow.Cells[e.ColumnIndex].Value;
            Transaction transaction = null;
            // A modeless form, or one that is not found, must manage its own transaction; when a
            // modal host holds one, no transaction is opened here. With no form found, none is
            // started.
            Form form = FindForm();
            if (form != null && !form.Modal)
            {
                // Named after the column; committed only when the parameter accepted the value,
                // otherwise rolled back.
                transaction = new Transaction(info.Element.Document, column);
                transaction.Start();
            }
            bool written = SetCellValue(parameter, value);
            if (transaction != null)
            {
                if (written)
                    transaction.Commit();
                else
                    transaction.RollBack();
            }
            // Guards the cell write below, which raises CellValueChanged again.
            _writingCells = true;
            try
            {
                // Reads the stored value back, so a value the parameter refused reverts in the
                // table and grid; null becomes DBNull.
                object newValue = ElementsToDataTable.GetValue(parameter) ?? DBNull.Value;
                foreach (DataRow row in _dataTable.Rows)
                {
                    if (row[GCBID.BidBrowserField_ZALTEZAElementHid] == info)
                        row[column] = newValue;
                }
                // The cell is written only when it differs, which avoids a needless change event.
                if (!Equals(gridRow.Cells[e.ColumnIndex].Value, newValue))
                    gridRow.Cells[e.ColumnIndex].Value = newValue;
            }
            finally
            {
                _writingCells = false;
            }
        }

        /// <summary>Sets the parameter from a cell value: doubles are in display units.</summary>
        private static bool SetCellValue(Parameter parameter, object value)
        {
            // Read-only parameters report false, so the handler rolls back and shows the stored
            // value again.
            if (parameter.IsReadOnly)
                return false;
            try
            {
                switch (parameter.StorageType)
                {
                    case StorageType.Double:
                        // An empty cell (DBNull) sets 0. The value is converted from the
                        // parameter's display unit to the API's unit through MyUnit.CovertToAPI.
                        return parameter.Set(MyUnit.CovertToAPI(Convert.ToDouble(value is DBNull ? 0.0 : value), parameter.DisplayUnitType));
                    case StorageType.Integer:
                        return parameter.Set(Convert.ToInt32(value is DBNull ? 0 : value));
                    case StorageType.String:
                        // An empty cell sets the empty string.
                        return parameter.Set(value is DBNull ? "" : Convert.ToString(value));
                }
            }
            catch (Exception)
            {
            }
            // ElementId storage, a failed conversion or an exception all report false.
            return false;
        }

        /// <summary>Pastes the clipboard's text into the selected cells, repeating a single value.</summary>
        private void menuItemPaste_Click(object sender, EventArgs e)
        {
            string text = Clipboard.GetText();
            if (string.IsNullOrEmpty(text))
                return;
            // Only the first tab-separated field of each line is used. For example,
            // "a\tb\r\nc\r\n" trims to "a\tb\r\nc" and gives ["a", "c"].
            string[] values = text.TrimEnd('\r', '\n').Split(new[] { "\r\n", "\n" }, StringSplitOptions.None).Select(l => l.Split('\t')[0]).ToArray();
            // Cells are ordered by row index; cells of the same row keep the order SelectedCells
            // gives them.
            List<DataGridViewCell> cells = bidBrowser.dataGridView.SelectedCells.Cast<DataGridViewCell>().OrderBy(c => c.RowIndex).ToList();
            for (int index = 0; index < cells.Count; index++)
            {
                DataGridViewCell cell = cells[index];
                if (cell.ReadOnly)
                    continue;
                DataGridViewCellCancelEventArgs args = new DataGridViewCellCancelEventArgs(cell.ColumnIndex, cell.RowIndex);
                // The same permission check as typing into a cell, including the host's
                // CellBeginEdit.
                dataGridView_CellBeginEdit(bidBrowser.dataGridView, args);
                if (args.Cancel)
                    continue;
                try
                {
                    // A single value fills every cell. Otherwise values go by position, and cells
                    // beyond them keep their value: 3 cells and 2 values leave the third
                    // unchanged.
                    cell.Value = values.Length == 1 ? values[0] : index < values.Length ? values[index] : cell.Value;
                }
                catch (Exception)
                {
                }
            }
        }

        #endregion

        #region Categories and parameters

        /// <summary>Lets the user choose the categories of the documents to browse, then shows their elements.</summary>
        private void buttonSelectCategories_Click(object sender, EventArgs e)
        {
            // One row per category, with a Show check, a read-only name and the id.
            DataTable table = new DataTable();
            table.Columns.Add("Show", typeof(bool));
            table.Columns.Add("Category", typeof(string)).ReadOnly = true;
            table.Columns.Add("Id", typeof(int));
            // Categories already shown start checked.
            HashSet<int> chosen = new HashSet<int>(_selectedCategories.Select(c => c.Id.IntegerValue));
            foreach (Document document in _allDocuments)
            {
                // Every non-type element of every document is scanned; the Id lookup keeps one row
                // per category.
                foreach (Element element in new FilteredElementCollector(document).WhereElementIsNotElementType().ToElements())
                {
                    Category category = element.Category;
                    if (category != null && table.Select("Id = " + category.Id.IntegerValue).Length == 0)
                        table.Rows.Add(chosen.Contains(category.Id.IntegerValue), category.Name, category.Id.IntegerValue);
                }
            }
            // The picker lists categories by name.
            table.DefaultView.Sort = "Category";
            using (FormShowData form = new FormShowData(table.DefaultView, bidBrowser.btGeneric1.Text, DataGridViewSelectionMode.CellSelect, false, new[] { true, true, false }))
            {
                if (form.ShowDialog(FindForm()) != DialogResult.OK)
                    return;
            }
            // The checked rows give the new categories.
            HashSet<ElementId> ids = new HashSet<ElementId>(table.Rows.Cast<DataRow>().Where(r => (bool)r["Show"]).Select(r => new ElementId((int)r["Id"])));
            // Unchecking everything keeps the current categories and elements.
            if (ids.Count == 0)
                return;
            SetSelectedCategories(_allDocuments, ids);
            // The shown set is emptied, so every element of the new categories is shown.
            selectedElements = new HashSet<ElementInfoCS>();
            RefreshDataHEAVY(false, true);
            if (SelectedCategoriesChanged != null)
                SelectedCategoriesChanged(CategoryName, EventArgs.Empty);
        }

        /// <summary>Lets the user choose the parameter columns; the choice is kept in the selected-parameters file.</summary>
        private void buttonSelectParameters_Click(object sender, EventArgs e)
        {
            DataTable table = new DataTable();
            table.Columns.Add("Show", typeof(bool));
            table.Columns.Add("Parameter", typeof(string)).ReadOnly = true;
            // The current choice comes first in its order, then all other known parameters
            // alphabetically; Distinct removes the repeats.
            foreach (string name in selectedParameters.Concat(allParameters.Keys.OrderBy(n => n)).Distinct())
                table.Rows.Add(selectedParameters.Contains(name), name);
            using (FormShowData form = new FormShowData(table.DefaultView, bidBrowser.buttonSelectParameters.Text, DataGridViewSelectionMode.CellSelect, false))
            {
                if (form.ShowDialog(FindForm()) != DialogResult.OK)
                    return;
            }
            List<string> names = table.Rows.Cast<DataRow>().Where(r => (bool)r["Show"]).Select(r => (string)r["Parameter"]).ToList();
            // The info comes from allParameters, else from the previous choice; a name found in
            // neither is dropped.
            SelectedParametersInfoList = names.Select(n =>
            {
                ParameterInfo info;
                return allParameters.TryGetValue(n, out info) ? info : SelectedParametersInfoList.FirstOrDefault(p => p.Name == n);
            }).Where(p => p != null).ToList();
            // The names are rebuilt from the infos that survived.
            selectedParameters = SelectedParametersInfoList.Select(p => p.Name).ToList();
            SaveSelectedParameters(SelectedParametersInfoList);
            ShowColumns();
            if (AfterSelectParameters != null)
                AfterSelectParameters(this, EventArgs.Empty);
        }

        #endregion

        /// <summary>The host's Cancel: the grid's edit in progress is dropped.</summary>
        public void ButtonCancelClicked()
        {
            // Drops a pending cell edit, so the value being typed is not committed.
            bidBrowser.dataGridView.CancelEdit();
        }

        /// <summary>Shows the tree node, grid filter and sort kept last (CollectUiData).</summary>
        public void RestoreFormState()
        {
            // Needs an earlier CollectUiData, such as the one in ShowColumns or in
            // RefreshDataHEAVY with keepTreeSelection.
            bidBrowser.SetUiData();
        }
    }
}
