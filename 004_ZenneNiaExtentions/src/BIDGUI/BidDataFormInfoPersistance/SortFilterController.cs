/*
 * Turns a tree node's chain of ancestors into a row filter on a UcBidData control's
 * filter-and-sort component, and saves and restores that component's sort and filter lists as XML
 * files stored by subfolder, category and configuration name. The row filter is built from the
 * tags collected from the selected node up to, but not including, the root; if no tags are found
 * or anything throws, the filter is cleared instead. Serialize copies Sort, RowFilter and
 * RowFilterGrid into a SortFilterSerialization and writes it. SetSortAndFilter reads one back,
 * assigns the three lists, then calls CollectUiData before SetUiData. SortFilterSerialization can
 * also test an element against its RowFilter pairs.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;

using ZenneNia.Extentions.BIDGUI.UserControls;
using ZenneNia.Extentions.Common.EventHandlers;
using ZenneNia.Extentions.Utilities;

using TelveTor.Global;
using TelveTor.ElementExtentions;
using TelveTor.ElementExtentions.StorageClasses;
using TelveTor.DebugUtilities;
using ZenneNia.Extentions.Common.Controls;


namespace ZenneNia.Extentions.BIDGUI.BidDataFormInfoPersistance
{
    public class SortFilterController
    {
        /// <summary>
        /// Default subfolder, replaced by whatever the constructor receives.
        /// </summary>
        string _appSubFolder = GlobalConstants.Folder_SortingFilters;

        public bool FromSelection;

        public string AppSubFolder
        {
            get { return _appSubFolder; }
            set { _appSubFolder = value; }
        }

        public SortFilterController(string appSubFolder) 
        {
            _appSubFolder = appSubFolder;
        }

        /// <summary>
        /// Set the row filter of a UcBidData control 
        /// using a TreeNode object.
        /// </summary>
        public void SetRowFilter(UcBidData bidData, TreeNode node)
        {
            // Passing true means the sort list is cleared along with the filter change.
            SetRowFilter( bidData,  node, true);
        }

        /// <summary>
        /// Set the row filter of a UcBidData control 
        /// using a TreeNode object.
        /// </summary>
        public void SetRowFilter(UcBidData bidData, TreeNode node, bool clearSelect)
        {
            try
            {
                List<BidBrowserTreeViewTag> fields = new List<BidBrowserTreeViewTag>();
                // Fields come out ordered from the given node outward; for root -> A -> B, passing
                // B yields [B's tag, A's tag], and passing the root yields an empty list.
                SetRowFilter(node, ref fields);

                // With fields present the filter is replaced and the method returns; if
                // FilterAndSortControl is null, nothing changes and nothing is cleared.
                if (fields.Count > 0)
                {
                    if (bidData.FilterAndSortControl != null)
                    { bidData.FilterAndSortControl.RowFilter = DataSetUtilities.GetKeyValueList4RowFilter(fields); 
                    if(clearSelect){ bidData.FilterAndSortControl.Sort.Clear(); }}

                    return;
                }
            }
            catch
            { }

            // Reached when the node is the root or anything above threw, for example a null node
            // failing on node.Parent, so the filter is emptied rather than left stale.
            if (bidData.FilterAndSortControl != null && 
                bidData.FilterAndSortControl.RowFilter != null)
            { bidData.FilterAndSortControl.RowFilter.Clear(); }

            if (clearSelect)
            {
                if (bidData.FilterAndSortControl != null &&
                    bidData.FilterAndSortControl.Sort != null)
                { bidData.FilterAndSortControl.Sort.Clear(); }
            }
        }

        /// <summary>
        /// Recursive method that collects the tags of a TreeNode 
        /// and its parents, excluding the root node
        /// </summary>
        private void SetRowFilter(TreeNode node, ref List<BidBrowserTreeViewTag> fields)
        {
            // The root contributes nothing and ends the recursion.
            if (node.Parent == null) { return; }
            // A Tag that is not a BidBrowserTreeViewTag is added as null by the as cast.
            fields.Add(node.Tag as BidBrowserTreeViewTag);
            SetRowFilter(node.Parent, ref fields);
        }


        /// <summary>
        /// Serialize the current sort and filter settings
        /// </summary>
        public void Serialize(string categoryName, 
                              string serializationName, 
                              UcBidData bidData)
        {
            SortFilterSerialization sfs = new SortFilterSerialization();
            // The lists are assigned by reference, so the object written holds the control's own
            // lists. There is no try block here, so a null FilterAndSortControl throws to the
            // caller.
            sfs.Sort = bidData.FilterAndSortControl.Sort;
            sfs.RowFilter = bidData.FilterAndSortControl.RowFilter;
            sfs.RowFilterGrid = bidData.FilterAndSortControl.RowFilterGrid;
            // The name is used as given, whereas Rename and Delete append ".xml" themselves.
            string path = System.IO.Path.Combine(_appSubFolder, categoryName, serializationName);
            ApplicationData.SerializeXml(sfs, path);
        }

        /// <summary>
        /// Serialize the current sort and filter settings to fullPath
        /// </summary>
        public void Serialize(string fullPath,
                              UcBidData bidData)
        {
            SortFilterSerialization sfs = new SortFilterSerialization();
            sfs.Sort = bidData.FilterAndSortControl.Sort;
            sfs.RowFilter = bidData.FilterAndSortControl.RowFilter;
            sfs.RowFilterGrid = bidData.FilterAndSortControl.RowFilterGrid;
            // Takes a complete path instead of building one from the subfolder and category.
            ApplicationData.SerializeXmlWithPath(sfs, fullPath);
        }

        /// <summary>
        /// Deserialize from the output folder
        /// </summary>
        public SortFilterSerialization Deserialize(string categoryName, string serializationName)
        {
            try
            {
                string path = System.IO.Path.Combine(_appSubFolder, categoryName, serializationName);
                // A result of another type becomes null through the as cast, and failures are
                // logged and also give null, so callers must check for null.
                SortFilterSerialization sfs = ApplicationData.DeserializeXml(typeof(SortFilterSerialization), path) 
                    as SortFilterSerialization;
                return sfs;
            }
            catch (Exception ex)
            { DebugUtils.WriteLine(" aaaa  ", ex); }
            return null;
        }

        /// <summary>
        /// Deserialize from the path sfsPath
        /// </summary>
        public SortFilterSerialization Deserialize(string sfsPath)
        {
            try
            {
                SortFilterSerialization sfs = ApplicationData.DeserializeXml(typeof(SortFilterSerialization), sfsPath) 
                    as SortFilterSerialization;
                return sfs;
            }
            catch (Exception ex)
            { DebugUtils.WriteLine(" aaaa  ", ex); }
            return null;
        }

        /// <summary>
        /// Sets the sorting and filtering from the serialized folders
        /// when exactly one category is given
        /// </summary>
        public void SetSortAndFilter_scrap(ref UcBidData bidData, 
                                           HashSet<string> categoryNames, string serializationName)
        {
            try
            {
                // Any count other than one does nothing; two categories leave the control
                // unchanged.
                if (categoryNames.Count == 1)
                {
                    string categoryName = categoryNames.FirstOrDefault();
                    SetSortAndFilter(ref bidData, categoryName, serializationName);
                }
            }
            catch(Exception ex)
            { DebugUtils.WriteLine(" SetSortAndFilter(ref BidBrowserModify2 bidBrowser, HashSet<string> categoryNames, string serializationName)  ", ex); }
        }

        /// <summary>
        /// Sets the sorting and filtering from the serialized folders
        /// </summary>
        public virtual void SetSortAndFilter(ref UcBidData bidData, 
                                             string categoryName, string serializationName)
        {
            try
            {
                SortFilterSerialization sfs = Deserialize(categoryName, serializationName);
                // A missing or unreadable file yields null here, which leaves the current settings
                // untouched.
                if (sfs != null && bidData.FilterAndSortControl != null)
                { 
                    bidData.FilterAndSortControl.Sort = sfs.Sort;
                    bidData.FilterAndSortControl.RowFilter = sfs.RowFilter;
                    bidData.FilterAndSortControl.RowFilterGrid = sfs.RowFilterGrid;
                    // These two calls run only after all three lists are set, so both see the
                    // restored values.
                    bidData.FilterAndSortControl.CollectUiData();
                    bidData.FilterAndSortControl.SetUiData();
                }
            }
            catch(Exception ex)
            { DebugUtils.WriteLine(" SetSortAndFilter(ref BidBrowserModify2 bidBrowser, string categoryName, string serializationName)  ", ex); }
        }


        /// <summary>
        /// Event handler form: only the first entry of e.Objects is used, so the list needs at
        /// least one item.
        /// </summary>
        public void SetRowFilter(object sender, ListOfObjectsEventArgs e)
        {
            UcBidData bidData = sender as UcBidData;
            TreeNode node = e.Objects[0] as TreeNode;
            SetRowFilter(bidData, node);
        }

        /// <summary>
        /// Renames a sort and filter configuration file in the category folder
        /// </summary>
        public void Rename(string categoryName, string oldConfigName, string configurationName)
        {
            try
            {
                // Both names get ".xml" appended before the rename.
                string oldconfigName = System.IO.Path.Combine(_appSubFolder, categoryName, oldConfigName + ".xml");
                string configName = System.IO.Path.Combine(_appSubFolder, categoryName, configurationName + ".xml");

                ApplicationData.RenameFile(oldconfigName, configName);
            }
            catch(Exception ex)
            { DebugUtils.WriteLine(" aaaa  ", ex); }
        }

        /// <summary>
        /// Deletes a sort and filter configuration file in the category folder
        /// </summary>
        public void Delete(string categoryName, string configurationName)
        {
            try
            {
                string configName = System.IO.Path.Combine(_appSubFolder, categoryName, configurationName + ".xml");
                // Removal goes through ApplicationData.GetFileName with its second argument set to
                // true; failures are logged, not thrown.
                ApplicationData.GetFileName(configName, true);
            }
            catch(Exception ex)
            { DebugUtils.WriteLine(" aaaa  ", ex); }
        }
    }

    /// <summary>
    /// Holds the three lists that are written to and read from XML; the public fields and the
    /// parameterless constructor let the object be rebuilt field by field.
    /// </summary>
    public class SortFilterSerialization
    {
        public List<string> Sort;

        public List<KeyValue> RowFilter;
        public List<KeyValue> RowFilterGrid;

        public SortFilterSerialization() { }

        /// <summary>
        /// Returns true only if every RowFilter pair matches the element's value for that key, so
        /// an empty RowFilter passes any element. A null RowFilter throws inside the try, which
        /// logs and returns false. Sort and RowFilterGrid play no part here.
        /// </summary>
        public bool CheckElement(ElementInfoCS elementInfoA)
        {
            try
            {
                foreach(KeyValue kv in RowFilter)
                {
                    string val = ElementInfoCS.GetValueString(elementInfoA, kv.Key, null);
                    // String inequality is ordinal and case-sensitive: with the pair (Type,
                    // "Wall"), an element whose value is "wall" fails.
                    if( val != kv.Value) { return false; }
                }

                return true;
            }
            catch (Exception ex)
            { DebugUtils.WriteLine(" aaaa  ", ex); }
            return false;
        }
    }
}
