/*
 * Dialog that hosts the U-value element browser and highlights listed elements whose category,
 * family and type match a set collected from the model. Construct it with the parameter-file name,
 * then call the ShowDialog overload that takes the application and elements. That overload
 * initialises the browser with SelectCategoryInh and UValueElementInfoControler and returns Cancel
 * without showing if that fails. On load the form restores its last position, hides a generic
 * browser button, hooks grid events and loads the model triples; SetColors then repaints after
 * each sort or rebind. Bounds are kept in static fields across instances.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Text;
using System.Data;
using System.Windows.Forms;
using i = Tallenex.Mui;
using ZenneNia.Extentions.Utilities;
using ZenneNia.Extentions.Common;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using TelveTor.ElementExtentions;
using ZenneNia.Extentions.UValue.ElementBrowserInh;
using ZenneNia.Extentions.Common.Controls;

namespace ZenneNia.Extentions.UValue
{
    public partial class ModifyForm : System.Windows.Forms.Form, F1Help
    {
        private Autodesk.Revit.UI.UIApplication _uiApp;
        private Autodesk.Revit.DB.Document _document;
        private Autodesk.Revit.UI.UIDocument _uidoc;
        private ToolStripMenuItem commandCalculateUValue;
        private ToolStripMenuItem commandConfigureUValue;
        private List<Autodesk.Revit.DB.Element> _selectedElementsInGrid;
        private List<ElementCategoryFamilyType> _modelElements;

        private List<Autodesk.Revit.DB.Document> _allDocuments;
        private string _selectedParameterFileName;

        /// <summary>
        /// Static, so the last closed form's bounds carry over to the next instance in the same
        /// process; all are zero until a form has closed.
        /// </summary>
        private static int locationX, locationY, formHeight, formWidth;

        public ModifyForm(string selectedParameterFileName)
        {
            // Must be assigned before InitializeComponent runs, because the designer code passes
            // it to the browser's constructor.
            _selectedParameterFileName = selectedParameterFileName;
            InitializeComponent();

            //Set up the local ization of the form.
            i.Localization.SetControlsText(this);
            i.Localization.SetControlText(elementBrowser2.bidBrowser);
            // If a lookup throws, the buttons keep the designer captions OK and Cancel.
            try
            {
                buttonOk.Text = i.Localization.GetString("buttonOK");
                buttonCancel.Text = i.Localization.GetString("buttonCancel");
            }
            catch { }
        }

        /// <summary>
        /// Stores the application, the document list and the active document for FilterData and the
        /// load-time model scan. The element and selection arguments are not kept here; ShowDialog
        /// passes its own to the browser.
        /// </summary>
        public ModifyForm(UIApplication uiApp, List<Document> allDocuments, List<ElementInfoCS> elements, HashSet<ElementInfoCS> selectedElements, string selectedParameterFileName)
            : this(selectedParameterFileName)
        {
            _allDocuments = allDocuments;
            _uiApp = uiApp;
            _document = uiApp.ActiveUIDocument.Document;
            _uidoc = new UIDocument(_document);
        }

        public System.Windows.Forms.DialogResult ShowDialog(UIApplication uiApp, List<Document> allDocuments, List<ElementInfoCS> elements, HashSet<ElementInfoCS> selectedElements, BuiltInCategory predefinedCategoty = BuiltInCategory.INVALID)
        {

            SelectCategoryInh selectCategory = new SelectCategoryInh(uiApp);
            UValueElementInfoControler e1InfoContr = new UValueElementInfoControler();

            // When Init returns false the form is never shown, so Load and its event wiring do not
            // run.
            if (!this.elementBrowser2.Init(uiApp, allDocuments, elements, selectedElements, selectCategory, e1InfoContr, false, true))
                return System.Windows.Forms.DialogResult.Cancel;

            return base.ShowDialog();
        }

        #region Control and Form events

        private void ModifyForm_Load(object sender, EventArgs e)
        {
            // CategoryName is appended to the localized title; Init in ShowDialog has already run
            // before Load fires.
            this.Text = this.Text + this.elementBrowser2.CategoryName;
            this.SetPosition();
            try
            {
                elementBrowser2.bidBrowser.btGeneric1.Visible = false;
                elementBrowser2.bidBrowser.btGeneric1.Enabled = false;
            }
            catch { }

            // Highlights are applied again after each sort and data-source change, so the colours
            // follow the rows after they are reordered or rebound.
            this.elementBrowser2.bidBrowser.dataGridView.Sorted += new EventHandler(dataGridView_Sorted);
            this.elementBrowser2.bidBrowser.dataGridView.DataSourceChanged += new EventHandler(dataGridView_DataSourceChanged);

            // Loaded before the first SetColors call, which does nothing while this list is null
            // or empty.
            _modelElements = Utils.ElementGetter.GetAllModelCategoriesFamiliesAndTypes(_uiApp);

            SetColors();
        }

        /// <summary>
        /// Returns the index of the first ToolStripSeparator. With no separator the result is also
        /// 0, the same as a separator at index 0; for the items Copy, Paste, separator it returns
        /// 2.
        /// </summary>
        internal int GetFirstMenuSeparatorIndex(ToolStripItemCollection toolStripItemCollection)
        {
            for (int counter = 0; counter < toolStripItemCollection.Count; counter++)
            {
                if (toolStripItemCollection[counter] is ToolStripSeparator)
                    return counter;
            }
            return 0;
        }

        void dataGridView_DataSourceChanged(object sender, EventArgs e)
        {
            SetColors();
        }

        void dataGridView_Sorted(object sender, EventArgs e)
        {
            SetColors();
        }

        private void buttonOk_Click(object sender, EventArgs e)
        {
            this.DialogResult = System.Windows.Forms.DialogResult.OK;
            Close();
        }

        private void buttonClose_Click(object sender, EventArgs e)
        {
            this.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            Close();
        }

        /// <summary>
        /// Narrows the browser to the rows the grid currently holds. Every grid row's element
        /// becomes the selection and every DataTable row's element becomes the full list. The
        /// browser is then re-initialised with both, and the table is filtered to rows whose
        /// element is in the selection.
        /// </summary>
        private void FilterData()
        {
            HashSet<ElementInfoCS> selectedElements = new HashSet<ElementInfoCS>();
            foreach (DataGridViewRow row in this.elementBrowser2.BidBrowser.DataGridView.Rows)
            {
                ElementInfoCS elementInfo = row.Cells[GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid].Value as ElementInfoCS;
                // Duplicate element objects collapse in the HashSet; a cell that does not hold an
                // ElementInfoCS contributes a single null entry.
                selectedElements.Add(elementInfo);
            }
            List<ElementInfoCS> elements = new List<ElementInfoCS>();
            for (int counter = 0; counter < this.elementBrowser2.BidBrowser.DataTable.Rows.Count; counter++)
            {
                ElementInfoCS e = this.elementBrowser2.BidBrowser.DataTable.Rows[counter][GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid] as ElementInfoCS;
                elements.Add(e);
            }
            this.elementBrowser2.Init(_uiApp, _allDocuments, elements, selectedElements);

            // The predicate keeps a table row only when its element is in selectedElements. The
            // direct cast throws if the cell holds something other than an ElementInfoCS.
            this.elementBrowser2.BidBrowser.FilterRows(delegate(object dataRow)
            {
                ElementInfoCS e = (ElementInfoCS)((DataRow)dataRow)[GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid];
                return selectedElements.Contains(e);
            });
        }

        private void ModifyForm_FormClosing(object sender, EventArgs e)
        {
            System.Drawing.Point p = this.Location;
            locationX = p.X;
            p = this.Location;
            locationY = p.Y;
            formHeight = this.Height;
            formWidth = this.Width;
        }

        private void SetPosition()
        {
            // Only X is tested, so a saved X of exactly 0 counts as never saved. In that case the
            // form opens at (100, 100) with its designer size; otherwise both location and size
            // are restored.
            if (locationX == 0)
                this.Location = new System.Drawing.Point(100, 100);
            else
            {
                this.Location = new System.Drawing.Point(locationX, locationY);
                this.Size = new System.Drawing.Size(formWidth, formHeight);
            }
        }
        #endregion Control and Form events

        public void OpenHelp(object sender, HelpEventArgs hlpevent)
        {
            ConfigAppDomain.ShowHelp();
        }

        /// <summary>
        /// Set All colors in datagridview
        /// </summary>
        private void SetColors()
        {
            // Every reference on the path to the grid is checked, and a grid with no rows or an
            // empty model list leaves all colours untouched.
            if (_modelElements != null && _modelElements.Count > 0 && this.elementBrowser2 != null && this.elementBrowser2.bidBrowser != null && this.elementBrowser2.bidBrowser.dataGridView != null && this.elementBrowser2.bidBrowser.dataGridView.Rows.Count > 0)
            {
                foreach (DataGridViewRow row in this.elementBrowser2.bidBrowser.dataGridView.Rows)
                {
                    if (this.elementBrowser2.bidBrowser.dataGridView.Columns.Contains(GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid))
                    {
                        bool uValueCalculatorAssigned = false;
                        if (row.Cells[GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid].Value is ElementInfoCS)
                        {
                            ElementInfoCS elementInfo = row.Cells[GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid].Value as ElementInfoCS;

                            if (elementInfo != null && !string.IsNullOrEmpty(elementInfo.Category) && !string.IsNullOrEmpty(elementInfo.Family) && !string.IsNullOrEmpty(elementInfo.Type))
                            {
                                // The loop checks every model triple without stopping at the first
                                // match. Comparison lowercases both sides, so a row with Walls /
                                // Basic Wall / Generic 200 matches the triple walls / basic wall /
                                // GENERIC 200.
                                for (int counter = 0; counter < _modelElements.Count; counter++)
                                {

                                    if (_modelElements[counter] != null && elementInfo.Category.ToLower().Equals(_modelElements[counter].elementCategory.ToLower()) && elementInfo.Family.ToLower().Equals(_modelElements[counter].familyName.ToLower()) && elementInfo.Type.ToLower().Equals(_modelElements[counter].familyType.ToLower()))
                                    {
                                        uValueCalculatorAssigned = true;
                                    }
                                }
                            }
                        }
                        // Only matching rows are painted, and this method never clears a colour it
                        // set earlier.
                        if (uValueCalculatorAssigned)
                        {
                            foreach (DataGridViewCell cell in row.Cells)
                            {
                                // Cells in grouping columns, whose names are in GroupFields, keep
                                // their own style; every other cell in the row gets the fixed
                                // highlight colour.
                                if (!this.elementBrowser2.bidBrowser.GroupFields.Contains(cell.OwningColumn.Name))
                                    cell.Style.BackColor = System.Drawing.Color.FromArgb(255, 220, 231, 163);
                            }
                        }
                    }
                }
            }
        }
    }
}
