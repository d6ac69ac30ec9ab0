/*
 * Turns the selected tree node into a row filter on an IBidBrowserSort, and stores, renames and
 * removes saved sort and filter settings. The filter is built by walking from the node up towards
 * the root and turning each node's tag into key/value pairs. When nothing is collected or an error
 * occurs, the filter is cleared instead. Saved settings live under the application subfolder, then
 * under the category name.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;
using ZenneNia.Extentions.Common.Controls.Modify3.Interfaces;
using ZenneNia.Extentions.Common.EventHandlers;
using ZenneNia.Extentions.Utilities;
using TelveTor.DebugUtilities;
using TelveTor.ElementExtentions.StorageClasses;

namespace ZenneNia.Extentions.Common.Controls.Modify3.Controllers
{
  public class SortFilterController3
  {
    public bool FromSelection = false;

    public SortFilterController3(string appSubFolder)
    {
      // The only constructor overwrites the "SFS" initializer, so the folder is always the
      // constructor argument.
      _appSubFolder = appSubFolder;
    }

    private string _appSubFolder = "SFS";
    public void SetRowFilter(IBidBrowserSort bidBrowserSort, TreeNode node)
    {
      SetRowFilter(bidBrowserSort, node, true);
    }

    public void SetRowFilter(IBidBrowserSort bidBrowserSort, TreeNode node, bool clearSelect)
    {
      try
      {
        List<BidBrowserTreeViewTag> fields = new List<BidBrowserTreeViewTag>();

        SetRowFilter(node, ref fields);

        // Example: in root > "Walls" > "Basic" with "Basic" selected, the "Basic" tag and then the
        // "Walls" tag are collected. Selecting the root collects nothing and falls through to
        // clearing.
        if (fields.Count > 0)
        {
          bidBrowserSort.RowFilter = DataSetUtilities.GetKeyValueList4RowFilter(fields);
          if (clearSelect)
          {
            bidBrowserSort.Sort.Clear();
          }
          return;
        }
      }
      catch
      {
      }
      bidBrowserSort.RowFilter.Clear();
      if (clearSelect)
      {
        bidBrowserSort.Sort.Clear();
      }
    }

    /// <summary>
    /// Recursion stops at the node that has no parent, so the root's tag is never included. A tag
    /// that is not a BidBrowserTreeViewTag adds null.
    /// </summary>
    private void SetRowFilter(TreeNode node, ref List<BidBrowserTreeViewTag> fields)
    {
      if (node.Parent == null)
      {
        return;
      }
      BidBrowserTreeViewTag bidBrowserTreeViewTag = node.Tag as BidBrowserTreeViewTag;
      fields.Add(bidBrowserTreeViewTag);
      SetRowFilter(node.Parent, ref fields);
    }

    public void Serialize(string categoryName, string serializationName, IBidBrowserSort bidBrowserSort)
    {
      // Copies the three list references into the serialization object.
      ZenneNia.Extentions.Common.Controls.Modify2.Controllers.SortFilterSerialization2 sortFilterSerialization = new ZenneNia.Extentions.Common.Controls.Modify2.Controllers.SortFilterSerialization2();
      sortFilterSerialization.Sort = bidBrowserSort.Sort;
      sortFilterSerialization.RowFilter = bidBrowserSort.RowFilter;
      sortFilterSerialization.RowFilterGrid = bidBrowserSort.RowFilterGrid;

      // The name is used as given, whereas Rename and Delete append ".xml" themselves.
      string path = Path.Combine(_appSubFolder, categoryName, serializationName);

      ApplicationData.SerializeXml(sortFilterSerialization, path);
    }
    public void SetRowFilter(object sender, ListOfObjectsEventArgs e)
    { 
      IBidBrowserSort bidBrowserSort = sender as IBidBrowserSort;

      // Only the first object is used, and it must be a TreeNode.
      TreeNode node = e.Objects[0] as TreeNode;

      SetRowFilter(bidBrowserSort, node);
    }
    public void Rename(string categoryName, string oldConfigName, string configurationName)
    {
      try
      {
        string oldConfigPathName = Path.Combine(_appSubFolder, categoryName, oldConfigName + ".xml");
        string configPathName = Path.Combine(_appSubFolder, categoryName, configurationName + ".xml");

        ApplicationData.RenameFile(oldConfigPathName, configPathName);
      }
      catch(Exception ex)
      {
        // Failures are only written to the debug log.
        DebugUtils.WriteLine(" aaaa  ", ex);
      }
    }
    public void Delete(string categoryName, string configurationName)
    {
      try
      {
        string configPathName = Path.Combine(_appSubFolder, categoryName, configurationName + ".xml");

        ApplicationData.GetFileName(configPathName, true);
      }   
      catch(Exception ex)
      {
        DebugUtils.WriteLine(" aaaa  ", ex);
      }
    }

  }
}
