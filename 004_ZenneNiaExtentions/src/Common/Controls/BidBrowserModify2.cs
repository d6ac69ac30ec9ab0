/*
 * A WinForms control that shows a table of elements as a grouping tree beside a grid. Init stores
 * the table and controller, reads the grouping fields and builds the tree, whose nodes map to
 * their rows in _treeRows. Selecting a node records its path in RowFilter, then builds a fresh
 * table of the grid's columns from the rows under it, through _displayDTController, and applies
 * the row predicate, RowFilterGrid and Sort to it. CollectUiData and SetUiData keep and restore
 * that state across a rebuild. The context menu changes RowFilterGrid or deletes elements,
 * updating _dataTable, _treeRows and Elements together.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Tallenex.Mui;
using TelveTor.ElementExtentions;
using TelveTor.ElementExtentions.StorageClasses;
using TelveTor.Utilities;
using ZenneNia.Extentions.Common.Controls.DataSerializations;
using ZenneNia.Extentions.Common.Controls.Modify2.Controllers;
using ZenneNia.Extentions.Common.Controls.Modify3.Controllers;
using ZenneNia.Extentions.Common.Controls.Modify3.Interfaces;
using ZenneNia.Extentions.Common.EventHandlers;
using Color = System.Drawing.Color;
using ElementFilter = ZenneNia.Extentions.Common.Controls.DataSerializations.ElementFilter;
using Form = System.Windows.Forms.Form;

namespace ZenneNia.Extentions.Common.Controls
{
    /// <summary>
    /// The grouping tree and grid every element browser embeds. The data table holds one row per
    /// element (its ElementInfoCS in the hidden element column); the tree groups the rows by the
    /// grouping fields the controller's saved selection names, in their order; selecting a node shows
    /// the rows under it in the grid, as a copy of the table with the grouping fields first (read-only)
    /// and the visible columns after them. The grid's row filter (by cell values) and sort are kept in
    /// RowFilterGrid and Sort, the tree node's path (field and value of each node) in RowFilter, so
    /// they can be saved and restored.
    /// </summary>
    public partial class BidBrowserModify2 : UserControl, IDislapayDataTable, IBidBrowserSort
    {
        public TableLayoutPanel tableLayoutPanel1;
        public SplitContainer splitContainer1;
        public TableLayoutPanel tableLayoutPanelGrouping;
        public Button buttonConfigureGrouping;
        public CheckBox CheckBoxInverseTreeDependence;
        public TreeView treeView;
        public DataGridView dataGridView;
        public TableLayoutPanel tableLayoutPanelButtons;
        public Button btGeneric1;
        public Button btGeneric;
        public Button buttonSelectParameters;
        public Button buttonExport2Excel;
        public Button buttonDrawTable;
        public ContextMenuStrip GridContextMenu;
        public ToolStripMenuItem menuItemCopy;
        public ToolStripMenuItem menuItemFilterBySelectedData;
        public ToolStripMenuItem menuItemRemoveFilter;
        public ToolStripMenuItem menuItemDeleteRows;

        public UIDocument _uidoc;
        public BidBrowserControler _controler;
        public DataTable _dataTable;
        /// <summary>
        /// Rows each tree node holds directly. A row sits under the deepest node of its grouping
        /// path, so the root's own list is filled only when there are no grouping fields;
        /// GetNodeRows gathers a subtree.
        /// </summary>
        public Dictionary<TreeNode, List<DataRow>> _treeRows = new Dictionary<TreeNode, List<DataRow>>();
        public List<string> GroupFields = new List<string>();
        public List<ElementInfoCS> Elements;
        public List<Document> Documents;

        /// <summary>Builds the tree instead of the grouping by fields, when set.</summary>
        public ITreeViewController treeViewController;
        /// <summary>Builds and shows the grid's table; the browser itself by default.</summary>
        public IDislapayDataTable _displayDTController;
        /// <summary>
        /// Gives the grid its column tool tips when set; left null, no tool tips are set.
        /// </summary>
        public ParameterDataManager ParameterData;
        /// <summary>
        /// Widths the user gave columns, keyed by column name; they are written on every width
        /// change and put back each time the grid gets a new table.
        /// </summary>
        public Dictionary<string, int> _columnsWidths = new Dictionary<string, int>();

        /// <summary>
        /// When true, the tree is sorted alphabetically by node text after each rebuild.
        /// </summary>
        public bool SortTreeView = true;
        /// <summary>
        /// When true, every cell is selected after a tree node's rows are shown.
        /// </summary>
        public bool SelectAllRowsAfterTreeViewSelectionChanged;
        /// <summary>The browser opens its own transactions (row deletion) when set; otherwise its host holds one.</summary>
        public bool initTransaction4Modless;

        public event EventHandler TreeAfterSelect;
        public event EventHandler AfterConfigure;
        public event EventHandler<ListOfObjectsEventArgs> SetRowFilterEvent;
        public event EventHandler GridDataSourceChanged;
        public event EventHandler AfterDeletedAllOfSelected;

        private List<string> _visibleColumns;
        /// <summary>
        /// Extra filter set by FilterRows; it is checked before RowFilterGrid for each row.
        /// </summary>
        private Predicate<object> _rowPredicate;
        private List<KeyValue> _rowFilter = new List<KeyValue>();
        private List<KeyValue> _rowFilterGrid = new List<KeyValue>();
        private List<string> _sort = new List<string>();
        /// <summary>
        /// Copy of the filters and sort kept by CollectUiData; SetUiData uses it once and clears
        /// it.
        /// </summary>
        private SortEPP _collectedUiData;

        public BidBrowserModify2()
        {
            InitializeComponent();
            _displayDTController = this;
        }

        public DataGridView DataGridView
        {
            get { return dataGridView; }
        }

        public DataTable DataTable
        {
            get { return _dataTable; }
        }

        /// <summary>The button that picks the browser's categories.</summary>
        public Button GenericButton1
        {
            get { return btGeneric1; }
        }

        public List<KeyValue> RowFilter
        {
            get { return _rowFilter; }
            // Null is stored as an empty list, so readers never meet a null filter; RowFilterGrid
            // and Sort do the same.
            set { _rowFilter = value ?? new List<KeyValue>(); }
        }

        public List<KeyValue> RowFilterGrid
        {
            get { return _rowFilterGrid; }
            set { _rowFilterGrid = value ?? new List<KeyValue>(); }
        }

        public List<string> Sort
        {
            get { return _sort; }
            set { _sort = value ?? new List<string>(); }
        }

        public void Init(UIApplication uiApp, DataTable dataTable, List<string> visibleColumns, BidBrowserControler controler,
            List<ElementInfoCS> elements = null, List<Document> documents = null)
        {
            // The active document is the one whose elements may be deleted and whose project name
            // labels the root.
            _uidoc = uiApp == null ? null : uiApp.ActiveUIDocument;
            _dataTable = dataTable;
            _visibleColumns = visibleColumns;
            _controler = controler;
            if (elements != null)
                Elements = elements;
            if (documents != null)
                Documents = documents;
            // The table must be stored before this call, because grouping fields the table lacks
            // are dropped; the tree then needs the fresh GroupFields.
            GetSelectedGroups();
            UpdateTree();
        }

        /// <summary>The grouping fields from the controller's saved selection, in their order, that the table holds.</summary>
        public List<string> GetSelectedGroups()
        {
            GroupFields = new List<string>();
            if (_controler == null)
                return GroupFields;
            ElementFilter filter;
            ElementFilterSelected filterSelected;
            _controler.GetFilter(out filter, out filterSelected);
            if (filterSelected != null && filterSelected.Fields != null)
            {
                foreach (string field in filterSelected.Fields)
                {
                    // Duplicates are skipped. With no table yet every field is kept, since none
                    // can be checked.
                    if (!GroupFields.Contains(field) && (_dataTable == null || _dataTable.Columns.Contains(field)))
                        GroupFields.Add(field);
                }
            }
            return GroupFields;
        }

        /// <summary>Rebuilds the tree (by the tree controller when one is set) and selects its root.</summary>
        public void UpdateTree()
        {
            if (treeViewController != null)
            {
                treeViewController.UpdateTree(GroupFields);
                return;
            }
            // The row map is cleared with the nodes, so no old node keeps its rows.
            _treeRows.Clear();
            treeView.BeginUpdate();
            treeView.Nodes.Clear();
            string rootText = _uidoc != null && _uidoc.Document.ProjectInformation != null && !string.IsNullOrEmpty(_uidoc.Document.ProjectInformation.Name)
                ? _uidoc.Document.ProjectInformation.Name
                : Localization.GetString("globalCaptionDocument", "Document");
            TreeNode root = treeView.Nodes.Add(rootText);
            _treeRows.Add(root, new List<DataRow>());
            if (_dataTable != null)
            {
                foreach (DataRow row in _dataTable.Rows)
                {
                    TreeNode parent = root;
                    // Each row walks down one level per grouping field, making a node the first
                    // time a value appears, and is stored at the last node. Two fields, say with
                    // values "A" then "1", put the row under root, A, 1.
                    foreach (string field in GroupFields)
                        parent = GetChildNode(parent, field, row[field]);
                    _treeRows[parent].Add(row);
                }
            }
            if (SortTreeView)
                treeView.Sort();
            root.Expand();
            treeView.EndUpdate();
            // Clearing the selection first makes the next line a real change, so AfterSelect fires
            // and the grid shows the new root's rows.
            treeView.SelectedNode = null;
            treeView.SelectedNode = root;
        }

        private TreeNode GetChildNode(TreeNode parent, string field, object value)
        {
            // DBNull becomes null so empty cells share one node and the tag holds null, not
            // DBNull.
            if (value is DBNull)
                value = null;
            foreach (TreeNode child in parent.Nodes)
            {
                BidBrowserTreeViewTag childTag = child.Tag as BidBrowserTreeViewTag;
                // Only the value is compared: all children of one parent come from the same
                // grouping field, so the value alone tells them apart.
                if (childTag != null && Equals(childTag.FieldValue, value))
                    return child;
            }
            // Null and empty text share the caption; a null value and an empty string still get
            // separate nodes, as Equals tells them apart.
            string caption = value == null || string.IsNullOrEmpty(value.ToString())
                ? Localization.GetString("globalCaptionEmptyPlus", "<empty>")
                : value.ToString();
            TreeNode node = parent.Nodes.Add(caption);
            node.Tag = new BidBrowserTreeViewTag(field, value, caption);
            _treeRows.Add(node, new List<DataRow>());
            return node;
        }

        public void treeView_AfterSelect(object sender, TreeViewEventArgs e)
        {
            // A null argument lets callers replay the selection of the currently selected node.
            TreeNode node = e == null ? treeView.SelectedNode : e.Node;
            if (node == null)
                return;
            // RowFilter is set before SetRowFilterEvent is raised, so handlers read the path of
            // the new node.
            RowFilter = GetNodePath(node);
            if (SetRowFilterEvent != null)
                SetRowFilterEvent(this, new ListOfObjectsEventArgs(new List<object> { node }));
            ShowNodeRows(node);
            if (TreeAfterSelect != null)
                TreeAfterSelect(this, e ?? EventArgs.Empty);
        }

        private static List<KeyValue> GetNodePath(TreeNode node)
        {
            List<KeyValue> path = new List<KeyValue>();
            // The root is left out, and each step is inserted at the front, so the list runs from
            // the top group to the node. A node two levels down gives two pairs, the upper group's
            // field and value first.
            for (; node != null && node.Parent != null; node = node.Parent)
            {
                BidBrowserTreeViewTag tag = node.Tag as BidBrowserTreeViewTag;
                if (tag != null)
                    path.Insert(0, new KeyValue(tag.FieldName, tag.FieldValue == null ? null : tag.FieldValue.ToString()));
            }
            return path;
        }

        private void ShowNodeRows(TreeNode node)
        {
            // The grid always gets a new table; filling, showing and sorting must follow in this
            // order because ApplySort works on the table already bound to the grid.
            DataTable table = GetTmpTable();
            ViewGridRows(table, node);
            ShowTmpTable(table);
            ApplySort();
            if (SelectAllRowsAfterTreeViewSelectionChanged)
                dataGridView.SelectAll();
        }

        /// <summary>Shows only the rows the predicate accepts (it gets each DataRow); null shows them all.</summary>
        public void FilterRows(Predicate<object> predicate)
        {
            _rowPredicate = predicate;
            // With no node selected the predicate is only stored and takes effect on the next
            // selection.
            if (treeView.SelectedNode != null)
                ShowNodeRows(treeView.SelectedNode);
        }

        /// <summary>An empty table of the grid's columns.</summary>
        public DataTable GetTmpTable()
        {
            return _displayDTController.GetTmpTable(_dataTable, GroupFields, _visibleColumns);
        }

        /// <summary>
        /// Grouping fields come first and are read-only, then the visible columns, or every column
        /// of the source when the list is null. A name already added is skipped, so a grouping
        /// field that is also visible shows once, among the leading columns.
        /// </summary>
        public DataTable GetTmpTable(DataTable dataTable, List<string> groupFields, List<string> visibleColumns)
        {
            DataTable table = new DataTable();
            if (dataTable == null)
                return table;
            foreach (string field in groupFields)
            {
                if (dataTable.Columns.Contains(field) && !table.Columns.Contains(field))
                    table.Columns.Add(field, dataTable.Columns[field].DataType).ReadOnly = true;
            }
            IEnumerable<string> columns = visibleColumns ?? dataTable.Columns.Cast<DataColumn>().Select(c => c.ColumnName);
            foreach (string column in columns)
            {
                if (dataTable.Columns.Contains(column) && !table.Columns.Contains(column))
                    table.Columns.Add(column, dataTable.Columns[column].DataType);
            }
            return table;
        }

        /// <summary>Fills the table with the rows under the node that the row predicate and RowFilterGrid let through.</summary>
        public void ViewGridRows(DataTable table, TreeNode node)
        {
            // Load mode holds back index and constraint work while rows are added.
            table.BeginLoadData();
            foreach (DataRow row in GetNodeRows(node))
            {
                if (_rowPredicate != null && !_rowPredicate(row))
                    continue;
                // A row passes only when it matches every grid filter; the match is by cell text,
                // null and DBNull counting as empty. A filter on a column the source table lacks
                // is ignored. Example: filter ("Level", "L1") drops a row whose Level cell reads
                // "L2".
                if (!RowFilterGrid.All(filter => !row.Table.Columns.Contains(filter.Key) || CellText(row[filter.Key]) == (filter.Value ?? "")))
                    continue;
                DataRow newRow = table.NewRow();
                foreach (DataColumn column in table.Columns)
                    newRow[column.ColumnName] = row[column.ColumnName];
                table.Rows.Add(newRow);
            }
            table.EndLoadData();
            // Accepting changes marks the copied rows as unchanged, so the table starts with no
            // pending edits.
            table.AcceptChanges();
        }

        private static string CellText(object value)
        {
            return value == null || value is DBNull ? "" : value.ToString();
        }

        /// <summary>The rows of the node and of every node under it, each once (a tree controller may list a row under a node and its child).</summary>
        public List<DataRow> GetNodeRows(TreeNode node)
        {
            List<DataRow> rows = new List<DataRow>();
            List<DataRow> own;
            // Nodes made by a tree controller may have no entry here; they add no rows of their
            // own.
            if (_treeRows.TryGetValue(node, out own))
                rows.AddRange(own);
            foreach (TreeNode child in node.Nodes)
                rows.AddRange(GetNodeRows(child));
            // Distinct drops a row met twice, keeping the first occurrence's order.
            return rows.Distinct().ToList();
        }

        public void ShowTmpTable(DataTable table)
        {
            // Calls go through the display controller, so a host can restyle the grid; by default
            // it is this control's own overload below.
            _displayDTController.ShowTmpTable(table, true, dataGridView, GroupFields, _dataTable, ParameterData, GridDataSourceChanged, _columnsWidths);
        }

        public void ShowTmpTable(DataTable t, bool RefreshDataNeeded, DataGridView dataGridView, List<string> _groupFields,
            DataTable _dataTable, ParameterDataManager ParameterData, EventHandler DataSourceChanged, Dictionary<string, int> _columnsWidths)
        {
            dataGridView.DataSource = t;
            if (ParameterData != null)
                ParameterData.SetToolTips(ref dataGridView);
            foreach (string field in _groupFields)
            {
                if (dataGridView.Columns.Contains(field))
                    dataGridView.Columns[field].DefaultCellStyle.BackColor = Color.FromArgb(255, 255, 255, 128);
            }
            // Iterating over a copy is needed: setting Width raises ColumnWidthChanged, whose
            // handler writes to this dictionary.
            foreach (KeyValuePair<string, int> width in _columnsWidths.ToList())
            {
                if (dataGridView.Columns.Contains(width.Key))
                    dataGridView.Columns[width.Key].Width = width.Value;
            }
            // The grid is passed as the sender, not this control.
            if (DataSourceChanged != null)
                DataSourceChanged(dataGridView, EventArgs.Empty);
        }

        /// <summary>Keeps the current RowFilter, RowFilterGrid and Sort, for SetUiData to put back.</summary>
        public void CollectUiData()
        {
            // New lists are made, so later changes to the live filters do not alter what is kept.
            _collectedUiData = new SortEPP
            {
                RowFilter = new List<KeyValue>(RowFilter),
                RowFilterGrid = new List<KeyValue>(RowFilterGrid),
                Sort = new List<string>(Sort)
            };
        }

        /// <summary>Selects the tree node the kept RowFilter leads to and applies the kept grid filter and sort.</summary>
        public void SetUiData()
        {
            if (_collectedUiData == null || treeView.Nodes.Count == 0)
                return;
            SortEPP data = _collectedUiData;
            // Clearing it first means a second call with no new CollectUiData does nothing.
            _collectedUiData = null;
            TreeNode node = treeView.Nodes[0];
            // Walks down from the root taking, at each level, the first child whose field and
            // value text match any kept step; it stops where no child matches. A kept path whose
            // group no longer exists thus selects its deepest surviving ancestor.
            while (true)
            {
                TreeNode child = node.Nodes.Cast<TreeNode>().FirstOrDefault(n =>
                {
                    BidBrowserTreeViewTag tag = n.Tag as BidBrowserTreeViewTag;
                    return tag != null && data.RowFilter.Any(step => step != null && tag.FieldName == step.Key && CellText(tag.FieldValue) == (step.Value ?? ""));
                });
                if (child == null)
                    break;
                node = child;
            }
            // The grid filter is restored before the node is selected, because selecting rebuilds
            // the grid with it.
            RowFilterGrid = data.RowFilterGrid;
            // Clearing first forces AfterSelect even when the target node is already selected.
            treeView.SelectedNode = null;
            treeView.SelectedNode = node;
            // The sort is set after the selection, which resets the grid's table, and then applied
            // to that table.
            Sort = data.Sort;
            ApplySort();
        }

        private void ApplySort()
        {
            DataTable table = dataGridView.DataSource as DataTable;
            if (table == null)
                return;
            // Each entry looks like "[Name] ASC"; the column is the part before the first space
            // with its brackets trimmed. Entries naming columns the current table lacks are
            // dropped, so a sort saved for one grouping survives a grid without those columns.
            string sort = string.Join(", ", Sort.Where(s => table.Columns.Contains(s.Split(' ')[0].Trim('[', ']'))));
            try
            {
                // When the view rejects the string, the exception is caught here and the grid
                // stays as it was.
                table.DefaultView.Sort = sort;
            }
            catch (Exception)
            {
            }
        }

        private void dataGridView_Sorted(object sender, EventArgs e)
        {
            if (dataGridView.SortedColumn == null)
                return;
            // Only the last sorted column is kept, in bracketed form, so ApplySort can rebuild the
            // view's sort after a reload.
            Sort = new List<string> { "[" + dataGridView.SortedColumn.DataPropertyName + "]" + (dataGridView.SortOrder == SortOrder.Descending ? " DESC" : " ASC") };
        }

        private void dataGridView_ColumnWidthChanged(object sender, DataGridViewColumnEventArgs e)
        {
            // Keyed by column name, which matches the keys ShowTmpTable looks up.
            _columnsWidths[e.Column.Name] = e.Column.Width;
        }

        private void buttonConfigureGrouping_Click(object sender, EventArgs e)
        {
            if (_controler == null)
                return;
            ElementFilter filter;
            ElementFilterSelected filterSelected;
            _controler.GetFilter(out filter, out filterSelected);
            // Without a full field list there is nothing to configure.
            if (filter == null)
                return;
            using (FormConfgirueFilterModify2 form = new FormConfgirueFilterModify2(filter, filterSelected, buttonConfigureGrouping.Text))
            {
                if (form.ShowDialog(FindForm()) != DialogResult.OK)
                    return;
            }
            // Grouping fields are read again only after OK; AfterConfigure is raised before the
            // tree is rebuilt with them.
            GetSelectedGroups();
            if (AfterConfigure != null)
                AfterConfigure(this, EventArgs.Empty);
            UpdateTree();
        }

        /// <summary>Asks the table's rows to carry the grouping fields chosen last (the grid fills them; here nothing is missing).</summary>
        public void FillMoreElementInfoIfNeeded(object sender, EventArgs e)
        {
            GetSelectedGroups();
        }

        public void SelectFirstCellOfGrid()
        {
            // The first visible column is used, so hidden columns never receive the current cell.
            foreach (DataGridViewColumn column in dataGridView.Columns)
            {
                if (column.Visible && dataGridView.Rows.Count > 0)
                {
                    dataGridView.CurrentCell = dataGridView.Rows[0].Cells[column.Index];
                    return;
                }
            }
        }

        private void menuItemCopy_Click(object sender, EventArgs e)
        {
            // Content is null when no cells are selected, and the clipboard is then left alone.
            DataObject content = dataGridView.GetClipboardContent();
            if (content != null)
                Clipboard.SetDataObject(content);
        }

        /// <summary>Shows only the rows whose cells hold the values of the selected cells.</summary>
        private void menuItemFilterBySelectedData_Click(object sender, EventArgs e)
        {
            List<KeyValue> filter = new List<KeyValue>(RowFilterGrid);
            foreach (DataGridViewCell cell in dataGridView.SelectedCells)
            {
                string column = cell.OwningColumn.DataPropertyName;
                // One filter per column: with two cells selected in one column, the later cell's
                // value replaces the earlier. Example: selecting "L1" and "L2" under Level keeps
                // only whichever the grid lists last.
                filter.RemoveAll(f => f.Key == column);
                // Stored as text so ViewGridRows can compare it with CellText of each row.
                filter.Add(new KeyValue(column, CellText(cell.Value)));
            }
            RowFilterGrid = filter;
            if (treeView.SelectedNode != null)
                ShowNodeRows(treeView.SelectedNode);
        }

        private void menuItemRemoveFilter_Click(object sender, EventArgs e)
        {
            RowFilterGrid = new List<KeyValue>();
            if (treeView.SelectedNode != null)
                ShowNodeRows(treeView.SelectedNode);
        }

        /// <summary>Deletes the elements of the selected rows that belong to the active document and may be edited.</summary>
        private void menuItemDeleteRows_Click(object sender, EventArgs e)
        {
            if (_uidoc == null)
                return;
            Document document = _uidoc.Document;
            List<ElementId> ids = new List<ElementId>();
            foreach (DataGridViewRow row in DgvUtils.GetSelectedRows(dataGridView))
            {
                // The element is read from the hidden element column, which must be among the
                // grid's columns.
                ElementInfoCS info = row.Cells[GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid].Value as ElementInfoCS;
                // Elements of linked or other documents and read-only ones are skipped, as only
                // the active document is changed.
                if (info != null && info.Element != null && !info.ReadOnly && info.Element.Document.Equals(document))
                    ids.Add(info.Element.Id);
            }
            if (ids.Count == 0)
                return;
            Transaction transaction = null;
            // Without the flag the caller must already hold an open transaction, since
            // document.Delete needs one.
            if (initTransaction4Modless)
            {
                transaction = new Transaction(document, menuItemDeleteRows.Text);
                transaction.Start();
            }
            foreach (ElementId id in ids)
                document.Delete(id);
            if (transaction != null)
                transaction.Commit();
            // Ids are turned into integers to match ElementInfoCS.Id.
            HashSet<int> deleted = new HashSet<int>(ids.Select(id => id.IntegerValue));
            // A copy of the rows is iterated because rows are removed from the table during the
            // loop.
            foreach (DataRow row in _dataTable.Rows.Cast<DataRow>().ToList())
            {
                ElementInfoCS info = row[GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid] as ElementInfoCS;
                if (info != null && info.Element != null && info.Element.Document.Equals(document) && deleted.Contains(info.Id))
                {
                    // Removing the row from every node's list keeps _treeRows from handing the
                    // deleted row to the grid again.
                    foreach (List<DataRow> rows in _treeRows.Values)
                        rows.Remove(row);
                    _dataTable.Rows.Remove(row);
                }
            }
            if (Elements != null)
                Elements.RemoveAll(info => info.Element != null && info.Element.Document.Equals(document) && deleted.Contains(info.Id));
            // The tree keeps its nodes, even empty ones; only the grid is rebuilt.
            if (treeView.SelectedNode != null)
                ShowNodeRows(treeView.SelectedNode);
            if (AfterDeletedAllOfSelected != null)
                AfterDeletedAllOfSelected(this, EventArgs.Empty);
        }

        private void GridContextMenu_Opening(object sender, System.ComponentModel.CancelEventArgs e)
        {
            // Remove filter is offered only while a grid filter is active, and Delete only with at
            // least one selected row.
            menuItemRemoveFilter.Enabled = RowFilterGrid.Count > 0;
            menuItemDeleteRows.Enabled = DgvUtils.GetSelectedRows(dataGridView).Count > 0;
        }

        /// <summary>
        /// Builds the layout in code: the grid and tree in a split container, the grouping button
        /// above the tree and the button row at the bottom.
        /// </summary>
        private void InitializeComponent()
        {
            tableLayoutPanel1 = new TableLayoutPanel { Name = "tableLayoutPanel1", Dock = DockStyle.Top, AutoSize = true, AutoSizeMode = AutoSizeMode.GrowAndShrink, ColumnCount = 1, RowCount = 1 };
            tableLayoutPanel1.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
            tableLayoutPanel1.RowStyles.Add(new RowStyle(SizeType.AutoSize));

            buttonConfigureGrouping = new Button { Name = "buttonConfigureGrouping", Text = Localization.GetString("buttonConfigureGrouping", "Grouping..."), AutoSize = true };
            buttonConfigureGrouping.Click += buttonConfigureGrouping_Click;
            CheckBoxInverseTreeDependence = new CheckBox { Name = "checkBoxInverseTreeDependence", AutoSize = true, Visible = false };
            tableLayoutPanelGrouping = new TableLayoutPanel { Name = "tableLayoutPanelGrouping", Dock = DockStyle.Top, AutoSize = true, AutoSizeMode = AutoSizeMode.GrowAndShrink, ColumnCount = 2, RowCount = 1 };
            tableLayoutPanelGrouping.Controls.Add(buttonConfigureGrouping, 0, 0);
            tableLayoutPanelGrouping.Controls.Add(CheckBoxInverseTreeDependence, 1, 0);

            treeView = new TreeView { Name = "treeView", Dock = DockStyle.Fill, HideSelection = false };
            treeView.AfterSelect += treeView_AfterSelect;

            menuItemCopy = new ToolStripMenuItem { Name = "menuItemCopy", Text = Localization.GetString("menuItemCopy", "Copy") };
            menuItemCopy.Click += menuItemCopy_Click;
            menuItemFilterBySelectedData = new ToolStripMenuItem { Name = "menuItemFilterBySelectedData", Text = Localization.GetString("menuItemFilterBySelectedData", "Filter by selected data") };
            menuItemFilterBySelectedData.Click += menuItemFilterBySelectedData_Click;
            menuItemRemoveFilter = new ToolStripMenuItem { Name = "menuItemRemoveFilter", Text = Localization.GetString("menuItemRemoveFilter", "Remove filter") };
            menuItemRemoveFilter.Click += menuItemRemoveFilter_Click;
            menuItemDeleteRows = new ToolStripMenuItem { Name = "menuItemDeleteRows", Text = Localization.GetString("menuItemDeleteRows", "Delete elements") };
            menuItemDeleteRows.Click += menuItemDeleteRows_Click;
            GridContextMenu = new ContextMenuStrip { Name = "GridContextMenu" };
            GridContextMenu.Items.AddRange(new ToolStripItem[] { menuItemCopy, menuItemFilterBySelectedData, menuItemRemoveFilter, new ToolStripSeparator(), menuItemDeleteRows });
            GridContextMenu.Opening += GridContextMenu_Opening;

            dataGridView = new DataGridView
            {
                Name = "dataGridView",
                Dock = DockStyle.Fill,
                AllowUserToAddRows = false,
                AllowUserToDeleteRows = false,
                SelectionMode = DataGridViewSelectionMode.CellSelect,
                ContextMenuStrip = GridContextMenu,
                ClipboardCopyMode = DataGridViewClipboardCopyMode.EnableWithoutHeaderText
            };
            dataGridView.Sorted += dataGridView_Sorted;
            dataGridView.ColumnWidthChanged += dataGridView_ColumnWidthChanged;

            splitContainer1 = new SplitContainer { Name = "splitContainer1", Dock = DockStyle.Fill, Size = new Size(800, 400), FixedPanel = FixedPanel.Panel1 };
            splitContainer1.SplitterDistance = 220;
            splitContainer1.Panel1.Controls.Add(treeView);
            splitContainer1.Panel1.Controls.Add(tableLayoutPanelGrouping);
            splitContainer1.Panel2.Controls.Add(dataGridView);

            btGeneric1 = NewButton("btGeneric1", Localization.GetString("buttonSelectCategories", "Categories..."));
            buttonSelectParameters = NewButton("buttonSelectParameters", Localization.GetString("buttonSelectParameters", "Parameters..."));
            btGeneric = NewButton("btGeneric", "");
            btGeneric.Visible = false;
            buttonExport2Excel = NewButton("buttonExport2Excel", Localization.GetString("buttonExport2Excel", "Export"));
            buttonExport2Excel.Visible = false;
            buttonDrawTable = NewButton("buttonDrawTable", Localization.GetString("buttonDrawTable", "Draw table"));
            buttonDrawTable.Visible = false;
            FlowLayoutPanel buttons = new FlowLayoutPanel { Name = "flowLayoutPanelButtons", AutoSize = true, AutoSizeMode = AutoSizeMode.GrowAndShrink, WrapContents = false, Margin = new Padding(0) };
            buttons.Controls.AddRange(new System.Windows.Forms.Control[] { btGeneric1, buttonSelectParameters, btGeneric, buttonExport2Excel, buttonDrawTable });
            tableLayoutPanelButtons = new TableLayoutPanel { Name = "tableLayoutPanelButtons", Dock = DockStyle.Bottom, AutoSize = true, AutoSizeMode = AutoSizeMode.GrowAndShrink, ColumnCount = 5, RowCount = 1 };
            tableLayoutPanelButtons.ColumnStyles.Add(new ColumnStyle());
            tableLayoutPanelButtons.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
            tableLayoutPanelButtons.ColumnStyles.Add(new ColumnStyle());
            tableLayoutPanelButtons.ColumnStyles.Add(new ColumnStyle());
            tableLayoutPanelButtons.ColumnStyles.Add(new ColumnStyle());
            tableLayoutPanelButtons.Controls.Add(buttons, 0, 0);

            Name = "BidBrowserModify2";
            Controls.Add(splitContainer1);
            Controls.Add(tableLayoutPanel1);
            Controls.Add(tableLayoutPanelButtons);
        }

        private static Button NewButton(string name, string text)
        {
            // Every button auto-sizes but keeps a minimum size, so an empty caption still gives a
            // usable button.
            return new Button { Name = name, Text = text, AutoSize = true, MinimumSize = new Size(75, 23), UseVisualStyleBackColor = true };
        }
    }
}
