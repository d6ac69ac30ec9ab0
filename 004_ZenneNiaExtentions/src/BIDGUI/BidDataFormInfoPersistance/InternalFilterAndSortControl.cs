using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Windows.Forms;
using TelveTor.ElementExtentions;
using TelveTor.ElementExtentions.StorageClasses;
using ZenneNia.Extentions.BIDGUI.UserControls;
using ZenneNia.Extentions.Common.Controls;
using ZenneNia.Extentions.Common.EventHandlers;
using ZenneNia.Extentions.Utilities;

namespace ZenneNia.Extentions.BIDGUI.BidDataFormInfoPersistance
{
    /// <summary>
    /// Filter and sort of the BID data grid: RowFilter is the tree node's path (field and value per
    /// level, deepest first), RowFilterGrid the column values the rows must have (any of a column's
    /// values, every column), Sort the columns the rows are sorted by. The grid filter and sort work
    /// on the view of the table the grid shows.
    /// </summary>
    public class InternalFilterAndSortControl
    {
        public delegate void ListOfObjectsEventHandler(object sender, ListOfObjectsEventArgs e);

        /// <summary>Raised with the BID data control as sender and the selected tree node.</summary>
        public event ListOfObjectsEventHandler SetRowFilterEvent;

        private readonly UcBidData _bidData;
        private List<string> _sort = new List<string>();
        private List<KeyValue> _rowFilter = new List<KeyValue>();
        private List<KeyValue> _rowFilterGrid = new List<KeyValue>();
        private List<string> _uiSort;
        private List<KeyValue> _uiRowFilter;
        private List<KeyValue> _uiRowFilterGrid;

        /// <summary>The current cell kept over a sort (-1: none).</summary>
        public int ColumnIndex = -1;
        public int RowIndex = -1;

        /// <summary>Set to show the tree node's rows once without the grid filter, which is then cleared.</summary>
        public bool _resetRowFilterGrid;

        public InternalFilterAndSortControl(UcBidData bidData)
        {
            _bidData = bidData;
        }

        public List<string> Sort
        {
            get { return _sort; }
            set { _sort = value ?? new List<string>(); }
        }

        public List<KeyValue> RowFilter
        {
            get { return _rowFilter; }
            set { _rowFilter = value ?? new List<KeyValue>(); }
        }

        public List<KeyValue> RowFilterGrid
        {
            get { return _rowFilterGrid; }
            set { _rowFilterGrid = value ?? new List<KeyValue>(); }
        }

        private DataView View
        {
            get
            {
                DataTable table = _bidData.dataGridView.DataSource as DataTable;
                return table != null ? table.DefaultView : _bidData.dataGridView.DataSource as DataView;
            }
        }

        /// <summary>Tells the listeners (the sort and filter persistence) which tree node is shown.</summary>
        public void OnTreeNodeSelected(TreeNode node)
        {
            if (SetRowFilterEvent != null && node != null)
                SetRowFilterEvent(_bidData, new ListOfObjectsEventArgs(new List<object> { node }));
        }

        /// <summary>The tags of the node and its parents up to the root (not included), deepest first.</summary>
        public void SetRowFilter(TreeNode node, ref List<BidBrowserTreeViewTag> tags)
        {
            for (TreeNode current = node; current != null && current.Parent != null; current = current.Parent)
            {
                BidBrowserTreeViewTag tag = current.Tag as BidBrowserTreeViewTag;
                if (tag != null)
                    tags.Add(tag);
            }
        }

        /// <summary>Column name and text value of each cell (null for an empty cell), each pair once.</summary>
        public List<KeyValue> GetDictionary(List<DataGridViewCell> cells)
        {
            List<KeyValue> result = new List<KeyValue>();
            foreach (DataGridViewCell cell in cells)
            {
                string value = cell.Value == null || cell.Value is DBNull ? null : cell.Value.ToString();
                string key = cell.OwningColumn.Name;
                if (!result.Any(kv => kv.Key == key && kv.Value == value))
                    result.Add(new KeyValue(key, value));
            }
            return result;
        }

        public void FilterByCells(List<DataGridViewCell> cells)
        {
            FilterByCells(GetDictionary(cells));
        }

