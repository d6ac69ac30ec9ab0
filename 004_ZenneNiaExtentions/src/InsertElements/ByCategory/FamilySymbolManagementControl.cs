using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using TelveTor.ElementExtentions;
using TelveTor.ElementUtils;

namespace ZenneNia.Extentions.InsertElements.ByCategory
{
    /// <summary>
    /// The family-type browser's panel: the chosen type's preview, and the types put into the
    /// browser (those an insert rule serves for the related elements' category).
    /// </summary>
    public class FamilySymbolManagementControl : UserControl
    {
        public PictureBox pictureBoxPicture;
        private UIApplication _uiApp;
        private ElementBrowser4Symbols _browser;

        public FamilySymbolManagementControl()
        {
            pictureBoxPicture = new PictureBox { Name = "pictureBoxPicture", Dock = DockStyle.Fill, SizeMode = PictureBoxSizeMode.Zoom };
            Controls.Add(pictureBoxPicture);
        }

        public void Init(UIApplication uiApp, ElementBrowser4Symbols browser)
        {
            _uiApp = uiApp;
            _browser = browser;
        }

        /// <summary>
        /// Adds a row for each of the types that has an insert rule (the browser's SetRowData drops
        /// the others) and shows them; returns how many were added.
        /// </summary>
        public int AddFamilySymbols(IEnumerable<FamilySymbol> symbols)
        {
            List<Document> documents = new List<Document> { _uiApp.ActiveUIDocument.Document };
            List<ElementInfoCS> infos = symbols.Select(s => new ElementInfoCS(s, documents, true, null)).ToList();
            var allParameters = new Dictionary<string, ParameterInfo>();
            var commonParameters = new Dictionary<string, ParameterInfo>();
            var groupingParameters = new Dictionary<string, ParameterInfo>();
            DataTable table = new ElementsToDataTable4Symbols(false).BuildTable(infos, new HashSet<string>(), ref allParameters, ref commonParameters,
                documents, false, true, ref groupingParameters);
            int added = 0;
            foreach (DataRow row in table.Rows)
            {
                DataRow newRow = _browser.SetRowData(row);
                if (newRow == null)
                    continue;
                _browser._dataTable.Rows.Add(newRow);
                added++;
            }
            // The grid's rows carry the hidden columns too (the element of each row), which it hides.
            _browser.bidBrowser.Init(_uiApp, _browser._dataTable, _browser.hiddenColumns.Concat(_browser.selectedParameters).ToList(), _browser.bidBrowser._controler);
            if (_browser.bidBrowser.treeView.Nodes.Count > 0)
                _browser.bidBrowser.treeView_AfterSelect(null, new TreeViewEventArgs(_browser.bidBrowser.treeView.Nodes[0]));
            return added;
        }
    }
}
