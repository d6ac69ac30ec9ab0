/*
 * Manages named, saved configurations for an element browser. It builds a row of controls into the
 * browser's top panel: a configuration combo box, Save As, Save, Rename and Delete buttons, and an
 * optional formulas check box. Each saved configuration is a pair of XML files named with
 * FilePrefix or FilePrefixGroup plus the configuration name, kept in a subfolder named after the
 * browser's single category, or after _multiCategoryName when elements span several categories.
 * InitController must run first: it binds the browser, reads the working grouping file and either
 * builds the controls through RefreshControls or only refills them. Choosing a combo item copies
 * the saved files over the browser's working files and hands back to the hosting form through
 * CloseDataRefresh, while the buttons copy the working files into the configuration folder.
 * IsLoaded gates the combo's selection handler, and the optional sort-filter and formulas
 * controllers are saved, renamed and deleted together with the files.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using TelveTor.ElementExtentions;
using Tallenex.Mui;
using TelveTor.Utilities;
using TelveTor.DebugUtilities;
using ZenneNia.Extentions.Utilities;
using ZenneNia.Extentions.Common.Interfaces;
using System.IO;
using ZenneNia.Extentions.Common.Controls.DataSerializations;
using Autodesk.Revit.UI;
using ZenneNia.Extentions.Common.Forms;

namespace ZenneNia.Extentions.Common.Controls.Modify2.Controllers
{
    public class MultiConfigurationController2
    {
        /// <summary>
        /// Shared by every instance: when false, InitController creates no formulas controller and
        /// RefreshControls adds no formulas check box. It is read only during those calls, so
        /// changing it afterwards leaves controllers and panels that are already built as they are.
        /// </summary>
        public static bool includeFormulasForCalculatingValue = true;

        /// <summary>
        /// Set true at the end of RefreshControls and cleared around programmatic selection
        /// changes. The combo selection handler and the active-name and UID getters do nothing
        /// while it is false, so a selection made while it is false opens no configuration.
        /// </summary>
        public bool IsLoaded;
        /// <summary>
        /// Optional; when assigned before InitController, its SetRowFilter is hooked to the browser
        /// grid, and its sort and filter state is saved, renamed and deleted with each
        /// configuration. While its FromSelection is true, SetSortFilter leaves the grid untouched.
        /// </summary>
        public SortFilterController2 SortFilterController;

        /// <summary>
        /// Path of the browser's working parameters file, taken from the browser's controler in
        /// InitController; opening a configuration copies the saved file onto it, and saving copies
        /// it into the configuration folder.
        /// </summary>
        protected string _selectedParametersFileName;
        public string SelectedParametersFileName
        {
            get { return _selectedParametersFileName; }
            set { _selectedParametersFileName = value; }
        }
        /// <summary>
        /// File name prefixes for the two files of a saved configuration; for configuration Walls
        /// the parameters file is sp_Walls.xml and the grouping file is sg_Walls.xml.
        /// GetSavedConfigurations lists only files that start with FilePrefix.
        /// </summary>
        public string FilePrefix = "sp_";
        public string FilePrefixGroup = "sg_";
        protected string _groupingFileName;
        /// <summary>
        /// Folder name used in place of a category when the browser shows elements of more than one
        /// category, so all mixed-category configurations share one folder; CloseDataRefresh also
        /// compares singleCategory with it.
        /// </summary>
        public string _multiCategoryName = "_MultiCategoryConfig";
        /// <summary>
        /// Root folder for saved configurations, replaced by the constructor argument; each
        /// category gets a subfolder, so MC combined with Walls gives MC\Walls.
        /// </summary>
        protected string _multiConfigurationFolder = "MC";

        /// <summary>
        /// Contents of the working grouping file, re-read after Save As and Rename; its
        /// ConfigurationName is what SetSavedConfigurationItem matches against the combo's Files
        /// column to choose the item to select.
        /// </summary>
        public ElementFilterSelected _elementFilterSelected;
        protected ElementBrowserModify2 _elementBrowser;
        private UIApplication _uiApp;
        private Document _document;

        /// <summary>
        /// Grid form whose selected rows miDeleteSelectedConfigurations_Click deletes; the handler
        /// does nothing while this is null.
        /// </summary>
        FormShowData formShowData;

        //PANEL
        public TableLayoutPanel _tableLayoutPanelTopControls;
        /// <summary>
        /// Inner panel holding the combo box, the four buttons and the optional check box in a
        /// single row; it sits in column 0 of _tableLayoutPanelTopControls.
        /// </summary>
        public TableLayoutPanel _tableLayoutPanelConfigurationControls;
        protected System.Windows.Forms.ComboBox _comboBoxSavedConfiguration;
        protected Button _buttonSaveAs;
        protected Button _buttonSave;
        protected Button _buttonRename;
        protected Button _buttonDelete;
        /// <summary>
        /// Created only when formulas are enabled, and null otherwise; its state mirrors
        /// automaticRecalculateOnLoad of the formulas controller.
        /// </summary>
        public CheckBox _checkBoxUpdateParametersByFormulas;

        protected string panelTableLayoutControlName = "tlpPanel";

        /// <summary>
        /// Configuration folder of the category last listed by GetSavedConfigurations.
        /// CopyConfigurationFiles(string), SetConfigurationUID and GetActiveConfigurationUID build
        /// file paths from it, so the combo must have been filled first.
        /// </summary>
        protected string _folder;
        /// <summary>
        /// Category name or _multiCategoryName, set in InitController; sort-filter state is saved,
        /// renamed and deleted under it. It stays null when the browser reports no categories.
        /// </summary>
        protected string singleCategory;

        public List<ElementInfoCS> AllElements;// list with all elements data we show
        public HashSet<ElementInfoCS> SelectedElements;// list with all selected elements in GUI

        /// <summary>
        /// Optional callback that RefreshCustomControls invokes with the top panel, so a caller can
        /// add its own controls after the standard ones are built.
        /// </summary>
        public Action<TableLayoutPanel> _refreshControls;

        public MultiConfigurationController2(string ConfigurationFolder)
        {
            _multiConfigurationFolder = ConfigurationFolder;
        }

        /// <summary>
        /// Turns off the formulas controller and check box for this instance whatever the static
        /// flag says; it must be set before InitController to take effect.
        /// </summary>
        public bool ForceDisableCalculateFormulasRefreshCheckBox = false;
        public FormulasController _formulasController;

        /// <summary>
        /// Binds the controller to the browser and registers itself as the browser's
        /// FormMultiConfigurationController. When the browser's controler is not an
        /// ElementInfoControlerModify2, nothing else is set up beyond that registration and the
        /// formulas controller. With full true the controls are built from scratch; with full false
        /// they are assumed to exist already and are only refilled and re-enabled.
        /// </summary>
        public virtual void InitController(ref ElementBrowserModify2 elementBrowser, bool full = true)
        {
            if (!ForceDisableCalculateFormulasRefreshCheckBox && includeFormulasForCalculatingValue)
                _formulasController = new FormulasController();

            _elementBrowser = elementBrowser;
            ElementInfoControlerModify2 controler = elementBrowser.controler as ElementInfoControlerModify2;
            _elementBrowser.FormMultiConfigurationController = this;
            if (controler != null)
            {
                _groupingFileName = controler.groupingFileName;
                _selectedParametersFileName = controler.selectedParametersFileName;
                _uiApp = _elementBrowser.uiApp;
                _document = elementBrowser.uiApp.ActiveUIDocument.Document;

                // Reads the working grouping file, so its ConfigurationName can select the
                // matching saved configuration once the combo is filled.
                _elementFilterSelected = ApplicationData.DeserializeXml(typeof(ElementFilterSelected), _groupingFileName) as ElementFilterSelected;
                List<string> categories = _elementBrowser.GetAllElementsCategoriesNames();

                // One category uses its own name as the folder and several share
                // _multiCategoryName; with no categories singleCategory keeps its previous value.
                if (categories.Count == 1)
                    singleCategory = categories[0];
                else if (categories.Count > 1)
                    singleCategory = _multiCategoryName;

                if (full)
                {
                    RefreshControls();

                    if (SortFilterController != null)
                    {
                        // Lets the grid ask the sort-filter controller to apply its row filter.
                        _elementBrowser.bidBrowser.SetRowFilterEvent += SortFilterController.SetRowFilter;
                        // When the rows came from a selection, index 0 (the hint row) is selected
                        // so that no saved configuration shows as active; the empty catch covers a
                        // combo with no items, where setting index 0 throws.
                        if (SortFilterController.FromSelection)
                            try
                            {
                                _comboBoxSavedConfiguration.SelectedIndex = 0;
                            }
                            catch { }
                    }
                }
                else
                {
                    SetSavedConfiguration();
                    SetConfigurationControls();
                }
            }
        }
        /// <summary>
        /// Builds the configuration row and places it in row 0, column 0 of the browser's
        /// tableLayoutPanel1, then fills the combo and sets IsLoaded. Nothing is built when that
        /// control is missing or is not a TableLayoutPanel, and any exception is logged rather than
        /// thrown. RefreshCustomControls runs in every case, even when no panel was built.
        /// </summary>
        public virtual void RefreshControls()
        {
            try
            {
                // find panel
                System.Windows.Forms.Control tableControl = _elementBrowser.GetControlByName("tableLayoutPanel1");
                if (tableControl is TableLayoutPanel)
                {
                    TableLayoutPanel panel = tableControl as TableLayoutPanel;
                    {
                        panel.Margin = new Padding(0, 0, 0, 0);
                        panel.Padding = new Padding(0, 0, 0, 0);

                        // Hides the browser's own dynamic section panel; its check box is moved
                        // into the new top panel further down.
                        _elementBrowser.pnDynamicSection123.Visible = false;

                        _tableLayoutPanelConfigurationControls = new System.Windows.Forms.TableLayoutPanel();
                        _tableLayoutPanelConfigurationControls.Name = panelTableLayoutControlName;

                        _tableLayoutPanelTopControls = new System.Windows.Forms.TableLayoutPanel();
                        _comboBoxSavedConfiguration = new System.Windows.Forms.ComboBox();

                        // Layout is suspended while both panels are filled and resumed only after
                        // the top panel has been added to the host, so the controls are laid out
                        // once.
                        _tableLayoutPanelTopControls.SuspendLayout();
                        _tableLayoutPanelConfigurationControls.SuspendLayout();
                        // 
                        // comboBoxSavedConfiguration
                        // 
                        _comboBoxSavedConfiguration.Dock = DockStyle.Fill;
                        _comboBoxSavedConfiguration.FormattingEnabled = true;
                        _comboBoxSavedConfiguration.Location = new System.Drawing.Point(0, 0);
                        _comboBoxSavedConfiguration.Name = "comboBoxSavedConfiguration";
                        _comboBoxSavedConfiguration.Size = new System.Drawing.Size(300, 23);
                        _comboBoxSavedConfiguration.TabIndex = 0;
                        _comboBoxSavedConfiguration.Anchor = AnchorStyles.Left;
                        _comboBoxSavedConfiguration.DropDownStyle = ComboBoxStyle.DropDownList;
                        // The handler ignores changes while IsLoaded is false, and it stays false
                        // on the first build until this method ends, so filling the combo below
                        // opens no configuration.
                        _comboBoxSavedConfiguration.SelectedIndexChanged += new System.EventHandler(comboBoxSavedConfiguration_SelectedIndexChanged);
                        //
                        _buttonSaveAs = new System.Windows.Forms.Button();
                        _buttonSaveAs.Anchor = AnchorStyles.Left;
                        _buttonSaveAs.Location = new System.Drawing.Point(0, 0);
                        _buttonSaveAs.Name = "_buttonSaveAs";
                        _buttonSaveAs.Size = new System.Drawing.Size(64, 23);
                        _buttonSaveAs.MinimumSize = new System.Drawing.Size(64, 23);
                        _buttonSaveAs.TabIndex = 0;
                        _buttonSaveAs.Text = Localization.GetString("globalCaptionSaveAs");
                        _buttonSaveAs.UseVisualStyleBackColor = true;
                        _buttonSaveAs.AutoSize = true;
                        _buttonSaveAs.AutoSizeMode = AutoSizeMode.GrowAndShrink;
                        _buttonSaveAs.Click += new System.EventHandler(this.buttonSaveAs_Click);
                        //
                        _buttonSave = new System.Windows.Forms.Button();
                        _buttonSave.Anchor = AnchorStyles.Left;
                        _buttonSave.Location = new System.Drawing.Point(0, 0);
                        _buttonSave.Name = "_buttonSave";
                        _buttonSave.Size = new System.Drawing.Size(64, 23);
                        _buttonSave.MinimumSize = new System.Drawing.Size(64, 23);
                        _buttonSave.TabIndex = 0;
                        _buttonSave.Text = Localization.GetString("globalCaptionSave");
                        _buttonSave.UseVisualStyleBackColor = true;
                        _buttonSave.AutoSize = true;
                        _buttonSave.AutoSizeMode = AutoSizeMode.GrowAndShrink;
                        _buttonSave.Click += new System.EventHandler(this.buttonSave_Click);
                        //
                        _buttonRename = new System.Windows.Forms.Button();
                        _buttonRename.Anchor = AnchorStyles.Left;
                        _buttonRename.Location = new System.Drawing.Point(0, 0);
                        _buttonRename.Name = "_buttonRename";
                        _buttonRename.Size = new System.Drawing.Size(64, 23);
                        _buttonRename.MinimumSize = new System.Drawing.Size(64, 23);
                        _buttonRename.TabIndex = 0;
                        _buttonRename.Text = Localization.GetString("globalCaptionRename");
                        _buttonRename.UseVisualStyleBackColor = true;
                        _buttonRename.AutoSize = true;
                        _buttonRename.AutoSizeMode = AutoSizeMode.GrowAndShrink;
                        _buttonRename.Click += new System.EventHandler(this.buttonRename_Click);
                        //
                        _buttonDelete = new System.Windows.Forms.Button();
                        _buttonDelete.Anchor = AnchorStyles.Left;
                        _buttonDelete.Location = new System.Drawing.Point(0, 0);
                        _buttonDelete.Name = "_buttonDelete";
                        _buttonDelete.Size = new System.Drawing.Size(64, 23);
                        _buttonDelete.MinimumSize = new System.Drawing.Size(64, 23);
                        _buttonDelete.TabIndex = 0;
                        _buttonDelete.Text = Localization.GetString("globalCaptionDelete");
                        _buttonDelete.UseVisualStyleBackColor = true;
                        _buttonDelete.AutoSize = true;
                        _buttonDelete.AutoSizeMode = AutoSizeMode.GrowAndShrink;
                        _buttonDelete.Click += new System.EventHandler(this.buttonDelete_Click);
                        //
                        //
                        if (!ForceDisableCalculateFormulasRefreshCheckBox && includeFormulasForCalculatingValue)
                        {
                            _checkBoxUpdateParametersByFormulas = new System.Windows.Forms.CheckBox();
                            _checkBoxUpdateParametersByFormulas.Anchor = AnchorStyles.Left;
                            _checkBoxUpdateParametersByFormulas.AutoSize = true;
                            _checkBoxUpdateParametersByFormulas.Location = new System.Drawing.Point(12, 279);
                            _checkBoxUpdateParametersByFormulas.Name = "checkBoxUpdateParametersByFormulas";
                            _checkBoxUpdateParametersByFormulas.Size = new System.Drawing.Size(134, 17);
                            _checkBoxUpdateParametersByFormulas.TabIndex = 13;
                            _checkBoxUpdateParametersByFormulas.Text = Localization.GetString("checkBoxUpdateParametersByFormulas");
                            _checkBoxUpdateParametersByFormulas.UseVisualStyleBackColor = true;
                            _checkBoxUpdateParametersByFormulas.CheckedChanged += _checkBoxUpdateParametersByFormulas_CheckedChanged;

                        }
                        // 
                        // tableLayoutPanelConfigurationControls
                        // 
                        _tableLayoutPanelConfigurationControls.AutoSize = true;
                        _tableLayoutPanelConfigurationControls.AutoSizeMode = AutoSizeMode.GrowAndShrink;
                        // Columns 0 to 4 hold the combo and the four buttons, and column 5 holds
                        // the formulas check box when it is created.
                        _tableLayoutPanelConfigurationControls.ColumnCount = includeFormulasForCalculatingValue ? 6 : 5;
                        _tableLayoutPanelConfigurationControls.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
                        _tableLayoutPanelConfigurationControls.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
                        _tableLayoutPanelConfigurationControls.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
                        _tableLayoutPanelConfigurationControls.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
                        _tableLayoutPanelConfigurationControls.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
                        if (!ForceDisableCalculateFormulasRefreshCheckBox && includeFormulasForCalculatingValue)
                            _tableLayoutPanelConfigurationControls.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
                        _tableLayoutPanelConfigurationControls.Margin = new System.Windows.Forms.Padding(0, 0, 0, 0);
                        _tableLayoutPanelConfigurationControls.Padding = new System.Windows.Forms.Padding(0, 0, 0, 0);

                        _tableLayoutPanelConfigurationControls.Controls.Add(_comboBoxSavedConfiguration, 0, 0);
                        _tableLayoutPanelConfigurationControls.Controls.Add(_buttonSaveAs, 1, 0);
                        _tableLayoutPanelConfigurationControls.Controls.Add(_buttonSave, 2, 0);
                        _tableLayoutPanelConfigurationControls.Controls.Add(_buttonRename, 3, 0);
                        _tableLayoutPanelConfigurationControls.Controls.Add(_buttonDelete, 4, 0);
                        if (!ForceDisableCalculateFormulasRefreshCheckBox && includeFormulasForCalculatingValue && _checkBoxUpdateParametersByFormulas != null)
                            _tableLayoutPanelConfigurationControls.Controls.Add(_checkBoxUpdateParametersByFormulas, 5, 0);
                        // 
                        // tableLayoutPanelControls
                        // 
                        this._tableLayoutPanelTopControls.AutoSize = true;
                        _tableLayoutPanelTopControls.AutoSizeMode = AutoSizeMode.GrowAndShrink;
                        this._tableLayoutPanelTopControls.Dock = DockStyle.Fill;
                        // Six columns: the configuration row in column 0, a 100% stretch column 1
                        // that pushes the rest to the right, the dynamic section check box in
                        // column 2, and the row-count label and value in columns 3 and 4; column 5
                        // is left empty here.
                        this._tableLayoutPanelTopControls.ColumnCount = 6;
                        this._tableLayoutPanelTopControls.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
                        this._tableLayoutPanelTopControls.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
                        this._tableLayoutPanelTopControls.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
                        this._tableLayoutPanelTopControls.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
                        this._tableLayoutPanelTopControls.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
                        this._tableLayoutPanelTopControls.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
                        this._tableLayoutPanelTopControls.Controls.Add(this._tableLayoutPanelConfigurationControls, 0, 0);
                        // The browser's dynamic section check box is moved into this panel when it
                        // is found; adding a WinForms control to another container removes it from
                        // its old one.
                        System.Windows.Forms.Control dynamicSection = _elementBrowser.GetControlByName("checkBoxDynamicSectionBox");
                        if (dynamicSection != null)
                        {
                            dynamicSection.Dock = DockStyle.Fill;
                            this._tableLayoutPanelTopControls.Controls.Add(dynamicSection, 2, 0);
                        }
                        _elementBrowser.labelNumberOfRows.Dock = DockStyle.Fill;
                        _elementBrowser.labelNumberOfRowsValue.Dock = DockStyle.Fill;
                        this._tableLayoutPanelTopControls.Controls.Add(_elementBrowser.labelNumberOfRows, 3, 0);
                        this._tableLayoutPanelTopControls.Controls.Add(_elementBrowser.labelNumberOfRowsValue, 4, 0);
                        this._tableLayoutPanelTopControls.Location = new System.Drawing.Point(0, 0);
                        this._tableLayoutPanelTopControls.Name = "tableLayoutPanelTopControls";
                        this._tableLayoutPanelTopControls.RowCount = 1;
                        this._tableLayoutPanelTopControls.RowStyles.Add(new System.Windows.Forms.RowStyle());
                        this._tableLayoutPanelTopControls.Size = new System.Drawing.Size(608, 29);
                        this._tableLayoutPanelTopControls.TabIndex = 0;

                        // Add
                        panel.Controls.Add(_tableLayoutPanelTopControls, 0, 0);

                        _tableLayoutPanelConfigurationControls.ResumeLayout(false);
                        _tableLayoutPanelConfigurationControls.PerformLayout();
                        _tableLayoutPanelTopControls.ResumeLayout(false);
                        _tableLayoutPanelTopControls.PerformLayout();


                        // The combo is filled before IsLoaded becomes true, so the item that
                        // SetSavedConfigurationItem selects does not reopen the configuration.
                        SetSavedConfiguration();
                        SetConfigurationControls();

                        IsLoaded = true;
                    }
                }
            }
            catch (Exception e)
            {
                DebugUtils.WriteLine(" RefreshControls()  ", e);
            }

            RefreshCustomControls();
        }
        /// <summary>
        /// Invokes _refreshControls with the top panel, which is null if RefreshControls never
        /// built it; exceptions thrown by the callback are swallowed.
        /// </summary>
        public void RefreshCustomControls()
        {
            try
            {
                if (_refreshControls != null)
                    _refreshControls(_tableLayoutPanelTopControls);
            }
            catch { }
        }

        /// <summary>
        /// Stores the check box state as automaticRecalculateOnLoad and saves the formulas, both
        /// for the working file and for the selected saved configuration. Setting Checked in
        /// OpenFormulasByCurrentSelectedParametersFile also raises this event when the value
        /// changes, so loading formulas can save them again.
        /// </summary>
        private void _checkBoxUpdateParametersByFormulas_CheckedChanged(object sender, EventArgs e)
        {
            if (_formulasController != null && _formulasController.AvailableFormulasForParameters != null)
            {
                _formulasController.AvailableFormulasForParameters.automaticRecalculateOnLoad = _checkBoxUpdateParametersByFormulas.Checked;
                SaveFormulasByCurrentSelectedParametersFile();
            }
        }

        /// <summary>
        /// Rebinds a combo box to the saved configurations of a category. Without arguments it
        /// fills the controller's own combo for the browser's categories and then selects the item
        /// that matches the working grouping file. A combo passed in is only filled, and a category
        /// passed in replaces the category lookup. When GetSavedConfigurations returns null, the
        /// combo stays empty.
        /// </summary>
        public void SetSavedConfiguration(System.Windows.Forms.ComboBox comboBox = null, Category category = null)
        {
            try
            {
                System.Windows.Forms.ComboBox cb = _comboBoxSavedConfiguration;
                if (comboBox != null) cb = comboBox;

                // DataSource must be cleared before Items.Clear, because WinForms does not allow
                // editing Items while a data source is bound.
                cb.DataSource = null;
                cb.Items.Clear();

                DataTable dt = GetSavedConfigurations(FilePrefix, category);
                if (dt != null)
                {
                    // DataSource is set before DisplayMember and ValueMember, so selection events
                    // raised in between see the DataRowView itself as SelectedValue; the selection
                    // handler skips that case.
                    cb.DataSource = dt.DefaultView;
                    cb.DisplayMember = "Files";
                    cb.ValueMember = "Value";
                }

                // IsLoaded is passed as lockEvent: once the UI is live, the selection is made with
                // the handler muted, and during the first build IsLoaded is already false.
                if (comboBox == null)
                    SetSavedConfigurationItem(IsLoaded);
            }
            catch (Exception e)
            {
                DebugUtils.WriteLine(" SetSavedConfiguration()  ", e);
            }
        }
        /// <summary>
        /// Selects the first combo item whose Files text equals the working grouping file's
        /// ConfigurationName; with no match, the current selection is left unchanged. With
        /// lockEvent true, IsLoaded is cleared around the change so the selection handler opens
        /// nothing, and it is set true afterwards.
        /// </summary>
        private void SetSavedConfigurationItem(bool lockEvent = false)
        {
            if (lockEvent)
                IsLoaded = false;

            int selectItemIndex = 0;
            for (int index = 0; index < _comboBoxSavedConfiguration.Items.Count; index++)
            {
                DataRowView item = _comboBoxSavedConfiguration.Items[index] as DataRowView;
                if (item[_comboBoxSavedConfiguration.DisplayMember].ToString() == _elementFilterSelected.ConfigurationName)
                {
                    selectItemIndex = index;
                    _comboBoxSavedConfiguration.SelectedIndex = selectItemIndex;
                    break;
                }
            }

            if (lockEvent)
                IsLoaded = true;
        }
        /// <summary>
        /// Builds the table behind the combo: a hint row first, then any default configurations
        /// from the browser's controler, then one row per file in the category's configuration
        /// folder whose name starts with filePrefix. The category comes from the argument or,
        /// failing that, from the browser's element categories, as in InitController. As a side
        /// effect, _folder is set to that category's folder. Returns null when no category is found
        /// or after a logged exception.
        /// </summary>
        public DataTable GetSavedConfigurations(string filePrefix, Category category = null)
        {
            try
            {
                string categoryName = null;
                List<string> _categories = null;
                if (category != null)
                    categoryName = category.Name;
                else
                {
                    _categories = _elementBrowser.GetAllElementsCategoriesNames();
                    if (_categories.Count == 1)
                        categoryName = _categories[0];
                    else if (_categories.Count > 1)
                        categoryName = _multiCategoryName;
                }

                if (categoryName != null)
                {
                    // Kept in the field because CopyConfigurationFiles(string) and the UID methods
                    // reuse the folder of the last listing.
                    _folder = Path.Combine(_multiConfigurationFolder, categoryName);
                    string currentPath = ApplicationData.GetFileName(_folder, ApplicationData.FileExistsAction.None);

                    string[] directories = null;
                    try
                    {
                        // A missing or blank folder leaves directories null, and the result is
                        // then a table holding only the hint row and any default rows.
                        if (!string.IsNullOrWhiteSpace(currentPath) && Directory.Exists(currentPath))
                            directories = Directory.GetFiles(currentPath);
                    }
                    catch { }

                    // FullPath is the file path, Files is the displayed text, Value is the
                    // configuration name the buttons use, and IsDefault marks rows that the
                    // selection handler opens through OpenConfigurationDefault.
                    DataTable dt = new DataTable();
                    dt.Columns.Add("FullPath");
                    dt.Columns.Add("Files");
                    dt.Columns.Add("Value");
                    dt.Columns.Add("IsDefault", typeof(System.Boolean));

                    string hint = Localization.GetString("globalCaptionPleaseSelectConfiguration");
                    // The hint row's Value stays DBNull; Save, Rename and Delete treat a DBNull
                    // Value as no configuration selected.
                    dt.Rows.Add(null, hint);

                    if (_elementBrowser != null && _elementBrowser.controler is ElementInfoControlerModify2 && ((ElementInfoControlerModify2)_elementBrowser.controler).DefaultConfiguration != null)
                        ((ElementInfoControlerModify2)_elementBrowser.controler).DefaultConfiguration.AddDefaultConfigurations(ref dt);

                    if ((directories == null || directories.Length < 1) && dt.Rows.Count < 1) //no Saved configurations
                        return null;
                    if (directories != null)
                        foreach (string fileName in directories)
                            try
                            {
                                string file = fileName;
                                string path = Path.GetFileName(file);

                                // Compares the start of the file name with the prefix; a name
                                // shorter than the prefix makes Substring throw, and the empty
                                // catch skips that file. Example: sp_Walls.xml with prefix sp_
                                // gives the row (full path, Walls, Walls), while sg_Walls.xml is
                                // skipped.
                                if (path.Substring(0, filePrefix.Length) == filePrefix)
                                {
                                    string file1 = Path.GetFileNameWithoutExtension(path).Substring(filePrefix.Length);
                                    dt.Rows.Add(fileName, file1, file1);
                                }
                            }
                            catch
                            { }
                    System.GC.Collect();

                    return dt;
                }
            }
            catch (Exception e)
            {
                DebugUtils.WriteLine(" GetSavedConfigurations(string filePrefix)  ", e);
            }
            return null;
        }
        /// <summary>
        /// Enables the configuration row when the browser shows exactly one category; with several,
        /// it is left as it is here. Save, Rename and Delete are disabled while the selected row
        /// has a DBNull Value, which is the hint row, and enabled for any other row. With no
        /// selected row, the buttons keep their state.
        /// </summary>
        public void SetConfigurationControls()
        {
            try
            {
                List<string> allElementsCategoriesNames = _elementBrowser.GetAllElementsCategoriesNames();
                if (allElementsCategoriesNames.Count == 1)
                    _tableLayoutPanelConfigurationControls.Enabled = true;

                DataRowView dataRowView = _comboBoxSavedConfiguration.SelectedItem as DataRowView;
                if (dataRowView != null)
                {
                    if (dataRowView["Value"] is DBNull)
                    {
                        _buttonDelete.Enabled = false;
                        _buttonRename.Enabled = false;
                        _buttonSave.Enabled = false;
                    }
                    else
                    {
                        _buttonDelete.Enabled = true;
                        _buttonRename.Enabled = true;
                        _buttonSave.Enabled = true;
                    }
                }
            }
            catch (Exception e)
            {
                DebugUtils.WriteLine(" SetConfigurationControls()  ", e);
            }
        }


        #region SA

        /// <summary>
        /// Runs the same flow as the Save As button, without that button's exception logging.
        /// </summary>
        private void miSave_Click(object sender, EventArgs e)
        {
            SaveFileAs();
        }
        /// <summary>
        /// Asks for a name, prefilled with the selected configuration, and saves the current
        /// working files as a new configuration. Nothing happens when the dialog is cancelled or
        /// returns an empty name, and an existing parameters file of that name stops the save with
        /// a warning. The name and a new GUID are written into the working grouping file before the
        /// copy, so the saved grouping file carries them. The new row is then appended and selected
        /// with IsLoaded false, so the handler does not reload what was just saved.
        /// </summary>
        public virtual void SaveFileAs()
        {
            string configurationName = null;
            FormGetValue formGetValue = new FormGetValue(_buttonSaveAs.Text, typeof(string), Localization.GetString("messageEnterConfigurationName"));
            SetSelectedValue(ref formGetValue);
            if (formGetValue.ShowDialog() == DialogResult.OK)
                configurationName = formGetValue.ReturnValue;

            if (!string.IsNullOrEmpty(configurationName))
            {
                string dspFFN, dsgFFN;
                GetFiles(configurationName, out dspFFN, out dsgFFN);
                if (File.Exists(dspFFN))
                {
                    MessageBoxUtilities.ShowText(Localization.GetString("messageConfiguration001", configurationName), MessageBoxIcon.Warning);
                    return;
                }

                string fullPathPF = ApplicationData.GetFileName(_selectedParametersFileName, ApplicationData.FileExistsAction.None);
                string fullPathGF = ApplicationData.GetFileName(_groupingFileName, ApplicationData.FileExistsAction.None);
                
                ElementFilterSelected.SetConfigurationName(fullPathGF, configurationName);
                ElementFilterSelected.SetConfigurationUID(fullPathGF, Guid.NewGuid().ToString());
                InputOutputUtilities.CopyFile(fullPathPF, dspFFN);
                InputOutputUtilities.CopyFile(fullPathGF, dsgFFN);

                if (_formulasController != null)
                    _formulasController.CopyFormulasToApropriateConfigurationBySelectedParametersFile(fullPathPF, dspFFN);

                // Sort and filter state is stored under singleCategory with the configuration name
                // plus .xml, the same key that SetSortFilter reads.
                SerializeSortFilterController(configurationName);
                if (SortFilterController != null)
                    SortFilterController.FromSelection = false;

                IsLoaded = false;
                AddRow(dspFFN, configurationName);
                // Re-reads the grouping file to pick up the name just written, which
                // SetSavedConfigurationItem needs to find and select the new row.
                _elementFilterSelected = ApplicationData.DeserializeXml(typeof(ElementFilterSelected), _groupingFileName) as ElementFilterSelected;
                SetSavedConfigurationItem(false);
                SetConfigurationControls();
                IsLoaded = true;
            }
        }
        /// <summary>
        /// Prefills the name dialog with the selected configuration's Value. Nothing is prefilled
        /// for the hint row, whose DBNull Value converts to an empty string, or when nothing is
        /// selected.
        /// </summary>
        protected void SetSelectedValue(ref FormGetValue form)
        {
            string selectedValue = GetSelectedValue();
            if (!string.IsNullOrEmpty(selectedValue))
                form.SetDefaultValueString(selectedValue);
        }
        /// <summary>
        /// Returns SelectedValue as text, or null after logging when nothing is selected and
        /// ToString throws on null.
        /// </summary>
        protected string GetSelectedValue()
        {
            try
            {
                return (_comboBoxSavedConfiguration.SelectedValue).ToString();

            }
            catch (Exception E)
            {
                DebugUtils.WriteLine(" aaaa  ", E);
            }
            return null;
        }

        /// <summary>
        /// Appends a row to the table behind the combo's DataView, so the bound combo shows it at
        /// once; IsDefault is left empty. Failures, such as a combo with no data source, are only
        /// logged.
        /// </summary>
        private void AddRow(string FullPath, string name)
        {
            try
            {
                DataView dataView = _comboBoxSavedConfiguration.DataSource as DataView;
                DataTable dt = dataView.Table;

                DataRow dr = dt.NewRow();
                dr["FullPath"] = FullPath;
                dr["Files"] = name;
                dr["Value"] = name;
                dt.Rows.Add(dr);
            }
            catch (Exception E)
            {
                DebugUtils.WriteLine(" aaaa  ", E);
            }
        }
        /// <summary>
        /// Computes the full paths of a configuration's parameters and grouping files in the folder
        /// of the browser's current categories. Both outputs stay null when there is no category or
        /// after a logged error. For configuration Walls in a browser showing only Doors, with the
        /// default root, the relative paths are MC\Doors\sp_Walls.xml and MC\Doors\sg_Walls.xml
        /// before ApplicationData.GetFileName resolves them.
        /// </summary>
        protected void GetFiles(string configurationName, out string dspFFN, out string dsgFFN)
        {
            dspFFN = null;
            dsgFFN = null;
            try
            {
                List<string> _categories = _elementBrowser.GetAllElementsCategoriesNames();
                string selectedCategory = null;
                if (_categories.Count == 1)
                    selectedCategory = _categories[0];
                else if (_categories.Count > 1)
                    selectedCategory = _multiCategoryName;

                if (selectedCategory != null)
                {
                    // Local variable that hides the _folder field, so this method leaves the field
                    // unchanged.
                    string _folder = Path.Combine(_multiConfigurationFolder, selectedCategory);
                    string dsp = Path.Combine(_folder, FilePrefix + configurationName + ".xml");
                    string dsg = Path.Combine(_folder, FilePrefixGroup + configurationName + ".xml");

                    dspFFN = ApplicationData.GetFileName(dsp, ApplicationData.FileExistsAction.None);
                    dsgFFN = ApplicationData.GetFileName(dsg, ApplicationData.FileExistsAction.None);
                }
            }
            catch (Exception E)
            {
                DebugUtils.WriteLine(" GetFiles(string configurationName, out string dspFFN, out string dsgFFN)  ", E);
            }
        }

        /// <summary>
        /// Deletes the file named in the FullPath cell of every row that has a selected cell in
        /// formShowData's grid, then removes those rows. A row whose file deletion throws is kept.
        /// </summary>
        private void miDeleteSelectedConfigurations_Click(object sender, EventArgs e)
        {
            try
            {
                if (formShowData != null)
                {
                    // A set, so a row with several selected cells is removed only once.
                    HashSet<int> deletedRows = new HashSet<int>();
                    DataGridView dataGridView2 = formShowData.dataGrid;
                    foreach (DataGridViewCell item in dataGridView2.SelectedCells)
                    {
                        try
                        {
                            string path = item.OwningRow.Cells["FullPath"].Value.ToString();
                            File.Delete(path);
                            deletedRows.Add(item.OwningRow.Index);
                        }
                        catch { }
                    }
                    try
                    {
                        // Rows are removed from the highest index down so that earlier removals do
                        // not shift the rest: indexes 2 and 5 are removed as 5, then 2.
                        foreach (int index in deletedRows.OrderByDescending(i => i))
                            dataGridView2.Rows.RemoveAt(index);
                    }
                    catch { }
                }
            }
            catch (Exception E)
            {
                DebugUtils.WriteLine(" miDeleteSelectedConfigurations_Click(object sender, EventArgs e)  ", E);
            }
        }

        /// <summary>
        /// Opens the configuration chosen in the combo, but only while IsLoaded is true. A
        /// non-empty Value is opened by name. An empty Value, as for the hint row whose DBNull
        /// converts to an empty string, opens the row's FullPath only when its IsDefault reads
        /// true. A DataRowView as SelectedValue means ValueMember is not yet set during binding,
        /// and it is ignored.
        /// </summary>
        public virtual void comboBoxSavedConfiguration_SelectedIndexChanged(object sender, EventArgs e)
        {
            try
            {
                if (IsLoaded && _comboBoxSavedConfiguration.SelectedValue != null)
                {
                    if (!(_comboBoxSavedConfiguration.SelectedValue is DataRowView))
                    {
                        if (!string.IsNullOrEmpty(_comboBoxSavedConfiguration.SelectedValue.ToString()))
                            OpenConfiguration1(_comboBoxSavedConfiguration.SelectedValue.ToString());
                        else
                        {
                            DataRowView drv = _comboBoxSavedConfiguration.SelectedItem as DataRowView;
                            if (drv != null && DataSetUtilities.GetValueBool(drv.Row, "IsDefault"))
                                OpenConfigurationDefault(drv["FullPath"].ToString());
                        }
                        SetConfigurationControls();
                    }
                }
            }
            catch (Exception E)
            {
                DebugUtils.WriteLine(" comboBoxSavedConfiguration_SelectedIndexChanged(object sender, EventArgs e)  ", E);
            }
        }
        /// <summary>
        /// Copies the named configuration over the working files, marks the sort filter as not
        /// coming from a selection, and hands back to the host form for its refresh.
        /// </summary>
        protected void OpenConfiguration1(string configurationName)
        {
            CopyConfigurationFiles(configurationName);
            if (SortFilterController != null)
                SortFilterController.FromSelection = false;

            CloseDataRefresh();
        }

        /// <summary>
        /// Copies the named configuration's parameters and grouping files from _folder onto the
        /// working files. With formulas enabled, it also copies the formulas files and reloads
        /// them, which updates the check box. _folder must have been set by GetSavedConfigurations
        /// first, and the working paths are resolved with FileExistsAction.Delete.
        /// </summary>
        public void CopyConfigurationFiles(string configurationName)
        {
            string dsp = Path.Combine(_folder, FilePrefix + configurationName + ".xml");
            string dsg = Path.Combine(_folder, FilePrefixGroup + configurationName + ".xml");

            string dspFFN = ApplicationData.GetFileName(dsp, ApplicationData.FileExistsAction.None);
            string dsgFFN = ApplicationData.GetFileName(dsg, ApplicationData.FileExistsAction.None);
            string fullPathPF = ApplicationData.GetFileName(_selectedParametersFileName, ApplicationData.FileExistsAction.Delete);
            string fullPathGF = ApplicationData.GetFileName(_groupingFileName, ApplicationData.FileExistsAction.Delete);

            InputOutputUtilities.CopyFile(dspFFN, fullPathPF);
            InputOutputUtilities.CopyFile(dsgFFN, fullPathGF);

            if (_formulasController != null)
            {
                _formulasController.CopyFormulasFilesBySelectedParametersFile(dspFFN, fullPathPF);
                OpenFormulasByCurrentSelectedParametersFile();
            }
        }
        /// <summary>
        /// 
        /// </summary>
        /// <param name="categoryName"></param>
        /// <param name="configurationName"></param>
        public void CopyConfigurationFiles(string categoryName, string configurationName)
        {
            // Local variable that hides the _folder field, so this overload leaves the field
            // unchanged.
            string _folder = Path.Combine(_multiConfigurationFolder, categoryName);
            string dsp = Path.Combine(_folder, FilePrefix + configurationName + ".xml");
            string dsg = Path.Combine(_folder, FilePrefixGroup + configurationName + ".xml");

            string dspFFN = ApplicationData.GetFileName(dsp, ApplicationData.FileExistsAction.None);
            string dsgFFN = ApplicationData.GetFileName(dsg, ApplicationData.FileExistsAction.None);

            string fullPathPF = ApplicationData.GetFileName(FilePrefix + categoryName + ".xml", ApplicationData.FileExistsAction.Delete);
            string fullPathGF = ApplicationData.GetFileName("grouping_" + FilePrefix + categoryName + ".xml", ApplicationData.FileExistsAction.Delete);

            InputOutputUtilities.CopyFile(dspFFN, fullPathPF);
            InputOutputUtilities.CopyFile(dsgFFN, fullPathGF);

            if (_formulasController != null)
                _formulasController.CopyFormulasFilesBySelectedParametersFile(dspFFN, fullPathPF);
        }
        /// <summary>
        /// Opens a default configuration whose grouping file lies beside its parameters file with
        /// grouping_ prepended, so X\def.xml pairs with X\grouping_def.xml. Unlike named
        /// configurations, no formulas files are copied.
        /// </summary>
        protected void OpenConfigurationDefault(string fileName)
        {
            string dspFFN = fileName;
            string dirName = Path.GetDirectoryName(fileName);
            string fname = "grouping_" + Path.GetFileName(fileName);
            string dsgFFN = Path.Combine(dirName, fname);
            string fullPathPF = ApplicationData.GetFileName(_selectedParametersFileName, ApplicationData.FileExistsAction.Delete);
            string fullPathGF = ApplicationData.GetFileName(_groupingFileName, ApplicationData.FileExistsAction.Delete);

            InputOutputUtilities.CopyFile(dspFFN, fullPathPF);
            InputOutputUtilities.CopyFile(dsgFFN, fullPathGF);

            CloseDataRefresh();
        }
        #endregion


        #region PANEL

        private void buttonSaveAs_Click(object sender, EventArgs e)
        {
            try
            {
                SaveFileAs();
            }
            catch (Exception E)
            {
                DebugUtils.WriteLine(" buttonSaveAs_Click(object sender, EventArgs e)  ", E);
            }
        }
        private void buttonDelete_Click(object sender, EventArgs e)
        {
            DeleteClick();
        }
        /// <summary>
        /// Deletes the selected configuration: its two files, its sort-filter entry under
        /// singleCategory and its combo row. The hint row is ignored. Selection moves to index 0
        /// before the row is removed, and that move raises the selection handler for the hint row.
        /// The name comes from the combo's Text, which equals Value for saved rows.
        /// </summary>
        public virtual void DeleteClick()
        {
            try
            {
                DataRowView item = _comboBoxSavedConfiguration.SelectedItem as DataRowView;
                if (item != null && item["Value"] is DBNull)
                    return;

                int index = _comboBoxSavedConfiguration.SelectedIndex;
                string name = _comboBoxSavedConfiguration.Text;
                string dspFFN = null;
                string dsgFFN = null;
                GetFiles(name, out dspFFN, out dsgFFN);
                _comboBoxSavedConfiguration.SelectedIndex = 0;
                InputOutputUtilities.DeleteFile(dspFFN);
                InputOutputUtilities.DeleteFile(dsgFFN);
                if (SortFilterController != null && !string.IsNullOrEmpty(singleCategory))
                    SortFilterController.Delete(singleCategory, name);

                DataView dataView = _comboBoxSavedConfiguration.DataSource as DataView;
                // Removes the row by its former index in the DataView, which is the position it
                // had in the bound combo.
                dataView.Delete(index);
            }
            catch (Exception E)
            {
                DebugUtils.WriteLine(" buttonDelete_Click(object sender, EventArgs e)  ", E);
            }
        }
        private void buttonRename_Click(object sender, EventArgs e)
        {
            RenameClick();
        }
        /// <summary>
        /// Renames the selected configuration by deleting its old files and saving the current
        /// working files under the new name, so the renamed configuration holds the working state
        /// rather than a copy of its old files. The duplicate check is skipped when the names
        /// differ only in letter case, so a change of case alone is not refused as a duplicate.
        /// </summary>
        public virtual void RenameClick()
        {
            try
            {
                // With fewer than two items only the hint row can be present, so there is nothing
                // to rename.
                if (_comboBoxSavedConfiguration.Items.Count < 2)
                    return;
                string name = null;
                DataRowView item = _comboBoxSavedConfiguration.SelectedItem as DataRowView;
                if (item["Value"] is DBNull)
                    return;
                name = item["Value"].ToString();
                string configurationName = null;
                FormGetValue formGetValue = new FormGetValue(_buttonRename.Text, typeof(string), Localization.GetString("messageEnterConfigurationName"));
                SetSelectedValue(ref formGetValue);
                if (formGetValue.ShowDialog() == DialogResult.OK)
                    configurationName = formGetValue.ReturnValue;

                if (!string.IsNullOrEmpty(configurationName))
                {
                    string dspFFN = null;
                    string dsgFFN = null;
                    if (!string.Equals(configurationName, name, StringComparison.OrdinalIgnoreCase))
                    {
                        GetFiles(configurationName, out dspFFN, out dsgFFN);
                        if (File.Exists(dspFFN))
                        {
                            MessageBoxUtilities.ShowText(Localization.GetString("messageConfiguration001", configurationName), MessageBoxIcon.Warning);
                            return;
                        }
                    }
                    GetFiles(name, out dspFFN, out dsgFFN);
                    InputOutputUtilities.DeleteFile(dspFFN);
                    InputOutputUtilities.DeleteFile(dsgFFN);
                    string fullPathPF = ApplicationData.GetFileName(_selectedParametersFileName, ApplicationData.FileExistsAction.None);
                    string fullPathGF = ApplicationData.GetFileName(_groupingFileName, ApplicationData.FileExistsAction.None);
                    // The new name is written into the working grouping file before it is copied,
                    // so the saved sg_ file and the re-read _elementFilterSelected both carry it.
                    ElementFilterSelected.SetConfigurationName(fullPathGF, configurationName);
                    GetFiles(configurationName, out dspFFN, out dsgFFN);
                    InputOutputUtilities.CopyFile(fullPathPF, dspFFN);
                    InputOutputUtilities.CopyFile(fullPathGF, dsgFFN);

                    if (_formulasController != null)
                        _formulasController.MoveFileBySelectedParametersFile(fullPathPF, dspFFN);

                    if (SortFilterController != null && !string.IsNullOrEmpty(singleCategory))
                        SortFilterController.Rename(singleCategory, name, configurationName);

                    _elementFilterSelected = ApplicationData.DeserializeXml(typeof(ElementFilterSelected), _groupingFileName) as ElementFilterSelected;
                    // Updates the existing row in place instead of listing the folder again, so
                    // the row keeps its position in the combo.
                    DataRowView dr = _comboBoxSavedConfiguration.SelectedItem as DataRowView;
                    dr["Files"] = _elementFilterSelected.ConfigurationName;
                    dr["Value"] = _elementFilterSelected.ConfigurationName;
                    dr["FullPath"] = dspFFN;

                    // Selecting index 0 and then the renamed row while IsLoaded is false
                    // re-selects it without reopening the configuration.
                    IsLoaded = false;
                    _comboBoxSavedConfiguration.SelectedIndex = 0;
                    SetSavedConfigurationItem(false);
                    IsLoaded = true;
                }
            }
            catch (Exception E)
            {
                DebugUtils.WriteLine(" buttonRename_Click(object sender, EventArgs e)  ", E);
            }
        }
        private void buttonSave_Click(object sender, EventArgs e)
        {
            SaveClick();
        }
        /// <summary>
        /// Overwrites the selected configuration with the current working files, formulas and
        /// sort-filter state. When only the hint row exists, or the hint row is selected, it falls
        /// back to Save As; when nothing is selected it does nothing. The configuration UID is not
        /// regenerated here, unlike in Save As.
        /// </summary>
        public virtual void SaveClick()
        {
            try
            {
                if (_comboBoxSavedConfiguration.Items.Count < 2)
                {
                    SaveFileAs();
                    return;
                }
                DataRowView item = _comboBoxSavedConfiguration.SelectedItem as DataRowView;
                if (item != null)
                {
                    if (item["Value"] is DBNull)
                    {
                        SaveFileAs();
                        return;
                    }
                    string name = item["Value"].ToString();

                    string dspFFN = null;
                    string dsgFFN = null;
                    GetFiles(name, out dspFFN, out dsgFFN);
                    InputOutputUtilities.DeleteFile(dspFFN);
                    InputOutputUtilities.DeleteFile(dsgFFN);
                    string fullPathPF = ApplicationData.GetFileName(_selectedParametersFileName, ApplicationData.FileExistsAction.None);
                    string fullPathGF = ApplicationData.GetFileName(_groupingFileName, ApplicationData.FileExistsAction.None);
                    // Rewrites the selected name into the working grouping file, so the saved copy
                    // carries that name even if the working file came from another configuration.
                    ElementFilterSelected.SetConfigurationName(fullPathGF, name);
                    InputOutputUtilities.CopyFile(fullPathPF, dspFFN);
                    InputOutputUtilities.CopyFile(fullPathGF, dsgFFN);
                    SerializeSortFilterController(((DataRowView)(_comboBoxSavedConfiguration.SelectedItem)).Row["Value"].ToString());


                    if (_formulasController != null)
                        _formulasController.CopyFormulasFilesBySelectedParametersFile(fullPathPF, dspFFN);
                }
            }
            catch (Exception E)
            {
                DebugUtils.WriteLine(" buttonSave_Click(object sender, EventArgs e)  ", E);
            }
        }
        #endregion


        /// <summary>
        /// Applies the sort and filter saved for the selected configuration to the browser grid,
        /// then updates the row count. It does nothing without a sort-filter controller, while
        /// FromSelection is true, or without a category. Any exception, such as one from a null
        /// SelectedValue, is swallowed.
        /// </summary>
        public void SetSortFilter()
        {
            if (SortFilterController != null)
            {
                if (SortFilterController.FromSelection)
                    return;

                if (!string.IsNullOrEmpty(singleCategory))
                {
                    try
                    {
                        // The key is the configuration name plus .xml under singleCategory, the
                        // same key that SerializeSortFilterController writes; for the hint row it
                        // becomes .xml alone.
                        SortFilterController.SetSortAndFilter(ref _elementBrowser.bidBrowser, singleCategory, _comboBoxSavedConfiguration.SelectedValue.ToString() + ".xml");
                        _elementBrowser.SetRowsCountCallBack(_elementBrowser.bidBrowser.dataGridView.RowCount, null);
                    }
                    catch
                    {
                    }
                }
            }
        }

        /// <summary>
        /// Saves the grid's current sort and filter under singleCategory with the given name plus
        /// .xml; it does nothing without a sort-filter controller.
        /// </summary>
        protected void SerializeSortFilterController(string serializationName)
        {
            if (SortFilterController != null)
                SortFilterController.Serialize(singleCategory, serializationName + ".xml", _elementBrowser.bidBrowser);
        }


        /// <summary>
        /// Ends the browser session through the hosting form when that form implements IExitCodes.
        /// With several categories it calls SelectAllElementsInRevit, otherwise
        /// SelectGridViewElementsInRevit, and then calls the form's own CloseDataRefresh. When the
        /// form does not implement IExitCodes, only FromSelection is reset.
        /// </summary>
        public virtual void CloseDataRefresh()
        {
            if (SortFilterController != null)
                SortFilterController.FromSelection = false;

            IExitCodes debugData = _elementBrowser.FindForm() as IExitCodes;
            if (debugData != null)
            {
                if (singleCategory == _multiCategoryName)
                    _elementBrowser.SelectAllElementsInRevit();
                else
                    _elementBrowser.SelectGridViewElementsInRevit();
                debugData.CloseDataRefresh();
            }
        }
        /// <summary>
        /// Fills SelectedElements with every element in AllElements, so all elements start
        /// selected. AllElements must be set first, and equal elements collapse into one entry.
        /// </summary>
        public void InitSelectedElements()
        {
            SelectedElements = new HashSet<ElementInfoCS>();
            foreach (ElementInfoCS item in AllElements)
            {
                SelectedElements.Add(item);
            }
        }
        /// <summary>
        /// Returns the selected configuration's Value. It returns an empty string while IsLoaded is
        /// false, for the hint row (DBNull converts to empty), or when SelectedValue is null and
        /// the exception is logged.
        /// </summary>
        public string GetActiveConfigurationName()
        {
            try
            {
                if (IsLoaded)
                {
                    if (!string.IsNullOrEmpty(_comboBoxSavedConfiguration.SelectedValue.ToString()))
                        return _comboBoxSavedConfiguration.SelectedValue.ToString();
                    else
                        return "";
                }
            }
            catch (Exception E)
            {
                DebugUtils.WriteLine(" string GetActiveConfigurationName()  ", E);
            }
            return "";
        }
        /// <summary>
        /// Writes the UID into the sg_ grouping file of the active configuration in _folder;
        /// nothing is written when no configuration is active.
        /// </summary>
        public void SetConfigurationUID(string UID)
        {
            try
            {
                string configurationName = GetActiveConfigurationName();

                if (!string.IsNullOrWhiteSpace(configurationName))
                {
                    string dspFFN = ApplicationData.GetFileName(Path.Combine(_folder, FilePrefixGroup + configurationName + ".xml"), ApplicationData.FileExistsAction.None);
                    ElementFilterSelected.SetConfigurationUID(dspFFN, UID);
                }
            }
            catch (Exception E)
            {
                DebugUtils.WriteLine(" SetConfigurationUID(string UID)  ", E);
            }
        }
        /// <summary>
        /// Reads the UID from the active configuration's sg_ grouping file in _folder. Returns an
        /// empty string while not loaded, without an active configuration, or after a logged
        /// failure.
        /// </summary>
        public string GetActiveConfigurationUID()
        {
            try
            {
                if (IsLoaded)
                {
                    string configurationName = GetActiveConfigurationName();
                    if (!string.IsNullOrWhiteSpace(configurationName))
                    {
                        string dspFFN = ApplicationData.GetFileName(Path.Combine(_folder, FilePrefixGroup + configurationName + ".xml"), ApplicationData.FileExistsAction.None);
                        return ElementFilterSelected.DeserializeXml(dspFFN).UID;
                    }
                }
            }
            catch (Exception E)
            {
                DebugUtils.WriteLine(" string GetActiveConfigurationScheduleUID()  ", E);
            }
            return "";
        }

        /// <summary>
        /// Loads the formulas tied to the working parameters file and copies their
        /// automaticRecalculateOnLoad into the check box, which raises its CheckedChanged handler
        /// when the value changes.
        /// </summary>
        internal void OpenFormulasByCurrentSelectedParametersFile()
        {
            if (_formulasController != null)
            {
                _formulasController.OpenFormulasByCurrentSelectedParametersFile(_selectedParametersFileName);

                if (_checkBoxUpdateParametersByFormulas != null && _formulasController.AvailableFormulasForParameters != null)
                    _checkBoxUpdateParametersByFormulas.Checked = _formulasController.AvailableFormulasForParameters.automaticRecalculateOnLoad;
            }
        }
        /// <summary>
        /// Saves the formulas for the working parameters file, then copies them to the selected
        /// saved configuration, if there is one.
        /// </summary>
        internal void SaveFormulasByCurrentSelectedParametersFile()
        {
            if (_formulasController != null)
            {
                _formulasController.SaveFormulas(_selectedParametersFileName);

                CopyFormulasFileToApropriateConfigurationPlace();
            }
        }

        /// <summary>
        /// Copies the formulas of the working parameters file to the selected saved configuration's
        /// parameters file path; it is skipped for the hint row or when nothing is selected.
        /// _formulasController is used without a null check, which
        /// SaveFormulasByCurrentSelectedParametersFile performs before calling.
        /// </summary>
        private void CopyFormulasFileToApropriateConfigurationPlace()
        {
            try
            {
                DataRowView item = _comboBoxSavedConfiguration.SelectedItem as DataRowView;
                if (item != null && !(item["Value"] is DBNull))
                {
                    string name = item["Value"].ToString();

                    string dspFile, dsgFile;
                    GetFiles(name, out dspFile, out dsgFile);

                    string fullPathPF = ApplicationData.GetFileName(_selectedParametersFileName, ApplicationData.FileExistsAction.None);
                    _formulasController.CopyFormulasToApropriateConfigurationBySelectedParametersFile(fullPathPF, dspFile);
                }
            }
            catch (Exception e)
            {
                DebugUtils.WriteLine(" Copy files with formulas to apropriate config failed :  ", e);
            }
        }
    }
}
