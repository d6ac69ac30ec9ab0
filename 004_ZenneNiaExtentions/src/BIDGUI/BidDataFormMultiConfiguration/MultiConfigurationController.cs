/*
 * Keeps named configurations of a bid-data view as pairs of XML files: "sp_<name>.xml" for
 * selected parameters and "sg_<name>.xml" for grouping. Each category has its own folder, and the
 * controller swaps these files with the working files the view reads. InitController takes the
 * working file names from the view's controller and builds a combo box with Save As, Save, Rename
 * and Delete buttons. Picking an entry copies its files over the working files and reloads the
 * view, while the buttons copy the working files back. IsLoaded gates the selection handler, and
 * GetSavedConfigurations must set _folder before a configuration is opened.
 */
namespace ZenneNia.Extentions.BIDGUI.BidDataFormMultiConfiguration
{
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.IO;
    using System.Linq;
    using System.Windows.Forms;

    using Autodesk.Revit.DB;
    using ZenneNia.Extentions.BIDGUI.BidDataFormInfoPersistance;
    using ZenneNia.Extentions.Common.Controls.DataSerializations;
    using ZenneNia.Extentions.BIDGUI.UserControls;
    using ZenneNia.Extentions.Common.Controls;
    using ZenneNia.Extentions.Common.Forms;
    using ZenneNia.Extentions.Utilities;
    using TelveTor.DebugUtilities;
    using TelveTor.Utilities;
    using ApplicationData = ZenneNia.Extentions.Utilities.ApplicationData;
    using Localization = Tallenex.Mui.Localization;
    using DataSetUtilities = ZenneNia.Extentions.Utilities.DataSetUtilities;

    /// <summary>
    /// Support the multy configuration functionality by proper dispatch of file events
    /// as for config files so for files to manage the formulas
    /// </summary>
    public class MultiConfigurationController
    {
        /// <summary>
        /// The _is loaded.
        /// </summary>
        public bool IsLoaded;

        /// <summary>
        /// The sort filter controller.
        /// </summary>
        public SortFilterController SortFilterController;

        /// <summary>
        /// The _selected parameters file name.
        /// </summary>
        protected string _selectedParametersFileName;

        /// <summary>
        /// Plain wrapper over _selectedParametersFileName. InitController overwrites it from the
        /// view's controller, and every copy, save and formula call resolves the working
        /// selected-parameters file from this name.
        /// </summary>
        public string SelectedParametersFileName
        {
            get
            {
                return this._selectedParametersFileName;
            }

            set
            {
                this._selectedParametersFileName = value;
            }
        }

        /// <summary>
        /// The _grouping file name.
        /// </summary>
        protected string _groupingFileName;

        /// <summary>
        /// The _element filter selected.
        /// </summary>
        public ElementFilterSelected _elementFilterSelected;

        /// <summary>
        /// The _bid data.
        /// </summary>
        protected UcBidData _bidData;

        /// <summary>
        /// The _multi category name.
        /// </summary>
        public string _multiCategoryName = "_MultiCategoryConfig";

        /// <summary>
        /// The form show data.
        /// </summary>
        private FormShowData formShowData;

        /// <summary>
        /// The _table layout panel top controls.
        /// </summary>
        public TableLayoutPanel _tableLayoutPanelTopControls;

        /// <summary>
        /// The _table layout panel configuration controls.
        /// </summary>
        public TableLayoutPanel _tableLayoutPanelConfigurationControls;

        /// <summary>
        /// The _combo box saved configuration.
        /// </summary>
        protected ComboBox _comboBoxSavedConfiguration;

        /// <summary>
        /// The _button save as.
        /// </summary>
        protected Button _buttonSaveAs;

        /// <summary>
        /// The _button save.
        /// </summary>
        protected Button _buttonSave;

        /// <summary>
        /// The _button rename.
        /// </summary>
        protected Button _buttonRename;

        /// <summary>
        /// The _button delete.
        /// </summary>
        protected Button _buttonDelete;

        /// <summary>
        /// The _check box update parameters by formulas.
        /// </summary>
        public CheckBox _checkBoxUpdateParametersByFormulas;

        /// <summary>
        /// The _folder.
        /// </summary>
        protected string _folder;

        /// <summary>
        /// The _multi configuration folder.
        /// </summary>
        protected string _multiConfigurationFolder = "MC";

        /// <summary>
        /// The panel table layout control name.
        /// </summary>
        protected string panelTableLayoutControlName = "tlpPanel";

        /// <summary>
        /// The _fill shedule part.
        /// </summary>
        public Action<TableLayoutPanel, int, int> _addSheduleControls;

        /// <summary>
        /// The single category.
        /// </summary>
        protected string singleCategory = null;

        /// <summary>
        /// The formulas controller.
        /// </summary>
        public Common.Controls.Modify2.Controllers.FormulasController _formulasController;

        /// <summary>
        /// The init formula recalculate check box.
        /// </summary>
        public bool InitFormulaRecalculateCheckBox = true;

        /// <summary>
        /// Initializes a new instance of the <see cref="MultiConfigurationController"/> class.
        /// </summary>
        /// <param name="ConfigurationFolder">
        /// The configuration folder.
        /// </param>
        public MultiConfigurationController(string ConfigurationFolder)
        {
            // Replaces the default "MC" folder. Each category gets a subfolder below it, so
            // "Configs" with the single category "Walls" gives "Configs\Walls", and several
            // categories share "Configs\_MultiCategoryConfig". ApplicationData.GetFileName later
            // turns these relative paths into full ones.
            this._multiConfigurationFolder = ConfigurationFolder;
        }

        /// <summary>
        /// The init controller.
        /// </summary>
        /// <param name="ucBidData">
        /// The uc bid data.
        /// </param>
        /// <param name="full">
        /// The full.
        /// </param>
        /// <param name="initFormulaRecalculateCheckBox">
        /// The init formula recalculate check box.
        /// </param>
        public virtual void InitController(
            UcBidData ucBidData,
            bool full = true,
            bool initFormulaRecalculateCheckBox = true)
        {
            // When the view has no FormContentController, nothing below runs: no controls are
            // built, no formulas controller exists and IsLoaded keeps its value.
            this._bidData = ucBidData;
            ElementInfoBidDataController bidDataController = ucBidData.FormContentController;

            if (bidDataController != null)
            {
                this.InitFormulaRecalculateCheckBox = initFormulaRecalculateCheckBox;
                // The formulas controller is created before RefreshControls runs, because
                // RefreshControls adds the formula checkbox column only when this controller is
                // non-null.
                this._formulasController = new Common.Controls.Modify2.Controllers.FormulasController();

                this._groupingFileName = bidDataController.groupingFileName;
                this._selectedParametersFileName = bidDataController.selectedParametersFileName;
                // Reads the working grouping file so its ConfigurationName can later be matched
                // against the combo's display texts, which preselects the configuration that was
                // last loaded into the view.
                this._elementFilterSelected = ApplicationData.DeserializeXml(typeof(ElementFilterSelected), this._groupingFileName) as ElementFilterSelected;
                List<string> categoryNames = this._bidData.BidDataHolder.GetBidDataCategoryNames();
                // Category key rule, repeated in GetSavedConfigurations and GetFiles: one category
                // gives its own name and several give "_MultiCategoryConfig". With zero categories
                // singleCategory stays null, so SetSortFilter, Delete and Rename skip the sort
                // filter controller.
                if (categoryNames.Count == 1)
                {
                    this.singleCategory = categoryNames[0];
                }
                else if (categoryNames.Count > 1)
                {
                    this.singleCategory = this._multiCategoryName;
                }

                // With full set, the controls are created from scratch. Otherwise the controls
                // from an earlier full call must already exist, and only the list and button
                // states are refilled.
                if (full)
                {
                    this.RefreshControls();

                    if (this.SortFilterController != null)
                    {
                        // Routes row-filter changes made in the filter and sort control to the
                        // sort filter controller, so they can be serialized with a configuration.
                        this._bidData.FilterAndSortControl.SetRowFilterEvent +=
                            new InternalFilterAndSortControl.ListOfObjectsEventHandler(this.SortFilterController.SetRowFilter);

                        // A view built from a selection shows the placeholder at index 0, so no
                        // saved configuration appears active. RefreshControls has already set
                        // IsLoaded, so the handler runs but opens nothing for the placeholder and
                        // only disables Save, Rename and Delete.
                        if (this.SortFilterController.FromSelection)
                        {
                            try
                            {
                                // The empty catch covers a combo with no items, where setting
                                // index 0 throws, and a combo that RefreshControls never created
                                // because the host panel was missing.
                                this._comboBoxSavedConfiguration.SelectedIndex = 0;
                            }
                            catch
                            {
                            }
                        }
                    }
                }
                else
                {
                    // Refreshes the existing combo and buttons without rebuilding them.
                    this.SetSavedConfiguration();
                    this.SetConfigurationControls();
                }

                // Runs on both paths: it loads the formulas tied to the working
                // selected-parameters file and syncs the checkbox to their automatic recalculation
                // flag.
                this.OpenFormulasByCurrentSelectedParametersFile();
            }
        }

