/*
 * Adds an openings mode to the browser window. ShowDialogOPENINGS2MODLESS hides four extra
 * columns, installs the openings display controller and runs the shared Prepare. SetOpenings then
 * writes opening values into every row and appends the virtual rows before the tree is first
 * built. SetOpenings also stores the virtual rows and both tables, so OpeningsTree can apply them
 * again whenever the browser has replaced its table. RefreshOpenings takes the tree controller off
 * during the heavy refresh and puts it back once the opening values are set.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using TelveTor.ElementExtentions;
using ZenneNia.Extentions.Common.Controls.Modify2.Controllers;
using ZenneNia.Extentions.Common.Controls.Modify3.Interfaces;
using ZenneNia.Extentions.Common.Openings;

namespace ZenneNia.Extentions.Common.Controls
{
    /// <summary>
    /// The window as the openings browser: the elements' rows (openings and their hosts) get their
    /// unique id, whether they are openings (shown) or hosts (shown on request), and the openings'
    /// records; a new opening not cut yet gets a virtual row of what it is cut for. The tree groups the
    /// openings by the change found on them (OpeningsTreeView), the grid hides the host rows on request
    /// (ShowDataTableOpenings).
    /// </summary>
    public partial class MODIFY2_TEST
    {
        /// <summary>
        /// These are the columns the openings mode adds. They are kept hidden and left out when
        /// virtual rows are filled from element parameters.
        /// </summary>
        private static readonly string[] OpeningColumns =
        {
            GlobalConstantsBid.ColumnName_UNIQUE_ID, GlobalConstantsBid.ColumnName_IS_VIRTUAL_ROW,
            GlobalConstantsBid.ZALTEZARowVisible_ParameterName, GlobalConstantsBid.ColumnName_OpeningInfo
        };

        /// <summary>Prepares the browser for the openings; false when there is nothing to show.</summary>
        public bool ShowDialogOPENINGS2MODLESS(UIApplication uiApp, List<Tuple<ElementInfoCS, DataRow>> virtualRows, List<Document> allDocuments,
            List<ElementInfoCS> elements, HashSet<ElementInfoCS> selectedElements, string categorySelectedParametersXmlFile,
            List<DocumentInfo> linkedDocumentsInfo, List<OpeningInfo> allOpenings, DataTable elementRelations, DataTable additionalInfo,
            Action<bool> refreshChanges)
        {
            // The names are registered as hidden before any table exists; SetOpenings adds the
            // columns themselves later.
            foreach (string column in OpeningColumns)
                elementBrowser.hiddenColumns.Add(column);
            elementBrowser.bidBrowser._displayDTController = new ShowDataTableOpenings();
            // When Prepare fails, neither the openings values nor the tree are set up, and the
            // caller gets false.
            if (!Prepare(uiApp, allDocuments, elements, selectedElements, categorySelectedParametersXmlFile))
                return false;
            SetOpenings(virtualRows, elementRelations, additionalInfo);
            // The tree controller is made only after SetOpenings, so its first UpdateTree already
            // finds UNIQUE_ID and does not apply the openings a second time.
            elementBrowser.bidBrowser.treeViewController = new OpeningsTree { Form = this, Tree = new OpeningsTreeView { bidBrowser = elementBrowser.bidBrowser } };
            elementBrowser.bidBrowser.UpdateTree();
            // The result only reports whether any openings exist; the browser is prepared either
            // way, and allOpenings serves this count alone.
            return allOpenings != null && allOpenings.Count > 0;
        }

        /// <summary>Shows the openings read again (the tree is rebuilt by the caller).</summary>
        public void RefreshOpenings(List<Tuple<ElementInfoCS, DataRow>> virtualRows, List<ElementInfoCS> elements, DataTable elementRelations, DataTable additionalInfo)
        {
            // The current controller is held in a local, cleared for RefreshDataHEAVY and
            // SetOpenings, and restored afterwards. Any tree update during the refresh therefore
            // finds no controller.
            BidBrowserModify2 browser = elementBrowser.bidBrowser;
            ITreeViewController tree = browser.treeViewController;
            browser.treeViewController = null;
            elementBrowser._allElements = elements;
            // Every category of the new element list is selected again, so categories that first
            // appear in this refresh are shown too.
            elementBrowser._selectedCategories = elementBrowser.GetAllElementsCategories().Values.ToList();
            elementBrowser.RefreshDataHEAVY(false, false);
            SetOpenings(virtualRows, elementRelations, additionalInfo);
            browser.treeViewController = tree;
        }

        /// <summary>
        /// The openings tree over a table the browser may have built anew (a saved configuration
        /// loaded, other categories picked): the new table gets the openings' values first.
        /// </summary>
        private class OpeningsTree : ITreeViewController
        {
            public MODIFY2_TEST Form;
            public OpeningsTreeView Tree;

            public void UpdateTree(List<string> groupFields)
            {
                BidBrowserModify2 browser = Form.elementBrowser.bidBrowser;
                // A table without UNIQUE_ID was built by the browser after the last SetOpenings.
                // The stored virtual rows and the browser's own relation tables are applied to it
                // before grouping.
                if (!Form.elementBrowser._dataTable.Columns.Contains(GlobalConstantsBid.ColumnName_UNIQUE_ID))
                    Form.SetOpenings(Form._virtualRows, browser.ElementRelations, browser.AdditionalInfo);
                Tree.UpdateTree(groupFields);
            }
        }

        /// <summary>
        /// These are kept so that OpeningsTree can put the same virtual rows into a table the
        /// browser builds anew.
        /// </summary>
        private List<Tuple<ElementInfoCS, DataRow>> _virtualRows = new List<Tuple<ElementInfoCS, DataRow>>();

        /// <summary>
        /// Each call appends the virtual rows, so it is meant for a table that does not hold them
        /// yet: a new table, or one just refreshed.
        /// </summary>
        private void SetOpenings(List<Tuple<ElementInfoCS, DataRow>> virtualRows, DataTable elementRelations, DataTable additionalInfo)
        {
            _virtualRows = virtualRows;
            BidBrowserModify2 browser = elementBrowser.bidBrowser;
            browser.ElementRelations = elementRelations;
            browser.AdditionalInfo = additionalInfo;
            DataTable table = elementBrowser._dataTable;
            if (!table.Columns.Contains(GlobalConstantsBid.ColumnName_UNIQUE_ID))
            {
                table.Columns.Add(GlobalConstantsBid.ColumnName_UNIQUE_ID, typeof(string));
                table.Columns.Add(GlobalConstantsBid.ColumnName_IS_VIRTUAL_ROW, typeof(bool));
                table.Columns.Add(GlobalConstantsBid.ZALTEZARowVisible_ParameterName, typeof(bool));
                table.Columns.Add(GlobalConstantsBid.ColumnName_OpeningInfo, typeof(object));
            }
            List<string> elementColumns = table.Columns.Cast<DataColumn>().Select(c => c.ColumnName).Except(OpeningColumns).ToList();
            // These are the unique ids listed in the relations table. Rows whose element is listed
            // are marked visible, and all other element rows are marked not visible.
            HashSet<string> openings = new HashSet<string>(elementRelations.Rows.Cast<DataRow>().Select(r => r[GlobalConstantsBid.ColumnName_ElementID].ToString()));
            foreach (DataRow row in table.Rows)
            {
                ElementInfoCS info = row[GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid] as ElementInfoCS;
                // Rows that have no element info or no element get an empty unique id.
                string uniqueId = info == null || info.Element == null ? "" : info.Element.UniqueId;
                SetOpeningValues(row, uniqueId, false, openings.Contains(uniqueId), browser.GetAditionalInfoDataRowUniqueID(additionalInfo, uniqueId));
            }
            // With allReadOnly false, virtual rows list their editable parameters unless the
            // element info itself is read-only.
            ElementsToDataTable rows = new ElementsToDataTable(false);
            foreach (Tuple<ElementInfoCS, DataRow> virtualRow in virtualRows)
            {
                DataRow row = table.NewRow();
                // Only element columns are passed, so FillRow leaves the four opening columns to
                // SetOpeningValues. Type parameters are included, and parameters with no column in
                // the table are not written.
                rows.FillRow(row, virtualRow.Item1, ElementsToDataTable.GetParameters(virtualRow.Item1.Element, true), elementColumns);
                // The unique id and OpeningInfo come from the virtual row's own data row, and the
                // row is always visible.
                SetOpeningValues(row, virtualRow.Item2[GlobalConstantsBid.ColumnName_UNIQUE_ID].ToString(), true, true, virtualRow.Item2);
                table.Rows.Add(row);
            }
        }

        private static void SetOpeningValues(DataRow row, string uniqueId, bool isVirtual, bool visible, DataRow additionalInfo)
        {
            row[GlobalConstantsBid.ColumnName_UNIQUE_ID] = uniqueId;
            row[GlobalConstantsBid.ColumnName_IS_VIRTUAL_ROW] = isVirtual;
            row[GlobalConstantsBid.ZALTEZARowVisible_ParameterName] = visible;
            // Without an additional-info row the cell gets DBNull.
            row[GlobalConstantsBid.ColumnName_OpeningInfo] = additionalInfo == null ? DBNull.Value : additionalInfo[GlobalConstantsBid.ColumnName_OpeningInfo];
        }
    }
}
