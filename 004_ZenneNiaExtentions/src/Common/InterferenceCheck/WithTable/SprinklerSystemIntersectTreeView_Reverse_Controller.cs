/*
 * Rebuilds a BidBrowserModify2 tree from its ElementRelations table, keyed on the JoinsToElementID
 * value of each relation row. Each distinct joined element gets a chain of grouping nodes under a
 * document root, a node for itself, and one leaf for every row the browser's reverse interference
 * lookup returns. UpdateTree clears the tree and the shared _treeRows map, then CreateNode and
 * CreateInsatnceNode add to that map as they create nodes. The bidBrowser field must be set before
 * UpdateTree runs.
 */
using System.Collections.Generic;
using System.Text;
using System.Windows.Forms;
using System.Data;
using TelveTor.ElementExtentions;
using ZenneNia.Extentions.Common.Controls;
using ZenneNia.Extentions.Common.Controls.Modify3.Classes;
using ZenneNia.Extentions.Common.Controls.Modify3.Interfaces;
using ZenneNia.Extentions.Utilities;
using Autodesk.Revit.DB.Mechanical;
using Autodesk.Revit.DB;
using Tallenex.Mui;
using TelveTor.ElementUtils;

namespace ZenneNia.Extentions.Common.InterferenceCheck.WithTable
{
    class SprinklerSystemIntersectTreeView_Reverse_Controller : ITreeViewController
    {
        /// <summary>
        /// The browser whose tree, tables and node-to-row map are read and rewritten here.
        /// </summary>
        public BidBrowserModify2 bidBrowser;
        /// <summary>
        /// Rebuilds the tree from scratch, using groupFields from the outermost level inward.
        /// Fields that are not columns of _dataTable add no level.
        /// </summary>
        public void UpdateTree(List<string> groupFields)
        {
            // Clearing the map together with the nodes keeps stale nodes out of it.
            bidBrowser._treeRows.Clear();
            bidBrowser.treeView.Nodes.Clear();
            TreeNode docNode = null;
            if (bidBrowser._uidoc != null && bidBrowser._uidoc.Document != null &&
                bidBrowser._uidoc.Document.ProjectInformation != null && !string.IsNullOrEmpty(bidBrowser._uidoc.Document.ProjectInformation.Name))
            {
                docNode = bidBrowser.treeView.Nodes.Add(bidBrowser._uidoc.Document.ProjectInformation.Name);
            }
            else
            {
                docNode = bidBrowser.treeView.Nodes.Add(Localization.GetString("globalCaptionDocument"));
            }
            var tempNode = docNode;
            // Makes sure each joined element ID is processed once, however many relation rows name
            // it.
            var delList = new HashSet<string>();
            foreach (DataRow dr in bidBrowser.ElementRelations.Rows)
            {
                // The tree is keyed on the joined side of each relation, not the element ID
                // column.
                var testId = dr[GlobalConstantsBid.ColumnName_JoinsToElementID].ToString();
                if (!delList.Contains(testId))
                {
                    delList.Add(testId);
                    var parent = bidBrowser.GetDataRowUniqueID(bidBrowser._dataTable, testId);
                    // Restarting at the root keeps this element's chain from nesting under the
                    // previous element's branch.
                    tempNode = docNode;
                    var listRow = bidBrowser.GetRelatedRowsInterferenceReverse(testId, ref bidBrowser._dataTable);
                    // Group nodes get empty row lists because addToTreeRows is false. Rows whose
                    // grouping values are equal share the same group node.
                    tempNode = CreateNode(groupFields, tempNode, parent, false, testId);
                    // A new instance node is added for each element. With a null parent row, the
                    // error is swallowed and the leaves go directly under the root.
                    tempNode = CreateInsatnceNode(tempNode, parent);
                    if (listRow != null && listRow.Count > 0)
                    {
                        foreach (var child in listRow)
                        {
                            TreeNode testNode = null;
                            TreeViewTag childTag = null;
                            // Rows with element info are labelled with the type name and element
                            // ID; others show their unique ID.
                            ElementInfoCS elInfo = child[GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid] as ElementInfoCS;
                            if (elInfo != null)
                            {
                                string family = "";
                                string type = "";
                                string typeName = "";
                                Space space = null;
                                ElementInfoUtils.GetFamilyAndTypeInfo(elInfo.Element, ref family, ref type, ref typeName, ref space);
                                testNode = tempNode.Nodes.Add(typeName + ";  " + "ID : " + elInfo.Element.Id.IntegerValue);
                                childTag = new TreeViewTag(child[GlobalConstantsBid.ColumnName_UNIQUE_ID].ToString(),
                       child[GlobalConstantsBid.ColumnName_UNIQUE_ID].ToString());
                            }
                            else
                            {
                                testNode = tempNode.Nodes.Add(child[GlobalConstantsBid.ColumnName_UNIQUE_ID].ToString());
                                childTag = new TreeViewTag(child[GlobalConstantsBid.ColumnName_UNIQUE_ID].ToString(),
                       child[GlobalConstantsBid.ColumnName_UNIQUE_ID].ToString());
                            }
                            testNode.Tag = childTag;
                            if (!bidBrowser._treeRows.ContainsKey(testNode))
                            {
                                bidBrowser._treeRows.Add(testNode, new List<DataRow>());
                            }
                            // Each leaf maps to a list holding only its own related row.
                            bidBrowser._treeRows[testNode].Add(child);
                        }
                    }
                }
            }

            // The root is always expanded, even when it is empty. Its child is expanded only when
            // it is the sole branch.
            docNode.Expand();
            if (docNode.Nodes.Count == 1)
            {
                docNode.Nodes[0].Expand();
            }
            // The root is selected in every case.
            bidBrowser.treeView.SelectedNode = docNode;
            // When sorting is enabled, the default sort of the data table's view is cleared after
            // the rebuild.
            if(bidBrowser.SortTreeView)
            bidBrowser._dataTable.DefaultView.Sort = "";
        }
        /// <summary>
        /// Creates parent treeview node layer by layer based on order of grouping fields.
        /// 
        /// the datarow passed in should contain unique id
        /// </summary>
        private TreeNode CreateNode(List<string> groupingFields, TreeNode parent, DataRow dr, bool addToTreeRows = true, string uid = "")
        {
            // A null row adds nothing and returns parent as it was.
            if (dr != null)
            {
                foreach (string field in groupingFields)
                {
                    if (bidBrowser._dataTable.Columns.Contains(field))
                    {
                        var fieldValue = dr[field];
                        
                        // Space and room fields take the name of the spatial element found through
                        // the relations for uid, the number fields included. The row value is kept
                        // when no spatial element is found.
                        if (!string.IsNullOrEmpty(uid))
                        {
                            if (field.Equals("Space Name") || field.Equals("Space Number") ||
                                field.Equals("Room Name") || field.Equals("Room Number"))
                            {
                                var spatialElement = bidBrowser.GetSpatialElementFromReletions(uid);
                                if (spatialElement != null)
                                {
                                    fieldValue = spatialElement.Name;
                                }
                            }
                        }
                        
                        TreeNode node = null;
                        // Reuses the child whose tag's FieldValue is equal according to Equals on
                        // the boxed value. This is what merges rows into shared branches.
                        foreach (TreeNode child in parent.Nodes)
                        {

                            var tag = child.Tag as TreeViewTag;
                            if (tag != null && fieldValue.Equals(tag.FieldValue))
                            {
                                node = child;
                                break;
                            }
                        }
                        // if no node exists, then create one
                        if (node == null)
                        {
                            TreeViewTag childTag = null;
                            var text = "";
                            System.Drawing.Color treeNodeColor = System.Drawing.Color.Black;
                            // Null, DBNull and empty values share one node with the localized
                            // empty caption, while the tag keeps the raw value.
                            if (fieldValue == null || string.IsNullOrEmpty(fieldValue.ToString()))
                            {
                                node = parent.Nodes.Add(ZenneNia.Extentions.Utilities.TranslationUtilities.GetMessageText("globalCaptionEmptyPlus"));
                                childTag = new TreeViewTag(field, fieldValue, text, treeNodeColor);
                            }
                            else if (text != "")
                            {
                                node = parent.Nodes.Add(text);
                                childTag = new TreeViewTag(field, fieldValue, text, treeNodeColor);
                            }
                            else
                            {
                                node = parent.Nodes.Add(fieldValue.ToString());
                                childTag = new TreeViewTag(field, fieldValue, text, treeNodeColor);
                            }
                            node.Tag = childTag;
                            node.ForeColor = treeNodeColor;
                        }
                        // Descends so that the next field nests one level deeper.
                        parent = node;
                    }
                }

                // The deepest node always gets a map entry, even when no row is added to it.
                if (!bidBrowser._treeRows.ContainsKey(parent))
                {
                    bidBrowser._treeRows.Add(parent, new List<DataRow>());
                }

                if (addToTreeRows)
                {
                    bidBrowser._treeRows[parent].Add(dr);
                }
            }
            return parent;
        }
        /// <summary>
        /// Adds and maps a node for the row's element, labelled with its type name and element ID,
        /// and returns it. Without element info, parent comes back unchanged.
        /// </summary>
        private TreeNode CreateInsatnceNode(TreeNode parent, DataRow dr)
        {
            // Any exception, including one from a null row, is swallowed and the incoming parent
            // is returned.
            try
            {
                ElementInfoCS elInfo = dr[GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid] as ElementInfoCS;
                if (elInfo != null && elInfo.Element != null)
                {
                    string family = "";
                    string type = "";
                    string typeName = "";
                    Space space = null;
                    ElementInfoUtils.GetFamilyAndTypeInfo(elInfo.Element, ref family, ref type, ref typeName, ref space);
                    parent = parent.Nodes.Add(typeName + ";  " + "ID : " + elInfo.Element.Id.IntegerValue);

                    // Both tag values are the row's unique ID.
                    parent.Tag = new TreeViewTag(dr[GlobalConstantsBid.ColumnName_UNIQUE_ID].ToString(),
                        dr[GlobalConstantsBid.ColumnName_UNIQUE_ID].ToString());

                    if (!bidBrowser._treeRows.ContainsKey(parent))
                    {
                        bidBrowser._treeRows.Add(parent, new List<DataRow>());
                    }

                    bidBrowser._treeRows[parent].Add(dr);
                }
            }
            catch
            {
            }
            // UpdateTree hangs the related rows under whichever node is returned here.
            return parent;
        }
    }
}
