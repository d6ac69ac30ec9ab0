/*
 * Shows a Revit element grid in which each row can be linked to candidate elements through extra
 * combo-box columns, and stores those links in the active document. ShowDialog first prepares a
 * controller keyed by "grouping_" plus the parameter file and preselects categories. It then calls
 * ShowDialog2, which loads the browser, hooks the grid events, reads the saved mapping and fills
 * the rows from it before opening the modal form. When the grid finishes binding, plain cells in
 * the mapping columns are replaced by combo boxes that list the candidates. On OK the chosen
 * values are gathered into a new MappingInfo and serialized. Static fields carry the window
 * position, size and splitter distance from one instance of the form to the next.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Tallenex.Gui.Forms;
using Tallenex.Mui;
using ZenneNia.Extentions.Common;
using ZenneNia.Extentions.Common.Controls;
using ZenneNia.Extentions.Common.Controls.DataSerializations;
using ZenneNia.Extentions.Common.Interfaces;
using ZenneNia.Extentions.MappingUtilities.Persistance;
using ZenneNia.Extentions.Utilities;
using TelveTor.ElementExtentions;
using TelveTor.Utilities;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Application = Autodesk.Revit.ApplicationServices.Application;
using ElementId = Autodesk.Revit.DB.ElementId;
using ElementFilter = ZenneNia.Extentions.Common.Controls.DataSerializations.ElementFilter;
using Form = System.Windows.Forms.Form;
using Point = System.Drawing.Point;
using Color = System.Drawing.Color;

namespace ZenneNia.Extentions.MappingUtilities.Forms
{
    /// <summary>
    /// Modal dialog that also implements F1Help: OpenHelp is wired to HelpRequested in
    /// InitializeComponent.
    /// </summary>
    public class MODIFY2_Mapping : Form, F1Help
    {
        /// <summary>
        /// Set at the start of ShowDialog2. InitializeMappingPersistance reads the active document
        /// through it, so it must be set before that call.
        /// </summary>
        UIApplication uiApp;

        public String BidLibraryLocation;
        /// <summary>
        /// Set to ExitCode_AdjustView only by the Adjust View button in modal mode, so the caller
        /// can tell that exit apart from a plain Cancel.
        /// </summary>
        public TelveTor.Global.FormExitCodes ExitCode;
        /// <summary>
        /// When null, each method builds its own new controller. When set, this one instance is
        /// re-Init'd with the same "grouping_" key every time one of those methods runs.
        /// </summary>
        public ElementInfoControlerModify2 FormController;
        public Common.Controls.Modify2.Controllers.MultiConfigurationController2 FormMultiConfigurationController;
        /// <summary>
        /// Each entry gives one extra grid column (AdditionalColumn) and its candidate list
        /// (ElementsForColumn). When null or empty, there is no prefill, no combo setup and no
        /// saving, and OK closes with Cancel.
        /// </summary>
        public List<MappingColumnData> mappingColumnData { get; set; }
        /// <summary>
        /// Filled by reference in elementBrowser.Init and then appended to the form caption.
        /// </summary>
        String selectedCategoriesName;
        /// <summary>
        /// Plain integer category ids. They are turned into ElementId in ShowDialog, and any id
        /// whose conversion throws is dropped.
        /// </summary>
        public HashSet<Int32> CategoryIds;

        /// <summary>
        /// Chooses between minimizing and closing when Adjust View is pressed while the form is
        /// modal.
        /// </summary>
        public bool MinimizeFormOnAdjustView;
        /// <summary>
        /// When true, every activation of the form selects the browser's elements in the project
        /// again (see OnActivated).
        /// </summary>
        public bool RefreshActiveViewAfterFormIsActivated;

        /// <summary>
        /// Copied into the controller by GetAgregattedGroups only when it holds at least one
        /// parameter.
        /// </summary>
        private List<TelveTor.ElementExtentions.ParameterInfo> FormDefaultParameters;
        /// <summary>
        /// When true, the browser's saved state is restored in the Shown handler, after the form is
        /// on screen.
        /// </summary>
        public bool RestoreState;
        /// <summary>
        /// These four values identify the document storage that holds the mapping. They are used to
        /// find or create it and are then copied onto the persistence object.
        /// </summary>
        public string Mapping_SchemaName;
        public string Mapping_FieldName;
        public string Mapping_Documentation;
        public Guid Mapping_Persistance_GUID;

        public String CodeID;

        private MappingProjectInfoPersistance _mappingPersistance;
        /// <summary>
        /// Snapshot read once when the dialog opens. GetInfoForElement searches it, and the OK
        /// handler builds a new one rather than editing this one.
        /// </summary>
        private MappingInfo _mappingInfo;

        /// <summary>
        /// Static, so the value is shared by every instance of the form in the process: it is
        /// written by SaveFormLocation on closing and read by SetPosition on load.
        /// </summary>
        public static Int32 height;    // this will hold the latest height of this Form
        public static Int32 width;     // this will hold the latest width of this Form
        static Int32 splitterDistance;  //this will hold the latest splitter distance on half screen
        /// <summary>
        /// Zero is taken by SetPosition to mean no position has been saved yet. A form closed with
        /// its left edge at x = 0 therefore reopens at 100,100.
        /// </summary>
        static Int32 locationX; // this will hold the latest left upper corner x coord of this form
        static Int32 locationY; // this will hold the latest left upper corner y coord of this form

        private System.ComponentModel.IContainer components = null;
        public System.Windows.Forms.Button buttonAdjustView;
        public System.Windows.Forms.Button buttonCancel;
        public System.Windows.Forms.Button buttonOK;
        public System.Windows.Forms.TableLayoutPanel tableLayoutPanel1;
        public System.Windows.Forms.TableLayoutPanel tableLayoutPanelSuper;
        /// <summary>
        /// Hosts the grid and its data table. InitializeComponent places this form's buttons into
        /// the browser's own button panel.
        /// </summary>
        public ElementBrowserModify2 elementBrowser;

        /// <summary>
        /// Localized texts are applied only at run time, so the designer shows the literal captions
        /// set in InitializeComponent.
        /// </summary>
        public MODIFY2_Mapping()
        {
            InitializeComponent();
            if (this.DesignMode == false)
            {
                Localization.SetControlsText(this);
                // The nested browser control is localized separately from the form's own controls.
                Localization.SetControlText(elementBrowser.bidBrowser);
                this.buttonAdjustView.Text = Localization.GetString("buttonAdjustView");
                this.buttonCancel.Text = Localization.GetString("buttonCancel");
                this.buttonOK.Text = Localization.GetString("buttonOK");
            }
        }


        /// <summary>
        /// Prepares the controller and the category preselection, then hands over to ShowDialog2,
        /// which builds the grid and opens the form.
        /// </summary>
        internal DialogResult ShowDialog(UIApplication externaluiApp, List<Document> AllDocuments, List<ElementInfoCS> AllElements, HashSet<ElementInfoCS> InitialElements,
                                         String categorySelectedParameterXmlFile)
        {
            // Called for its effect on the controller (Init and default parameters); the group
            // flags it returns are not stored.
            GetAgregattedGroups(categorySelectedParameterXmlFile);
            ElementInfoControlerModify2 controlIdSchedule;
            if (FormController == null)
            {
                controlIdSchedule = new ElementInfoControlerModify2(string.Concat("grouping_", categorySelectedParameterXmlFile),
                                                                          categorySelectedParameterXmlFile, null);
            } else
            {
                controlIdSchedule = FormController;
                controlIdSchedule.Init(string.Concat("grouping_", categorySelectedParameterXmlFile),
                                       categorySelectedParameterXmlFile);
            }
            ElementFilter filterGroupsSchedule;
            ElementFilterSelected selectedGroupsSchedule;
            controlIdSchedule.GetFilter(out filterGroupsSchedule, out selectedGroupsSchedule);
            // Categories are preselected only when ids were supplied; otherwise the browser keeps
            // its own category choice.
            if (CategoryIds != null && CategoryIds.Count > 0)
            {
                HashSet<ElementId> catIds = new HashSet<ElementId>();
                foreach (Int32 i in CategoryIds)
                {
                    // An id that cannot be turned into an ElementId is skipped, so the remaining
                    // ids are still preselected.
                    try
                    {
                        catIds.Add(new ElementId(i));
                    } catch { }
                }
                elementBrowser.SetSelectedCategories(AllDocuments, catIds);
            }
            return ShowDialog2(externaluiApp, AllDocuments, AllElements, InitialElements, categorySelectedParameterXmlFile);
        }

        /// <summary>
        /// Shows the form. The Form initialization import export rules 
        /// </summary>
        /// <param name="uiApp"></param>
        /// <param name="allDocuments"></param>
        /// <param name="elements">batch of new elements</param>
        /// <param name="selectedElements"> master of choises in project . aka "selected list"</param>
        /// <param name="categorySelectedParametersXmlFile"></param>
        /// <returns></returns>
        public DialogResult ShowDialog2(UIApplication uiApp, List<Document> allDocuments, List<ElementInfoCS> elements, HashSet<ElementInfoCS> selectedElements,
                                        String categorySelectedParametersXmlFile)
        {
            // The marquee progress window stays up while the browser loads its data and is hidden
            // on both the failure path and the success path.
            Progress.Show(Localization.GetString("globalCaptionProceedingData"), true);
            Progress.ProgressMargue();
            this.uiApp = uiApp;

            elementBrowser.Init(categorySelectedParametersXmlFile);
            elementBrowser.BidLibraryLocation = BidLibraryLocation;
            // Same controller selection as in ShowDialog, but here the controller is given to the
            // browser. A supplied FormController is re-Init'd only if it really is an
            // ElementInfoControlerModify2.
            if (FormController == null)
            {
                elementBrowser.controler = new ElementInfoControlerModify2(String.Concat("grouping_", categorySelectedParametersXmlFile),
                                                                                      categorySelectedParametersXmlFile, null);
            } else
            {
                elementBrowser.controler = FormController;
                ElementInfoControlerModify2 controlerModify2 = elementBrowser.controler as ElementInfoControlerModify2;
                if (controlerModify2 != null)
                {
                    controlerModify2.Init(String.Concat("grouping_", categorySelectedParametersXmlFile), categorySelectedParametersXmlFile);
                }
            }
            // we need to do this before SetDataSource
            if (mappingColumnData != null &&
                mappingColumnData.Count > 0)
            {
                // One special column per mapping entry, in list order. These columns must exist
                // before the data table is built so that rows can hold MappingElementInfo values
                // in them.
                elementBrowser.AdditionalSpecialColumns = mappingColumnData.Select((mCD) => mCD.AdditionalColumn).ToList();
            }

            // If the browser fails to load, the form is never shown, the persistence is never
            // opened and Cancel is returned.
            if (elementBrowser.Init(uiApp, allDocuments, elements, selectedElements, CategoryIds, true, ref selectedCategoriesName, false) == false)
            {
                if (Progress.IsShown)
                {
                    Progress.Hide();
                }
                return DialogResult.Cancel;
            }
            // For example, a selected name of "Walls" gives the caption Text +
            // FormCaptionSeparator + "Walls". An empty name or the default-global name leaves the
            // caption unchanged.
            if (String.IsNullOrWhiteSpace(selectedCategoriesName) == false &&
                selectedCategoriesName != GlobalConstantsBid.Default_Global)
            {
                this.Text += GlobalConstantsBid.FormCaptionSeparator + selectedCategoriesName;
            }

            if (Progress.IsShown)
            {
                Progress.Hide();
            }

            // InitController runs only when the browser's controller implements
            // IModifyElementsController2.
            IModifyElementsController2 controller = elementBrowser.controler as IModifyElementsController2;
            if (controller != null)
            {
                controller.InitController(ref elementBrowser);
            }
            // Formulas are opened for the current parameter file only when the multi-configuration
            // controller has a formulas controller.
            if (FormMultiConfigurationController != null)
            {
                FormMultiConfigurationController.InitController(ref elementBrowser, true);
                if (FormMultiConfigurationController._formulasController != null)
                {
                    FormMultiConfigurationController.OpenFormulasByCurrentSelectedParametersFile();
                }
            }
            // The handlers are attached each time ShowDialog2 runs: two on the browser and three
            // on its inner grid.
            elementBrowser.CellFormatting += new DataGridViewCellFormattingEventHandler(elementBrowser_CellFormatting);
            elementBrowser.CellBeginEdit += new DataGridViewCellCancelEventHandler(elementBrowser_CellBeginEdit);

            elementBrowser.bidBrowser.dataGridView.CellClick += new DataGridViewCellEventHandler(dataGridView_CellClick);
            elementBrowser.bidBrowser.dataGridView.CurrentCellDirtyStateChanged += new EventHandler(dataGridView_CurrentCellDirtyStateChanged);
            // Rebinding makes the grid create its cells again, so the combo cells are rebuilt
            // after every binding pass.
            elementBrowser.bidBrowser.dataGridView.DataBindingComplete += new DataGridViewBindingCompleteEventHandler(dataGridView_DataBindingComplete);

            // The order matters: persistence must be loaded before AssignDefaultValues, which
            // reads _mappingInfo, and both need the data table that browser Init filled.
            InitializeMappingPersistance();
            AssignDefaultValues();
            return ShowDialog();
        }


        /// <summary>
        /// Reuses storage already in the document if there is one, otherwise creates it. The
        /// current names and GUID are copied onto it in both cases, and then the saved mapping is
        /// read once.
        /// </summary>
        void InitializeMappingPersistance()
        {
            _mappingPersistance = MappingProjectInfoPersistance.InitIfExists(uiApp.ActiveUIDocument.Document, Mapping_SchemaName, Mapping_FieldName, Mapping_Documentation,
                                                                             Mapping_Persistance_GUID);
            if (_mappingPersistance == null)
            {
                _mappingPersistance = MappingProjectInfoPersistance.InitPersistance(uiApp.ActiveUIDocument.Document, Mapping_SchemaName, Mapping_FieldName,
                                                                                    Mapping_Documentation, Mapping_Persistance_GUID);
            }
            _mappingPersistance.Mapping_SchemaName = Mapping_SchemaName;
            _mappingPersistance.Mapping_FieldName = Mapping_FieldName;
            _mappingPersistance.Mapping_Documentation = Mapping_Documentation;
            _mappingPersistance.Mapping_Persistance_GUID = Mapping_Persistance_GUID;
            _mappingInfo = _mappingPersistance.GetMappingInfo();
        }

        /// <summary>
        /// For each row with an element, writes every saved linked entry into the column named by
        /// its MappingColumnName. The cell value is the MappingElementInfo object itself, which is
        /// what the combo cells use as their value. Entries whose column no longer exists are
        /// skipped.
        /// </summary>
        void AssignDefaultValues()
        {
            if (
                (elementBrowser._dataTable != null) &&
                (elementBrowser._dataTable.Rows != null) &&
                (elementBrowser._dataTable.Rows.Count > 0) &&
                (mappingColumnData != null) &&
                (mappingColumnData.Count > 0)
               )
            {
                foreach (DataRow row in elementBrowser._dataTable.Rows)
                {
                    // A hidden column holds the row's ElementInfoCS, which is used to match saved
                    // mappings to rows.
                    ElementInfoCS element = row[GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid] as ElementInfoCS;
                    if (element != null)
                    {
                        List<MappingElementInfo> temp = GetInfoForElement(element);
                        if (temp != null && temp.Count > 0)
                        {
                            foreach (MappingElementInfo mei in temp)
                            {
                                if (string.IsNullOrWhiteSpace(mei.MappingColumnName) == false
                                    && elementBrowser._dataTable.Columns.Contains(mei.MappingColumnName))
                                {
                                    row[mei.MappingColumnName] = mei;
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Each of these three grid handlers passes the grid to AssignLinkingElemnts.
        /// </summary>
        private void dataGridView_DataSourceChanged(object sender, EventArgs e)
        {
            DataGridView dgv = sender as DataGridView;
            if (dgv != null)
            {
                AssignLinkingElemnts(dgv);
            }
        }

        private void dataGridView_DataBindingComplete(object sender, DataGridViewBindingCompleteEventArgs e)
        {
            DataGridView dgv = sender as DataGridView;
            if (dgv != null)
            {
                AssignLinkingElemnts(dgv);
            }
        }

        private void dataGridView_Sorted(object sender, EventArgs e)
        {
            DataGridView dgv = sender as DataGridView;
            if (dgv != null)
            {
                AssignLinkingElemnts(dgv);
            }
        }

        /// <summary>
        /// Replaces the cells of a mapping column with combo boxes only when that column is in the
        /// grid, the grid has rows and the column has candidates. Columns without candidates keep
        /// their default cells.
        /// </summary>
        void AssignLinkingElemnts(DataGridView dgv)
        {
            if (mappingColumnData != null && mappingColumnData.Count > 0)
            {
                foreach (MappingColumnData mColumnData in mappingColumnData)
                {
                    if (dgv.Columns.Contains(mColumnData.AdditionalColumn.ColumnName)
                        && dgv.Rows != null && dgv.Rows.Count > 0 &&
                        mColumnData.ElementsForColumn != null && mColumnData.ElementsForColumn.Count > 0)
                    {
                        List<String> ll = mColumnData.ElementsForColumn.Select((x) => (x.FamilyAndType)).ToList();
                        // Measured once per column from the widest FamilyAndType text, so every
                        // drop-down in that column has the same width.
                        Int32 widthh = GuiControlUtils.GetBiggestWidthFromList(ll, dgv.CreateGraphics(), dgv.Font);
                        foreach (DataGridViewRow dgvr in dgv.Rows)
                        {
                            // A new cell is made for each row because one DataGridViewCell
                            // instance can belong to only one row.
                            DataGridViewComboBoxCell comboboxCell = new DataGridViewComboBoxCell();

                            comboboxCell.DataSource = mColumnData.ElementsForColumn;
                            // The list shows FamilyAndType, and the cell stores
                            // MappingElementInfoObject, which matches the objects that
                            // AssignDefaultValues and the OK handler put in and read out of the
                            // data table.
                            comboboxCell.DisplayMember = "FamilyAndType";
                            comboboxCell.ValueMember = "MappingElementInfoObject";
                            comboboxCell.DropDownWidth = widthh; 

                            dgvr.Cells[mColumnData.AdditionalColumn.ColumnName] = comboboxCell;
                            dgvr.Cells[mColumnData.AdditionalColumn.ColumnName].ReadOnly = false;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Returns the mappedTo list of the first saved entry whose isEquals accepts the element.
        /// Returns null when nothing is saved, nothing matches or the lookup throws.
        /// </summary>
        List<MappingElementInfo> GetInfoForElement(ElementInfoCS elementInfoCS)
        {
            List<MappingElementInfo> result = null;
            try
            {
                if (_mappingInfo != null &&
                    _mappingInfo.MappingElementsInfo != null &&
                    _mappingInfo.MappingElementsInfo.Count > 0)
                {
                    MappingElementInfo temp = _mappingInfo.MappingElementsInfo.
                        Where((mI) => mI.isEquals(elementInfoCS)).FirstOrDefault();
                    if (temp != null)
                    {
                        result = temp.mappedTo;
                    }
                }
            } catch { }

            return result;
        }

        #region Events
        /// <summary>
        /// Both grid handlers pass the event to shared DgvUtils combo-box routines.
        /// </summary>
        private void dataGridView_CurrentCellDirtyStateChanged(object sender, EventArgs e)
        {
            TelveTor.Utilities.DgvUtils.DataGridViewComboBox_CurrentCellDirtyStateChanged(sender, e);
        }

        private void dataGridView_CellClick(object sender, DataGridViewCellEventArgs e)
        {
            TelveTor.Utilities.DgvUtils.DataGridViewComboBox_CellClick(sender, e);
        }

        /// <summary>
        /// Editing a non-combo cell is cancelled unless the row's allowed parameter-name set
        /// contains the column name and the row's element is not read-only. Combo cells are never
        /// blocked here.
        /// </summary>
        private void elementBrowser_CellBeginEdit(object sender, DataGridViewCellCancelEventArgs e)
        {
            DataGridView dgv = (DataGridView)sender;
            if ((dgv.Rows[e.RowIndex].Cells[e.ColumnIndex] is DataGridViewComboBoxCell) == false)
            {
                HashSet<string> AllBidElementHID_ParameterNames = (HashSet<string>)dgv.Rows[e.RowIndex].Cells[GlobalConstantsBid.ZALTEZAElementHIDParameters_ParameterName].Value;
                ElementInfoCS elementInfoCS = (ElementInfoCS)dgv.Rows[e.RowIndex].Cells[GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid].Value;
                if (AllBidElementHID_ParameterNames.Contains(dgv.Columns[e.ColumnIndex].Name) == false ||
                    elementInfoCS.ReadOnly == true)
                {
                    e.Cancel = true;
                }
            }
        }

        /// <summary>
        /// Uses the same rule as CellBeginEdit to shade and lock cells. For example, with the
        /// allowed names {"Mark","Comments"}, a cell in column "Length" turns light gray and
        /// becomes read-only. Columns that are already read-only are left as they are, combo cells
        /// are forced editable, and any exception is ignored so that painting goes on.
        /// </summary>
        private void elementBrowser_CellFormatting(object sender, DataGridViewCellFormattingEventArgs e)
        {
            try
            {
                DataGridView dgv = (DataGridView)sender;
                if ((dgv.Rows[e.RowIndex].Cells[e.ColumnIndex] is DataGridViewComboBoxCell) == false)
                {
                    HashSet<string> AllBidElementHID_ParameterNames = (HashSet<string>)dgv.Rows[e.RowIndex].Cells[GlobalConstantsBid.ZALTEZAElementHIDParameters_ParameterName].Value;
                    ElementInfoCS elementInfoCS = (ElementInfoCS)dgv.Rows[e.RowIndex].Cells[GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid].Value;
                    if ((AllBidElementHID_ParameterNames.Contains(dgv.Columns[e.ColumnIndex].Name) == false ||
                        elementInfoCS.ReadOnly == true)
                        && dgv.Columns[e.ColumnIndex].ReadOnly == false)
                    {
                        e.CellStyle.BackColor = Color.LightGray;
                        dgv.Rows[e.RowIndex].Cells[e.ColumnIndex].ReadOnly = true;
                    }
                } else
                {
                    dgv.Rows[e.RowIndex].Cells[e.ColumnIndex].ReadOnly = false;
                }
            } catch { }
        }

        #endregion

        #region Helper functions
        //used nowhere
        Boolean CheckCategories(HashSet<ElementId> categories)
        {
            // A null CategoryIds means there is no restriction, so any set passes.
            if (this.CategoryIds == null)
            {
                return true;
            } else
            {
                // Each id must appear among CategoryIds; one miss returns false. An empty input
                // set returns true.
                foreach (ElementId elemId in categories)
                {
                    Boolean found = false;
                    foreach (Int32 cat in this.CategoryIds)
                    {
                        if (cat == elemId.IntegerValue)
                        {
                            found = true;
                            break;
                        }
                    }
                    if (found == false)
                    {
                        return false;
                    }
                }
                return true;
            }
        }

        /// <summary>
        /// Builds the field-group flags from the selected groups. ZALTEZAParameter is always set;
        /// getAllGroups adds every group except Common.
        /// </summary>
        public TelveTor.Global.ElementFieldGroups GetAgregattedGroups(String categorySelectedParametersXmlFile, Boolean getAllGroups = false)
        {
            // Builds or re-Inits the controller in the same way as ShowDialog, then reads the
            // selected groups from its filter.
            ElementInfoControlerModify2 controller;
            if (FormController == null)
            {
                controller = new ElementInfoControlerModify2(String.Concat("grouping_", categorySelectedParametersXmlFile),
                                                                       categorySelectedParametersXmlFile, null);
            } else
            {
                controller = FormController;
                controller.Init(String.Concat("grouping_", categorySelectedParametersXmlFile), categorySelectedParametersXmlFile);
            }
            if (this.FormDefaultParameters != null && this.FormDefaultParameters.Count > 0)
            {
                controller.FormDefaultParameters = this.FormDefaultParameters;
            }
            ElementFilter filterGroups;
            ElementFilterSelected filterSelectedGroups;
            controller.GetFilter(out filterGroups, out filterSelectedGroups);
            TelveTor.Global.ElementFieldGroups result = TelveTor.Global.ElementFieldGroups.ZALTEZAParameter;
            try
            {
                if (filterSelectedGroups != null)
                {
                    // Each group name ORs in its flag. For example, {"Host"} with getAllGroups
                    // false gives ZALTEZAParameter|Host. getAllGroups only acts inside this loop,
                    // so it adds nothing when Groups is empty.
                    foreach (String groupsName in filterSelectedGroups.Groups)
                    {
                        if (groupsName == GlobalConstantsBid.GroupingCategory_Architectural || getAllGroups)
                        {
                            result = result | TelveTor.Global.ElementFieldGroups.Architectural;
                        }
                        if (groupsName == GlobalConstantsBid.GroupingCategory_Common)
                        {
                            result = result | TelveTor.Global.ElementFieldGroups.Common;
                        }
                        if (groupsName == GlobalConstantsBid.GroupingCategory_Host || getAllGroups)
                        {
                            result = result | TelveTor.Global.ElementFieldGroups.Host;
                        }
                        if (groupsName == GlobalConstantsBid.GroupingCategory_Mechanical || getAllGroups)
                        {
                            result = result | TelveTor.Global.ElementFieldGroups.MEP;
                        }
                        if (groupsName == GlobalConstantsBid.GroupingCategory_Costs || getAllGroups)
                        {
                            result = result | TelveTor.Global.ElementFieldGroups.Costs;
                        }
                        if (groupsName == GlobalConstantsBid.GroupingCategory_Assembly || getAllGroups)
                        {
                            result = result | TelveTor.Global.ElementFieldGroups.Assembly;
                        }
                    }
                    // When only fields are selected, the result is replaced, not OR-ed, by flags
                    // derived from those fields, so ZALTEZAParameter is then present only if that
                    // helper includes it.
                    if (filterSelectedGroups.Groups.Count == 0 && filterSelectedGroups.Fields.Count != 0)
                    {
                        result = Common.Controls.DataSerializations.GroupUtils.GetAgregattedGroupsFromFields(filterSelectedGroups, filterGroups);
                    }
                }
            } catch { }
            return result;
        }
        #endregion

        /// <summary>
        /// With false, the pick-categories button stays visible but disabled. With true, it is
        /// disposed. When the button is null, nothing happens.
        /// </summary>
        public void DissablePickCategoriesButton(bool destrouButton = false)
        {
            if (this.elementBrowser.bidBrowser.GenericButton1 != null && destrouButton == false)
            {
                this.elementBrowser.bidBrowser.GenericButton1.Visible = true;
                this.elementBrowser.bidBrowser.GenericButton1.Enabled = false;
            } else if (this.elementBrowser.bidBrowser.GenericButton1 != null && destrouButton == true)
            {
                try
                {
                    this.elementBrowser.bidBrowser.GenericButton1.Dispose();
                } catch { }
            }
        }
        #region Form events

        /// <summary>
        /// The saved browser state is restored after the form is shown, not during Load.
        /// </summary>
        private void MODIFY2_TEST_Shown(object sender, EventArgs e)
        {
            if (RestoreState == true)
            {
                this.elementBrowser.RestoreFormState();
            }
        }

        private void MODIFY2_TEST_Load(object sender, EventArgs e)
        {
            // The saved geometry is applied first and the form is then forced to Normal state.
            SetPosition(); // original load form size and position from all places
            this.WindowState = FormWindowState.Normal;

            // The sort filter is applied only when both the multi-configuration controller and its
            // sort-filter controller exist.
            if (this.FormMultiConfigurationController != null && this.FormMultiConfigurationController.SortFilterController != null)
            {
                this.FormMultiConfigurationController.SetSortFilter();
            }

        }

        protected override void OnActivated(EventArgs e)
        {
            base.OnActivated(e);
            if (RefreshActiveViewAfterFormIsActivated)
            {
                // Selects the browser's elements in the project each time the form becomes active.
                elementBrowser._bem.SelectElementsInProject(true);
            }
        }

        private void MODIFY2_TEST_FormClosing(object sender, FormClosingEventArgs e)
        {

            // The geometry is saved on every close, whatever the result.
            SaveFormLocation();

            // save checkbox value in session settings to RAM
            if (this.elementBrowser != null && elementBrowser._bem != null && elementBrowser._bem.CheckBoxDynamicSectionBox != null && this.DialogResult == System.Windows.Forms.DialogResult.OK)
            {
                // The dynamic section-box checkbox value is kept for the session only when the
                // dialog ends with OK.
                ElementBrowserModify2.dynamicCheckboxCheckedSessionVar = elementBrowser._bem.CheckBoxDynamicSectionBox.Checked;
            }

            try
            {
                // The clash-dependence value is stored whatever the result, and errors from it are
                // ignored.
                if (this.elementBrowser != null && this.elementBrowser.bidBrowser != null && this.elementBrowser.bidBrowser.CheckBoxInverseTreeDependence != null)
                {
                    this.elementBrowser.bidBrowser.SetClashDepenedenceSessionValue();
                }
            } catch { }
        }
        #endregion

        #region Basic Buttons
        /// <summary>
        /// Tells the browser about the cancel before setting the result and closing.
        /// </summary>
        private void buttonCancel_Click(object sender, EventArgs e)
        {
            this.elementBrowser.ButtonCancelClicked();
            DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.Close();

        }

        /// <summary>
        /// A modeless form refreshes in place. A modal form records the Adjust View exit code and
        /// then either closes, in which case WinForms reports Cancel unless a result was set, or
        /// minimizes.
        /// </summary>
        public void buttonAdjustView_Click(object sender, EventArgs e)
        {
            if (this.Modal == false)
            {
                this.elementBrowser.RefreshDataHEAVY(false, true);
            } else
            {
                ExitCode = TelveTor.Global.FormExitCodes.ExitCode_AdjustView;
                if (this.MinimizeFormOnAdjustView == false)
                {
                    this.Close();
                } else
                {
                    this.WindowState = FormWindowState.Minimized;
                }
            }
        }

        /// <summary>
        /// Rebuilds the whole mapping from the grid and saves it. For example, if row 1 has picks
        /// in columns A and B, row 2 has none and row 3 has a pick in B, two entries are saved,
        /// with two and one linked items. Without rows or mapping columns, or on an exception,
        /// nothing is saved and the result is Cancel.
        /// </summary>
        private void buttonOK_Click(object sender, EventArgs e)
        {
            try
            {
                if (
                    (elementBrowser._dataTable != null) &&
                    (elementBrowser._dataTable.Rows != null) &&
                    (elementBrowser._dataTable.Rows.Count > 0) &&
                    (mappingColumnData != null) &&
                    (mappingColumnData.Count > 0)
                    )
                {
                    List<MappingElementInfo> mappedElements = new List<MappingElementInfo>();
                    foreach (DataRow row in elementBrowser._dataTable.Rows)
                    {
                        List<MappingElementInfo> linkedElements = null;

                        for (Int32 i = 0; i < mappingColumnData.Count; i++)
                        {
                            MappingColumnData mColumnData = mappingColumnData[i];
                            if (elementBrowser._dataTable.Columns.Contains(mColumnData.AdditionalColumn.ColumnName))
                            {
                                MappingElementInfo mei = row[mColumnData.AdditionalColumn.ColumnName] as MappingElementInfo;
                                // A row whose mapping cells are all empty adds nothing, so it has
                                // no entry in the new mapping.
                                if (mei != null) // not every row has ALL the mapping
                                {
                                    if (linkedElements == null)
                                    {
                                        linkedElements = new List<MappingElementInfo>();
                                    }
                                    // The column name is recorded so that AssignDefaultValues can
                                    // put the value back into the same column next time.
                                    mei.MappingColumnName = mColumnData.AdditionalColumn.ColumnName;
                                    linkedElements.Add(mei);
                                }
                            }
                        }

                        ElementInfoCS element = row[GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid] as ElementInfoCS;
                        if (linkedElements != null && element != null)
                        {
                            // A row whose element cannot be converted is skipped.
                            MappingElementInfo elementInfo = MappingElementInfo.CreateMappingElementInfo(element);
                            if (elementInfo != null)
                            {
                                elementInfo.mappedTo = linkedElements;
                                mappedElements.Add(elementInfo);
                            }
                        }
                    }
                    MappingInfo mapping = new MappingInfo(mappedElements);
                    if (_mappingPersistance != null)
                    {
                        // The new mapping is set on the persistence object before it is serialized
                        // into the document.
                        _mappingPersistance.SetOpeningInfo(mapping);
                        _mappingPersistance.Serialize(false);
                    }
                    DialogResult = System.Windows.Forms.DialogResult.OK;

                } else
                {
                    DialogResult = System.Windows.Forms.DialogResult.Cancel;
                }
            } catch
            {
                DialogResult = System.Windows.Forms.DialogResult.Cancel;
            }
            this.Close();
        }
        #endregion

        #region  Form Position
        /// <summary>
        /// Restores the saved location, size and splitter distance when a position was saved. The
        /// first time, the form opens at 100,100 with its designer size. A splitter error leaves
        /// the default distance.
        /// </summary>
        private void SetPosition()
        {
            if (locationX != 0)
            {
                this.Location = new Point(locationX, locationY);
                this.Size = new Size(width, height);
                try
                {
                    elementBrowser.bidBrowser.splitContainer1.SplitterDistance = splitterDistance;
                } catch { }
            } else
            {
                this.Location = new Point(100, 100);
            }

        }

        /// <summary>
        /// save form position and sizes
        /// </summary>
        private void SaveFormLocation()
        {
            // When the form is minimized or maximized, RestoreBounds is saved so that the next
            // form opens at its normal size.
            System.Drawing.Rectangle bounds = this.WindowState == FormWindowState.Normal ? this.Bounds : this.RestoreBounds;
            locationX = bounds.X;
            locationY = bounds.Y;
            height = bounds.Height;
            width = bounds.Width;
            try
            {
                splitterDistance = elementBrowser.bidBrowser.splitContainer1.SplitterDistance;
            } catch { }
        }
        #endregion

        #region F1 Help
        /// <summary>
        /// Shows help file for work with this form pressing F1 or question mark
        /// </summary>
        public void OpenHelp(Object sender, HelpEventArgs hlpevent)
        {
            ConfigAppDomain.ShowHelp();
        }
        #endregion

        #region Designer
        /// <summary>
        /// Disposes the designer component container, then the base form.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// The OK, Cancel and Adjust View buttons go into a small panel: Adjust View in column 1,
        /// OK in column 2 and Cancel in column 3. That panel is inserted at column 4 of the
        /// browser's own button row, and the button captions are replaced by localized text in the
        /// constructor.
        /// </summary>
        private void InitializeComponent()
        {
            this.tableLayoutPanelSuper = new System.Windows.Forms.TableLayoutPanel();
            this.buttonOK = new System.Windows.Forms.Button();
            this.elementBrowser = new ElementBrowserModify2();
            this.buttonCancel = new System.Windows.Forms.Button();
            this.buttonAdjustView = new System.Windows.Forms.Button();
            this.tableLayoutPanel1 = new System.Windows.Forms.TableLayoutPanel();
            this.tableLayoutPanelSuper.SuspendLayout();
            this.tableLayoutPanel1.SuspendLayout();
            this.SuspendLayout();
            // 
            // buttonOK
            // 
            this.buttonOK.AutoSize = true;
            this.buttonOK.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.buttonOK.Location = new System.Drawing.Point(3, 3);
            this.buttonOK.MinimumSize = new System.Drawing.Size(75, 23);
            this.buttonOK.Name = "buttonOK";
            this.buttonOK.Size = new System.Drawing.Size(75, 23);
            this.buttonOK.TabIndex = 1;
            this.buttonOK.Text = "OK";
            this.buttonOK.UseVisualStyleBackColor = true;
            this.buttonOK.Click += new System.EventHandler(this.buttonOK_Click);
            // 
            // elementBrowser
            // 
            this.elementBrowser.Dock = System.Windows.Forms.DockStyle.Fill;
            this.elementBrowser.Location = new System.Drawing.Point(9, 9);
            this.elementBrowser.bidBrowser.tableLayoutPanelButtons.Controls.Add(this.tableLayoutPanel1, 4, 0);
            this.elementBrowser.Margin = new System.Windows.Forms.Padding(0);
            this.elementBrowser.Name = "elementBrowser";
            this.elementBrowser.Size = new System.Drawing.Size(10, 10);
            this.elementBrowser.TabIndex = 0;
            // 
            // buttonCancel
            // 
            this.buttonCancel.AutoSize = true;
            this.buttonCancel.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.buttonCancel.Location = new System.Drawing.Point(84, 3);
            this.buttonCancel.MinimumSize = new System.Drawing.Size(75, 23);
            this.buttonCancel.Name = "buttonCancel";
            this.buttonCancel.Size = new System.Drawing.Size(75, 23);
            this.buttonCancel.TabIndex = 0;
            this.buttonCancel.Text = "Cancel";
            this.buttonCancel.UseVisualStyleBackColor = true;
            this.buttonCancel.Click += new System.EventHandler(this.buttonCancel_Click);
            // 
            // buttonAdjustView
            // 
            this.buttonAdjustView.AutoSize = true;
            this.buttonAdjustView.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.buttonAdjustView.Location = new System.Drawing.Point(84, 3);
            this.buttonAdjustView.MinimumSize = new System.Drawing.Size(75, 23);
            this.buttonAdjustView.Name = "buttonAdjustView";
            this.buttonAdjustView.Size = new System.Drawing.Size(75, 23);
            this.buttonAdjustView.TabIndex = 0;
            this.buttonAdjustView.Text = "Adjust View";
            this.buttonAdjustView.UseVisualStyleBackColor = true;
            this.buttonAdjustView.Click += new System.EventHandler(this.buttonAdjustView_Click);
            // 
            // tableLayoutPanelSuper
            // 
            this.tableLayoutPanelSuper.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tableLayoutPanelSuper.Padding = new System.Windows.Forms.Padding(8, 8, 8, 4);
            this.tableLayoutPanelSuper.AutoSize = true;
            this.tableLayoutPanelSuper.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.tableLayoutPanelSuper.ColumnCount = 1;
            this.tableLayoutPanelSuper.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanelSuper.Controls.Add(this.elementBrowser, 0, 0);
            this.tableLayoutPanelSuper.Location = new System.Drawing.Point(3, 3);
            this.tableLayoutPanelSuper.Name = "tableLayoutPanelSuper";
            this.tableLayoutPanelSuper.RowCount = 1;
            this.tableLayoutPanelSuper.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanelSuper.Size = new System.Drawing.Size(10, 10);
            this.tableLayoutPanelSuper.TabIndex = 10;
            // 
            // tableLayoutPanel1
            // 
            this.tableLayoutPanel1.Anchor = System.Windows.Forms.AnchorStyles.Right;
            this.tableLayoutPanel1.AutoSize = true;
            this.tableLayoutPanel1.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.tableLayoutPanel1.ColumnCount = 4;
            this.tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tableLayoutPanel1.Controls.Add(this.buttonCancel, 3, 0);
            this.tableLayoutPanel1.Controls.Add(this.buttonOK, 2, 0);
            this.tableLayoutPanel1.Controls.Add(this.buttonAdjustView, 1, 0);
            this.tableLayoutPanel1.Location = new System.Drawing.Point(745, 326);
            this.tableLayoutPanel1.Name = "tableLayoutPanel1";
            this.tableLayoutPanel1.RowCount = 1;
            this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tableLayoutPanel1.Size = new System.Drawing.Size(162, 29);
            this.tableLayoutPanel1.TabIndex = 2;
            // 
            // MODIFY2_Mapping
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(950, 377);
            this.Controls.Add(this.tableLayoutPanelSuper);
            this.Name = "MODIFY2_TEST";
            this.ShowIcon = false;
            this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Show;
            this.Text = "MODIFY2_TEST";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.MODIFY2_TEST_FormClosing);
            this.Load += new System.EventHandler(this.MODIFY2_TEST_Load);
            this.Shown += new System.EventHandler(this.MODIFY2_TEST_Shown);
            this.HelpRequested += new System.Windows.Forms.HelpEventHandler(this.OpenHelp);
            this.tableLayoutPanelSuper.ResumeLayout(false);
            this.tableLayoutPanelSuper.PerformLayout();
            this.tableLayoutPanel1.ResumeLayout(false);
            this.tableLayoutPanel1.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();
        }
        #endregion
    }
}