        /// <summary>
        /// The refresh controls.
        /// </summary>
        public virtual void RefreshControls()
        {
            // Any exception is only logged; if it is thrown before the end, IsLoaded is not set
            // here and selection changes stay ignored.
            try
            {
                // The strip is hosted in a panel found by name inside the view. If no such panel
                // exists, nothing is built and IsLoaded is left as it was.
                TableLayoutPanel mainControl = GuiControlUtils.GetControlByName(this._bidData, "tableLayoutPanelMainControl") as TableLayoutPanel;
                if (mainControl != null)
                {
                    // Each call creates new panels and controls and adds another top panel to cell
                    // (0,0) of the host. The fields then point at the newest controls, and all
                    // later methods work on those.
                    this._tableLayoutPanelTopControls = new TableLayoutPanel();
                    this._tableLayoutPanelConfigurationControls = new TableLayoutPanel();
                    this._tableLayoutPanelConfigurationControls.Name = this.panelTableLayoutControlName;
                    // Layout is suspended while the children are added and resumed once at the end
                    // with ResumeLayout(false) followed by PerformLayout, so one layout pass
                    // places everything.
                    this._tableLayoutPanelTopControls.SuspendLayout();
                    this._tableLayoutPanelConfigurationControls.SuspendLayout();

                    this._comboBoxSavedConfiguration = new ComboBox();
                    this._comboBoxSavedConfiguration.Dock = DockStyle.Fill;
                    this._comboBoxSavedConfiguration.FormattingEnabled = true;
                    this._comboBoxSavedConfiguration.Location = new System.Drawing.Point(0, 0);
                    this._comboBoxSavedConfiguration.Name = "comboBoxSavedConfiguration";
                    this._comboBoxSavedConfiguration.Size = new System.Drawing.Size(300, 23);
                    this._comboBoxSavedConfiguration.Margin = new Padding(0, 3, 3, 3);
                    this._comboBoxSavedConfiguration.TabIndex = 0;
                    this._comboBoxSavedConfiguration.Anchor = AnchorStyles.Left;
                    // DropDownList lets the user only pick existing rows, so SelectedValue always
                    // comes from the bound data table.
                    this._comboBoxSavedConfiguration.DropDownStyle = ComboBoxStyle.DropDownList;
                    // The handler is attached before SetSavedConfiguration fills the list. On a
                    // first build IsLoaded is still false at that point, so filling and
                    // preselecting do not open a configuration.
                    this._comboBoxSavedConfiguration.SelectedIndexChanged +=
                        new EventHandler(this.comboBoxSavedConfiguration_SelectedIndexChanged);

                    this._buttonSaveAs = new Button();
                    this._buttonSaveAs.Anchor = AnchorStyles.Left;
                    this._buttonSaveAs.Location = new System.Drawing.Point(0, 0);
                    this._buttonSaveAs.Name = "_buttonSaveAs";
                    this._buttonSaveAs.Size = new System.Drawing.Size(64, 23);
                    this._buttonSaveAs.MinimumSize = new System.Drawing.Size(64, 23);
                    this._buttonSaveAs.TabIndex = 0;
                    // The localized Save As caption is also used as the title of the name prompt
                    // in SaveFileAs, just as the Rename caption titles the prompt in RenameClick.
                    this._buttonSaveAs.Text = Localization.GetString("globalCaptionSaveAs");
                    this._buttonSaveAs.UseVisualStyleBackColor = true;
                    this._buttonSaveAs.AutoSize = true;
                    this._buttonSaveAs.AutoSizeMode = AutoSizeMode.GrowAndShrink;
                    this._buttonSaveAs.Click += new EventHandler(this.buttonSaveAs_Click);

                    this._buttonSave = new Button();
                    this._buttonSave.Anchor = AnchorStyles.Left;
                    this._buttonSave.Location = new System.Drawing.Point(0, 0);
                    this._buttonSave.Name = "_buttonSave";
                    this._buttonSave.Size = new System.Drawing.Size(64, 23);
                    this._buttonSave.MinimumSize = new System.Drawing.Size(64, 23);
                    this._buttonSave.TabIndex = 0;
                    this._buttonSave.Text = Localization.GetString("globalCaptionSave");
                    this._buttonSave.UseVisualStyleBackColor = true;
                    this._buttonSave.AutoSize = true;
                    this._buttonSave.AutoSizeMode = AutoSizeMode.GrowAndShrink;
                    this._buttonSave.Click += new EventHandler(this.buttonSave_Click);

                    this._buttonRename = new Button();
                    this._buttonRename.Anchor = AnchorStyles.Left;
                    this._buttonRename.Location = new System.Drawing.Point(0, 0);
                    this._buttonRename.Name = "_buttonRename";
                    this._buttonRename.Size = new System.Drawing.Size(64, 23);
                    this._buttonRename.MinimumSize = new System.Drawing.Size(64, 23);
                    this._buttonRename.TabIndex = 0;
                    this._buttonRename.Text = Localization.GetString("globalCaptionRename");
                    this._buttonRename.UseVisualStyleBackColor = true;
                    this._buttonRename.AutoSize = true;
                    this._buttonRename.AutoSizeMode = AutoSizeMode.GrowAndShrink;
                    this._buttonRename.Click += new EventHandler(this.buttonRename_Click);

                    this._buttonDelete = new Button();
                    this._buttonDelete.Anchor = AnchorStyles.Left;
                    this._buttonDelete.Location = new System.Drawing.Point(0, 0);
                    this._buttonDelete.Name = "_buttonDelete";
                    this._buttonDelete.Size = new System.Drawing.Size(64, 23);
                    this._buttonDelete.MinimumSize = new System.Drawing.Size(64, 23);
                    this._buttonDelete.TabIndex = 0;
                    this._buttonDelete.Text = Localization.GetString("globalCaptionDelete");
                    this._buttonDelete.UseVisualStyleBackColor = true;
                    this._buttonDelete.AutoSize = true;
                    this._buttonDelete.AutoSizeMode = AutoSizeMode.GrowAndShrink;
                    this._buttonDelete.Click += new EventHandler(this.buttonDelete_Click);

                    this._tableLayoutPanelConfigurationControls.AutoSize = true;
                    this._tableLayoutPanelConfigurationControls.AutoSizeMode = AutoSizeMode.GrowAndShrink;

                    // Five auto-sized columns in one row: the combo in column 0, then Save As,
                    // Save, Rename and Delete in columns 1 to 4.
                    this._tableLayoutPanelConfigurationControls.ColumnCount = 5;
                    this._tableLayoutPanelConfigurationControls.ColumnStyles.Add(new ColumnStyle());
                    this._tableLayoutPanelConfigurationControls.ColumnStyles.Add(new ColumnStyle());
                    this._tableLayoutPanelConfigurationControls.ColumnStyles.Add(new ColumnStyle());
                    this._tableLayoutPanelConfigurationControls.ColumnStyles.Add(new ColumnStyle());
                    this._tableLayoutPanelConfigurationControls.ColumnStyles.Add(new ColumnStyle());

                    this._tableLayoutPanelConfigurationControls.Margin = new Padding(0, 0, 0, 0);
                    this._tableLayoutPanelConfigurationControls.Padding = new Padding(0, 0, 0, 0);
                    this._tableLayoutPanelConfigurationControls.Controls.Add(this._comboBoxSavedConfiguration, 0, 0);
                    this._tableLayoutPanelConfigurationControls.Controls.Add(this._buttonSaveAs, 1, 0);
                    this._tableLayoutPanelConfigurationControls.Controls.Add(this._buttonSave, 2, 0);
                    this._tableLayoutPanelConfigurationControls.Controls.Add(this._buttonRename, 3, 0);
                    this._tableLayoutPanelConfigurationControls.Controls.Add(this._buttonDelete, 4, 0);

                    // 
                    // _tableLayoutPanelTopControls
                    // 
                    this._tableLayoutPanelTopControls.Location = new System.Drawing.Point(0, 0);
                    this._tableLayoutPanelTopControls.Name = "tableLayoutPanelTopControls";
                    this._tableLayoutPanelTopControls.RowCount = 1;
                    this._tableLayoutPanelTopControls.RowStyles.Add(new RowStyle());
                    this._tableLayoutPanelTopControls.Size = new System.Drawing.Size(608, 29);
                    this._tableLayoutPanelTopControls.TabIndex = 0;
                    this._tableLayoutPanelTopControls.AutoSize = true;
                    this._tableLayoutPanelTopControls.AutoSizeMode = AutoSizeMode.GrowAndShrink;
                    this._tableLayoutPanelTopControls.Dock = DockStyle.Fill;

                    // Column 0 holds the configuration strip and column 1 takes 100 percent of the
                    // remaining width. Any checkbox or schedule column added below is therefore
                    // pushed to the right edge.
                    this._tableLayoutPanelTopControls.ColumnCount = 2;
                    this._tableLayoutPanelTopControls.ColumnStyles.Add(new ColumnStyle());
                    this._tableLayoutPanelTopControls.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100));

                    // The checkbox appears only when it was requested in InitController and a
                    // formulas controller exists. The panel then has three columns and the
                    // checkbox takes index 2.
                    if (this.InitFormulaRecalculateCheckBox && this._formulasController != null)
                    {
                        this._tableLayoutPanelTopControls.ColumnCount = 3;
                        this._tableLayoutPanelTopControls.ColumnStyles.Add(new ColumnStyle());
                        this._checkBoxUpdateParametersByFormulas = new CheckBox();
                        this._checkBoxUpdateParametersByFormulas.Anchor = AnchorStyles.Left;
                        this._checkBoxUpdateParametersByFormulas.AutoSize = true;
                        this._checkBoxUpdateParametersByFormulas.Location = new System.Drawing.Point(12, 279);
                        this._checkBoxUpdateParametersByFormulas.Name = "checkBoxUpdateParametersByFormulas";
                        this._checkBoxUpdateParametersByFormulas.Size = new System.Drawing.Size(134, 17);
                        this._checkBoxUpdateParametersByFormulas.TabIndex = 13;
                        this._checkBoxUpdateParametersByFormulas.Text = Localization.GetString("checkBoxUpdateParametersByFormulas");
                        this._checkBoxUpdateParametersByFormulas.UseVisualStyleBackColor = true;
                        this._checkBoxUpdateParametersByFormulas.CheckedChanged += new EventHandler(this._checkBoxUpdateParametersByFormulas_CheckedChanged);

                        // ColumnCount - 1 is 2 at this point, the column added just above.
                        this._tableLayoutPanelTopControls.Controls.Add(this._checkBoxUpdateParametersByFormulas, this._tableLayoutPanelTopControls.ColumnCount - 1, 0);
                    }

                    if( this._addSheduleControls != null)
                    {
                        // The schedule callback gets the last column: four columns with index 3
                        // when a formulas controller exists, three with index 2 otherwise. With a
                        // controller but the checkbox turned off, column 2 stays empty and the
                        // schedule still goes to index 3.
                        this._tableLayoutPanelTopControls.ColumnCount = this._formulasController == null ? 3 : 4;
                        this._tableLayoutPanelTopControls.ColumnStyles.Add(new ColumnStyle());
                        // The callback receives the panel, the column index and row 0, and adds
                        // its own controls there.
                        this._addSheduleControls(this._tableLayoutPanelTopControls, this._tableLayoutPanelTopControls.ColumnCount - 1, 0);
                    }

                    this._tableLayoutPanelTopControls.Controls.Add(this._tableLayoutPanelConfigurationControls, 0, 0);
                    // The finished top panel is placed in cell (0,0) of the host panel.
                    mainControl.Controls.Add(this._tableLayoutPanelTopControls, 0, 0);

                    this._tableLayoutPanelConfigurationControls.ResumeLayout(false);
                    this._tableLayoutPanelConfigurationControls.PerformLayout();
                    this._tableLayoutPanelTopControls.ResumeLayout(false);
                    this._tableLayoutPanelTopControls.PerformLayout();

                    // The list is filled and the buttons are set before IsLoaded becomes true. The
                    // preselection made inside SetSavedConfiguration therefore only marks the
                    // entry and does not copy its files over the working ones.
                    this.SetSavedConfiguration();
                    this.SetConfigurationControls();

                    this.IsLoaded = true;
                }
            }
            catch (Exception exc)
            {
                DebugUtils.WriteLine(" RefreshControls()  ", exc);
            }
        }

        private void _checkBoxUpdateParametersByFormulas_CheckedChanged(object sender, EventArgs e)
        {
            // Does nothing until formulas are loaded for the working selected-parameters file.
            if( this._formulasController != null 
                && this._formulasController.AvailableFormulasForParameters != null)
            {
                // The flag is stored in the formulas and saved at once to the working file and the
                // selected configuration's copy, so the choice persists without pressing Save.
                // This also runs when OpenFormulasByCurrentSelectedParametersFile changes Checked.
                this._formulasController.AvailableFormulasForParameters.automaticRecalculateOnLoad = this._checkBoxUpdateParametersByFormulas.Checked;
                this.SaveFormulasByCurrentSelectedParametersFile();
            }
        }

        /// <summary>
        /// The set saved configuration.
        /// </summary>
        /// <param name="comboBox">
        /// The combo box.
        /// </param>
        /// <param name="category">
        /// The category.
        /// </param>
        public void SetSavedConfiguration(ComboBox comboBox = null, Category category = null)
        {
            try
            {
                // Passing a combo fills that combo from the same data and skips the preselection
                // at the end. A category picks that category's folder, and GetSavedConfigurations
                // also moves _folder there, which later opens and UID calls use.
                var wrk = this._comboBoxSavedConfiguration;
                if (comboBox != null)
                {
                    wrk = comboBox;
                }

                // The DataSource is cleared first because a bound combo refuses changes to Items.
                // Clearing it lets Items.Clear drop any old entries.
                wrk.DataSource = null;
                wrk.Items.Clear();
                // Only "sp_" files are listed, so each configuration appears once even though its
                // "sg_" file lies in the same folder.
                DataTable s = this.GetSavedConfigurations("sp_", category);

                // A null table leaves the combo empty and unbound.
                if (s != null)
                {
                    // DisplayMember and ValueMember are set after the DataSource. Any
                    // SelectedIndexChanged raised while binding therefore sees SelectedValue as a
                    // whole DataRowView, which the handler ignores.
                    wrk.DataSource = s.DefaultView;
                    wrk.DisplayMember = "Files";
                    wrk.ValueMember = "Value";
                }

                if (comboBox == null)
                {
                    // Only the controller's own combo gets the entry named in the working grouping
                    // file preselected.
                    this.SetSavedConfigurationItem(false);
                }
            }
            catch (Exception exc)
            {
                DebugUtils.WriteLine(" SetSavedConfiguration()  ", exc);
            }
        }

        /// <summary>
        /// The set saved configuration item.
        /// </summary>
        /// <param name="lockEvent">
        /// The lock event.
        /// </param>
        private void SetSavedConfigurationItem(bool lockEvent = false)
        {
            // With lockEvent, IsLoaded is false during the search, so moving the selection does
            // not open the configuration. Every caller in this class passes false and sets
            // IsLoaded around the call itself.
            if (lockEvent)
            {
                this.IsLoaded = false;
            }

            // Linear search in list order; the first row whose display text equals the name wins,
            // and no match leaves the current selection as it is.
            for (int index = 0; index < this._comboBoxSavedConfiguration.Items.Count; index++)
            {
                var item = this._comboBoxSavedConfiguration.Items[index] as DataRowView;
                // Compares the "Files" column, which holds the configuration name without prefix
                // and extension.
                if (item[this._comboBoxSavedConfiguration.DisplayMember].ToString()
                    == this._elementFilterSelected.ConfigurationName)
                {
                    this._comboBoxSavedConfiguration.SelectedIndex = index;
                    break;
                }
            }

            if (lockEvent)
            {
                this.IsLoaded = true;
            }
        }

        /// <summary>
        /// The get saved configurations.
        /// </summary>
        /// <param name="filePrefix">
        /// The file prefix.
        /// </param>
        /// <param name="category">
        /// The category.
        /// </param>
        /// <returns>
        /// The <see cref="DataTable"/>.
        /// </returns>
        public DataTable GetSavedConfigurations(string filePrefix, Category category = null)
        {
            try
            {
                // An explicit category wins. Otherwise the bid data categories decide:
                // {"Walls","Doors"} gives "_MultiCategoryConfig", and an empty list makes the
                // method return null.
                string categoryName = null;
                List<string> categoryNames = null;
                if (category != null)
                {
                    categoryName = category.Name;
                }
                else
                {
                    categoryNames = this._bidData.BidDataHolder.GetBidDataCategoryNames();
                    if (categoryNames.Count == 1)
                    {
                        categoryName = categoryNames[0];
                    }
                    else if (categoryNames.Count > 1)
                    {
                        categoryName = this._multiCategoryName;
                    }
                }

                if(categoryName == null)
                {
                    return null;
                }

                // Side effect: _folder now names this category's folder.
                // CopyConfigurationFiles(string), SetConfigurationUID and
                // GetActiveConfigurationUID all build their paths from it.
                this._folder = Path.Combine(this._multiConfigurationFolder, categoryName);
                string wpFolder = ApplicationData.GetFileName(this._folder, ApplicationData.FileExistsAction.None);
                string[] files = null;
                // A missing folder or a failing directory read leaves files null, and the list
                // then holds only the placeholder and any default configurations.
                try
                {
                    if (!string.IsNullOrWhiteSpace(wpFolder) && Directory.Exists(wpFolder))
                    {
                        files = Directory.GetFiles(wpFolder);
                    }
                }
                catch
                {
                }

                var results = new DataTable();

                // FullPath holds the file to open, Files is shown in the combo and Value is the
                // configuration name. The typed IsDefault column marks rows added by the default
                // configurations.
                results.Columns.Add("FullPath");
                results.Columns.Add("Files");
                results.Columns.Add("Value");
                results.Columns.Add("IsDefault", typeof(bool));

                string s = Localization.GetString("globalCaptionPleaseSelectConfiguration");
                // The placeholder is always the first row. Its FullPath and Value are stored as
                // DBNull and IsDefault is left unset, and the rest of the class treats a DBNull
                // Value as "no saved configuration selected".
                results.Rows.Add(new object[] { null, s, null });

                if (this._bidData != null)
                {
                    var controller = this._bidData.FormContentController;
                    if (controller != null && controller.DefaultConfiguration != null)
                    {
                        // Default configurations follow the placeholder and come before the saved
                        // files. The controller's DefaultConfiguration adds them to the same
                        // table, which is passed by ref.
                        controller.DefaultConfiguration.AddDefaultConfigurations(ref results);
                    }
                }

                if ((files == null || files.Length == 0) && results.Rows.Count < 1)
                {
                    return null;
                }

                if (files != null)
                {
                    foreach (var fileFFN in files)
                    {
                        try
                        {
                            string wfPrefix = Path.GetFileName(fileFFN);
                            // For example, "sp_Walls A.xml" yields "Walls A" in both Files and
                            // Value, while "sg_Walls A.xml" fails the prefix test. A file name
                            // shorter than the prefix throws in Substring and is skipped by the
                            // empty catch.
                            if (wfPrefix.Substring(0, filePrefix.Length) == filePrefix)
                            {
                                string t = Path.GetFileNameWithoutExtension(wfPrefix).Substring(filePrefix.Length);
                                // Saved rows leave IsDefault unset and carry a non-empty Value,
                                // which is how the selection handler tells them from default rows.
                                results.Rows.Add(new object[] { fileFFN, t, t });
                            }
                        }
                        catch
                        {
                        }
                    }
                }

                System.GC.Collect();
                return results;
            }
            catch (Exception exc)
            {
                // On any failure the error is logged and null is returned, so
                // SetSavedConfiguration leaves the combo empty.
                DebugUtils.WriteLine(" GetSavedConfigurations(string filePrefix)  ", exc);
            }

            return null;
        }

        /// <summary>
        /// The set configuration controls.
        /// </summary>
        public void SetConfigurationControls()
        {
            try
            {
                // The strip is enabled here only for exactly one category; with several categories
                // its Enabled state is not touched.
                List<string> categoryNames = this._bidData.BidDataHolder.GetBidDataCategoryNames();
                if (categoryNames.Count == 1)
                {
                    this._tableLayoutPanelConfigurationControls.Enabled = true;
                }

                // With nothing selected, the button states stay as they were.
                var item = this._comboBoxSavedConfiguration.SelectedItem as DataRowView;
                if (item != null)
                {
                    // On the placeholder, Save, Rename and Delete are disabled. Save As stays
                    // enabled, so a new configuration can still be created from the current view.
                    if (item["Value"] is DBNull)
                    {
                        this._buttonDelete.Enabled = false;
                        this._buttonRename.Enabled = false;
                        this._buttonSave.Enabled = false;
                    }
                    else
                    {
                        this._buttonDelete.Enabled = true;
                        this._buttonRename.Enabled = true;
                        this._buttonSave.Enabled = true;
                    }
                }
            }
            catch (Exception exc)
            {
                DebugUtils.WriteLine(" SetConfigurationControls()  ", exc);
            }
        }

        /// <summary>
        /// The mi save_ click.
        /// </summary>
        /// <param name="sender">
        /// The sender.
        /// </param>
        /// <param name="e">
        /// The e.
        /// </param>
        private void miSave_Click(object sender, EventArgs e)
        {
            // Same path as the Save As button, but without the exception logging that
            // buttonSaveAs_Click adds.
            this.SaveFileAs();
        }

        /// <summary>
        /// The save file as.
        /// </summary>
        public virtual void SaveFileAs()
        {
            // The name stays null when the prompt is cancelled, and the method then ends without
            // touching any file.
            string configurationName = null;

            var form = new FormGetValue(this._buttonSaveAs.Text, typeof(string), Localization.GetString("messageEnterConfigurationName"));
            // The prompt is prefilled with the currently selected configuration name when it is
            // not empty.
            this.SetSelectedValue(ref form);

            if (form.ShowDialog() == DialogResult.OK)
            {
                configurationName = form.ReturnValue;
            }

            if (!string.IsNullOrEmpty(configurationName))
            {
                string dspFFN = null;
                string dsgFFN = null;

                // Builds the target paths in the current category folder, such as
                // "MC\Walls\sp_Plan.xml" and "MC\Walls\sg_Plan.xml".
                this.GetFiles(configurationName, out dspFFN, out dsgFFN);

                // Only the "sp_" file is checked for an existing name. On a clash the user is
                // warned and nothing is written, because overwriting is SaveClick's job.
                if (File.Exists(dspFFN))
                {
                    MessageBoxUtilities.ShowText(Localization.GetString("messageConfiguration001", configurationName), MessageBoxIcon.Exclamation);
                    return;
                }

                // all initial checks done
                string localSelectedParametersFileName = ApplicationData.GetFileName(
                    this._selectedParametersFileName,
                    ApplicationData.FileExistsAction.None);
                string localGroupingFileName = ApplicationData.GetFileName(
                    this._groupingFileName,
                    ApplicationData.FileExistsAction.None);

                // modify file grouping
                ElementFilterSelected.SetConfigurationName(localGroupingFileName, configurationName);
                // The new name and a fresh GUID are written into the working grouping file before
                // copying. The stored "sg_" file then carries its own name and UID instead of
                // those of the configuration it was made from.
                ElementFilterSelected.SetConfigurationUID(localGroupingFileName, System.Guid.NewGuid().ToString());

                // Copy files.
                TelveTor.Utilities.InputOutputUtilities.CopyFile(localSelectedParametersFileName, dspFFN);
                // The copy runs from working to stored, the reverse direction of
                // CopyConfigurationFiles.
                TelveTor.Utilities.InputOutputUtilities.CopyFile(localGroupingFileName, dsgFFN);

                if (this._formulasController != null)
                {
                    // The formula files tied to the working selected-parameters file are copied
                    // along with the new configuration.
                    this._formulasController.CopyFormulasToApropriateConfigurationBySelectedParametersFile(
                        localSelectedParametersFileName,
                        dspFFN);
                }

                // Sort and filter are saved as "<name>.xml" under singleCategory. FromSelection is
                // cleared so SetSortFilter applies saved settings again from now on.
                this.SerializeSortFilterController(configurationName);
                if (this.SortFilterController != null)
                {
                    this.SortFilterController.FromSelection = false;
                }

                // IsLoaded is false while the row is added and selected, so the handler does not
                // copy back the files that were just written.
                this.IsLoaded = false;
                this.AddRow(dspFFN, configurationName);
                // The grouping file is reread because it now carries the new name, which
                // SetSavedConfigurationItem needs to find and select the appended row.
                this._elementFilterSelected = ApplicationData.DeserializeXml(typeof(ElementFilterSelected), this._groupingFileName) as ElementFilterSelected;
                this.SetSavedConfigurationItem(false);
                this.SetConfigurationControls();
                this.IsLoaded = true;
            }
        }

        /// <summary>
        /// The set selected value.
        /// </summary>
        /// <param name="form">
        /// The form.
        /// </param>
        protected void SetSelectedValue(ref FormGetValue form)
        {
            // Only a non-empty name is passed as the default, so the placeholder leaves the prompt
            // blank.
            string r = this.GetSelectedValue();

            if (!string.IsNullOrEmpty(r))
            {
                form.SetDefaultValueString(r);
            }
        }

        /// <summary>
        /// The get selected value.
        /// </summary>
        /// <returns>
        /// The <see cref="string"/>.
        /// </returns>
        protected string GetSelectedValue()
        {
            try
            {
                // The placeholder's DBNull gives "". With no selection SelectedValue is null, the
                // call throws, the error is logged and null is returned.
                return this._comboBoxSavedConfiguration.SelectedValue.ToString();
            }
            catch (Exception exc)
            {
                DebugUtils.WriteLine(" aaaa  ", exc);
            }

            return null;
        }

        /// <summary>
        /// The add row.
        /// </summary>
        /// <param name="FullPath">
        /// The full path.
        /// </param>
        /// <param name="name">
        /// The name.
        /// </param>
        private void AddRow(string FullPath, string name)
        {
            try
            {
                // The row goes into the table behind the combo's DataView, so the combo shows it
                // at once; IsDefault is left unset like other saved rows. If the list was never
                // bound, dv is null and the exception is only logged.
                var dv = this._comboBoxSavedConfiguration.DataSource as DataView;
                DataTable wd = dv.Table;

                DataRow dr = wd.NewRow();
                dr["FullPath"] = FullPath;
                dr["Files"] = name;
                dr["Value"] = name;

                wd.Rows.Add(dr);
            }
            catch (Exception exc)
            {
                DebugUtils.WriteLine(" aaaa  ", exc);
            }
        }

        /// <summary>
        /// The get files.
        /// </summary>
        /// <param name="configurationName">
        /// The configuration name.
        /// </param>
        /// <param name="dspFFN">
        /// The dsp ffn.
        /// </param>
        /// <param name="dsgFFN">
        /// The dsg ffn.
        /// </param>
        protected void GetFiles(string configurationName, out string dspFFN, out string dsgFFN)
        {
            // The outputs start as null, so callers get null paths when there is no category or an
            // exception occurs.
            dspFFN = null;
            dsgFFN = null;

            try
            {
                // The category is recomputed from the bid data rather than taken from _folder.
                // These paths therefore follow the view's own category even after
                // SetSavedConfiguration ran with another one.
                List<string> categoryNames = this._bidData.BidDataHolder.GetBidDataCategoryNames();
                string categoryName = null;
                if (categoryNames.Count == 1)
                {
                    categoryName = categoryNames[0];
                }
                else if (categoryNames.Count > 1)
                {
                    categoryName = this._multiCategoryName;
                }

                if (categoryName == null)
                {
                    return;
                }

                string folder = Path.Combine(this._multiConfigurationFolder, categoryName);
                // For the folder "MC\Walls" and the name "Plan", this gives "MC\Walls\sp_Plan.xml"
                // and "MC\Walls\sg_Plan.xml" before GetFileName resolves them.
                string sp = Path.Combine(folder, "sp_" + configurationName + ".xml");
                string sg = Path.Combine(folder, "sg_" + configurationName + ".xml");

                dspFFN = ApplicationData.GetFileName(sp, ApplicationData.FileExistsAction.None);
                dsgFFN = ApplicationData.GetFileName(sg, ApplicationData.FileExistsAction.None);
            }
            catch (Exception exc)
            {
                DebugUtils.WriteLine(" GetFiles(string configurationName, out string dspFFN, out string dsgFFN)  ", exc);
            }
        }

        /// <summary>
        /// The mi delete selected configurations_ click.
        /// </summary>
        /// <param name="sender">
        /// The sender.
        /// </param>
        /// <param name="e">
        /// The e.
        /// </param>
        private void miDeleteSelectedConfigurations_Click(object sender, EventArgs e)
        {
            try
            {
                // Works on the grid of formShowData and does nothing while that form is not set.
                if (this.formShowData != null)
                {
                    // Several selected cells can share a row. File.Delete then runs once per cell,
                    // but the set keeps each row index only once.
                    var rowsToRemove = new HashSet<int>();

                    var dg = this.formShowData.dataGrid;

                    foreach (DataGridViewCell cell in dg.SelectedCells)
                    {
                        try
                        {
                            string p = cell.OwningRow.Cells["FullPath"].Value.ToString();
                            // When reading FullPath or deleting the file fails, the index is not
                            // recorded and the row stays in the grid.
                            File.Delete(p);
                            rowsToRemove.Add(cell.OwningRow.Index);
                        }
                        catch
                        {
                        }
                    }

                    try
                    {
                        // Rows are removed from the highest index down. For rows {2, 5}, 5 goes
                        // first, so removing it cannot shift row 2.
                        foreach (var r in rowsToRemove.OrderByDescending(i => i))
                        {
                            dg.Rows.RemoveAt(r);
                        }
                    }
                    catch
                    {
                    }
                }
            }
            catch (Exception exc)
            {
                DebugUtils.WriteLine(" miDeleteSelectedConfigurations_Click(object sender, EventArgs e)  ", exc);
            }
        }

        /// <summary>
        /// The combo box saved configuration_ selected index changed.
        /// </summary>
        /// <param name="sender">
        /// The sender.
        /// </param>
        /// <param name="e">
        /// The e.
        /// </param>
        public virtual void comboBoxSavedConfiguration_SelectedIndexChanged(object sender, EventArgs e)
        {
            try
            {
                // Changes made while IsLoaded is false, or with no value, are ignored entirely and
                // do not update the buttons.
                if (this.IsLoaded && this._comboBoxSavedConfiguration.SelectedValue != null)
                {
                    // This skips the events raised during binding, when ValueMember is not yet set
                    // and SelectedValue is the whole row.
                    if ((this._comboBoxSavedConfiguration.SelectedValue is DataRowView) == false)
                    {
                        // A non-empty value is the name of a saved configuration in the current
                        // folder.
                        if (!string.IsNullOrEmpty(this._comboBoxSavedConfiguration.SelectedValue.ToString()))
                        {
                            this.OpenConfiguration1(this._comboBoxSavedConfiguration.SelectedValue.ToString());

                        }
                        else
                        {
                            // An empty value comes from the placeholder or a default row. Only
                            // rows with IsDefault true are opened, from their FullPath; the
                            // placeholder opens nothing.
                            var item = this._comboBoxSavedConfiguration.SelectedItem as DataRowView;
                            if (item != null && DataSetUtilities.GetValueBool(item.Row, "IsDefault"))
                            {
                                this.OpenConfigurationDefault(item["FullPath"].ToString());
                            }
                        }

                        // After each handled change, Save, Rename and Delete follow whether a real
                        // configuration is selected.
                        this.SetConfigurationControls();
                    }
                }
            }
            catch (Exception exc)
            {
                DebugUtils.WriteLine(" comboBoxSavedConfiguration_SelectedIndexChanged(object sender, EventArgs e)  ", exc);
            }
        }

        /// <summary>
        /// The open configuration 1.
        /// </summary>
        protected void OpenConfiguration1(string configurationName)
        {
            // all initial checks done
            this.CopyConfigurationFiles(configurationName);
            // The files are copied first. FromSelection is then cleared so that SetSortFilter
            // inside CloseDataRefresh applies the configuration's saved sort and filter, and the
            // view is reloaded last so it reads the new working files.
            if (this.SortFilterController != null)
            {
                this.SortFilterController.FromSelection = false;
            }

            this.CloseDataRefresh();
        }

        /// <summary>
        /// File copy support
        /// </summary>
        /// <param name="configurationName"></param>
        public void CopyConfigurationFiles(string configurationName)
        {
            // Uses _folder from the last GetSavedConfigurations call, which is the folder whose
            // list the combo currently shows.
            string sp = Path.Combine(this._folder, "sp_" + configurationName + ".xml");
            string sg = Path.Combine(this._folder, "sg_" + configurationName + ".xml");

            string configurationDspFile = ApplicationData.GetFileName(sp, ApplicationData.FileExistsAction.None);
            string configurationDsgFile = ApplicationData.GetFileName(sg, ApplicationData.FileExistsAction.None);

            // The stored paths are resolved with FileExistsAction.None and the working paths with
            // FileExistsAction.Delete before copying over them.
            string localSelectedParametersFileName = ApplicationData.GetFileName(this._selectedParametersFileName, ApplicationData.FileExistsAction.Delete);
            string localGroupingFileName = ApplicationData.GetFileName(this._groupingFileName, ApplicationData.FileExistsAction.Delete);

            // Copies stored to working, the reverse of SaveFileAs and SaveClick.
            TelveTor.Utilities.InputOutputUtilities.CopyFile(configurationDspFile, localSelectedParametersFileName);
            TelveTor.Utilities.InputOutputUtilities.CopyFile(configurationDsgFile, localGroupingFileName);

            if (this._formulasController != null)
            {
                // The formula files follow in the same direction and are then reloaded. If that
                // changes the checkbox, its handler saves the formulas back.
                this._formulasController.CopyFormulasFilesBySelectedParametersFile(
                    configurationDspFile,
                    localSelectedParametersFileName);
                this.OpenFormulasByCurrentSelectedParametersFile();
            }
        }

        /// <summary>
        /// File copy support
        /// </summary>
        /// <param name="categoryName"></param>
        /// <param name="configurationName"></param>
        public void CopyConfigurationFiles(string categoryName, string configurationName)
        {
            // This overload works for a given category. The folder comes from that category
            // instead of _folder, and the working names are built from it: "Doors" gives
            // "sp_Doors.xml" and "grouping_sp_Doors.xml". It neither reloads formulas nor
            // refreshes the view.
            string folder = Path.Combine(this._multiConfigurationFolder, categoryName);

            string sp = Path.Combine(folder, "sp_" + configurationName + ".xml");
            string sg = Path.Combine(folder, "sg_" + configurationName + ".xml");

            string configurationDspFile = ApplicationData.GetFileName(sp, ApplicationData.FileExistsAction.None);
            string configurationDsgFile = ApplicationData.GetFileName(sg, ApplicationData.FileExistsAction.None);

            string selectedParametersCommonName = "sp_" + categoryName + ".xml";
            string localSelectedParametersFileName = ApplicationData.GetFileName(selectedParametersCommonName, ApplicationData.FileExistsAction.Delete);
            string localGroupingFileName = ApplicationData.GetFileName(
                "grouping_" + selectedParametersCommonName,
                ApplicationData.FileExistsAction.Delete);

            TelveTor.Utilities.InputOutputUtilities.CopyFile(configurationDspFile, localSelectedParametersFileName);
            TelveTor.Utilities.InputOutputUtilities.CopyFile(configurationDsgFile, localGroupingFileName);

            if (this._formulasController != null)
            {
                this._formulasController.CopyFormulasFilesBySelectedParametersFile(
                    configurationDspFile,
                    localSelectedParametersFileName);
            }
        }

        /// <summary>
        /// The open configuration default.
        /// </summary>
        /// <param name="fileName">
        /// The file name.
        /// </param>
        protected void OpenConfigurationDefault(string fileName)
        {
            // Default configurations keep the grouping file beside the parameters file, so
            // "D:\Defaults\sp_Base.xml" pairs with "D:\Defaults\grouping_sp_Base.xml". Formulas
            // are not copied, and FromSelection is left as it is.
            string configurationDspFile = fileName;
            string s = Path.GetDirectoryName(fileName);
            string commonFileName = Path.GetFileName(fileName);
            string groupingCommonFileName = "grouping_" + commonFileName;
            string configurationDsgFile = Path.Combine(s, groupingCommonFileName);

            string localSelectedParametersFileName = ApplicationData.GetFileName(this._selectedParametersFileName, ApplicationData.FileExistsAction.Delete);
            string localGroupingFileName = ApplicationData.GetFileName(this._groupingFileName, ApplicationData.FileExistsAction.Delete);

            TelveTor.Utilities.InputOutputUtilities.CopyFile(configurationDspFile, localSelectedParametersFileName);
            TelveTor.Utilities.InputOutputUtilities.CopyFile(configurationDsgFile, localGroupingFileName);

            // Reloads the view from the new working files and then applies the sort and filter.
            this.CloseDataRefresh();
        }

        /// <summary>
        /// The button save as_ click.
        /// </summary>
        /// <param name="sender">
        /// The sender.
        /// </param>
        /// <param name="e">
        /// The e.
        /// </param>
        private void buttonSaveAs_Click(object sender, EventArgs e)
        {
            // Failures from the dialog or the file copies are logged, not shown.
            try
            {
                this.SaveFileAs();
            }
            catch (Exception exc)
            {
                DebugUtils.WriteLine(" buttonSaveAs_Click(object sender, EventArgs e)  ", exc);
            }
        }

        /// <summary>
        /// The button delete_ click.
        /// </summary>
        /// <param name="sender">
        /// The sender.
        /// </param>
        /// <param name="e">
        /// The e.
        /// </param>
        private void buttonDelete_Click(object sender, EventArgs e)
        {
            // Forwards to the virtual DeleteClick so subclasses can change the behaviour.
            this.DeleteClick();
        }

        /// <summary>
        /// The delete click.
        /// </summary>
        public virtual void DeleteClick()
        {
            try
            {
                // The placeholder is never deleted. With no selection at all, the method still
                // goes on and uses the combo's text.
                var item = this._comboBoxSavedConfiguration.SelectedItem as DataRowView;
                if (item != null && item["Value"] is DBNull)
                {
                    return;
                }

                // The index is saved before the selection moves to the placeholder, so the right
                // row is removed at the end.
                var selectedIndex = this._comboBoxSavedConfiguration.SelectedIndex;

                // For saved rows the display text equals Value, so Text is the configuration name.
                string configurationName = this._comboBoxSavedConfiguration.Text;

                string dspFFN = null;
                string dsgFFN = null;
                this.GetFiles(configurationName, out dspFFN, out dsgFFN);
                // Moves to the placeholder first. With IsLoaded true, the handler runs for it,
                // opens nothing and disables the buttons.
                this._comboBoxSavedConfiguration.SelectedIndex = 0;
                // Only the stored files are deleted; the working files, and so the view's content,
                // are not changed.
                TelveTor.Utilities.InputOutputUtilities.DeleteFile(dspFFN);
                TelveTor.Utilities.InputOutputUtilities.DeleteFile(dsgFFN);

                if (this.SortFilterController != null && !string.IsNullOrEmpty(this.singleCategory))
                {
                    // The saved sort and filter of this name are removed only when a category is
                    // known.
                    this.SortFilterController.Delete(this.singleCategory, configurationName);
                }

                var dv = this._comboBoxSavedConfiguration.DataSource as DataView;
                // Removes the row at the saved index from the bound view, which removes it from
                // the table as well.
                dv.Delete(selectedIndex);
            }
            catch (Exception exc)
            {
                DebugUtils.WriteLine(" buttonDelete_Click(object sender, EventArgs e)  ", exc);
            }
        }

        /// <summary>
        /// The button rename_ click.
        /// </summary>
        /// <param name="sender">
        /// The sender.
        /// </param>
        /// <param name="e">
        /// The e.
        /// </param>
        private void buttonRename_Click(object sender, EventArgs e)
        {
            // Forwards to the virtual RenameClick so subclasses can change the behaviour.
            this.RenameClick();
        }

        /// <summary>
        /// The rename click.
        /// </summary>
        public virtual void RenameClick()
        {
            try
            {
                // Needs the placeholder plus at least one more row; otherwise nothing happens.
                if (this._comboBoxSavedConfiguration.Items.Count >= 2)
                {
                    string configurationName = null;
                    var selectedItem = this._comboBoxSavedConfiguration.SelectedItem as DataRowView;

                    // The placeholder cannot be renamed. With no selection, selectedItem is null,
                    // and the exception this throws is logged.
                    if (selectedItem["Value"] is DBNull)
                    {
                        return;
                    }

                    configurationName = selectedItem["Value"].ToString();

                    string r = null;
                    var form = new FormGetValue(this._buttonRename.Text, typeof(string), Localization.GetString("messageEnterConfigurationName"));
                    // The prompt starts with the current name, which the user edits.
                    this.SetSelectedValue(ref form);

                    if (form.ShowDialog() == DialogResult.OK)
                    {
                        r = form.ReturnValue;
                    }

                    if (!string.IsNullOrEmpty(r))
                    {
                        string dspFFN = null;
                        string dsgFFN = null;
                        this.GetFiles(r, out dspFFN, out dsgFFN);
                        // An existing file under the new name blocks the rename unless the names
                        // differ only in case. "Plan" to "PLAN" therefore passes even when
                        // "sp_PLAN.xml" resolves to the old file.
                        if (File.Exists(dspFFN) && !string.Equals(r, configurationName, StringComparison.OrdinalIgnoreCase))
                        {
                            MessageBoxUtilities.ShowText(Localization.GetString("messageConfiguration001", r), MessageBoxIcon.Exclamation);
                            return;
                        }

                        // The old stored files are deleted before anything is written, so a
                        // case-only rename writes fresh files.
                        this.GetFiles(configurationName, out dspFFN, out dsgFFN);
                        TelveTor.Utilities.InputOutputUtilities.DeleteFile(dspFFN);
                        TelveTor.Utilities.InputOutputUtilities.DeleteFile(dsgFFN);

                        // The stored files under the new name are rebuilt from the working files,
                        // not from the old stored ones, so the renamed configuration holds
                        // whatever the view holds now.
                        string localSelectedParametersFileName = ApplicationData.GetFileName(
                            this._selectedParametersFileName,
                            ApplicationData.FileExistsAction.None);

                        string localGroupingFileName = ApplicationData.GetFileName(
                            this._groupingFileName,
                            ApplicationData.FileExistsAction.None);

                        // modify file grouping
                        ElementFilterSelected.SetConfigurationName(localGroupingFileName, r);
                        
                        // The grouping file has just received the new name, and its UID is kept.
                        // These are the target paths for the new name.
                        this.GetFiles(r, out dspFFN, out dsgFFN);
                        TelveTor.Utilities.InputOutputUtilities.CopyFile(localSelectedParametersFileName, dspFFN);
                        TelveTor.Utilities.InputOutputUtilities.CopyFile(localGroupingFileName, dsgFFN);

                        if (this._formulasController != null)
                        {
                            // Formula files are moved rather than copied, so they follow the
                            // renamed configuration.
                            this._formulasController.MoveFileBySelectedParametersFile(
                                localSelectedParametersFileName,
                                dspFFN);
                        }

                        if (this.SortFilterController != null && !string.IsNullOrEmpty(this.singleCategory))
                        {
                            // The saved sort and filter follow the new name when a category is
                            // known.
                            this.SortFilterController.Rename(this.singleCategory, configurationName, r);
                        }

                        // The row is updated in place from the reread grouping file, so the combo
                        // keeps its position and order.
                        this._elementFilterSelected = ApplicationData.DeserializeXml(typeof(ElementFilterSelected), this._groupingFileName) as ElementFilterSelected;
                        var selectedRow = this._comboBoxSavedConfiguration.SelectedItem as DataRowView;
                        selectedRow["Files"] = this._elementFilterSelected.ConfigurationName;
                        selectedRow["Value"] = this._elementFilterSelected.ConfigurationName;
                        // FullPath now points at the new "sp_" file.
                        selectedRow["FullPath"] = dspFFN;
                        // The selection goes to the placeholder and back to the renamed row while
                        // IsLoaded is false, so neither move reloads files.
                        this.IsLoaded = false;
                        this._comboBoxSavedConfiguration.SelectedIndex = 0;
                        this.SetSavedConfigurationItem(false);
                        this.IsLoaded = true;
                    }
                }
            }
            catch (Exception exc)
            {
                DebugUtils.WriteLine(" buttonRename_Click(object sender, EventArgs e)  ", exc);
            }
        }

        /// <summary>
        /// The button save_ click.
        /// </summary>
        /// <param name="sender">
        /// The sender.
        /// </param>
        /// <param name="e">
        /// The e.
        /// </param>
        private void buttonSave_Click(object sender, EventArgs e)
        {
            // Forwards to the virtual SaveClick so subclasses can change the behaviour.
            this.SaveClick();
        }

        /// <summary>
        /// The save click.
        /// </summary>
        public virtual void SaveClick()
        {
            try
            {
                // With only the placeholder in the list there is nothing to overwrite, so Save
                // behaves like Save As.
                if (this._comboBoxSavedConfiguration.Items.Count < 2)
                {
                    this.SaveFileAs();
                    return;
                }

                var item = this._comboBoxSavedConfiguration.SelectedItem as DataRowView;
                if (item != null)
                {
                    // With the placeholder selected, Save also falls back to Save As and asks for
                    // a name.
                    if (item["Value"] is DBNull)
                    {
                        this.SaveFileAs();
                        return;
                    }

                    string configurationName = item["Value"].ToString();

                    string dspFFN = null;
                    string dsgFFN = null;

                    this.GetFiles(configurationName, out dspFFN, out dsgFFN);
                    // Overwrites by deleting the stored files and copying the working files in
                    // their place.
                    TelveTor.Utilities.InputOutputUtilities.DeleteFile(dspFFN);
                    TelveTor.Utilities.InputOutputUtilities.DeleteFile(dsgFFN);

                    string localSelectedParametersFileName = ApplicationData.GetFileName(
                         this._selectedParametersFileName,
                         ApplicationData.FileExistsAction.None);

                    string localGroupingFileName = ApplicationData.GetFileName(
                        this._groupingFileName,
                        ApplicationData.FileExistsAction.None);

                    // modify file grouping
                    ElementFilterSelected.SetConfigurationName(localGroupingFileName, configurationName);

                    // The grouping file has just been stamped with this configuration's name and
                    // is copied out together with the parameters file.
                    TelveTor.Utilities.InputOutputUtilities.CopyFile(localSelectedParametersFileName, dspFFN);
                    TelveTor.Utilities.InputOutputUtilities.CopyFile(localGroupingFileName, dsgFFN);

                    // Saves sort and filter under the selected value, which here equals
                    // configurationName.
                    this.SerializeSortFilterController(this._comboBoxSavedConfiguration.SelectedValue.ToString());
                    if (this._formulasController != null)
                    {
                        // Formula files are copied to the overwritten configuration as well.
                        this._formulasController.CopyFormulasFilesBySelectedParametersFile(
                            localSelectedParametersFileName,
                            dspFFN);
                    }
                }
            }
            catch (Exception exc)
            {
                DebugUtils.WriteLine(" buttonSave_Click(object sender, EventArgs e)  ", exc);
            }
        }

        /// <summary>
        /// The set sort filter.
        /// </summary>
        public void SetSortFilter()
        {
            // Nothing is applied while FromSelection is set, so rows coming from a selection are
            // not refiltered.
            if (this.SortFilterController != null)
            {
                if (this.SortFilterController.FromSelection)
                {
                    return;
                }

                // The file "<SelectedValue>.xml" matches the name SerializeSortFilterController
                // uses. Failures, such as a null SelectedValue, are swallowed.
                if (!string.IsNullOrEmpty(this.singleCategory))
                {
                    try
                    {
                        this.SortFilterController.SetSortAndFilter(
                            ref this._bidData,
                            this.singleCategory,
                            this._comboBoxSavedConfiguration.SelectedValue.ToString() + ".xml");
                    }
                    catch
                    {
                    }
                }
            }
        }

        /// <summary>
        /// The serialize sort filter controller.
        /// </summary>
        /// <param name="serializationName">
        /// The serialization name.
        /// </param>
        protected void SerializeSortFilterController(string serializationName)
        {
            if (this.SortFilterController != null)
            {
                // Saved as "<name>.xml" under singleCategory, which is passed on even when it is
                // null.
                this.SortFilterController.Serialize(this.singleCategory, serializationName + ".xml", this._bidData);
            }
        }

        /// <summary>
        /// Shows the opened configuration at once: its columns and grouping, with its saved sort and filter.
        /// </summary>
        public virtual void CloseDataRefresh()
        {
            // The view reloads first so that sort and filter apply to the newly loaded columns and
            // grouping.
            this._bidData.RefreshConfiguration();
            this.SetSortFilter();
        }

        /// <summary>
        /// The get active configuration name.
        /// </summary>
        /// <returns>
        /// The <see cref="string"/>.
        /// </returns>
        public string GetActiveConfigurationName()
        {
            try
            {
                // Returns "" when the controls are not loaded, for the placeholder (DBNull gives
                // ""), and after a logged exception such as a null SelectedValue.
                if (this.IsLoaded)
                {
                    if (!string.IsNullOrEmpty(this._comboBoxSavedConfiguration.SelectedValue.ToString()))
                    {
                        return this._comboBoxSavedConfiguration.SelectedValue.ToString();
                    }

                    return "";
                }
            }
            catch (Exception exc)
            {
                DebugUtils.WriteLine(" string GetActiveConfigurationName()  ", exc);
            }

            return "";
        }

        /// <summary>
        /// The set configuration uid.
        /// </summary>
        /// <param name="UID">
        /// The uid.
        /// </param>
        public void SetConfigurationUID(string UID)
        {
            try
            {
                // Writes the UID into the stored "sg_" file of the active configuration in
                // _folder, not the working file. When no configuration is active, nothing is
                // written.
                string configurationName = this.GetActiveConfigurationName();

                if (!string.IsNullOrWhiteSpace(configurationName))
                {
                    // Builds the stored grouping path, such as "MC\Walls\sg_Plan.xml", and
                    // resolves it to a full path.
                    string dsgFFN = ApplicationData.GetFileName(Path.Combine(this._folder, "sg_" + configurationName + ".xml"), ApplicationData.FileExistsAction.None);
                    ElementFilterSelected.SetConfigurationUID(dsgFFN, UID);
                }
            }
            catch (Exception exc)
            {
                DebugUtils.WriteLine(" SetConfigurationUID(string UID)  ", exc);
            }
        }

        /// <summary>
        /// The get active configuration uid.
        /// </summary>
        /// <returns>
        /// The <see cref="string"/>.
        /// </returns>
        public string GetActiveConfigurationUID()
        {
            try
            {
                // Returns "" unless the controls are loaded and a saved configuration is selected.
                if (this.IsLoaded)
                {
                    string configurationName = this.GetActiveConfigurationName();
                    if (!string.IsNullOrWhiteSpace(configurationName))
                    {
                        string dsgFFN = ApplicationData.GetFileName(
                            Path.Combine(this._folder, "sg_" + configurationName + ".xml"),
                            ApplicationData.FileExistsAction.None);
                        // Reads the UID from the stored grouping file that SaveFileAs stamped with
                        // a fresh GUID.
                        return ElementFilterSelected.DeserializeXml(dsgFFN).UID;
                    }

                    return "";
                }
            }
            catch (Exception exc)
            {
                DebugUtils.WriteLine(" string GetActiveConfigurationScheduleUID()  ", exc);
            }

            return "";
        }

        /// <summary>
        /// The open formulas by current selected parameters file.
        /// </summary>
        internal void OpenFormulasByCurrentSelectedParametersFile()
        {
            if (this._formulasController != null)
            {
                // Loads the formulas for the working selected-parameters file, then copies their
                // flag to the checkbox. CheckedChanged fires only on a real change, and that
                // change saves the formulas back.
                this._formulasController.OpenFormulasByCurrentSelectedParametersFile(this._selectedParametersFileName);
                if (this._checkBoxUpdateParametersByFormulas != null
                    && this._formulasController.AvailableFormulasForParameters != null)
                {
                    this._checkBoxUpdateParametersByFormulas.Checked =
                        this._formulasController.AvailableFormulasForParameters.automaticRecalculateOnLoad;
                }
            }
        }

        /// <summary>
        /// The save formulas by current selected parameters file.
        /// </summary>
        internal void SaveFormulasByCurrentSelectedParametersFile()
        {
            if (this._formulasController != null)
            {
                // Saves to the working location first and then copies to the selected
                // configuration.
                this._formulasController.SaveFormulas(this._selectedParametersFileName);
                this.CopyFormulasFileToApropriateConfigurationPlace();
            }
        }

        /// <summary>
        /// Coopy files with formulas by selected parameters config to proper place by configuration name
        /// if any configuration is open
        /// </summary>
        private void CopyFormulasFileToApropriateConfigurationPlace()
        {
            try
            {
                var item = this._comboBoxSavedConfiguration.SelectedItem as DataRowView;
                // Only a real saved configuration receives a copy; with the placeholder or no
                // selection, only the working formulas are saved.
                if (item != null && !(item["Value"] is DBNull))
                {
                    string configurationName = item["Value"].ToString();

                    string dspFFN = null;
                    string dsgFFN = null;
                    // The formulas controller places its files according to the configuration's
                    // "sp_" path, so only that path is needed here.
                    this.GetFiles(configurationName, out dspFFN, out dsgFFN);

                    string localSelectedParametersFileName = ApplicationData.GetFileName(
                        this._selectedParametersFileName,
                        ApplicationData.FileExistsAction.None);

                    this._formulasController.CopyFormulasToApropriateConfigurationBySelectedParametersFile(
                        localSelectedParametersFileName,
                        dspFFN);
                }
            }
            catch (Exception exc)
            {
                // A failed copy is logged only, and the working formulas stay saved.
                DebugUtils.WriteLine(" Copy files with formulas to apropriate config failed :  ", exc);
            }
        }
    }
}
