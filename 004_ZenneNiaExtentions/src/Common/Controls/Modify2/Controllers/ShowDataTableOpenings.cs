/*
 * Prepares the grid side of the openings browser and stores its sort and filter settings.
 * ShowDataTableOpenings builds an empty column layout from the grouping and visible fields. It
 * then binds a table to a DataGridView, optionally drops rows not flagged visible, highlights
 * visible grouping columns and restores saved widths. SortFilterControllerOpenings turns a
 * selected tree node into a row filter by collecting tags from that node up to, but not including,
 * the root. It also saves, loads, renames and deletes sort/filter settings as XML under a
 * per-application subfolder and a category folder.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Windows.Forms;

using ZenneNia.Extentions.Common.Controls.Modify2;

using TelveTor.DebugUtilities;

namespace ZenneNia.Extentions.Common.Controls.Modify2.Controllers
{
    public class ShowDataTableOpenings : OpeningsTreeViewInvisbleGroupingFields, IDislapayDataTable
    {
        /// <summary>
        /// When false, ShowTmpTable removes every row whose ZALTEZARowVisible value is not true, and
        /// every row when that column is absent.
        /// </summary>
        public bool showHostRows = true;

        /// <summary>
        /// Returns an empty table whose columns come in order: first the visible grouping fields
        /// found in dataTable, marked read-only, then the listed visibleColumns, or every dataTable
        /// column when that list is null. Both parts skip grouping fields and duplicates and copy
        /// dataTable's types, so invisible grouping fields appear in neither part. For example
        /// groupFields [Level] with visibleColumns [Level, Width] give Level (read-only) then
        /// Width.
        /// </summary>
        public DataTable GetTmpTable(DataTable dataTable, List<string> groupFields, List<string> visibleColumns)
        {
            DataTable tmpTable = new DataTable();

            foreach (string filed in groupFields)
            {
                if (dataTable.Columns.Contains(filed))
                    if (!InvisibleGroupingFields.Contains(filed))
                        if (!tmpTable.Columns.Contains(filed))
                        {
                            DataColumn column = tmpTable.Columns.Add(filed, dataTable.Columns[filed].DataType);
                            column.ReadOnly = true;
                        }
            }
            if (visibleColumns != null)
            {

                foreach (var filed in visibleColumns)
                {

                    if (dataTable.Columns.Contains(filed))
                        if (!groupFields.Contains(filed))
                            if (!tmpTable.Columns.Contains(filed))
                                tmpTable.Columns.Add(filed, dataTable.Columns[filed].DataType);
                }
            }
            else
            {
                foreach (DataColumn column in dataTable.Columns)
                {
                    if (!groupFields.Contains(column.ColumnName))
                        if (!tmpTable.Columns.Contains(column.ColumnName))
                            tmpTable.Columns.Add(column.ColumnName, column.DataType);
                }
            }
            return tmpTable;
        }

        public void ShowTmpTable(
            System.Data.DataTable t,
            bool RefreshDataNeeded,
            System.Windows.Forms.DataGridView dataGridView,
            List<string> _groupFields,
            DataTable _dataTable,
            ParameterDataManager ParameterData,
            EventHandler DataSourceChanged,
            Dictionary<string, int> _columnsWidths)
        {
            // When RefreshDataNeeded is false the grid is left untouched.
            if (!RefreshDataNeeded)
            {
                RefreshDataNeeded = true;
                return;
            }
            dataGridView.DataSource = null;
            GC.Collect();

            // Rows are walked from the last index down so a removal does not shift rows still to
            // be visited; a flag that is DBNull or not a bool makes the cast throw, and the catch
            // removes that row.
            if (!showHostRows && t != null && t.Rows.Count > 0)
            {
                var indexes = t.Rows.Count - 1;
                for (; indexes >= 0; indexes--)
                {
                    try
                    {
                        if (t.Columns.Contains(GlobalConstantsBid.ZALTEZARowVisible_ParameterName))
                        {
                            bool b = (bool)t.Rows[indexes][GlobalConstantsBid.ZALTEZARowVisible_ParameterName];
                            if (!b)
                            {
                                t.Rows.Remove(t.Rows[indexes]);
                            }
                        }
                        else
                        {
                            t.Rows.Remove(t.Rows[indexes]);
                        }
                    }
                    catch
                    {
                        t.Rows.Remove(t.Rows[indexes]);
                    }
                }
            }

            // The table is bound only after filtering, so the grid never shows the removed rows.
            dataGridView.DataSource = t;
            if (ParameterData != null)
            {
                ParameterData.SetToolTips(ref dataGridView);
            }
            // Visible grouping columns present in the source table get a pale yellow background.
            foreach (var filed in _groupFields)
            {
                if (_dataTable.Columns.Contains(filed))
                    if (!InvisibleGroupingFields.Contains(filed))
                    {
                        dataGridView.Columns[filed].DefaultCellStyle.BackColor = System.Drawing.Color.FromArgb(255, 255, 255, 128);
                    }
            }
            // Saved widths are applied only to columns the grid has; keys without a matching
            // column are ignored.
            foreach (var item in _columnsWidths.Keys)
            {
                if (dataGridView.Columns.Contains(item))
                {
                    dataGridView.Columns[item].Width = _columnsWidths[item];
                }
            }
            // Subscribers are told after the binding, highlighting and widths are all in place,
            // with the grid as sender.
            if (DataSourceChanged != null)
            {
                DataSourceChanged((object)dataGridView, new EventArgs());
            }
        }
    }

    public class SortFilterControllerOpenings
    {
        public bool FromSelection = false;

        private string _appSubFolder = "SFS";

        public SortFilterControllerOpenings(string appSubFolder)
        {
            _appSubFolder = appSubFolder;
        }

        /// <summary>
        /// Same as the three-argument overload with clearSelect true, so the browser's Sort is
        /// cleared too.
        /// </summary>
        public void SetRowFilter(BidBrowserModify2 bidBrowser, TreeNode node)
        {
            SetRowFilter(bidBrowser, node, true);
        }

        /// <summary>
        /// Builds a key/value filter from the tags on the path from node up to the root's child; an
        /// empty path (root selected) or any exception clears RowFilter instead, and clearSelect
        /// clears Sort in either case. For example selecting Ducts under Root &gt; L1 collects the
        /// tags of Ducts, then L1.
        /// </summary>
        public void SetRowFilter(BidBrowserModify2 bidBrowser, TreeNode node, bool clearSelect)
        {
            try
            {
                List<ZenneNia.Extentions.Common.Controls.Modify3.Classes.TreeViewTag> fields = new List<ZenneNia.Extentions.Common.Controls.Modify3.Classes.TreeViewTag>();
                SetRowFilter(node, ref fields);
                if (fields.Count != 0)
                {
                    bidBrowser.RowFilter = ZenneNia.Extentions.Utilities.DataSetUtilities.GetKeyValueList4RowFilter(fields);
                    if (clearSelect)
                        bidBrowser.Sort.Clear();
                    return;
                }
            }
            catch
            { }
            bidBrowser.RowFilter.Clear();
            if (clearSelect)
                bidBrowser.Sort.Clear();
        }

        /// <summary>
        /// Adds the node's tag and then its ancestors' tags, innermost first, stopping at the root,
        /// whose tag is never added; a tag that is not a TreeViewTag is added as null.
        /// </summary>
        private void SetRowFilter(TreeNode node, ref List<ZenneNia.Extentions.Common.Controls.Modify3.Classes.TreeViewTag> fields)
        {
            if (node.Parent == null)
                return;
            fields.Add(node.Tag as ZenneNia.Extentions.Common.Controls.Modify3.Classes.TreeViewTag);
            SetRowFilter(node.Parent, ref fields);
        }

        /// <summary>
        /// Writes the browser's Sort, RowFilter and RowFilterGrid as XML to the relative path
        /// subfolder/category/serializationName.
        /// </summary>
        public void Serialize(
            string categoryName, string serializationName, BidBrowserModify2 bidBrowser)
        {
            SortFilterSerialization2 sfs = new SortFilterSerialization2();
            sfs.Sort = bidBrowser.Sort;
            sfs.RowFilter = bidBrowser.RowFilter;
            sfs.RowFilterGrid = bidBrowser.RowFilterGrid;

            string path = System.IO.Path.Combine(_appSubFolder, categoryName, serializationName);
            ZenneNia.Extentions.Utilities.ApplicationData.SerializeXml(sfs, path);
        }

        /// <summary>
        /// Reads settings from the same relative path Serialize writes; any failure is logged and
        /// gives null.
        /// </summary>
        public SortFilterSerialization2 Deserialize(
            string categoryName, string serializationName)
        {
            try
            {
                string path = System.IO.Path.Combine(_appSubFolder, categoryName, serializationName);
                SortFilterSerialization2 sfs
                    = ZenneNia.Extentions.Utilities.ApplicationData.DeserializeXml(typeof(SortFilterSerialization2), path) as SortFilterSerialization2;
                return sfs;
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(" aaaa  ", ex);
            }
            return null;
        }

        #region scrap

        /// <summary>
        /// Applies saved settings only when exactly one category name is given and does nothing
        /// otherwise; a null set throws and is logged.
        /// </summary>
        public void SetSortAndFilter_scrap(
            ref BidBrowserModify2 bidBrowser, 
            System.Collections.Generic.HashSet<string> categoryNames, 
            string serializationName)
        {
            try
            {
                if (categoryNames.Count == 1)
                {
                    string categoryName = categoryNames.FirstOrDefault();

                    SetSortAndFilter(ref bidBrowser, categoryName, serializationName);
                }
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(" SetSortAndFilter(ref BidBrowserModify2 bidBrowser, HashSet<string> categoryNames, string serializationName)  ", ex);                
            }
        }

        #endregion

        /// <summary>
        /// When settings load, they are copied onto the browser before CollectUiData and then
        /// SetUiData run; when nothing loads the browser is left unchanged, and failures are logged
        /// rather than thrown.
        /// </summary>
        public void SetSortAndFilter(
            ref BidBrowserModify2 bidBrowser, string categoryName, string serializationName)
        {
            try
            {
                SortFilterSerialization2 sfs = Deserialize(categoryName, serializationName);

                if (sfs != null)
                {
                    bidBrowser.Sort = sfs.Sort;
                    bidBrowser.RowFilter = sfs.RowFilter;
                    bidBrowser.RowFilterGrid = sfs.RowFilterGrid;

                    bidBrowser.CollectUiData();
                    bidBrowser.SetUiData();
                }
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(" SetSortAndFilter(ref BidBrowserModify2 bidBrowser, string categoryName, string serializationName)  ", ex);
            }
        }

        /// <summary>
        /// Event form: the sender must be the browser and the event's first object the selected
        /// tree node.
        /// </summary>
        public void SetRowFilter(object sender, ZenneNia.Extentions.Common.EventHandlers.ListOfObjectsEventArgs e)
        {
            BidBrowserModify2 bidBrowser = sender as BidBrowserModify2;
            TreeNode node = e.Objects[0] as TreeNode;
            SetRowFilter(bidBrowser, node);
        }


        /// <summary>
        /// Both names get ".xml" appended before they are combined with the subfolder and category;
        /// failures are logged, not thrown.
        /// </summary>
        public void Rename(string categoryName, string oldConfigName, string configurationName)
        {
            try
            {
                string oldFilePath = System.IO.Path.Combine(_appSubFolder, categoryName, oldConfigName + ".xml");
                string newFilePath = System.IO.Path.Combine(_appSubFolder, categoryName, configurationName + ".xml");
                ZenneNia.Extentions.Utilities.ApplicationData.RenameFile(oldFilePath, newFilePath);
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(" aaaa  ", ex);
            }
        }
        /// <summary>
        /// Builds the configuration's ".xml" path the same way as Rename and passes it with true to
        /// ApplicationData.GetFileName; failures are logged.
        /// </summary>
        public void Delete(string categoryName, string configurationName)
        {
            try
            {
                string filePath = System.IO.Path.Combine(_appSubFolder, categoryName, configurationName + ".xml");
                ZenneNia.Extentions.Utilities.ApplicationData.GetFileName(filePath, true);
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(" aaaa  ", ex);
            }
        }
    }
}
