/*
 * Builds the interference tree in a BidBrowserModify2 browser from its ElementRelations table,
 * keyed on the element ID of each relation row. Each distinct ID gets a chain of grouping nodes
 * under a document root, then a node for the element itself, then one leaf for every row the
 * browser's interference lookup returns. UpdateTree clears the tree and the browser's shared
 * _treeRows map first. CreateNode and CreateInsatnceNode then add to that map as they create
 * nodes, so every node can be traced back to its DataRows. The bidBrowser field has to be assigned
 * before UpdateTree is called, since every method dereferences it.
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
    class SprinklerSystemIntersectTreeViewController : ITreeViewController
    {
        /// <summary>
        /// The browser whose tree, data tables and node-to-row map this controller reads and
        /// rewrites.
        /// </summary>
        public BidBrowserModify2 bidBrowser;
        /// <summary>
        /// Rebuilds the tree from scratch. groupFields lists the grouping levels from the outermost
        /// inward, and CreateNode skips any entry that is not a column of _dataTable.
        /// </summary>
        public void UpdateTree(List<string> groupFields)
        {
            // The map and the nodes are cleared together so that no map entry survives for a node
            // that is no longer in the tree.
            bidBrowser._treeRows.Clear();
            bidBrowser.treeView.Nodes.Clear();
            // The root is labelled with the project name when there is one, and otherwise with the
            // localized document caption.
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
            // Records the element IDs already placed. An element that appears in several relation
            // rows therefore gets one branch and one set of leaves, not one per relation row.
            var delList = new HashSet<string>();
            foreach (DataRow dr in bidBrowser.ElementRelations.Rows)
            {
                var testId = dr[GlobalConstantsBid.ColumnName_ElementID].ToString();
                if (!delList.Contains(testId))
                {
                    delList.Add(testId);
                    // The main-table row for this element supplies the grouping values and the
                    // instance node.
                    var parent = bidBrowser.GetDataRowUniqueID(bidBrowser._dataTable, testId);
                    // Resetting to the root makes each element's grouping chain start at the top,
                    // not under the previous element's branch.
                    tempNode = docNode;
                    var listRow = bidBrowser.GetRelatedRowsInterference(testId, ref bidBrowser._dataTable);
                    // addToTreeRows is false, so group nodes get empty row lists and the element's
                    // row is mapped only on the instance node. Passing testId lets space and room
                    // fields come from the relations. Example: with groupFields ["Level"], two
                    // elements on L1 share one L1 node.
                    tempNode = CreateNode(groupFields, tempNode, parent, false, testId);
                    // Adds a new node for the element every time, so two elements in the same
                    // group each get their own node. If parent is null, the failure is swallowed
                    // and the leaves attach directly to the root.
                    tempNode = CreateInsatnceNode(tempNode, parent);
                    if (listRow != null && listRow.Count > 0)
                    {
                        foreach (var child in listRow)
                        {
                            TreeNode testNode = null;
                            TreeViewTag childTag = null;
                            // Rows with element info are labelled with the type name and element
                            // ID; other rows fall back to their unique ID.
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
                            // Each leaf gets its own list holding only its related row.
                            testNode.Tag = childTag;
                            if (!bidBrowser._treeRows.ContainsKey(testNode))
                            {
                                bidBrowser._treeRows.Add(testNode, new List<DataRow>());
                            }
                            bidBrowser._treeRows[testNode].Add(child);
                        }
                    }
                }
            }

            // The tree is expanded only when at least one branch was built.
            if (bidBrowser.treeView.Nodes != null && docNode.Nodes.Count > 0)
            {
                bidBrowser.treeView.Nodes[0].Expand();
                // When the first group node has children, every top-level group and each of its
                // children is expanded, opening two levels below the root; deeper levels stay
                // collapsed.
                if (bidBrowser.treeView.Nodes[0].Nodes != null && docNode.Nodes[0].Nodes.Count > 0)
                {
                    foreach (TreeNode n in bidBrowser.treeView.Nodes[0].Nodes)
                    {
                        n.Expand();
                        if (n.Nodes != null && n.Nodes.Count > 0)
                        {
                            foreach (TreeNode n1 in n.Nodes)
                            {
                                n1.Expand();
                            }
                        }
                    }
                }
                bidBrowser.treeView.SelectedNode = bidBrowser.treeView.Nodes[0];
            }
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
            // A null row adds no levels and no map entry, and parent is returned unchanged.
            if (dr != null)
            {
                foreach (string field in groupingFields)
                {
                    if (bidBrowser._dataTable.Columns.Contains(field))
                    {
                        var fieldValue = dr[field];

                        // Only when a uid is given are space and room values replaced by the name
                        // of the spatial element found through the relations. The number fields
                        // also take that Name. The row's own value is kept when no spatial element
                        // is found.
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
                        // An existing child whose tag holds an equal FieldValue is reused, which
                        // merges rows with the same value into one branch. The comparison uses
                        // Equals on the boxed value, so the types must match as well as the
                        // values.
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
                            // DBNull and empty strings both print as empty, so these rows share
                            // one node with the localized empty caption. The tag keeps the raw
                            // value for later matching.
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
                        // Descends so that the next grouping field nests under this node.
                        parent = node;
                    }
                }

                // The deepest node reached, or the incoming parent when no field matched, always
                // gets a map entry, even when no row is added to it.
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
        /// Adds a node for the row's element, labelled with its type name and element ID, maps it
        /// to the row and returns it. When the row holds no element info, parent is returned
        /// unchanged.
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
                    parent = parent.Nodes.Add(typeName+";  "+ "ID : " + elInfo.Element.Id.IntegerValue);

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
            // Returning the new node lets UpdateTree hang the related rows beneath the element.
            return parent;
        }
    }
}
