using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using TelveTor.ElementExtentions;
using ZenneNia.Extentions.Common.Controls.Modify3.Classes;
using ZenneNia.Extentions.Common.Openings;

namespace ZenneNia.Extentions.Common.Controls
{
    /// <summary>
    /// Rows related to rows, for the trees of openings and clashes: ElementRelations holds one row per
    /// relation (ElementID joins to JoinsToElementID, both the rows' UNIQUE_ID values) and
    /// AdditionalInfo one row per UNIQUE_ID with what the tree shows above it (the change found on
    /// an opening, its record).
    /// </summary>
    public partial class BidBrowserModify2
    {
        public DataTable ElementRelations = NewElementRelations();
        public DataTable AdditionalInfo = new DataTable("AdditionalInfo");

        /// <summary>Whether clash trees show the crossed elements first (the Reverse box), kept for the session.</summary>
        public static bool ClashDependenceSessionValue;

        public void SetClashDepenedenceSessionValue()
        {
            ClashDependenceSessionValue = CheckBoxInverseTreeDependence.Checked;
        }

        /// <summary>Shows the rows of the selected node again (the grid's table built anew) and repaints.</summary>
        public new void Refresh()
        {
            if (treeView.SelectedNode != null)
                ShowNodeRows(treeView.SelectedNode);
            base.Refresh();
        }

        public static DataTable NewElementRelations()
        {
            DataTable relations = new DataTable("ElementRelations");
            relations.Columns.Add(GlobalConstantsBid.ColumnName_ElementID, typeof(string));
            relations.Columns.Add(GlobalConstantsBid.ColumnName_JoinsToElementID, typeof(string));
            return relations;
        }

        /// <summary>The row whose UNIQUE_ID is uniqueId; null when there is none.</summary>
        public DataRow GetDataRowUniqueID(DataTable table, string uniqueId)
        {
            return FindRow(table, uniqueId);
        }

        public DataRow GetAditionalInfoDataRowUniqueID(DataTable additionalInfo, string uniqueId)
        {
            return FindRow(additionalInfo, uniqueId);
        }

        private static DataRow FindRow(DataTable table, string uniqueId)
        {
            if (table == null || !table.Columns.Contains(GlobalConstantsBid.ColumnName_UNIQUE_ID))
                return null;
            return table.Rows.Cast<DataRow>().FirstOrDefault(row => row[GlobalConstantsBid.ColumnName_UNIQUE_ID].ToString() == uniqueId);
        }

        /// <summary>The rows the element joins to, in the relations' order.</summary>
        public List<DataRow> GetRelatedRows(string uniqueId, DataTable table)
        {
            return Related(table, uniqueId, GlobalConstantsBid.ColumnName_ElementID, GlobalConstantsBid.ColumnName_JoinsToElementID);
        }

        /// <summary>The rows the element crosses (it stands as ElementID in their relations).</summary>
        public List<DataRow> GetRelatedRowsInterference(string uniqueId, ref DataTable table)
        {
            return Related(table, uniqueId, GlobalConstantsBid.ColumnName_ElementID, GlobalConstantsBid.ColumnName_JoinsToElementID);
        }

        /// <summary>The rows that cross the element (it stands as JoinsToElementID in their relations).</summary>
        public List<DataRow> GetRelatedRowsInterferenceReverse(string uniqueId, ref DataTable table)
        {
            return Related(table, uniqueId, GlobalConstantsBid.ColumnName_JoinsToElementID, GlobalConstantsBid.ColumnName_ElementID);
        }

        private List<DataRow> Related(DataTable table, string uniqueId, string fromColumn, string toColumn)
        {
            List<DataRow> rows = new List<DataRow>();
            foreach (DataRow relation in ElementRelations.Rows)
            {
                if (relation[fromColumn].ToString() != uniqueId)
                    continue;
                DataRow row = FindRow(table, relation[toColumn].ToString());
                if (row != null && !rows.Contains(row))
                    rows.Add(row);
            }
            return rows;
        }

        /// <summary>The room or space among the rows the element is related to, either way; null when none.</summary>
        public SpatialElement GetSpatialElementFromReletions(string uniqueId)
        {
            foreach (DataRow row in GetRelatedRows(uniqueId, _dataTable).Concat(GetRelatedRowsInterferenceReverse(uniqueId, ref _dataTable)))
            {
                ElementInfoCS info = row[GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid] as ElementInfoCS;
                if (info != null && info.Element is SpatialElement)
                    return (SpatialElement)info.Element;
            }
            return null;
        }

        /// <summary>
        /// The node under parent for the additional-info row's values of the grouping fields the
        /// table holds (the change found on an opening: its name and colour), made when missing.
        /// </summary>
        public TreeNode FindCreteChangeRow(TreeNode parent, DataRow additionalInfo, List<string> groupingFields)
        {
            foreach (string field in groupingFields)
            {
                if (!additionalInfo.Table.Columns.Contains(field) || additionalInfo[field] is System.DBNull)
                    continue;
                object value = additionalInfo[field];
                TreeNode node = parent.Nodes.Cast<TreeNode>().FirstOrDefault(n => n.Tag is TreeViewTag
                    && ((TreeViewTag)n.Tag).FieldName == field && Equals(((TreeViewTag)n.Tag).FieldValue, value));
                if (node == null)
                {
                    TreeViewTag tag = value is ElementChangeType
                        ? new TreeViewTag(field, value, ElementChangeTypeUtils.GetName((ElementChangeType)value), ElementChangeTypeUtils.GetColor((ElementChangeType)value)) { ChangeType = (ElementChangeType)value }
                        : new TreeViewTag(field, value, value.ToString());
                    node = parent.Nodes.Add(tag.Caption);
                    node.Tag = tag;
                    node.ForeColor = tag.Style.TextColor;
                    if (!_treeRows.ContainsKey(node))
                        _treeRows.Add(node, new List<DataRow>());
                }
                parent = node;
            }
            return parent;
        }
    }
}
