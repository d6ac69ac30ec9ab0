/*
 * Builds the openings tree in the bid browser's tree view from its element-relation rows and keeps
 * a map from each created node to the data rows it stands for. UpdateTree walks every row of
 * ElementRelations and looks up the matching row in the browser's data table, additional-info
 * table and related rows. It nests each row under grouping nodes made by NewMethod, which reuses a
 * sibling whose tag already holds the same field value. Below that path it adds an opening node,
 * or a placeholder for virtual rows, plus one node per related row. Nodes that receive rows are
 * registered in bidBrowser._treeRows, which the browser shares, and SetImages later marks grouping
 * nodes by their tag's field name.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

using Autodesk.Revit.DB.Mechanical;

using TelveTor.ElementExtentions;

using ZenneNia.Extentions.Common.Openings;

using ZenneNia.Extentions.Common.Controls.Modify3.Classes;
using ZenneNia.Extentions.Common.Controls.Modify3.Interfaces;

using TelveTor.ElementUtils;
using ZenneNia.Extentions.Common.Controls.Modify2;
using Mui = Tallenex.Mui;

namespace ZenneNia.Extentions.Common.Controls.Modify2.Controllers
{
    /// <summary>
    /// UpdateTree and the node helpers all dereference bidBrowser, so it must be assigned before
    /// they run.
    /// </summary>
    public class OpeningsTreeView : OpeningsTreeViewInvisbleGroupingFields, ITreeViewController
    {
        public OpeningsProjectInfoPersistence _openingsPersistance;

        /// <summary>
        /// Browser whose tree view, tables and _treeRows map this controller reads and rewrites; it
        /// is not created here.
        /// </summary>
        public BidBrowserModify2 bidBrowser;

        /// <summary>
        /// Rebuilds the whole tree from scratch, with groupFields giving the grouping levels from
        /// outermost to innermost.
        /// </summary>
        public void UpdateTree(List<string> groupFields)
        {
            List<string> invisibleGroupingFields = new List<string>();
            if (groupFields != null)
            {
                invisibleGroupingFields.AddRange(groupFields);
            }
            invisibleGroupingFields.Remove(GlobalParametersOpenings.ChangeTypeOpeningFiledName);
            invisibleGroupingFields.Remove("OpeningUID");

            bidBrowser.treeView.EndUpdate();
            bidBrowser.treeView.BeginUpdate();

            // Clearing _treeRows together with the nodes keeps the map from holding nodes that are
            // no longer in the tree.
            bidBrowser._treeRows.Clear();
            bidBrowser.treeView.Nodes.Clear();

            TreeNode rootNode = null;
            // The root caption is the project name when a document with a non-empty project name
            // is open, otherwise a localized generic document caption.
            if (bidBrowser._uidoc != null && bidBrowser._uidoc.Document != null
                && bidBrowser._uidoc.Document.ProjectInformation != null && 
                !string.IsNullOrEmpty(bidBrowser._uidoc.Document.ProjectInformation.Name)
                )
            {
                rootNode = bidBrowser.treeView.Nodes.Add(bidBrowser._uidoc.Document.ProjectInformation.Name);
            }
            else 
            {
                rootNode = bidBrowser.treeView.Nodes.Add(Mui.Localization.GetString("globalCaptionDocument"));
            }

            var node = rootNode;

            // Each relation row yields an element ID string s that keys the lookups into the data
            // table, the additional info and the related rows.
            foreach (DataRow dr in bidBrowser.ElementRelations.Rows)
            {
                string s = dr[GlobalConstantsBid.ColumnName_ElementID].ToString();

                DataRow drUnique = bidBrowser.GetDataRowUniqueID(bidBrowser._dataTable, s);

                // Every row starts again from the root, so its grouping path is built
                // independently of the previous row's path.
                node = rootNode;
                var relatedRows = bidBrowser.GetRelatedRows(s, bidBrowser._dataTable);
                bool IS_VIRTUAL_ROW = false;
                // A missing IS_VIRTUAL_ROW column, a DBNull value or a null drUnique makes this
                // cast throw, and the row is then treated as not virtual.
                try
                {
                    IS_VIRTUAL_ROW = (bool)(drUnique["IS_VIRTUAL_ROW"]);
                }
                catch
                {
                }

                DataRow drAdd = bidBrowser.GetAditionalInfoDataRowUniqueID(bidBrowser.AdditionalInfo, s);
                // When additional info exists, FindCreteChangeRow picks or creates a node under
                // the root from that info and the invisible grouping fields, and the grouping path
                // continues below it.
                if (drAdd != null)
                {
                    node = bidBrowser.FindCreteChangeRow(node, drAdd, InvisibleGroupingFields);
                }

                if (IS_VIRTUAL_ROW)
                {
                    try
                    {
                        DataRow adi = bidBrowser.GetAditionalInfoDataRowUniqueID(bidBrowser.AdditionalInfo, s);
                        if (adi != null)
                        {
                            OpeningInfo info
                                = adi[GlobalConstantsBid.ColumnName_OpeningInfo] as
                                OpeningInfo;
                        }
                    }
                    catch  
                    {}

                    // With related rows present, a virtual row is grouped through a detached copy
                    // rather than drUnique itself; for virtual rows NewMethod registers the end
                    // node in _treeRows but does not add the row to it.
                    if (relatedRows != null && relatedRows.Count > 0)
                    {
                        var r = CopyDataRow(drUnique);
                        node = NewMethod(groupFields, node, r, IS_VIRTUAL_ROW);
                    }
                    else
                    {
                        node = NewMethod(groupFields, node, drUnique, IS_VIRTUAL_ROW);
                    }
                }
                else
                {
                    node = NewMethod(groupFields, node, drUnique);
                }
                // Real rows get an "Opening" node from CreateOpeningNode; virtual rows get a "New
                // Opening" node whose tag holds a fresh GUID as its field value, so no two
                // placeholders share a tag value.
                if (!IS_VIRTUAL_ROW)
                {
                    node = CreateOpeningNode(node, drUnique);
                }
                else
                {
                    node = node.Nodes.Add("New Opening");
                    var t = new TreeViewTag("new", Guid.NewGuid().ToString(), "New Opening");
                    DataRow drOpeningInfo = bidBrowser.GetAditionalInfoDataRowUniqueID(bidBrowser.AdditionalInfo,
                        drUnique[GlobalConstantsBid.ColumnName_UNIQUE_ID].ToString());
                    // This reads extra info for the row's unique ID. If there is none,
                    // OpeningInf is left unset.
                    if (drOpeningInfo != null)
                        t.OpeningInf = drOpeningInfo[GlobalConstantsBid.ColumnName_OpeningInfo] as OpeningInfo;
                    node.Tag = t;
                }
                // Whatever node ends the path is drawn blue: the opening node, the placeholder, or
                // the last grouping node when CreateOpeningNode added nothing.
                node.ForeColor = System.Drawing.Color.Blue;


                // A virtual row gets a child captioned "family: type" when either part is known,
                // else a fixed caption, and drUnique is mapped to that child; for example
                // familyName "" and typeName "T" give ": T".
                if (IS_VIRTUAL_ROW)
                {
                    try
                    {
                        {
                            string familyName = "";
                            string typeName = "";

                            try
                            {
                                ElementInfoCS ei = drUnique[GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid] as ElementInfoCS;
                                if (ei != null && ei.Element != null)
                                {
                                    string categoryName1 = "";
                                    Space fi = null;
                                    ElementInfoUtils.GetFamilyAndTypeInfo(ei.Element, ref familyName, ref typeName, ref categoryName1, ref fi);
                                }
                            }
                            catch { }
                            string caption = "Opening from xml";
                            if (!string.IsNullOrWhiteSpace(familyName) ||
                                !string.IsNullOrWhiteSpace(typeName))
                            {
                                caption = familyName + ": " + typeName;
                            }

                            var nodOpening = node.Nodes.Add(caption);
                            if (!bidBrowser._treeRows.ContainsKey(nodOpening))
                                bidBrowser._treeRows.Add(nodOpening, new List<DataRow>());

                            bidBrowser._treeRows[nodOpening].Add(drUnique);
                        }
                    }
                    catch { }
                }
                // Each related row becomes its own child under the current node, captioned with
                // its type name when it carries element info and with its unique ID otherwise, and
                // is mapped to that child.
                if (relatedRows != null && relatedRows.Count > 0)
                {
                    foreach (var r in relatedRows)
                    {
                        DataRow row = r;
                        TreeNode n = null;
                        TreeViewTag tag = null;

                        ElementInfoCS ei = row[GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid] as ElementInfoCS;
                        if (ei != null)
                        {
                            string familyName = "";
                            string typeName = "";
                            string categoryName1 = "";
                            Space fi = null;
                            ElementInfoUtils.GetFamilyAndTypeInfo(ei.Element, ref familyName, ref typeName, ref categoryName1, ref fi);
                            n = node.Nodes.Add(typeName);
                            tag = new TreeViewTag(@"ahaaa", row[GlobalConstantsBid.ColumnName_UNIQUE_ID].ToString());
                        }
                        else
                        {
                            n = node.Nodes.Add(row[GlobalConstantsBid.ColumnName_UNIQUE_ID].ToString());
                            tag = new TreeViewTag(@"ahaaa", row[GlobalConstantsBid.ColumnName_UNIQUE_ID].ToString());
                        }
                        n.Tag = tag;
                        if (!bidBrowser._treeRows.ContainsKey(n))
                            bidBrowser._treeRows.Add(n, new List<DataRow>());
                        bidBrowser._treeRows[n].Add(row);
                    }
                }
            }

            // The root is expanded, and so is its child when it has exactly one, so a single top
            // group opens without a click.
            rootNode.Expand();
            if (rootNode.Nodes.Count == 1)
            {
                rootNode.Nodes[0].Expand();
            }

            bidBrowser.treeView.SelectedNode = rootNode;

            bidBrowser.treeView.EndUpdate();
            // With SortTreeView set, the data table's default view sort is cleared after the
            // rebuild.
            if (bidBrowser.SortTreeView)
                bidBrowser._dataTable.DefaultView.Sort = "";

            // AcceptChanges leaves the additional-info and relation tables with no pending row
            // changes after the rebuild.
            bidBrowser.AdditionalInfo.AcceptChanges();
            bidBrowser.ElementRelations.AcceptChanges();
            bidBrowser.Refresh();
            bidBrowser.treeView.Refresh();

            bidBrowser.SelectFirstCellOfGrid();
        }

        /// <summary>
        /// Makes a detached row of the same table holding the same values; NewRow does not add it
        /// to the table, so grouping can use the copy without changing the table's rows.
        /// </summary>
        private DataRow CopyDataRow(DataRow drOrg)
        {
            DataRow dr = drOrg.Table.NewRow();
            dr.ItemArray = drOrg.ItemArray;
            return dr;
        }

        /// <summary>
        /// Descends one level per grouping field present in the data table, reusing the parent's
        /// child whose tag FieldValue equals the row's value and creating one otherwise; fields
        /// missing from the table are skipped. The last node gets a _treeRows entry, and the row is
        /// added to it only when isVirtualRow is false. A null row returns parent unchanged. For
        /// example fields [Level, Category] with values L1 and Ducts give Root &gt; L1 &gt; Ducts,
        /// and a later row with L1 and Pipes adds Pipes beside Ducts.
        /// </summary>
        private TreeNode NewMethod(List<string> groupingFields, TreeNode parent, DataRow dr, bool isVirtualRow = false)
        {
            if (dr != null)
            {
                foreach (var item in groupingFields)
                {
                    if (bidBrowser._dataTable.Columns.Contains(item))
                    {
                        var value = dr[item] as object;

                        TreeNode node1 = null;
                        foreach (TreeNode item1 in parent.Nodes)
                        {
                            var tagg = item1.Tag as TreeViewTag;
                            // Matching uses Equals on boxed values, so a value of another boxed
                            // type, such as an int against a long, does not match and a new
                            // sibling is created.
                            if (tagg != null && value.Equals(tagg.FieldValue))
                            {
                                string caption = "";
                                try
                                {
                                    // A reused change-type node gets its tag caption refreshed to
                                    // the change type's name; the node text itself is not changed.
                                    if (dr[item] is ElementChangeType)
                                    {
                                        caption = ElementChangeTypeUtils.GetName((ElementChangeType)dr[item]);
                                        tagg.Caption = caption;
                                        item1.Tag = tagg;
                                    }
                                }
                                catch
                                {
                                }

                                node1 = item1;
                                break;
                            }
                        }
                        if (node1 == null)
                        {
                            TreeViewTag tag = null;

                            string caption = "";
                            Color captionColor = Color.Black;
                            try
                            {
                                if (dr[item] is ElementChangeType)
                                {
                                    ElementChangeType ct = (ElementChangeType)dr[item];
                                    caption = ElementChangeTypeUtils.GetName(ct);
                                    captionColor = ElementChangeTypeUtils.GetColor(ct);
                                }
                            }
                            catch
                            {
                            }

                            // Caption choice for a new node: empty or DBNull values get the
                            // localized empty caption, change types their name and color, other
                            // visible fields the value text, and invisible fields the branch
                            // below.
                            if (value == null || string.IsNullOrEmpty(value.ToString()))
                            {
                                node1 = parent.Nodes.Add(ZenneNia.Extentions.Utilities.TranslationUtilities.GetMessageText("globalCaptionEmptyPlus"));
                                tag = new TreeViewTag(item, value, caption, captionColor);
                            }
                            else if (caption != "")
                            {
                                node1 = parent.Nodes.Add(caption);
                                tag = new TreeViewTag(item, value, caption, captionColor);
                            }
                            else if (!InvisibleGroupingFields.Contains(item))
                            {
                                node1 = parent.Nodes.Add(value.ToString());
                                tag = new TreeViewTag(item, value, caption, captionColor);
                            }
                            else
                            {
                                {
                                    string familyName = string.Empty;
                                    string typeName = string.Empty;
                                    string categoryName = string.Empty;
                                    Space instance = null;


                                    // The cast succeeds only when the field holds an
                                    // ElementChangeType, and ssss records whether it did.
                                    ElementChangeType ct = ElementChangeType.None;
                                    bool ssss = false;
                                    try
                                    {
                                        ct = (ElementChangeType)dr[item];
                                        ssss = true;
                                    }
                                    catch
                                    {
                                    }
                                    if (ssss)
                                    {
                                        switch (ct)
                                        {
                                            case ElementChangeType.None:
                                            case ElementChangeType.CriticalDamaged:
                                            case ElementChangeType.OpeningAdded:
                                                node1 = parent.Nodes.Add("New Opening");
                                                tag = new TreeViewTag(item, Guid.NewGuid().ToString(), "New Opening", captionColor);
                                                break;
                                            case ElementChangeType.DuctAddedByNLOpening:
                                            case ElementChangeType.DuctModified:
                                            case ElementChangeType.HostChanged:
                                                break;
                                            default:
                                                break;
                                        }
                                    }

                                    // The node made here becomes node1, so the tag and color set
                                    // below belong to this category or window-opening node.
                                    ElementInfoCS ei = dr[GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid] as ElementInfoCS;
                                    if (ei != null)
                                    {
                                        ElementInfoUtils.GetFamilyAndTypeInfo(ei.Element, ref familyName, ref typeName, ref categoryName, ref instance);
                                        node1 = parent.Nodes.Add(categoryName);
                                        tag = new TreeViewTag(item, value, caption, captionColor);
                                    }
                                    else
                                    {
                                        node1 = parent.Nodes.Add("New Window Opening");
                                        tag = new TreeViewTag(item, value, caption, captionColor);
                                    }

                                }
                            }

                            // Tag and color are set only on newly created nodes; reused nodes keep
                            // their own.
                            node1.Tag = tag;
                            node1.ForeColor = captionColor;

                        }

                        // The found or created node becomes the parent for the next grouping
                        // field.
                        parent = node1;
                    }
                }
                if (!bidBrowser._treeRows.ContainsKey(parent))
                    bidBrowser._treeRows.Add(parent, new List<DataRow>());
                if (!isVirtualRow)
                    bidBrowser._treeRows[parent].Add(dr);
            }
            return parent;
        }

        /// <summary>
        /// Adds a child named after the element's category, tags it with the row's unique ID and
        /// maps the row to it; a row without element info returns parent unchanged.
        /// </summary>
        private TreeNode CreateInsatnceNode(TreeNode parent, DataRow dr)
        {
            ElementInfoCS ei = dr[GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid] as ElementInfoCS;
            if (ei != null && ei.Element != null)
            {
                string familyName = "";
                string typeName = "";
                string categoryName = "";
                Space fi = null;
                ElementInfoUtils.GetFamilyAndTypeInfo(ei.Element, ref familyName, ref typeName, ref categoryName, ref fi);
                parent = parent.Nodes.Add(categoryName);
                parent.Tag = new TreeViewTag(@"ahaaa", dr[GlobalConstantsBid.ColumnName_UNIQUE_ID]);
                if (!bidBrowser._treeRows.ContainsKey(parent))
                    bidBrowser._treeRows.Add(parent, new List<DataRow>());
                bidBrowser._treeRows[parent].Add(dr);
            }
            return parent;
        }

        /// <summary>
        /// Adds an "Opening" node and under it a category node to which the row is mapped, and
        /// returns the "Opening" node, so later nodes for this row sit beside the category node.
        /// The "Opening" node itself gets no _treeRows entry, and a row without element info adds
        /// nothing and returns parent.
        /// </summary>
        private TreeNode CreateOpeningNode(TreeNode parent, DataRow dr)
        {
            ElementInfoCS ei = dr[GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid] as ElementInfoCS;
            if (ei != null && ei.Element != null)
            {
                parent = parent.Nodes.Add("Opening");
                parent.Tag = new TreeViewTag(@"ahaaa", dr[GlobalConstantsBid.ColumnName_UNIQUE_ID]);

                try
                {
                    ei = dr[GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid] as ElementInfoCS;
                    if (ei != null && ei.Element != null)
                    {
                        string familyName = "";
                        string typeName = "";
                        string categoryName = "";
                        Space fi = null;
                        ElementInfoUtils.GetFamilyAndTypeInfo(ei.Element, ref familyName, ref typeName, ref categoryName, ref fi);
                        var node = parent.Nodes.Add(categoryName);
                        node.Tag = new TreeViewTag(@"ahaaa", dr[GlobalConstantsBid.ColumnName_UNIQUE_ID]);

                        if (!bidBrowser._treeRows.ContainsKey(node))
                            bidBrowser._treeRows.Add(node, new List<DataRow>());
                        bidBrowser._treeRows[node].Add(dr);
                    }
                }
                catch { }
            }
            return parent;
        }

        /// <summary>
        /// Recursively, children first, sets image index 1 on every node whose tag field name is in
        /// groupFields; other nodes keep their image index.
        /// </summary>
        public void SetImages(TreeNode rootNode, List<string> groupFields)
        {
            foreach (TreeNode item in rootNode.Nodes)
            {
                SetImages(item, groupFields);
            }

            if (rootNode.Tag != null && rootNode.Tag as ZenneNia.Extentions.Common.Controls.Modify3.Classes.TreeViewTag != null)
            {
                ZenneNia.Extentions.Common.Controls.Modify3.Classes.TreeViewTag tag
                    = rootNode.Tag as ZenneNia.Extentions.Common.Controls.Modify3.Classes.TreeViewTag;
                if (groupFields.Contains(tag.FieldName))
                {
                    rootNode.ImageIndex = 1;
                    rootNode.SelectedImageIndex = 1;
                }
            }
        }
    }
}
