/*
 * Hosts an element browser grid in a dialog for analysing element quantities. The visible confirm
 * button closes the dialog with OK, and Adjust View closes it and records ExitCodes.AdjustView for
 * the caller to read. The constructor that takes the Revit application hides the browser's editing
 * features and initialises the browser from a parameters XML file. The loading ShowDialog overload
 * then supplies the elements, attaches a controller and the optional multi-configuration
 * controller, and can switch on schedulable-field colouring before the form is shown. Window
 * bounds live in static fields, so they carry over between instances, and the title follows the
 * browser's selected categories.
 */
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using TelveTor.ElementExtentions;
using TelveTor.ElementUtils;
using Tallenex.Gui.Forms;
using Tallenex.Mui;
using ZenneNia.Extentions.Common.Controls;
using ZenneNia.Extentions.Common.Controls.DataSerializations;
using ZenneNia.Extentions.Common.Controls.Modify2;
using ZenneNia.Extentions.Common.Controls.Modify2.Controllers;
using ZenneNia.Extentions.Common.Interfaces;
using ZenneNia.Extentions.Migrate2013.Schedules;
using ZenneNia.Extentions.Utilities;
using Autodesk.Revit.UI;

namespace ZenneNia.Extentions.BID.AnalyzeQuantities
{
    public class FormAnalyseQuantities1 : Form, IBidBrowserForm, F1Help, IExitCodes
    {
        private AnalyseQuantities1 _caller;
        /// <summary>
        /// These fields are static, so the next instance reopens where the last one closed; a
        /// locationX of zero is treated by SetPosition as "nothing saved".
        /// </summary>
        private static int locationX;
        private static int locationY;
        private static int height;
        private static int width;
        private UIApplication _uiApp = null;
        private Autodesk.Revit.DB.Document _dbDocument = null;

        #region Fields

        /// <summary>
        /// Stays Undefined unless Adjust View closes the form; nothing in this class sets
        /// RefreshData.
        /// </summary>
        public ExitCodes ExitCode = ExitCodes.Undefined;
        /// <summary>
        /// Becomes true once the first tree selection after ShowDialog(true) has restored the UI
        /// data; it is forwarded to SetRowFilter.
        /// </summary>
        public bool ClearSelect = false;
        public MultiConfigurationController2 FormMultiConfigurationController = null;
        public bool ShowSelectCategories = false;
        public bool CheckForScheduleColumns = false;

        public enum ExitCodes
        {
            Undefined = 0
            , RefreshData = 1
            , AdjustView = 2
        }
        #endregion Fields

        #region Constructor
        public FormAnalyseQuantities1()
        {
            InitializeComponent();
            // When DesignMode is true, localisation and event wiring are skipped.
            if (!this.DesignMode)
            {
                Localization.SetControlsText(this);
                this.HelpRequested += this.OpenHelp;
                // The confirm button the user sees is buttonCancel, captioned with the OK text;
                // the designer code keeps buttonOK hidden.
                buttonCancel.Text = Localization.GetString("buttonOK");
                buttonAdjustView.Text = Localization.GetString("buttonAdjustView");


                elementBrowser.SelectedCategoriesChanged += SelectedCategoriesChanged;

            }
        }

        public void SelectedCategoriesChanged(object sender, System.EventArgs e)
        {
            try
            {
                // The event passes the category text as the sender. A non-string sender throws
                // InvalidCastException, which is swallowed, so the title stays unchanged.
                string categories = (string)sender;
                if (!string.IsNullOrWhiteSpace(categories))
                {
                    // For example, a localised name "Quantities" with categories "Walls, Doors"
                    // gives the title "Quantities - Walls, Doors".
                    this.Text = Localization.GetString(this.Name) + " - " + categories;
                }
                else 
                {
                    this.Text = Localization.GetString(this.Name);
                }
            }
            catch { }
        }

