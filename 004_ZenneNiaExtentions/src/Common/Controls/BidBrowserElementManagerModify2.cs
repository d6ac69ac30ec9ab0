using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Tallenex.Mui;
using TelveTor.ElementExtentions;
using TelveTor.ElementUtils;
using TelveTor.Utilities;

namespace ZenneNia.Extentions.Common.Controls
{
    /// <summary>
    /// Keeps the model selection in step with the rows selected in a browser's grid: the elements of
    /// the rows (their infos in the column elementColumnName) are selected in the model, and with
    /// "dynamic section box" checked the active 3D view is cut to them.
    /// </summary>
    public class BidBrowserElementManagerModify2
    {
        private readonly BidBrowserModify2 _bidBrowser;
        private readonly string _elementColumnName;
        private readonly UIApplication _uiApp;

        /// <summary>False while rows are being deleted: the selection is then left alone.</summary>
        public bool _deleteCompleted = true;

        /// <summary>The "dynamic section box" check box, on the panel given.</summary>
        public CheckBox CheckBoxDynamicSectionBox { get; private set; }

        public BidBrowserElementManagerModify2(BidBrowserModify2 bidBrowser, string elementColumnName, UIApplication uiApp, Control dynamicSectionPanel)
        {
            _bidBrowser = bidBrowser;
            _elementColumnName = elementColumnName;
            _uiApp = uiApp;
            if (dynamicSectionPanel != null)
            {
                CheckBoxDynamicSectionBox = new CheckBox
                {
                    Name = "checkBoxDynamicSectionBox",
                    Text = Localization.GetString("checkBoxDynamicSectionBox", "Dynamic section box"),
                    AutoSize = true,
                    Checked = ElementBrowserModify2.dynamicCheckboxCheckedSessionVar
                };
                CheckBoxDynamicSectionBox.CheckedChanged += (s, e) => SelectElementsInProject(true);
                dynamicSectionPanel.Controls.Add(CheckBoxDynamicSectionBox);
            }
        }

        /// <summary>From now on selecting rows selects their elements in the model.</summary>
        public void GenerateElementSelectionFunction()
        {
            _bidBrowser.dataGridView.SelectionChanged -= DataGridView_SelectionChanged;
            _bidBrowser.dataGridView.SelectionChanged += DataGridView_SelectionChanged;
        }

        private void DataGridView_SelectionChanged(object sender, System.EventArgs e)
        {
            SelectElementsInProject(false);
        }

        /// <summary>Selects the elements of the selected rows in the model; refreshView redraws the active view.</summary>
        public void SelectElementsInProject(bool refreshView)
        {
            if (!_deleteCompleted || _uiApp == null || _uiApp.ActiveUIDocument == null)
                return;
            UIDocument uiDocument = _uiApp.ActiveUIDocument;
            List<Element> elements = GetSelectedElements(uiDocument.Document);
            SelectionUtils.SelectElements(uiDocument, elements, true);
            if (CheckBoxDynamicSectionBox != null && CheckBoxDynamicSectionBox.Checked && elements.Count > 0)
                Tallenex.Gui.Controls.SearchControl.BackgroundGroupingProgress.DynamicSectionBoxCreator.SetSectionBox(uiDocument.Document.ActiveView as View3D, elements);
            if (refreshView)
                uiDocument.RefreshActiveView();
        }

        /// <summary>The elements of the current document in the selected rows.</summary>
        private List<Element> GetSelectedElements(Document document)
        {
            List<Element> elements = new List<Element>();
            if (_bidBrowser == null || _bidBrowser.dataGridView == null || !_bidBrowser.dataGridView.Columns.Contains(_elementColumnName))
                return elements;
            foreach (DataGridViewRow row in DgvUtils.GetSelectedRows(_bidBrowser.dataGridView))
            {
                object value = row.Cells[_elementColumnName].Value;
                Element element = value is ElementInfoCS ? ((ElementInfoCS)value).Element : value as Element;
                if (element != null && element.Document.Equals(document) && !elements.Any(x => x.Id == element.Id))
                    elements.Add(element);
            }
            return elements;
        }
    }
}
