using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Windows.Forms;
using Tallenex.Mui;
using ZenneNia.Extentions.Common.Controls;
using ZenneNia.Extentions.Common.Controls.Modify2.Controllers;
using ZenneNia.Extentions.CutOpening.PersistenceData;

namespace ZenneNia.Extentions.Common.Openings.Controllers
{
    /// <summary>
    /// The grid's commands in the openings browser: cut the new openings and bring the changed ones up
    /// to date, for the selected rows (all rows when none is selected); then the browser reads the
    /// changes again (RefreshChanges).
    /// </summary>
    public class MenuCommandsController : ZenneNia.Extentions.Utilities.Modify2CommonCommandsForInterference
    {
        public Action<bool> RefreshChanges;
        public ToolStripMenuItem menuItemInsertUpdateOpenings;

        public override void InitController(ref ElementBrowserModify2 elementBrowser)
        {
            base.InitController(ref elementBrowser);
            menuItemInsertUpdateOpenings = new ToolStripMenuItem
            {
                Name = "menuItemInsertUpdateOpenings",
                Text = Localization.GetString("menuItemInsertUpdateOpenings", "Insert / update openings")
            };
            menuItemInsertUpdateOpenings.Click += (sender, e) => ModlessInsertUpdate.EnqueueTask(InsertUpdateSelectedOpenings);
            GridContextMenu.Items.Insert(0, new ToolStripSeparator());
            GridContextMenu.Items.Insert(0, menuItemInsertUpdateOpenings);
        }

        /// <summary>The pairs of the selected rows (of all rows when none is selected) that need an opening or an update.</summary>
        public List<ElementPair> GetSelectedPairs()
        {
            List<DataGridViewRow> rows = _elementBrowser.GetSelectedRows();
            if (rows.Count == 0)
                rows = _elementBrowser.GetAllRows();
            DataTable additionalInfo = _elementBrowser.bidBrowser.AdditionalInfo;
            return rows
                .Select(row => _elementBrowser.bidBrowser.GetAditionalInfoDataRowUniqueID(additionalInfo, Convert.ToString(row.Cells[GlobalConstantsBid.ColumnName_UNIQUE_ID].Value)))
                .Where(info => info != null)
                .Select(info => info[GlobalConstantsBid.ColumnName_OpeningInfo] as ElementPair)
                .Where(pair => pair != null && pair.PairStateType != ElementChangeType.None)
                .Distinct().ToList();
        }

        public void InsertUpdateSelectedOpenings()
        {
            List<ElementPair> pairs = GetSelectedPairs();
            if (pairs.Count == 0)
                return;
            List<ElementPair> allPairs = _elementBrowser.bidBrowser.AdditionalInfo.Rows.Cast<DataRow>()
                .Select(info => info[GlobalConstantsBid.ColumnName_OpeningInfo] as ElementPair).Where(pair => pair != null).ToList();
            if (StructuralOpeningsFormManger.InsertUpdateOpenings(_uiApp, pairs, allPairs) && RefreshChanges != null)
                RefreshChanges(true);
        }
    }
}
