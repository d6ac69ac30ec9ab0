using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Windows.Forms;
using Tallenex.Mui;
using ZenneNia.Extentions.Common.Forms;

namespace ZenneNia.Extentions.BIDGUI.BidDataFormColoring
{
    /// <summary>
    /// The distinct values of grid columns, a column each (captions by column name); the user picks
    /// the values to filter by.
    /// </summary>
    public class DistinctValuesForm : FormShowData
    {
        public DistinctValuesForm(DataTable table, Dictionary<string, string> captions)
            : base(table.DefaultView, Localization.GetString("menuItemDistinctValues"), DataGridViewSelectionMode.CellSelect, null, null,
                table.Columns.Cast<DataColumn>().Select(c => captions.ContainsKey(c.ColumnName) ? captions[c.ColumnName] : c.ColumnName).ToArray(), -1)
        {
        }

        /// <summary>The cells picked.</summary>
        public List<DataGridViewCell> SelectedCells
        {
            get { return dataGrid.SelectedCells.Cast<DataGridViewCell>().ToList(); }
        }
    }
}