        public FormAnalyseQuantities1(UIApplication uiApp, AnalyseQuantities1 caller, string selectedParametersXmlFile)
            : this()
        {
            _caller = caller;

            _uiApp = uiApp;
            // Needs an active UI document; the UI application is kept as well, for the schedule
            // lookups in the loading ShowDialog overload.
            _dbDocument = _uiApp.ActiveUIDocument.Document;
            // Any failure while hiding these features is ignored, so the browser may keep them.
            try
            {
                this.elementBrowser.IncludeCalculateValue = false;
                this.elementBrowser.IncludeCopy = false;
                this.elementBrowser.IncludePaste = false;
                this.elementBrowser.IncludeCopyValue = false;
                this.elementBrowser.bidBrowser.menuItemDeleteRows.Visible = false;
            }
            catch { }

            elementBrowser.Init(selectedParametersXmlFile);

        }

        /// <summary>
        /// With setUiData, the browser captures its UI state now and re-applies it after the first
        /// tree selection. The handler detaches itself, so it runs only once per call.
        /// </summary>
        public DialogResult ShowDialog(bool setUiData)
        {
            if (setUiData)
            {
                this.elementBrowser.bidBrowser.CollectUiData();
                ClearSelect = false;
                this.elementBrowser.bidBrowser.TreeAfterSelect += new System.EventHandler(this.bidBrowser_TreeAfterSelect);
            }

            return base.ShowDialog();
        }

        private void bidBrowser_TreeAfterSelect(object sender, System.EventArgs args)
        {
            // Unsubscribing first stops later selections from re-applying the captured state; a
            // new delegate with the same target and method removes the existing subscription.
            this.elementBrowser.bidBrowser.TreeAfterSelect -= new System.EventHandler(this.bidBrowser_TreeAfterSelect);
            this.elementBrowser.bidBrowser.SetUiData();
            ClearSelect = true;
        }

        #endregion Constructor

        #region Event Handlers
        private void buttonCancel_Click(object sender, System.EventArgs e)
        {
            this.DialogResult = DialogResult.OK;
            this.Close();
        }
        private void buttonAdjustView_Click(object sender, System.EventArgs e)
        {
            // No DialogResult is set here, so WinForms reports Cancel for the closed modal form;
            // callers must read ExitCode to tell this path apart.
            ExitCode = ExitCodes.AdjustView;
            this.Close();
        }

        #endregion Event Handlers

        #region Methods
        public void SetRowFilter(TreeNode node)
        {
            // Passes ClearSelect so the shared helper knows whether this selection came after the
            // UI data was restored.
            Utilities.Utilities.SetRowFilter((ElementBrowserModify2)this.elementBrowser, node, ClearSelect);
        }

        #endregion Methods

        #region Help
        public void OpenHelp(object sender, HelpEventArgs hlpevent)
        {
            Common.ConfigAppDomain.ShowHelp();
        }
        #endregion Help

        #region Startup
        private void FormAnalyseQuantities1_Load(object sender, System.EventArgs e)
        {
            this.SetPosition();

            // GenericButton1 is changed only when a multi-configuration controller is attached; it
            // is then hidden unless ShowSelectCategories is set.
            if (FormMultiConfigurationController != null)
            {
                elementBrowser.bidBrowser.GenericButton1.Visible = false;
                if (ShowSelectCategories)
                {
                    elementBrowser.bidBrowser.GenericButton1.Visible = true;
                }

                if (FormMultiConfigurationController.SortFilterController != null)
                {
                    FormMultiConfigurationController.SetSortFilter();
                }
            }
        }
        private void SetPosition()
        {
            // A saved X of zero counts as no saved state; for example, a window closed at X = 0
            // reopens at (100, 100) with its designer size.
            if (locationX != 0)
            {
                Location = new Point(locationX, locationY);
                Size = new Size(width, height);
            }
            else
            {
                Location = new System.Drawing.Point(100, 100);
            }
        }

        #endregion Startup

        #region Close
        private void FormAnalyseQuantities1_FormClosing(object sender, System.Windows.Forms.FormClosingEventArgs e)
        {
            // RestoreBounds is used when the window is minimised or maximised, so the saved size
            // is that of the normal window.
            System.Drawing.Rectangle bounds = this.WindowState == FormWindowState.Normal ? this.Bounds : this.RestoreBounds;
            locationX = bounds.X;
            locationY = bounds.Y;
            height = bounds.Height;
            width = bounds.Width;
        }

