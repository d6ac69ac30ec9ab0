using System;
using System.IO;
using TelveTor.DebugUtilities;
using ZenneNia.Extentions.Common.Controls.Modify3.Controllers;
using ZenneNia.Extentions.Utilities;

namespace ZenneNia.Extentions.Common.Controls.Modify2.Controllers
{
    /// <summary>
    /// The Modify browser's sort and filter per category and saved configuration: the tree node's
    /// path as the row filter, kept with the grid's filter and sort in a file named after the
    /// configuration (SortFilterController3 for the browser), and put back on the browser.
    /// </summary>
    public class SortFilterController2 : SortFilterController3
    {
        private readonly string _appSubFolder;

        public SortFilterController2(string appSubFolder) : base(appSubFolder)
        {
            _appSubFolder = appSubFolder;
        }

        public SortFilterSerialization2 Deserialize(string categoryName, string serializationName)
        {
            try
            {
                return ApplicationData.DeserializeXml(typeof(SortFilterSerialization2), Path.Combine(_appSubFolder, categoryName, serializationName), true)
                    as SortFilterSerialization2;
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(" SortFilterController2.Deserialize  ", ex);
            }
            return null;
        }

        /// <summary>Puts the saved sort and filter of the configuration on the browser.</summary>
        public void SetSortAndFilter(ref BidBrowserModify2 bidBrowser, string categoryName, string serializationName)
        {
            SortFilterSerialization2 sfs = Deserialize(categoryName, serializationName);
            if (sfs == null)
                return;
            bidBrowser.Sort = sfs.Sort;
            bidBrowser.RowFilter = sfs.RowFilter;
            bidBrowser.RowFilterGrid = sfs.RowFilterGrid;
            bidBrowser.CollectUiData();
            bidBrowser.SetUiData();
        }
    }

    /// <summary>The saved sort, tree filter and grid filter of a browser.</summary>
    public class SortFilterSerialization2 : SortEPP
    {
    }
}
