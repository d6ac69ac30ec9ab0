/*
 * Builds the bid browser's tree view from its element relations table. For each relation row it
 * finds the element's row in the main data table and files it under one node per grouping field.
 * It then adds a node for the element instance and, below that, one child per related row. Every
 * created node is recorded in the browser's _treeRows map with the DataRows it stands for. All
 * state lives on bidBrowser, so that field must be set before UpdateTree is called.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text;
using System.Windows;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Mechanical;
using CrvApp = Autodesk.Revit.ApplicationServices.Application;
using TelveTor.ElementUtils;
using TelveTor.Geometry;
using System.Windows.Forms;
using ZenneNia.Extentions.Common.Controls.Modify3.Interfaces;
using TelveTor.ElementExtentions;
using ZenneNia.Extentions.Common.Controls.Modify3.Classes;


namespace ZenneNia.Extentions.Common.Controls.Modify2.Controllers
{
    class DefaultIntersectTreeViewController : ZenneNia.Extentions.Common.Controls.Modify3.Interfaces.ITreeViewController
    {
        /// <summary>
        /// Browser whose tree, data tables and _treeRows map this controller fills; every method
        /// reads through it.
        /// </summary>
        public BidBrowserModify2 bidBrowser;
        public void UpdateTree( List<string> groupFields )
        {
            // The map is keyed by TreeNode, so it is emptied together with the nodes it refers to.
            bidBrowser._treeRows.Clear();
            bidBrowser.treeView.Nodes.Clear();
            // Repainting stays suspended until the EndUpdate at the end of the method, after all
            // nodes are added.
            bidBrowser.treeView.BeginUpdate();
            TreeNode docNode = null;
            if(bidBrowser._uidoc != null && bidBrowser._uidoc.Document != null && bidBrowser._uidoc.Document.ProjectInformation != null && !string.IsNullOrEmpty( bidBrowser._uidoc.Document.ProjectInformation.Name ))
            {
                docNode = bidBrowser.treeView.Nodes.Add( bidBrowser._uidoc.Document.ProjectInformation.Name );
            }
            else
            {
                docNode = bidBrowser.treeView.Nodes.Add( Tallenex.Mui.Localization.GetString( "globalCaptionDocument" ) );
            }
            TreeNode parent = docNode;

            foreach( DataRow dataRow in bidBrowser.ElementRelations.Rows )
            {
                string valStr = dataRow[GlobalConstantsBid.ColumnName_ElementID].ToString();
                var drUnique = bidBrowser.GetDataRowUniqueID( bidBrowser._dataTable, valStr );
                // Each relation row starts its grouping path again from the document node.
                parent = docNode;
                List<DataRow> currentRows = bidBrowser.GetRelatedRows( valStr, bidBrowser._dataTable );
                // addToTreeRows is false, so the grouping leaf gets an entry in _treeRows but not
                // the element row itself; that row is attached to the instance node on the next
                // line.
                parent = CreateNode( groupFields, parent, drUnique, false );
                // Returns parent unchanged when the row has no element info, or when lookup throws
                // (for example on a null drUnique), so related rows then hang directly under the
                // last grouping node.
                parent = CreateInsatnceNode( parent, drUnique );
                if(currentRows != null && currentRows.Count > 0)
                {
                    foreach(DataRow currentDataRow in currentRows)
                    {
                        TreeNode elementNode = null;
                        TreeViewTag elementTag = null;
                        // Related rows carrying element info are captioned with the type name and
                        // integer element id, for example "Basic Wall;  ID : 12345"; others show
                        // their unique id.
                        ElementInfoCS createdBy = currentDataRow[GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid] as ElementInfoCS;
                        if(createdBy != null)
                        {
                            string category = "";
                            string family = "";
                            string name = "";
                            Space space = null;
                            TelveTor.ElementUtils.ElementInfoUtils.GetFamilyAndTypeInfo( createdBy.Element, ref category, ref family, ref name, ref space );
                            elementNode = parent.Nodes.Add(
                               name + ";  ID : " + createdBy.Element.Id.IntegerValue.ToString() );
                            elementTag = new TreeViewTag( currentDataRow[GlobalConstantsBid.ColumnName_UNIQUE_ID].ToString(), currentDataRow[GlobalConstantsBid.ColumnName_UNIQUE_ID] );
                        }
                        else
                        {
                            elementNode = parent.Nodes.Add( currentDataRow[GlobalConstantsBid.ColumnName_UNIQUE_ID].ToString() );
                            elementTag = new TreeViewTag( currentDataRow[GlobalConstantsBid.ColumnName_UNIQUE_ID].ToString(), currentDataRow[GlobalConstantsBid.ColumnName_UNIQUE_ID] );
                        }
                        elementNode.Tag = elementTag;
                        // Guard against a duplicate key, since _treeRows.Add would throw if the
                        // node were already present.
                        if(!bidBrowser._treeRows.ContainsKey( elementNode ))
                        {
                            bidBrowser._treeRows.Add( elementNode, new List<DataRow>() );
                        }
                        bidBrowser._treeRows[elementNode].Add( currentDataRow );
                    }
                }
            }
            docNode.Expand();
            // When all rows fall under a single top-level group, that group is expanded too, so
            // the first level of content is visible.
            if(docNode.Nodes.Count == 1)
            {
                docNode.Nodes[0].Expand();
            }
            bidBrowser.treeView.SelectedNode = docNode;
            if (bidBrowser.SortTreeView)
            {
                bidBrowser._dataTable.DefaultView.Sort = "";
            }
            bidBrowser.treeView.EndUpdate();
        }
        /// <summary>
        /// Walks the grouping fields in order and returns the deepest node. For example, fields
        /// ["Category","Level"] and a row with "Walls","L1" give Document &gt; Walls &gt; L1. A
        /// later row with "Walls","L2" reuses the Walls node and adds only L2. Fields missing from
        /// the data table are skipped. A null row returns parent untouched.
        /// </summary>
        private TreeNode CreateNode( List<string> groupingFields, TreeNode parent, DataRow dr, bool addToTreeRows = true )
        {
            if(dr != null)
            {
                foreach(string fieldName1 in groupingFields)
                {
                    if(bidBrowser._dataTable.Columns.Contains( fieldName1 ))
                    {
                        object value = dr[fieldName1];
                        TreeNode node = null;
                        foreach(TreeNode childNode in parent.Nodes)
                        {
                            TreeViewTag tag = childNode.Tag as TreeViewTag;
                            // An existing sibling is matched by comparing the row value with the
                            // value stored in its tag, so captions are never compared.
                            if(tag != null && value.Equals( tag.FieldValue ))
                            {
                                node = childNode;
                                break;
                            }
                        }
                        if(node == null)
                        {
                            TreeViewTag tag = null;
                            var valStr = "";
                            System.Drawing.Color foreColor = System.Drawing.Color.Black;
                            // DataRow cells hold DBNull rather than null, and DBNull.ToString() is
                            // empty, so database nulls land under the localized empty caption.
                            if(value == null || string.IsNullOrEmpty( value.ToString() ))
                            {
                                node = parent.Nodes.Add( ZenneNia.Extentions.Utilities.TranslationUtilities.GetMessageText( "globalCaptionEmptyPlus" ) );
                                tag = new TreeViewTag( fieldName1, value, valStr, foreColor );
                            }
                            else if(valStr != "")
                            {
                                node = parent.Nodes.Add( valStr );
                                tag = new TreeViewTag( fieldName1, value, valStr, foreColor );
                            }
                            else
                            {
                                node = parent.Nodes.Add( value.ToString() );
                                tag = new TreeViewTag( fieldName1, value, valStr, foreColor );
                            }
                            node.Tag = tag;
                            node.ForeColor = foreColor;
                        }
                        parent = node;
                    }
                }
                // The final grouping node is registered even when no row is added to it, so later
                // lookups by node find an entry.
                if(!bidBrowser._treeRows.ContainsKey( parent ))
                {
                    bidBrowser._treeRows.Add( parent, new List<DataRow>() );
                }
                if(addToTreeRows)
                {
                    bidBrowser._treeRows[parent].Add( dr );
                }
            }
            return parent;
        }
        /// <summary>
        /// Adds one node for the element behind the row, tagged with its unique id, and registers
        /// the row under it. Returns that new node, or the given parent when there is no element.
        /// Any exception is swallowed and the parent is returned.
        /// </summary>
        private TreeNode CreateInsatnceNode(TreeNode parent, DataRow dr )
        {
            try
            {
                ElementInfoCS createdBy = dr[GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid] as ElementInfoCS;
                if(createdBy != null && createdBy.Element != null)
                {
                    string category = "";
                    string family = "";
                    string name = "";
                    Space space = null;
                    TelveTor.ElementUtils.ElementInfoUtils.GetFamilyAndTypeInfo( createdBy.Element, ref category, ref family, ref name, ref space );
                    parent = parent.Nodes.Add(
                       name + ";  ID : " + createdBy.Element.Id.IntegerValue.ToString() );
                    parent.Tag = new TreeViewTag( dr[GlobalConstantsBid.ColumnName_UNIQUE_ID].ToString(), dr[GlobalConstantsBid.ColumnName_UNIQUE_ID] );
                    if(!bidBrowser._treeRows.ContainsKey( parent ))
                    {
                        bidBrowser._treeRows.Add( parent, new List<DataRow>() );
                    }
                    bidBrowser._treeRows[parent].Add( dr );
                }
            }
            catch
            {
                ;
            }
            return parent;
        }
    }
}