        /// <summary>
        /// Reloads the browser configuration, then re-applies the sort filter, since the reload can
        /// replace the grid's data.
        /// </summary>
        public void CloseDataRefresh()
        {
            elementBrowser.RefreshConfiguration();
            if (FormMultiConfigurationController != null && FormMultiConfigurationController.SortFilterController != null)
            {
                FormMultiConfigurationController.SetSortFilter();
            }
        }

        #endregion Close

        /// <summary> Clean up any resources being used. </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary> Required method for Designer support - do not modify the content of this method with the code editor. </summary>
        private void InitializeComponent()
        {
            this.tableLayoutPanelOKCancel = new System.Windows.Forms.TableLayoutPanel();
            this.elementBrowser = new ZenneNia.Extentions.BID.AnalyzeQuantities.ElementBrowserAQ1();
            this.tableLayoutPanel4 = new System.Windows.Forms.TableLayoutPanel();
            this.buttonCancel = new System.Windows.Forms.Button();
            this.buttonOK = new System.Windows.Forms.Button();
            this.buttonAdjustView = new System.Windows.Forms.Button();
            this.tableLayoutPanel4.SuspendLayout();
            this.tableLayoutPanelOKCancel.SuspendLayout();
            this.SuspendLayout();
            // 
            // elementBrowser
            // 
            this.elementBrowser.Dock = System.Windows.Forms.DockStyle.Fill;
            this.elementBrowser.bidBrowser.tableLayoutPanelButtons.Controls.Add(this.tableLayoutPanelOKCancel, 4, 0);
            this.elementBrowser.Location = new System.Drawing.Point(9, 9);
            this.elementBrowser.Margin = new System.Windows.Forms.Padding(0);
            this.elementBrowser.Name = "elementBrowser";
            this.elementBrowser.Size = new System.Drawing.Size(824, 376);
            this.elementBrowser.TabIndex = 0;
            // 
            // tableLayoutPanel4
            // 
            this.tableLayoutPanel4.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.tableLayoutPanel4.AutoSize = true;
            this.tableLayoutPanel4.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.tableLayoutPanel4.ColumnCount = 3;
            this.tableLayoutPanel4.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tableLayoutPanel4.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tableLayoutPanel4.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tableLayoutPanel4.Controls.Add(this.buttonCancel, 2, 0);
            this.tableLayoutPanel4.Controls.Add(this.buttonOK, 1, 0);
            this.tableLayoutPanel4.Controls.Add(this.buttonAdjustView, 0, 0);
            this.tableLayoutPanel4.Location = new System.Drawing.Point(572, 353);
            this.tableLayoutPanel4.Name = "tableLayoutPanel4";
            this.tableLayoutPanel4.RowCount = 1;
            this.tableLayoutPanel4.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanel4.Size = new System.Drawing.Size(258, 29);
            this.tableLayoutPanel4.TabIndex = 5;
            // 
            // tableLayoutPanelOKCancel
            // 
            this.tableLayoutPanelOKCancel.Anchor = System.Windows.Forms.AnchorStyles.Right;
            this.tableLayoutPanelOKCancel.AutoSize = true;
            this.tableLayoutPanelOKCancel.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.tableLayoutPanelOKCancel.ColumnCount = 3;
            this.tableLayoutPanelOKCancel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tableLayoutPanelOKCancel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tableLayoutPanelOKCancel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tableLayoutPanelOKCancel.Controls.Add(this.buttonAdjustView, 0, 0);
            this.tableLayoutPanelOKCancel.Controls.Add(this.buttonCancel, 2, 0);
            this.tableLayoutPanelOKCancel.Controls.Add(this.buttonOK, 1, 0);
            this.tableLayoutPanelOKCancel.Location = new System.Drawing.Point(626, 383);
            this.tableLayoutPanelOKCancel.Name = "tableLayoutPanel4";
            this.tableLayoutPanelOKCancel.RowCount = 1;
            this.tableLayoutPanelOKCancel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanelOKCancel.Size = new System.Drawing.Size(170, 29);
            this.tableLayoutPanelOKCancel.TabIndex = 4;
            // 
            // buttonCancel
            // 
            this.buttonCancel.AutoSize = true;
            this.buttonCancel.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.buttonCancel.Location = new System.Drawing.Point(175, 3);
            this.buttonCancel.MinimumSize = new System.Drawing.Size(80, 0);
            this.buttonCancel.Name = "buttonCancel";
            this.buttonCancel.Size = new System.Drawing.Size(80, 23);
            this.buttonCancel.TabIndex = 0;
            this.buttonCancel.Text = "Cancel";
            this.buttonCancel.UseVisualStyleBackColor = true;
            this.buttonCancel.Click += new System.EventHandler(this.buttonCancel_Click);
            // 
            // buttonOK
            // 
            this.buttonOK.AutoSize = true;
            this.buttonOK.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.buttonOK.Location = new System.Drawing.Point(89, 3);
            this.buttonOK.MinimumSize = new System.Drawing.Size(80, 0);
            this.buttonOK.Name = "buttonOK";
            this.buttonOK.Size = new System.Drawing.Size(80, 23);
            this.buttonOK.TabIndex = 0;
            this.buttonOK.Text = "OK";
            this.buttonOK.UseVisualStyleBackColor = true;
            this.buttonOK.Visible = false;
            // 
            // buttonAdjustView
            // 
            this.buttonAdjustView.AutoSize = true;
            this.buttonAdjustView.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.buttonAdjustView.Location = new System.Drawing.Point(3, 3);
            this.buttonAdjustView.MinimumSize = new System.Drawing.Size(80, 0);
            this.buttonAdjustView.Name = "buttonAdjustView";
            this.buttonAdjustView.Size = new System.Drawing.Size(80, 23);
            this.buttonAdjustView.TabIndex = 0;
            this.buttonAdjustView.Text = "Adjust View";
            this.buttonAdjustView.UseVisualStyleBackColor = true;
            this.buttonAdjustView.Click += new System.EventHandler(this.buttonAdjustView_Click);
            // 
            // FormAnalyseQuantities1
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(842, 394);
            this.Controls.Add(this.tableLayoutPanel4);
            this.Controls.Add(this.elementBrowser);
            this.Name = "FormAnalyseQuantities1";
            this.ShowIcon = false;
            this.Text = "Analyse Quantities 1";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.FormAnalyseQuantities1_FormClosing);
            this.Load += new System.EventHandler(this.FormAnalyseQuantities1_Load);
            this.tableLayoutPanel4.ResumeLayout(false);
            this.tableLayoutPanel4.PerformLayout();
            this.tableLayoutPanelOKCancel.ResumeLayout(false);
            this.tableLayoutPanelOKCancel.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.ComponentModel.IContainer components = null;
        public ElementBrowserAQ1 elementBrowser;
        private System.Windows.Forms.TableLayoutPanel tableLayoutPanel4;
        private System.Windows.Forms.Button buttonCancel;
        private System.Windows.Forms.Button buttonOK;
        private System.Windows.Forms.Button buttonAdjustView;
        private System.Windows.Forms.TableLayoutPanel tableLayoutPanelOKCancel;

