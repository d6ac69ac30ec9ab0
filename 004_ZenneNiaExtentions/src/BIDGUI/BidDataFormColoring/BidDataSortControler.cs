using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using ZenneNia.Extentions.Common.Controls.DataSerializations;

namespace ZenneNia.Extentions.BIDGUI.BidDataFormColoring
{
    /// <summary>The columns of the BID data grid as fields to sort by, with the sort chosen last (BidDataSortFields.xml).</summary>
    public class BidDataSortControler
    {
        public const string SerializationName = "BidDataSortFields.xml";

        private readonly DataGridView _dataGridView;

        public BidDataSortControler(DataGridView dataGridView)
        {
            _dataGridView = dataGridView;
        }

        /// <summary>A field per visible column (captioned by its header) and the sort saved last.</summary>
        public void GetFilter(out ElementFilter filter, out ElementFilterSelected filterSelected)
        {
            filter = new ElementFilter
            {
                SerializationName = SerializationName,
                Groups = new List<Group>(),
                Fields = _dataGridView.Columns.Cast<DataGridViewColumn>().Where(c => c.Visible).OrderBy(c => c.DisplayIndex)
                    .Select(c => new Field { Name = c.Name, Caption = c.HeaderText }).ToList()
            };
            filterSelected = filter.DeserializeSelected();
        }
    }
}
