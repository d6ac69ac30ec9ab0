using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using ZenneNia.Extentions.Common.Controls;

namespace ZenneNia.Extentions.BID.AnalyzeQuantities
{
    /// <summary>
    /// The quantity browser: the Modify element browser, whose columns that a schedule of its
    /// categories can show are coloured while the form asks for it.
    /// </summary>
    public class ElementBrowserAQ1 : ElementBrowserModify2
    {
        /// <summary>The fields a schedule of the browser's categories can show.</summary>
        public IList<SchedulableField> _schedulableFields;

        private HashSet<string> _schedulableNames;

        public void DataGridView_CellFormatting(object sender, DataGridViewCellFormattingEventArgs e)
        {
            DataGridView grid = sender as DataGridView;
            if (grid == null || _schedulableFields == null || e.ColumnIndex < 0)
                return;
            if (_schedulableNames == null)
                _schedulableNames = new HashSet<string>(_schedulableFields.Select(f => f.GetName(uiApp.ActiveUIDocument.Document)));
            if (_schedulableNames.Contains(grid.Columns[e.ColumnIndex].DataPropertyName))
                e.CellStyle.BackColor = Color.LightGreen;
        }
    }
}