        #region Show form

        /// <summary>
        /// Shows a marquee progress bar while the browser loads, and returns Cancel without showing
        /// the form when the browser's Init fails.
        /// </summary>
        public DialogResult ShowDialog(List<Autodesk.Revit.DB.Document> allDocuments, List<ElementInfoCS> elements, HashSet<ElementInfoCS> selectedElements, string categorySelectedParametersXmlFile, ElementInfoControler controller)
        {
            Progress.Show(Localization.GetString("globalCaptionProceedingData"), true);
            Progress.ProgressMargue();
            if (controller == null)
            {
                // Without a controller, a Modify2 controller is built whose grouping file name
                // adds the prefix "groupingap_" to the parameters file name; for example,
                // "walls.xml" gives "groupingap_walls.xml".
                elementBrowser.controler = new ElementInfoControlerModify2("groupingap_" + categorySelectedParametersXmlFile, categorySelectedParametersXmlFile);
            }
            else 
            {
                elementBrowser.controler = controller;
            }
			if (!elementBrowser.Init(_uiApp, allDocuments, elements, selectedElements))
			{
				return DialogResult.Cancel;
			}

            // Only controllers that implement IModifyElementsController2 receive a reference to
            // the browser.
            IModifyElementsController2 modifyController = elementBrowser.controler as IModifyElementsController2;
            if (modifyController != null)
            {
                // A local variable of the exact parameter type is needed, because a ref argument
                // cannot be the ElementBrowserAQ1-typed field.
                ElementBrowserModify2 browser = elementBrowser;
                modifyController.InitController(ref browser);
            }

			if (FormMultiConfigurationController != null)
			{
				ElementBrowserModify2 browser = elementBrowser;
				if (browser != null)
				{
                    // Set before InitController so the controller builds its formula-refresh
                    // checkbox already disabled.
                    FormMultiConfigurationController.ForceDisableCalculateFormulasRefreshCheckBox = true;
                    FormMultiConfigurationController.InitController(ref browser, true);
				}
            }

            try
            {
                // Widens the form by the checkbox's width so the extra control fits; any failure
                // here is ignored.
                if (FormMultiConfigurationController != null && FormMultiConfigurationController._checkBoxUpdateParametersByFormulas != null)
                {
                  this.Width = this.Width + FormMultiConfigurationController._checkBoxUpdateParametersByFormulas.Width;
                }
            }
            catch{}

            if (Progress.IsShown)
            {
                Progress.Hide();
            }
            // Runs only when schedule-column checking is requested and categories are known. The
            // colour checkbox is added only when a multi-configuration controller exists.
            if (CheckForScheduleColumns && elementBrowser.SelectedCategories != null)
            {
                if (FormMultiConfigurationController != null)
                {
                    SchedulableFieldColorController schedulableFieldColorController = new SchedulableFieldColorController(this.OnSchedulableFieldColorCheckBoxChanged);
                    FormMultiConfigurationController._refreshControls = schedulableFieldColorController.RefreshControls;
                    FormMultiConfigurationController.RefreshCustomControls();
                    // Invoked once with null arguments before the form is shown, which runs the
                    // check-changed handling for the checkbox's starting state.
                    schedulableFieldColorController.OnCheckChanged(null, null);
                    this.Width = this.Width + schedulableFieldColorController.GetWidth();
                }
                // With more than one category, schedulable fields are requested with
                // InvalidElementId; with exactly one, that category's Id is used.
                if (elementBrowser.SelectedCategories.Count > 1)
                {
                    elementBrowser._schedulableFields = ScheduleManager.GetCategorySchedulableFields(_uiApp.ActiveUIDocument.Document, Autodesk.Revit.DB.ElementId.InvalidElementId);
                }
                else
                {
                    elementBrowser._schedulableFields = ScheduleManager.GetCategorySchedulableFields(_uiApp.ActiveUIDocument.Document, elementBrowser.SelectedCategories.First().Id);
                }
            }
            return base.ShowDialog();
        }


        public void OnSchedulableFieldColorCheckBoxChanged(bool isChecked)
        {
            try
            {
                try
                {
                    // Removing the handler first keeps at most one subscription, so each cell is
                    // formatted once. Removing a handler that is not attached has no effect.
                    this.elementBrowser.bidBrowser.DataGridView.CellFormatting -= elementBrowser.DataGridView_CellFormatting;
                }
                catch{}
                if (isChecked)
                {
                    elementBrowser.bidBrowser.DataGridView.CellFormatting += elementBrowser.DataGridView_CellFormatting;
                }
                else
                {
                    try { elementBrowser.bidBrowser.DataGridView.CellFormatting -= elementBrowser.DataGridView_CellFormatting; }
                    catch{}
                }
                // Repaints the grid so cells are formatted again with or without the colour
                // handler.
                elementBrowser.bidBrowser.DataGridView.Refresh();
            }
            catch { }
        }

        #endregion
    }
}