        /// <summary>Shows the rows that have, in each column named, one of the values given for it.</summary>
        public void FilterByCells(List<KeyValue> filter)
        {
            DataView view = View;
            if (view == null)
                return;
            List<string> conditions = new List<string>();
            foreach (IGrouping<string, KeyValue> column in (filter ?? new List<KeyValue>()).GroupBy(kv => kv.Key))
            {
                if (!view.Table.Columns.Contains(column.Key) || !IsComparable(view.Table.Columns[column.Key]))
                    continue;
                conditions.Add("(" + string.Join(" OR ", column.Select(kv => GetCondition(kv.Key, kv.Value))) + ")");
            }
            view.RowFilter = string.Join(" AND ", conditions);
            _bidData.UpdateSelectedItemsLabel();
        }

        private static bool IsComparable(DataColumn column)
        {
            return column.DataType == typeof(string) || column.DataType.IsPrimitive;
        }

        private static string GetCondition(string column, string value)
        {
            if (value == null)
                return "[" + column + "] IS NULL";
            return "Convert([" + column + "], 'System.String') = '" + DataSetUtilities.SqlEncode(value) + "'";
        }

        /// <summary>Shows the rows of these elements only (kept as the grid filter on the Id column).</summary>
        public void ShowSelectedElements(List<ElementInfoCS> elements)
        {
            RowFilterGrid = elements.Select(e => new KeyValue("Id", e.Id.ToString())).ToList();
            FilterByCells(RowFilterGrid);
        }

        /// <summary>Sorts the rows by those of the columns the table has, in their order.</summary>
        public void SortDataGridView(List<string> fields)
        {
            Sort = fields == null ? new List<string>() : new List<string>(fields);
            DataView view = View;
            if (view == null)
                return;
            view.Sort = DataSetUtilities.GetSortString(Sort.Where(f => view.Table.Columns.Contains(f)).ToList());
        }

        /// <summary>Whether the row belongs to the shown tree node and passes the grid filter.</summary>
        public bool CheckRowFilter(DataRow row, DataTable table)
        {
            foreach (KeyValue kv in RowFilter)
            {
                if (row.Table.Columns.Contains(kv.Key) && GetText(row[kv.Key]) != kv.Value)
                    return false;
            }
            foreach (IGrouping<string, KeyValue> column in RowFilterGrid.GroupBy(kv => kv.Key))
            {
                if (row.Table.Columns.Contains(column.Key) && table.Columns.Contains(column.Key) && !column.Any(kv => kv.Value == GetText(row[column.Key])))
                    return false;
            }
            return true;
        }

        private static string GetText(object value)
        {
            return value == null || value is DBNull ? null : value.ToString();
        }

        /// <summary>Keeps the current filters and sort, for SetUiData to show them again.</summary>
        public void CollectUiData()
        {
            _uiRowFilter = new List<KeyValue>(RowFilter);
            _uiRowFilterGrid = new List<KeyValue>(RowFilterGrid);
            _uiSort = new List<string>(Sort);
        }

        /// <summary>
        /// Shows what CollectUiData kept: selects the tree node of the kept path (the root when none
        /// fits), then filters and sorts its rows.
        /// </summary>
        public void SetUiData()
        {
            if (_uiRowFilter == null)
                return;
            List<KeyValue> rowFilterGrid = _uiRowFilterGrid;
            List<string> sort = _uiSort;
            TreeNode node = FindNode(_uiRowFilter);
            _uiRowFilter = null;
            if (node != null)
            {
                if (_bidData.treeView.SelectedNode == node)
                    _bidData.treeView.SelectedNode = null;
                _bidData.treeView.SelectedNode = node;
            }
            RowFilterGrid = rowFilterGrid;
            FilterByCells(RowFilterGrid);
            SortDataGridView(sort);
        }

        private TreeNode FindNode(List<KeyValue> path)
        {
            if (_bidData.treeView.Nodes.Count == 0)
                return null;
            TreeNode node = _bidData.treeView.Nodes[0];
            foreach (KeyValue kv in Enumerable.Reverse(path))
            {
                TreeNode child = node.Nodes.Cast<TreeNode>().FirstOrDefault(n =>
                {
                    BidBrowserTreeViewTag tag = n.Tag as BidBrowserTreeViewTag;
                    return tag != null && tag.FieldName == kv.Key && GetText(tag.FieldValue) == kv.Value;
                });
                if (child == null)
                    break;
                node = child;
            }
            return node;
        }
    }
}
