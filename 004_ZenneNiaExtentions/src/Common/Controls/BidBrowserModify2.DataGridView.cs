using System.Windows.Forms;

namespace ZenneNia.Extentions.Common.Controls
{
    public partial class BidBrowserModify2
    {
        /// <summary>The grid of the browser's rows.</summary>
        public DataGridView GetDataGridView()
        {
            return dataGridView;
        }
    }
}
