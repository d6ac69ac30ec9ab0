/*
 * Hosts the element browser in a window whose OK, Cancel and Adjust View buttons are built in
 * code. ShowDialog and Show both run Prepare first, behind a progress indicator. Prepare
 * initializes the browser from the selected-parameters file and sets up FormController with the
 * matching grouping file. It then builds the browser's data and hands the browser to the
 * controllers. Position, size and splitter distance are kept in static fields for the session:
 * FormClosing saves them and Load restores them.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Tallenex.Gui.Forms;
using Tallenex.Mui;
using TelveTor.ElementExtentions;
using ZenneNia.Extentions.Common.Interfaces;
using ZenneNia.Extentions.Utilities;
using Form = System.Windows.Forms.Form;
using Point = System.Drawing.Point;

namespace ZenneNia.Extentions.Common.Controls
{
    /// <summary>
    /// The Modify browser's window: the element browser with OK, Cancel and Adjust View. The browser
    /// gets the form's controller (its grouping and menu commands) and configuration controller.
    /// Adjust View closes a modal window with ExitCode_AdjustView (or minimizes it), and refreshes a
    /// modeless one in place. Loading a saved configuration refreshes the browser in place.
    /// </summary>
    public partial class MODIFY2_TEST : Form, F1Help, IExitCodes
    {
        public string BidLibraryLocation;
        public TelveTor.Global.FormExitCodes ExitCode;
        public ElementInfoControlerModify2 FormController;
        public Modify2.Controllers.MultiConfigurationController2 FormMultiConfigurationController;
        public HashSet<int> CategoryIds;
        /// <summary>
        /// This is only read by Adjust View on a modal window.
        /// </summary>
        public bool MinimizeFormOnAdjustView;
        /// <summary>
        /// When true, every activation selects the browser's elements in the project again.
        /// </summary>
        public bool RefreshActiveViewAfterFormIsActivated;
        /// <summary>
        /// When true, Shown asks the browser to restore its saved state once the window is first
        /// displayed.
        /// </summary>
        public bool RestoreState;

        /// <summary>The last position and size, for the next window of the session.</summary>
        private static int height, width, splitterDistance, locationX, locationY;

        /// <summary>
        /// It is filled by elementBrowser.Init and decides the caption suffix.
        /// </summary>
        private string selectedCategoriesName;

        public Button buttonAdjustView;
        public Button buttonCancel;
        public Button buttonOK;
        public TableLayoutPanel tableLayoutPanel1;
        public TableLayoutPanel tableLayoutPanelSuper;
        public ElementBrowserModify2 elementBrowser;

        public MODIFY2_TEST()
        {
            InitializeComponent();
            // SetControlsText runs first, and the explicit strings then override it for the
            // caption and the three buttons, with English fallbacks.
            Localization.SetControlsText(this);
            buttonAdjustView.Text = Localization.GetString("buttonAdjustView", "Adjust View");
            buttonCancel.Text = Localization.GetString("buttonCancel", "Cancel");
            buttonOK.Text = Localization.GetString("buttonOK", "OK");
            Text = Localization.GetString("commandModify", "Modify");
        }

        /// <summary>Prepares the browser and shows the window modally; Cancel without showing when the browser has nothing to show.</summary>
        public DialogResult ShowDialog(UIApplication uiApp, List<Document> allDocuments, List<ElementInfoCS> elements, HashSet<ElementInfoCS> selectedElements,
            string categorySelectedParametersXmlFile)
        {
            // When Prepare fails, the window is never shown and the caller gets Cancel.
            if (!Prepare(uiApp, allDocuments, elements, selectedElements, categorySelectedParametersXmlFile))
                return DialogResult.Cancel;
            return ShowDialog();
        }

        /// <summary>Prepares the browser and shows the window modeless, owned by owner when one is given.</summary>
        public bool Show(UIApplication uiApp, List<Document> allDocuments, List<ElementInfoCS> elements, HashSet<ElementInfoCS> selectedElements,
            string categorySelectedParametersXmlFile, IWin32Window owner)
        {
            if (!Prepare(uiApp, allDocuments, elements, selectedElements, categorySelectedParametersXmlFile))
                return false;
            // Without an owner the window is top-level. With one it stays above its owner and is
            // minimized along with it.
            if (owner == null)
                Show();
            else
                Show(owner);
            return true;
        }

        private bool Prepare(UIApplication uiApp, List<Document> allDocuments, List<ElementInfoCS> elements, HashSet<ElementInfoCS> selectedElements,
            string categorySelectedParametersXmlFile)
        {
            // The indicator is hidden in finally, so an exception or an early false return still
            // takes it down.
            Progress.Show(Localization.GetString("globalCaptionProceedingData"), true);
            Progress.ProgressMargue();
            try
            {
                elementBrowser.Init(categorySelectedParametersXmlFile);
                elementBrowser.BidLibraryLocation = BidLibraryLocation;
                // A controller set by the caller is reused, and Init receives the file pair. For
                // "sp_Default.xml" the grouping file is "grouping_sp_Default.xml".
                if (FormController == null)
                    FormController = new ElementInfoControlerModify2("grouping_" + categorySelectedParametersXmlFile, categorySelectedParametersXmlFile);
                else
                    FormController.Init("grouping_" + categorySelectedParametersXmlFile, categorySelectedParametersXmlFile);
                // The controller is attached before the full Init, which receives the documents
                // and elements.
                elementBrowser.controler = FormController;
                if (!elementBrowser.Init(uiApp, allDocuments, elements, selectedElements, CategoryIds, true, ref selectedCategoriesName))
                    return false;
                // Blank names and Default leave the caption alone; otherwise it becomes something
                // like "Modify - Walls".
                if (!string.IsNullOrWhiteSpace(selectedCategoriesName) && selectedCategoriesName != GlobalConstantsBid.Default_Global)
                    Text += GlobalConstantsBid.FormCaptionSeparator + selectedCategoriesName;
                // Only a FormController that also implements IModifyElementsController2 gets the
                // browser.
                IModifyElementsController2 controller = FormController as IModifyElementsController2;
                if (controller != null)
                    controller.InitController(ref elementBrowser);
                if (FormMultiConfigurationController != null)
                {
                    FormMultiConfigurationController.InitController(ref elementBrowser, true);
                    // Formulas for the current selected-parameters file are opened only when a
                    // formulas controller exists.
                    if (FormMultiConfigurationController._formulasController != null)
                        FormMultiConfigurationController.OpenFormulasByCurrentSelectedParametersFile();
                }
                return true;
            }
            finally
            {
                if (Progress.IsShown)
                    Progress.Hide();
            }
        }

        /// <summary>With destroyButton false the pick-categories button stays visible but disabled; with true it is disposed.</summary>
        public void DissablePickCategoriesButton(bool destrouButton = false)
        {
            Button button = elementBrowser.bidBrowser.GenericButton1;
            if (button == null)
                return;
            // Disposing also removes the button from its parent, so it cannot be brought back in
            // this window.
            if (destrouButton)
            {
                button.Dispose();
                return;
            }
            button.Visible = true;
            button.Enabled = false;
        }

        public void CloseDataRefresh()
        {
            // It reloads the configuration, then reapplies sort and filter when a sort/filter
            // controller exists, as Load does.
            elementBrowser.RefreshConfiguration();
            if (FormMultiConfigurationController != null && FormMultiConfigurationController.SortFilterController != null)
                FormMultiConfigurationController.SetSortFilter();
        }

        private void MODIFY2_TEST_Load(object sender, EventArgs e)
        {
            // A locationX of 0 means no window has closed yet this session, or one closed at x =
            // 0. Either way the designer position of 100,100 and the designer size are kept.
            if (locationX != 0)
            {
                Location = new Point(locationX, locationY);
                Size = new Size(width, height);
                try
                {
                    // The saved distance may not fit the restored size. The SplitContainer then
                    // throws, and its current distance stays.
                    elementBrowser.bidBrowser.splitContainer1.SplitterDistance = splitterDistance;
                }
                catch (Exception)
                {
                }
            }
            // Normal is forced so that the restored bounds are the ones shown.
            WindowState = FormWindowState.Normal;
            if (FormMultiConfigurationController != null && FormMultiConfigurationController.SortFilterController != null)
                FormMultiConfigurationController.SetSortFilter();
        }

        private void MODIFY2_TEST_Shown(object sender, EventArgs e)
        {
            if (RestoreState)
                elementBrowser.RestoreFormState();
        }

        protected override void OnActivated(EventArgs e)
        {
            base.OnActivated(e);
            // While _bem is null, activation does nothing more.
            if (RefreshActiveViewAfterFormIsActivated && elementBrowser._bem != null)
                elementBrowser._bem.SelectElementsInProject(true);
        }

        private void MODIFY2_TEST_FormClosing(object sender, FormClosingEventArgs e)
        {
            // RestoreBounds gives the normal-state bounds of a window closing while minimized or
            // maximized, so the next window opens at a usable size and place.
            System.Drawing.Rectangle bounds = WindowState == FormWindowState.Normal ? Bounds : RestoreBounds;
            locationX = bounds.X;
            locationY = bounds.Y;
            height = bounds.Height;
            width = bounds.Width;
            splitterDistance = elementBrowser.bidBrowser.splitContainer1.SplitterDistance;
            // The checkbox state is saved only on OK; Cancel and Adjust View keep the previous
            // session value.
            if (elementBrowser._bem != null && elementBrowser._bem.CheckBoxDynamicSectionBox != null && DialogResult == DialogResult.OK)
                ElementBrowserModify2.dynamicCheckboxCheckedSessionVar = elementBrowser._bem.CheckBoxDynamicSectionBox.Checked;
        }

        private void buttonOK_Click(object sender, EventArgs e)
        {
            // EndEdit commits a cell still being edited, so its value reaches the table before the
            // window closes.
            elementBrowser.bidBrowser.dataGridView.EndEdit();
            DialogResult = DialogResult.OK;
            Close();
        }

        private void buttonCancel_Click(object sender, EventArgs e)
        {
            // The browser handles Cancel first, then the result is set and the window closes.
            elementBrowser.ButtonCancelClicked();
            DialogResult = DialogResult.Cancel;
            Close();
        }

        public void buttonAdjustView_Click(object sender, EventArgs e)
        {
            // A modeless window refreshes the browser in place and leaves ExitCode unchanged.
            if (!Modal)
            {
                elementBrowser.RefreshDataHEAVY(false, true);
                return;
            }
            // Callers tell Adjust View apart by this exit code rather than by the dialog result.
            ExitCode = TelveTor.Global.FormExitCodes.ExitCode_AdjustView;
            // A minimized modal window is still open, so ShowDialog has not returned yet.
            if (MinimizeFormOnAdjustView)
                WindowState = FormWindowState.Minimized;
            else
                Close();
        }

        public void OpenHelp(object sender, HelpEventArgs hlpevent)
        {
            ConfigAppDomain.ShowHelp();
        }

        /// <summary>
        /// The three buttons go into columns 1 to 3 of a four-column panel, which is placed in
        /// column 4 of the browser's own button panel. With StartPosition Manual, Location applies,
        /// and Load may then move the window to the saved position.
        /// </summary>
        private void InitializeComponent()
        {
            elementBrowser = new ElementBrowserModify2 { Name = "elementBrowser", Dock = DockStyle.Fill, Margin = new Padding(0) };
            buttonOK = NewButton("buttonOK", buttonOK_Click);
            buttonCancel = NewButton("buttonCancel", buttonCancel_Click);
            buttonAdjustView = NewButton("buttonAdjustView", buttonAdjustView_Click);
            tableLayoutPanel1 = new TableLayoutPanel { Name = "tableLayoutPanel1", Anchor = AnchorStyles.Right, AutoSize = true, AutoSizeMode = AutoSizeMode.GrowAndShrink, ColumnCount = 4, RowCount = 1 };
            for (int index = 0; index < 4; index++)
                tableLayoutPanel1.ColumnStyles.Add(new ColumnStyle());
            tableLayoutPanel1.Controls.Add(buttonAdjustView, 1, 0);
            tableLayoutPanel1.Controls.Add(buttonOK, 2, 0);
            tableLayoutPanel1.Controls.Add(buttonCancel, 3, 0);
            elementBrowser.bidBrowser.tableLayoutPanelButtons.Controls.Add(tableLayoutPanel1, 4, 0);
            tableLayoutPanelSuper = new TableLayoutPanel { Name = "tableLayoutPanelSuper", Dock = DockStyle.Fill, Padding = new Padding(8, 8, 8, 4), ColumnCount = 1, RowCount = 1 };
            tableLayoutPanelSuper.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
            tableLayoutPanelSuper.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
            tableLayoutPanelSuper.Controls.Add(elementBrowser, 0, 0);
            AutoScaleMode = AutoScaleMode.Font;
            ClientSize = new Size(950, 450);
            Controls.Add(tableLayoutPanelSuper);
            Name = "MODIFY2_TEST";
            ShowIcon = false;
            StartPosition = FormStartPosition.Manual;
            Location = new Point(100, 100);
            SizeGripStyle = SizeGripStyle.Show;
            FormClosing += MODIFY2_TEST_FormClosing;
            Load += MODIFY2_TEST_Load;
            Shown += MODIFY2_TEST_Shown;
            HelpRequested += OpenHelp;
        }

        /// <summary>
        /// Buttons grow with their localized text but never shrink below 75 by 23 pixels.
        /// </summary>
        private static Button NewButton(string name, EventHandler click)
        {
            Button button = new Button { Name = name, AutoSize = true, AutoSizeMode = AutoSizeMode.GrowAndShrink, MinimumSize = new Size(75, 23), UseVisualStyleBackColor = true };
            button.Click += click;
            return button;
        }
    }
}
