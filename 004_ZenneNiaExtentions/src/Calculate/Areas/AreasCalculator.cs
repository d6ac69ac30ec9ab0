/*
 * Computes values for rooms in the active Revit document and writes them into room parameters the
 * user picks: the summed area of counted door and window openings, and the top and rough floor
 * elevations. Both commands read the saved rule set, call LoadConfigurationData, deserialize the
 * rule set again against the fresh tables, and then run CalculateArea or CalculateFloors.
 * LoadConfigurationData groups each room with its nearby doors, windows and floors, and fills the
 * shared dataTables DataSet with the choices for materials, room names and room parameters.
 * Configuration fills the same tables from the whole model, shows the rule grid and saves it on
 * OK.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

using System.Windows.Forms;
using System.Drawing;
using TelveTor.Geometry;
using TelveTor.MepUtils;
using TelveTor.ElementExtentions;
using TelveTor.ElementUtils.GeometryUtils;
using TelveTor.ElementUtils.StorageClasses;
using ZenneNia.Extentions.Resources.ML;
using ZenneNia.Extentions.Common;
using ZenneNia.Extentions.Common.Serializations.RuleParameters;
using ZenneNia.Extentions.Utilities;
using ZenneNia.Extentions.Common.Interfaces;
using ZenneNia.Extentions.Common.StorageClasses;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Architecture;
using Autodesk.Revit.UI;
using ZenneNia.ExcelReader;
using TelveTor.DebugUtilities;
using Tallenex.Gui.Forms;
using ZenneNia.Extentions.Common.Controls;
using ZenneNia.Extentions.Common.Controls.SortMark;
using ZenneNia.Extentions.Common.Forms;
using Tallenex.Mui;
using TelveTor.ElementUtils;
using ZenneNia.Extentions.Common.Controls.RoomData.HellperClasses;
using Color = System.Drawing.Color;
using Point = System.Drawing.Point;
using AreasCalculatorML = ZenneNia.Extentions.Resources.ML.AreasCalculator;
using Mui = Tallenex.Mui;

namespace ZenneNia.Extentions.Calculate.Areas
{
    /// <summary>
    /// This class provides functions for calculating rooms area
    /// </summary>
    public class AreasCalculator :

        IMulticonfigurationController
    {
        //Parameters used to make calculation settings requests
        private UIApplication _uiApp;
        /// <summary>
        /// Taken from the active UI document when the object is built; every collector, element
        /// lookup and deserialization call in this class works against it.
        /// </summary>
        private Document _document;
        /// <summary>
        /// Base name for saving and loading the rule set and the set of sets. The commands' first
        /// read appends ".xml", while DeserializeRuleParameterSet passes the bare name.
        /// </summary>
        private string _serializationName = "_AreasCalculator5";
        private string _multiconfigurationFolder = "AC5";
        /// <summary>
        /// Passed to the configuration form as its transaction name.
        /// </summary>
        private string _transactionName;

        //Class witch contain the set of settings
        private FormRuleParameterSetSet _formRuleParameterSetSet;
        /// <summary>
        /// Rebuilt from scratch by each LoadConfigurationData call. Its tables are named after the
        /// rule parameter names so that InitDefaultSet and deserialization can bind each rule
        /// parameter to its list of choices. It stays null until the first load.
        /// </summary>
        private DataSet dataTables;

        /// <summary>
        /// Default MultiConfigurationController constructor
        /// </summary>
        /// <param name="uiApp">Current UI application</param>
        /// <param name="transactionName">The transaction name</param>
        public AreasCalculator(UIApplication uiApp, string transactionName)
        {
            // Both fields are kept so later calls can reach the current selection through the UI
            // application and the model through the document.
            _transactionName = transactionName;
            _uiApp = uiApp;
            // Reads ActiveUIDocument at construction, so this throws when no document is open.
            // Later commands keep using this document even if the user switches documents.
            _document = _uiApp.ActiveUIDocument.Document;
        }

        /// <summary>
        /// Area calculator calculate rooms area based on rules specified in configuration
        /// </summary>
        /// <returns>Command executation Result. Can be Result.Succeeded, Result.Failed or Result.Cancelled</returns>
        public Result CommandUpdateArea()
        {
            // Steps run in a fixed order: check that a configuration can be read, scan the rooms
            // and rebuild the tables, re-read the configuration against those tables, check the
            // target parameter, then calculate.
            RuleParameterSet set = null;
            List<RelatedElementsList> rel = null;
            bool canceled;


            try
            {
                //Deserialize rule parameters set setting
                set = RuleParameterSet.Deserialize(_serializationName + ".xml");
                // When no configuration can be read, the user is told and the command fails before
                // any rooms are scanned.
                if(set == null)
                {
                    MessageBoxUtilities.ShowMessage1(Tallenex.Mui.Localization.GetString("messageCannotLoadConfigurationData"), MessageBoxIcon.Exclamation, true, false );
                    return Result.Failed;
                }

                //Load data needed for calculation
                rel = null;
                canceled = false;
                // trySelected is true, so only the selected rooms are processed when any are
                // selected; otherwise every placed room in the model is processed. The call also
                // rebuilds dataTables, which the re-read below depends on.
                if (LoadConfigurationData(ref rel, true, ref canceled) != Result.Succeeded)
                {
                    // canceled is set only when the user stops the progress dialog, and in that
                    // case the command fails without a message.
                    if (!canceled)
                        MessageBoxUtilities.ShowMessage1(Tallenex.Mui.Localization.GetString("messageNoDataToProcess") , MessageBoxIcon.Exclamation, true, false );

                    return Result.Failed;
                }

                // This second read binds the rule parameters' data sources to the tables just
                // built, so selected display names resolve to this run's ParameterInfo and
                // Material objects. The set read above is replaced.
                set = DeserializeRuleParameterSet();
                if (set == null)
                {
                    MessageBoxUtilities.ShowMessage1(Tallenex.Mui.Localization.GetString("messageCannotLoadConfigurationData"), MessageBoxIcon.Exclamation, true, false );
                    return Result.Failed;
                }

                //Get the room parameter where the area should be wrote
                ParameterInfo piRoomArea = set.GetRuleParameter(RoomParameter_RuleParameterName).DataSource.GetObjectValueBySelectedDisplayName() as ParameterInfo;
                // Null when the saved display name matches no area-type room parameter in the
                // current tables, for example when that parameter no longer exists. Nothing is
                // written in that case.
                if (piRoomArea == null)
                {
                    MessageBoxUtilities.ShowMessage1(ML.GetString(AreasCalculatorML.message004 ) , MessageBoxIcon.Exclamation, true, false );
                    return Result.Failed;
                }

                //Calculate Areas
                CalculateArea(rel, set);

                return Result.Succeeded;
            }
            catch (Exception ex)
            {
                // Any exception is only logged. The method then falls through to Failed without
                // showing a message.
                DebugUtils.WriteLine(" CommandUpdateArea()  ", ex);
            }
            return Result.Failed;
        }

        /// <summary>
        /// Calculates the rooms floor elevations based on rules specified in configuration
        /// </summary>
        /// <returns>Command executation Result. Can be Result.Succeeded, Result.Failed or Result.Cancelled</returns>
        public Result CommandUpdateFloorElevations()
        {
            // Runs the same load sequence as CommandUpdateArea, but checks the two elevation
            // parameters instead of the area parameter.
            RuleParameterSet set = null;
            List<RelatedElementsList> rel = null;
            bool canceled;


            try
            {
                //Deserialize rule parameters set setting
                set = RuleParameterSet.Deserialize(_serializationName + ".xml");
                if (set == null)
                {
                    MessageBoxUtilities.ShowMessage1(Tallenex.Mui.Localization.GetString("messageCannotLoadConfigurationData"), MessageBoxIcon.Exclamation, true, false );
                    return Result.Failed;
                }

                //Load data needed for calculation
                rel = null;
                canceled = false;
                // Loads the same room groups as the area command. CalculateFloors uses only the
                // groups tagged as floors.
                if (LoadConfigurationData(ref rel, true, ref canceled) != Result.Succeeded)
                {
                    if (!canceled)
                        MessageBoxUtilities.ShowMessage1(Tallenex.Mui.Localization.GetString("messageNoDataToProcess"), MessageBoxIcon.Exclamation, true, false );

                    return Result.Failed;
                }

                // Re-read after loading so the floor material names and elevation parameters
                // resolve against the new tables.
                set = DeserializeRuleParameterSet();
                if (set == null)
                {
                    MessageBoxUtilities.ShowMessage1(Tallenex.Mui.Localization.GetString("messageCannotLoadConfigurationData"), MessageBoxIcon.Exclamation, true, false );
                    return Result.Failed;
                }
                // Both elevation targets must resolve before anything is written. If either one is
                // missing, neither is calculated.
                ParameterInfo piRoomFloorAltitude = set.GetRuleParameter(RoomParameter4FloorAltitudeTop_RuleParameterName).DataSource.GetObjectValueBySelectedDisplayName() as ParameterInfo;
                if (piRoomFloorAltitude  == null)
                {
                    MessageBoxUtilities.ShowMessage1(ML.GetString(AreasCalculatorML.message005 ) , MessageBoxIcon.Exclamation, true, false );
                    return Result.Failed;
                }
                ParameterInfo piRoomFloorAltitudeRough = set.GetRuleParameter(RoomParameter4FloorAltitudeRough_RuleParameterName).DataSource.GetObjectValueBySelectedDisplayName() as ParameterInfo;
                if (piRoomFloorAltitudeRough == null)
                {
                    MessageBoxUtilities.ShowMessage1(ML.GetString(AreasCalculatorML.message003 ), MessageBoxIcon.Exclamation, true, false );
                    return Result.Failed;
                }


                // Writes the top elevation for every room that has a horizontal floor face nearby.
                // The rough elevation is written only when a selected floor material is found.
                CalculateFloors(rel, set);

                return Result.Succeeded;
            }
            catch (Exception ex)
            {
                // Exceptions, including those thrown inside CalculateFloors, are logged and
                // reported as Failed.
                DebugUtils.WriteLine(" CommandUpdateFloorElevations()  ", ex);
            }
            return Result.Failed;
        }



        /// <summary>
        /// Show area calculation configuration forms and serialize the options selected by user
        /// </summary>
        public Result Configuration()
        {
            // rel stays null here because configuration mode does not scan rooms.
            List<RelatedElementsList> rel = null;
            bool canceled = false;

            try
            {
                // config=true collects materials from every door, window and floor in the model,
                // plus every room name, so all choices are listed no matter what is selected.
                if (LoadConfigurationData(ref rel, false, ref canceled, true) != Result.Succeeded)
                    return Result.Failed;

                Point p = new Point(0, 0);
                RuleParameterSet set;
                FormExtendedRuleParameters f;
                // The form is shown again each time it closes with the load-from-parameter-file
                // exit code, so a loaded configuration is re-read and displayed. Any other exit
                // leaves the loop.
                while (true)
                {
                    set = DeserializeRuleParameterSet();
                    if (set == null)
                    {
                        // On a first run, or when the saved data cannot be read, defaults are
                        // built from dataTables and saved at once. The next pass of the loop can
                        // then read them back.
                        set = InitDefaultSet();
                        set.Serialize(_serializationName);
                    }
                    // Sets the serialization name on the set so it is saved under this
                    // controller's name.
                    set.SerializationName = _serializationName;

                    // The form edits this set instance, and that same instance is serialized after
                    // OK.
                    f = new FormExtendedRuleParameters(set, _transactionName, false, _document);
                    f.HideButtons();
                    f.LocateOnMousePoint = true;
                    f.Height = 420;
                    // Wires three handlers to the form. Cell clicks open the multi-select picker,
                    // the validator requires the three room parameters, and cell formatting
                    // restyles the door and window rows.
                    f.ExternalCellClickEventHandler += dgData_CellClick;
                    f.ExternalFormValidator += ValidateRuleParameterSet;
                    f.dgData.CellFormatting += dgData_CellFormatting;


                    // Hides the progress window opened by LoadConfigurationData so it is not shown
                    // over the modal form.
                    Progress.Hide();
                    f.ShowDialog();
                    if (f.ExitCode != TelveTor.Global.FormExitCodes.SuccessfulyLoadFromConfigParameterFile)
                        break;

                    p = f.Location;
                    // Cleared on every reload, so ChangeConfigurationName and GetConfigurationName
                    // fail until something sets this field again.
                    _formRuleParameterSetSet = null;
                }
                // Only OK saves. Any other dialog result leaves the stored configuration as it was
                // before the form opened.
                if (f.DialogResult == System.Windows.Forms.DialogResult.OK)
                {
                    set.Serialize(_serializationName);
                    return Result.Succeeded;
                }

                return Result.Failed;
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(" Configuration()  ", ex);
            }
            return Result.Failed;
        }


        /// <summary>
        /// Runs on every cell formatting pass, so the row colours and read-only flags follow the
        /// current checkbox values without a separate change handler.
        /// </summary>
        void dgData_CellFormatting(object sender, DataGridViewCellFormattingEventArgs e)
        {
            DataGridView dataGridView = null;
            dataGridView = sender as DataGridView;
            // Passed by ref only to match the SetGridApearance signature. The variable itself is
            // not reassigned there.
            this.SetGridApearance(ref dataGridView);
        }

        /// <summary>
        /// Applies the same styling as the formatting handler, once the form has been shown.
        /// </summary>
        void f_Shown(object sender, EventArgs e)
        {
            FormExtendedRuleParameters form = sender as FormExtendedRuleParameters  ;
            if (form == null) return;
            DataGridView dataGridView = form.dgData;
            SetGridApearance(ref dataGridView);
        }

        /// <summary>
        /// For each of doors and windows there are three states. Included with width × height on:
        /// the width × height row is editable and the material row is pink, because areas come from
        /// dimensions. Included with width × height off: both rows are white and materials are
        /// used. Not included: the width × height row is pink and read-only, and the material row
        /// is pink. Pink marks rows that have no effect.
        /// </summary>
        private void SetGridApearance(ref DataGridView dataGridView)
        {
            try
            {
                // GetRow returns null when a name is missing. The next line then throws, and the
                // catch logs it and leaves the styling unchanged.
                DataGridViewRow rowDoors = GetRow(dataGridView, IncludedDoors_RuleParameterName);
                DataGridViewRow rowDoorsWH = GetRow(dataGridView, WidthHeightDoors_RuleParameterName);
                DataGridViewRow rowDoorsMaterial = GetRow(dataGridView, DoorsMaterial_RuleParameterName);

                DataGridViewRow rowWindows = GetRow(dataGridView, IncludedWindows_RuleParameterName);
                DataGridViewRow rowWindowsWH = GetRow(dataGridView, WidthHeightWindows_RuleParameterName);
                DataGridViewRow rowWindowsMaterial = GetRow(dataGridView, WindowsMaterial_RuleParameterName);

                // Convert.ToBoolean accepts a bool or a "True"/"False" string and returns false
                // for null, so an empty cell counts as unchecked.
                if (Convert.ToBoolean(rowDoors.Cells["Value"].Value) && Convert.ToBoolean(rowDoorsWH.Cells["Value"].Value))
                {
                    rowDoorsWH.DefaultCellStyle.BackColor = Color.White;
                    rowDoorsWH.Cells["Value"].ReadOnly = false;
                    // The material row is only coloured, not locked. dgData_CellClick enforces the
                    // same rule by refusing to open the picker.
                    rowDoorsMaterial.DefaultCellStyle.BackColor = Color.LightPink;
                }
                else if (Convert.ToBoolean(rowDoors.Cells["Value"].Value))
                {
                    rowDoorsWH.DefaultCellStyle.BackColor = Color.White;
                    rowDoorsWH.Cells["Value"].ReadOnly = false;
                    rowDoorsMaterial.DefaultCellStyle.BackColor = Color.White;
                }
                else
                {
                    rowDoorsWH.DefaultCellStyle.BackColor = Color.LightPink;
                    rowDoorsWH.Cells["Value"].ReadOnly = true;
                    rowDoorsMaterial.DefaultCellStyle.BackColor = Color.LightPink;
                }


                // Mirrors the door logic above for the window rows.
                if (Convert.ToBoolean(rowWindows.Cells["Value"].Value) && Convert.ToBoolean(rowWindowsWH.Cells["Value"].Value))
                {
                    rowWindowsWH.DefaultCellStyle.BackColor = Color.White;
                    rowWindowsWH.Cells["Value"].ReadOnly = false;
                    rowWindowsMaterial.DefaultCellStyle.BackColor = Color.LightPink;
                }
                else if (Convert.ToBoolean(rowWindows.Cells["Value"].Value))
                {
                    rowWindowsWH.DefaultCellStyle.BackColor = Color.White;
                    rowWindowsWH.Cells["Value"].ReadOnly = false;
                    rowWindowsMaterial.DefaultCellStyle.BackColor = Color.White;
                }
                else
                {
                    rowWindowsWH.DefaultCellStyle.BackColor = Color.LightPink;
                    rowWindowsWH.Cells["Value"].ReadOnly = true;
                    rowWindowsMaterial.DefaultCellStyle.BackColor = Color.LightPink;
                }
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(" SetGridApearance(ref DataGridView dataGridView)  ", ex);
            }
        }


        /// <summary>
        /// Opens the selection form for list parameters (materials, excluded room names) and stores the selected values.
        /// </summary>
        private void dgData_CellClick(object sender, DataGridViewCellEventArgs e)
        {
            try
            {
                DataGridView dataGridView = sender as DataGridView;
                if (dataGridView == null) return;

                // The grid keeps the RuleParameter object in a column named "RuleParameter". Only
                // parameters backed by a DataSet, which are the material lists and the excluded
                // room names, open the picker.
                RuleParameter rpClicked = dataGridView.CurrentCell.OwningRow.Cells["RuleParameter"].Value as RuleParameter;
                if (rpClicked == null || rpClicked.DataSource == null || rpClicked.DataSource.DataSourceType != DataSourceDataType.DataSet) return;

                // The door material picker opens only when doors are included and width × height
                // is off. These are the same states that SetGridApearance paints white.
                if (rpClicked.Name == DoorsMaterial_RuleParameterName)
                {
                    DataGridViewRow rowDoors = GetRow(dataGridView, IncludedDoors_RuleParameterName);
                    DataGridViewRow rowDoorsWH = GetRow(dataGridView, WidthHeightDoors_RuleParameterName);
                    DataGridViewRow rowDoorsMaterial = GetRow(dataGridView, DoorsMaterial_RuleParameterName);

                    if (!Convert.ToBoolean(rowDoors.Cells["Value"].Value)) return;
                    if (Convert.ToBoolean(rowDoorsWH.Cells["Value"].Value)) return;
                }
                // Same gate for window materials. Floor materials and excluded room names always
                // open the picker.
                if (rpClicked.Name == WindowsMaterial_RuleParameterName)
                {
                    DataGridViewRow rowWindows = GetRow(dataGridView, IncludedWindows_RuleParameterName);
                    DataGridViewRow rowWindowsWH = GetRow(dataGridView, WidthHeightWindows_RuleParameterName);
                    DataGridViewRow rowWindowsMaterial = GetRow(dataGridView, WindowsMaterial_RuleParameterName);

                    if (!Convert.ToBoolean(rowWindows.Cells["Value"].Value)) return;
                    if (Convert.ToBoolean(rowWindowsWH.Cells["Value"].Value)) return;
                }

                // The picker is given the shared DataSet, the source table, and the table where
                // chosen rows are collected. The rows left in that selected table after OK become
                // the new selection.
                SelectForm sf = new SelectForm(ref rpClicked.DataSource.DataSet, rpClicked.DataSource.DataTableName, RuleParameterSet.Selected_TableName) ;

                string header = "Material";
                // Compares the data source's table name with the excluded room names name. This
                // works because LoadConfigurationData gives that table exactly this name.
                if (rpClicked.DataSource.DataTableName == RoomsNameExcluded_RuleParameterName)
                    header = "Room Name";

                // Only the FamilyTypeName column is shown. For room names it holds the name; for
                // materials it holds what ElementInfoCS put there.
                sf.VisibleColumns = new string[] { "FamilyTypeName" };
                sf.VisibleColumnsHeaders = new string[] { header };
                sf.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill;
                sf.HidePanelMove();
                DialogResult dialogResult = sf.ShowDialog();

                if (dialogResult == DialogResult.OK)
                {
                    // On OK the previous selection is replaced, not merged. Each row of the
                    // selected table adds its DisplayName value, so picking three materials yields
                    // three strings.
                    rpClicked.DataSource.ValueStrings = new List<string>();

                    foreach (DataRow drSelected in rpClicked.DataSource.DataSet.Tables[RuleParameterSet.Selected_TableName].Rows)
                        rpClicked.DataSource.ValueStrings.Add(drSelected[rpClicked.DataSource.DisplayName].ToString());

                    // The joined text is written back to both the rule parameter and the visible
                    // cell, so the grid shows the new selection at once. Cancel leaves both
                    // unchanged.
                    rpClicked.ValueString = rpClicked.DataSource.ValueStrings_ToString();
                    dataGridView.CurrentCell.OwningRow.Cells["Value"].Value = rpClicked.ValueString;
                }
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(" dgData_CellClick(object sender, DataGridViewCellEventArgs e)  ", ex); 
            }
        }

        /// <summary>
        /// Linear search by rule parameter name. Returns null when no row matches, or when a row's
        /// cell holds no RuleParameter, which throws and is logged.
        /// </summary>
        private DataGridViewRow GetRow(DataGridView dataGridView, string rpName)
        {
            try
            {
                foreach (DataGridViewRow row in dataGridView.Rows)
                {
                    RuleParameter rp = row.Cells["RuleParameter"].Value as RuleParameter;
                    if (rp.Name == rpName)
                        return row;

                }
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(" GetRow(DataGridView dataGridView, string rpName)  ", ex);  
            }
            return null;
        }

        /// <summary>
        /// Builds the default grid in display order: door rows, window rows, common rows, then
        /// floor rows, each group starting with a read-only separator row. dataTables must already
        /// be filled, because the list-backed parameters read their tables by name.
        /// </summary>
        private RuleParameterSet InitDefaultSet()
        {
            RuleParameterSet rps = new RuleParameterSet();
            // Width in pixels of the caption column of the rule grid.
            rps.CaptionWidth = 200;
            rps.RuleParameters = new List<RuleParameter>();


            // Separator rows are read-only string parameters with an empty value. They only add a
            // localized heading row to the grid.
            RuleParameter rpSeparatorDoors = new RuleParameter();
            rpSeparatorDoors.Name = "separatorDoors";
            rpSeparatorDoors.Caption = ML.GetString(AreasCalculatorML.labelDoors);
            rpSeparatorDoors.ValueString = "";
            rpSeparatorDoors.SetDataType(typeof(string));
            rpSeparatorDoors.ReadOnly = true;
            rpSeparatorDoors.Separtator = true;
            rps.RuleParameters.Add(rpSeparatorDoors);


            RuleParameter rpDoorsIncluded = new RuleParameter();
            rpDoorsIncluded.Name = IncludedDoors_RuleParameterName;
            rpDoorsIncluded.Caption = ML.GetString(AreasCalculatorML.labelIncluded );
            rpDoorsIncluded.SetDataType(typeof(bool));
            // Doors are included by default, and their area comes from width × height.
            rpDoorsIncluded.ValueString = true.ToString();
            rps.RuleParameters.Add(rpDoorsIncluded);


            RuleParameter rpDoorsWidthHeightSwitch = new RuleParameter();
            rpDoorsWidthHeightSwitch.Name = WidthHeightDoors_RuleParameterName;
            rpDoorsWidthHeightSwitch.Caption = Mui.Localization.GetString("globalCaptionWidthxHeight");
            rpDoorsWidthHeightSwitch.SetDataType(typeof(bool));
            rpDoorsWidthHeightSwitch.ValueString = true.ToString();
            rps.RuleParameters.Add(rpDoorsWidthHeightSwitch);

            // Multi-choice lists of materials and room names use AddRuleParameter1, while single
            // parameter choices use AddRuleParameter. Each one reads the table whose name equals
            // its own rule name.
            rps.AddRuleParameter1(DoorsMaterial_RuleParameterName, ML.GetString(AreasCalculatorML.labelDoorsMaterials ), dataTables.Tables[DoorsMaterial_RuleParameterName], "FamilyTypeName", "Index", "FamilyTypeName", "Element", "");



            RuleParameter rpSeparatorWindows = new RuleParameter();
            rpSeparatorWindows.Name = "separatorWindows";
            rpSeparatorWindows.Caption = ML.GetString(AreasCalculatorML.labelWindows);
            rpSeparatorWindows.ValueString = "";
            rpSeparatorWindows.SetDataType(typeof(string));
            rpSeparatorWindows.ReadOnly = true;
            rpSeparatorWindows.Separtator = true;
            rps.RuleParameters.Add(rpSeparatorWindows);


            RuleParameter rpWindowsIncluded = new RuleParameter();
            rpWindowsIncluded.Name = IncludedWindows_RuleParameterName;
            rpWindowsIncluded.Caption = ML.GetString(AreasCalculatorML.labelIncluded );
            rpWindowsIncluded.SetDataType(typeof(bool));
            rpWindowsIncluded.ValueString = true.ToString();
            rps.RuleParameters.Add(rpWindowsIncluded);


            RuleParameter rpWindowsWidthHeightSwitch = new RuleParameter();
            rpWindowsWidthHeightSwitch.Name = WidthHeightWindows_RuleParameterName;
            rpWindowsWidthHeightSwitch.Caption = Mui.Localization.GetString("globalCaptionWidthxHeight");
            rpWindowsWidthHeightSwitch.SetDataType(typeof(bool));
            rpWindowsWidthHeightSwitch.ValueString = true.ToString();
            rps.RuleParameters.Add(rpWindowsWidthHeightSwitch);
            // The window material choices come from faces of windows.
            rps.AddRuleParameter1(WindowsMaterial_RuleParameterName, ML.GetString(AreasCalculatorML.labelWindowsMaterial ), dataTables.Tables[WindowsMaterial_RuleParameterName], "FamilyTypeName", "Index", "FamilyTypeName", "Element", "");




            RuleParameter rpSeparatorCommon = new RuleParameter();
            rpSeparatorCommon.Name = "separatorCommon";
            rpSeparatorCommon.Caption = ML.GetString(AreasCalculatorML.labelCommonDoorsWindows);
            rpSeparatorCommon.ValueString = "";
            rpSeparatorCommon.SetDataType(typeof(string));
            rpSeparatorCommon.ReadOnly = true;
            rpSeparatorCommon.Separtator = true;
            rps.RuleParameters.Add(rpSeparatorCommon);
            // The area target must be a room parameter of area type. Its table is filled only with
            // such parameters.
            rps.AddRuleParameter(RoomParameter_RuleParameterName, ML.GetString(AreasCalculatorML.labelRoomParameterArea ), dataTables.Tables[RoomParameter_RuleParameterName], "FamilyTypeName", "Index", "FamilyTypeName", "Element", "");
            // The excluded room names list. In configuration mode its table holds every non-empty
            // room name in the model.
            rps.AddRuleParameter1(RoomsNameExcluded_RuleParameterName, ML.GetString(AreasCalculatorML.labelExcludeRoomsNames ), dataTables.Tables[RoomsNameExcluded_RuleParameterName], "FamilyTypeName", "Index", "FamilyTypeName", "Element", "");




            RuleParameter rpSeparatorFloors = new RuleParameter();
            rpSeparatorFloors.Name = "separatorFloors";
            rpSeparatorFloors.Caption = ML.GetString(AreasCalculatorML.labelFloors);
            rpSeparatorFloors.ValueString = "";
            rpSeparatorFloors.SetDataType(typeof(string));
            rpSeparatorFloors.ReadOnly = true;
            rpSeparatorFloors.Separtator = true;
            rps.RuleParameters.Add(rpSeparatorFloors);


            // The top and rough elevation targets have separate tables with the same content, so
            // each can keep its own selection.
            rps.AddRuleParameter(RoomParameter4FloorAltitudeTop_RuleParameterName, ML.GetString(AreasCalculatorML.labelRoomParameterFloorAltitude ), dataTables.Tables[RoomParameter4FloorAltitudeTop_RuleParameterName], "FamilyTypeName", "Index", "FamilyTypeName", "Element", "");
            rps.AddRuleParameter(RoomParameter4FloorAltitudeRough_RuleParameterName, ML.GetString(AreasCalculatorML.labelRoomParameterFloorAltitudeRough ), dataTables.Tables[RoomParameter4FloorAltitudeRough_RuleParameterName], "FamilyTypeName", "Index", "FamilyTypeName", "Element", "");
            // The floor material list holds the materials of floor type layers.
            rps.AddRuleParameter1(FloorsMaterial_RuleParameterName, ML.GetString(AreasCalculatorML.labelFloorsMaterial ), dataTables.Tables[FloorsMaterial_RuleParameterName], "FamilyTypeName", "Index", "FamilyTypeName", "Element", "");

            return rps;
        }

        /// <summary>
        /// Desrialize the setting into RuleParameterSet class. Set the source dataset. 
        /// </summary>
        private RuleParameterSet DeserializeRuleParameterSet()
        {
            // Reads the saved rule set and binds its data sources to the current dataTables and
            // document. Returns null when nothing can be read.
            return RuleParameterSet.Deserialize(_serializationName, null, dataTables, this._document, null);
        }

        /// <summary>
        /// Desrialize the setting into RuleParameterSetSet class. Set the source dataset. 
        /// </summary>
        public RuleParameterSetSet DeserializeRuleParameterSetSet(RuleParameterSetSet rpss = null)
        {
            // Same as above but for the set of sets. The optional argument is passed straight to
            // the deserializer.
            RuleParameterSetSet set = null;

            set = RuleParameterSetSet.Deserialize(_serializationName, null, this.dataTables, this._document, rpss);

            if (set == null)
                return null;

            return set;
        }

        /// <summary>
        /// Change set name.
        /// </summary>
        public Boolean ChangeConfigurationName(string newName)
        {
            // Needs _formRuleParameterSetSet to be set. When it is null the exception is logged
            // and false is returned.
            try
            {
                // Refreshes the sets from the form before renaming, so the saved set of sets
                // includes the form's current edits.
                this._formRuleParameterSetSet.RefreshSets();
                RuleParameterSetSet rpss = _formRuleParameterSetSet.RuleParameterSetSet;
                rpss.Name = newName;

                // Saves the whole set of sets under the controller's serialization name, not only
                // the renamed entry.
                rpss.Serialize(_serializationName);
                return true;
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(" ChangeConfigurationName(string newName)  ", ex, this);
            }

            return false;
        }

        /// <summary>
        /// Name of Selected configuration
        /// </summary>
        public string GetConfigurationName()
        {
            // Returns an empty string when no set-of-sets form is attached or reading its name
            // fails.
            try
            {
                RuleParameterSetSet rpss = this._formRuleParameterSetSet.RuleParameterSetSet;
                string result = rpss.Name;
                return result;
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(" GetConfigurationName()  ", ex, this);
            }

            return string.Empty;
        }

        /// <summary>
        /// Call the methods needed to select, prepare and calculate the data need to produce areas calculation. 
        /// </summary>
        /// <param name="rel">List of spatial elements grouped with additional elements</param>
        /// <param name="trySelected">If true the try getting processed spatial elements from active selection</param>
        /// <param name="canceled">Retun informetion whether operation was canceled</param>
        /// <param name="config">Is configuartion not a real calculation</param>
        /// <returns>Command executation Result. Can be Result.Succeeded, Result.Failed or Result.Cancelled</returns>
        public Result LoadConfigurationData(ref List<RelatedElementsList> rel, bool trySelected, ref bool canceled, bool config = false)
        {
            // Fills dataTables in both modes. Only calculation mode also fills rel, with one group
            // per room and category (doors, windows or floors), tagged through AdditionalObject.
            try
            {
                // The progress window opened here stays up for the room scan. Configuration hides
                // it before showing its form.
                ProgressUtilities.ShowByCode("messgeUpdatingProject");


                List<Material> materialsDoors = null;
                List<Material> materialsWindows = null;
                List<Material> materialsFloors = null;
                List<string> roomNames = null;

                // Configuration mode lists choices from the whole model. Calculation mode limits
                // the material choices to elements found near the scanned rooms.
                if (config == true)
                {
                    materialsDoors = GetMaterialsFromFaces(BuiltInCategory.OST_Doors);
                    materialsWindows = GetMaterialsFromFaces(BuiltInCategory.OST_Windows);
                    materialsFloors = GetMaterialsFromFloors();
                    roomNames = GetRoomNames(); 
                }
                else
                {
                    // A cancelled scan also returns null here, so the caller must check canceled
                    // to tell cancel apart from an empty model.
                    rel = GetRoomsData(trySelected, ref canceled);
                    if (rel == null || rel.Count == 0) return Result.Failed;

                    // AdditionalObject holds the BuiltInCategory set in GetRoomsData. Groups are
                    // split by it so door and window materials are read from faces, and floor
                    // materials from type layers.
                    var relDoors = rel.Select(item => new { item = item, bic = (BuiltInCategory)item.AdditionalObject }).Where(a => a.bic == BuiltInCategory.OST_Doors).Select(a => a.item)  .ToList();
                    materialsDoors = GetMaterialsFromFaces(relDoors);


                    var relFloors = rel.Select(item => new { item = item, bic = (BuiltInCategory)item.AdditionalObject }).Where(a => a.bic == BuiltInCategory.OST_Floors).Select(a => a.item).ToList();
                    materialsFloors = GetMaterialsFromFloors(relFloors);

                    var relWindows = rel.Select(item => new { item = item, bic = (BuiltInCategory)item.AdditionalObject }).Where(a => a.bic == BuiltInCategory.OST_Windows). Select(a => a.item).ToList();
                    materialsWindows = GetMaterialsFromFaces(relWindows);
                }
                // A new DataSet replaces the previous one, so rule sets deserialized earlier still
                // point to the old tables.
                dataTables = new DataSet();

                //Rooms name excluded

                DataTable dtRoomsNameExcluded = ElementInfoCS.GetElementsDataStructure();
                // Rows are added only in configuration mode, when roomNames was filled. In
                // calculation runs this table stays empty.
                dtRoomsNameExcluded.TableName = RoomsNameExcluded_RuleParameterName;
                if (roomNames != null)
                {
                    int index = -1;
                    foreach (string name in roomNames)
                    {
                        // index starts at -1 and is incremented first, so the names "Bath" and
                        // "Hall" become rows 0 and 1.
                        index++;

                        dtRoomsNameExcluded.Rows.Add(index, null, name, name, name);
                    }
                }
                dataTables.Tables.Add(dtRoomsNameExcluded);

                //doors materials

                DataTable dtMaterialsDoors = ElementInfoCS.GetElementsData(materialsDoors.Cast<Element>().ToList(), true);
                dtMaterialsDoors.TableName = DoorsMaterial_RuleParameterName;
                dataTables.Tables.Add(dtMaterialsDoors);

                DataTable dtMaterialsWindows = ElementInfoCS.GetElementsData(materialsWindows.Cast<Element>().ToList(), true);
                dtMaterialsWindows.TableName = WindowsMaterial_RuleParameterName;
                dataTables.Tables.Add(dtMaterialsWindows);

                DataTable dtMaterialsFloors = ElementInfoCS.GetElementsData(materialsFloors.Cast<Element>().ToList(), true);
                dtMaterialsFloors.TableName = FloorsMaterial_RuleParameterName;
                dataTables.Tables.Add(dtMaterialsFloors);



                Category cRooms = CategoryUtils.GetCategory(_document, BuiltInCategory.OST_Rooms);
                // Collects the visible length-type instance parameters of rooms, which are the
                // choices for elevation targets. When none exist the user is told and loading
                // fails.
                Dictionary<string, ParameterInfo> dicInstaceTextParameters = InstaceTextParametersGetter.GetAllVisibleInstanceParameters(_document, cRooms, ParameterType.Length, false, true, false);

                if (dicInstaceTextParameters == null || dicInstaceTextParameters.Count == 0)
                {
                    MessageBoxUtilities.ShowMessage1(ML.GetString(AreasCalculatorML.message001 ), MessageBoxIcon.Exclamation, true, false );
                    return Result.Failed;
                }
                DataTable dtRoomParameter4Floors = ParameterInfo.GetElementsDataStructure4ParameterInfo();
                dtRoomParameter4Floors.TableName = RoomParameter4FloorAltitudeTop_RuleParameterName;


                // These rows are numbered from 1, unlike the excluded names table. Each row holds
                // the ParameterInfo with its name, and that object is what
                // GetObjectValueBySelectedDisplayName returns later.
                int i = 0;
                foreach (var pair in dicInstaceTextParameters)
                {
                    i++;
                    dtRoomParameter4Floors.Rows.Add(i, pair.Value, pair.Key, pair.Key, pair.Key);
                }
                dataTables.Tables.Add(dtRoomParameter4Floors);


                // A copy is needed because a DataTable can belong to only one DataSet, and each
                // rule parameter looks up its table by a distinct name.
                DataTable dtRoomParameter4FloorsRough = dtRoomParameter4Floors.Copy();
                dtRoomParameter4FloorsRough.TableName = RoomParameter4FloorAltitudeRough_RuleParameterName;
                dataTables.Tables.Add(dtRoomParameter4FloorsRough);


                Category c = CategoryUtils.GetCategory(_document, BuiltInCategory.OST_Rooms);
                // The area target must be an area-type room parameter. Without one, neither
                // command can proceed, so loading fails.
                Dictionary<string, ParameterInfo> dicParameters = InstaceTextParametersGetter.GetAllVisibleInstanceParameters(_document, c, ParameterType.Area, false, true, false);

                if (dicParameters == null || dicParameters.Count == 0)
                {
                    MessageBoxUtilities.ShowMessage1(ML.GetString(AreasCalculatorML.message001), MessageBoxIcon.Exclamation, true, false );
                    return Result.Failed;
                }

                DataTable dtRoomParameters = ParameterInfo.GetElementsDataStructure4ParameterInfo();
                dtRoomParameters.TableName = RoomParameter_RuleParameterName;


                int iRooms = 0;
                foreach (var pair in dicParameters)
                {
                    iRooms++;
                    // Numbered from 1, as in the elevation tables.
                    dtRoomParameters.Rows.Add(iRooms, pair.Value, pair.Key, pair.Key, pair.Key);
                }
                dataTables.Tables.Add(dtRoomParameters);

                return Result.Succeeded;
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(" LoadConfigurationData(ref List<RelatedElementsList> rel, bool trySelected, ref bool canceled, bool config = false)  ", ex);
            }
            return Result.Failed;
        }

        /// <summary>
        /// Get list of materials from floors
        /// </summary>
        private List<Material> GetMaterialsFromFloors()
        {
            // Scans every floor in the model, reads the layers of its floor type, and keeps each
            // valid layer material id once, in the order first seen.
            try
            {
                List<Element> floors = CollectorUtils.GetElementsOfCategory(_document, BuiltInCategory.OST_Floors);

                List<Material> materials = new List<Material>();
                List<ElementId> materialIds = new List<ElementId>();
                foreach (Element element in floors)
                {
                    Floor floor = element as Floor;
                    if (floor != null)
                    {
                        List<CompoundStructureLayer> layers = CompoundStructureLayerUtils.GetCompoundStructureLayers(floor.FloorType);

                        foreach (CompoundStructureLayer layer in layers)
                        {
                            // Skips layers that have no material assigned.
                            if (layer.MaterialId != ElementId.InvalidElementId)
                            {
                                if (!materialIds.Contains(layer.MaterialId))
                                    materialIds.Add(layer.MaterialId);
                            }
                        }
                    }
                }
                // Ids that do not resolve to a Material are dropped, so the list can be shorter
                // than the id list.
                if (materialIds.Count > 0)
                {
                    foreach (ElementId eid in materialIds)
                    {
                        Material mt = CollectorUtils.GetElement(_document, eid) as Material;
                        if (mt != null)
                            materials.Add(mt);
                    }
                }

                return materials;
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(" GetMaterialsFromFloors()  ", ex);
            }

            // Null on any exception, which makes LoadConfigurationData fail when it casts the
            // list.
            return null;
        }

        /// <summary>
        /// Get materials list from the Faces of elements in certain revit builtin category
        /// </summary>
        private List<Material> GetMaterialsFromFaces(BuiltInCategory builtInCategory)
        {
            // Collects every face of each element in the given category and keeps each valid face
            // material id once. Ids are then resolved to Material elements.
            try
            {
                List<Element> doors = CollectorUtils.GetElementsOfCategory(_document, builtInCategory);

                List<Material> materials = new List<Material>();
                List<ElementId> materialIds = new List<ElementId>();
                foreach (Element element in doors)
                {
                    List<Face> faces = FaceUtils.GetFacesAll(element);
                    foreach (Face face in faces)
                    {
                        if (face.MaterialElementId != ElementId.InvalidElementId)
                        {
                            if (!materialIds.Contains(face.MaterialElementId))
                                materialIds.Add(face.MaterialElementId);
                        }
                    }
                }
                if (materialIds.Count > 0)
                {
                    foreach (ElementId eid in materialIds)
                    {
                        Material mt = CollectorUtils.GetElement(_document, eid) as Material;
                        if (mt != null)
                            materials.Add(mt);
                    }
                }

                return materials;
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(" GetMaterialsFromFaces(BuiltInCategory builtInCategory)  ", ex);
            }

            return null;
        }



        /// <summary>
        /// Get list of materials from floors
        /// </summary>
        private List<Material> GetMaterialsFromFloors(List<RelatedElementsList> relDoorsL)
        {
            // Same layer scan as the model-wide version, but only over floors in the given room
            // groups. SelectMany flattens the groups, and a floor next to two rooms contributes
            // its materials once.
            try { 
            List<Material> materials = new List<Material>();
            List<ElementId> materialIds = new List<ElementId>();

            foreach (Element element in relDoorsL.SelectMany(rel => rel.RelatedElements, (rel, o) => o))
            {
                Floor floor = element as Floor;
                if (floor != null)
                {
                        List<CompoundStructureLayer> layers = CompoundStructureLayerUtils.GetCompoundStructureLayers(floor.FloorType);

                        foreach (CompoundStructureLayer layer in layers)
                        {
                            if (layer.MaterialId != ElementId.InvalidElementId)
                            {
                                if (!materialIds.Contains(layer.MaterialId))
                                    materialIds.Add(layer.MaterialId);
                            }
                        }
                    }
                }
                if (materialIds.Count > 0)
                {
                    foreach (ElementId eid in materialIds)
                    {
                        Material mt = CollectorUtils.GetElement(_document, eid) as Material;
                        if (mt != null)
                            materials.Add(mt);
                    }
                }

                return materials;
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(" GetMaterialsFromFloors(List<RelatedElementsList> relDoorsL)  ", ex);
            }

            return null;
        }

        /// <summary>
        /// Get materials list from the Faces of the related elements
        /// </summary>
        private List<Material> GetMaterialsFromFaces(List<RelatedElementsList> relDoorsL)
        {
            // Same face scan as the category version, but limited to elements in the given room
            // groups.
            try
            {
                List<Material> materials = new List<Material>();
                List<ElementId> materialIds = new List<ElementId>();

                foreach (Element element in relDoorsL.SelectMany(rel => rel.RelatedElements, (rel, o) => o))
                {
                    List<Face> faces = FaceUtils.GetFacesAll(element);
                    foreach (Face face in faces)
                    {
                        if (face.MaterialElementId != ElementId.InvalidElementId)
                        {
                            if (!materialIds.Contains(face.MaterialElementId))
                                materialIds.Add(face.MaterialElementId);
                        }
                    }
                }
                if (materialIds.Count > 0)
                {
                    foreach (ElementId eid in materialIds)
                    {
                        Material mt = CollectorUtils.GetElement(_document, eid) as Material;
                        if (mt != null)
                            materials.Add(mt);
                    }
                }

                return materials;
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(" GetMaterialsFromFaces(List<RelatedElementsList> relDoorsL)  ", ex);
            }

            return null;
        }

        /// <summary>
        /// Sums the door and window areas of each room and writes the sum to the selected room parameter
        /// </summary>
        /// <param name="relatedElementsList"></param>
        /// <param name="ruleParameterSet"></param>
        private void CalculateArea(List<RelatedElementsList> relatedElementsList, RuleParameterSet ruleParameterSet)
        {
            // Resolves the chosen area parameter to its name. All writes below go to that
            // parameter.
            ParameterInfo piRoomArea = ruleParameterSet.GetRuleParameter(RoomParameter_RuleParameterName).DataSource.GetObjectValueBySelectedDisplayName() as ParameterInfo;
            if (piRoomArea == null) return;
            string paramName = piRoomArea.Name;


            // Read once here and applied to every room: whether each category counts, and whether
            // its area comes from width × height or from material faces.
            bool calculateDoors = ruleParameterSet.GetValueBoolean(IncludedDoors_RuleParameterName);
            bool calculateWindows = ruleParameterSet.GetValueBoolean(IncludedWindows_RuleParameterName);

            bool whDoors = ruleParameterSet.GetValueBoolean(WidthHeightDoors_RuleParameterName);
            bool whWindows = ruleParameterSet.GetValueBoolean(WidthHeightWindows_RuleParameterName);

            RuleParameter rpDoorMaterials = ruleParameterSet.GetRuleParameter(DoorsMaterial_RuleParameterName);
            RuleParameter rpWindowMaterials = ruleParameterSet.GetRuleParameter(WindowsMaterial_RuleParameterName);

            // The excluded room names rule is passed to the per-instance check below.
            RuleParameter rpRoomsNameExcluded = ruleParameterSet.GetRuleParameter(RoomsNameExcluded_RuleParameterName);

            // The anonymous type compares by its uid property, so Distinct yields each room once
            // even though a room can own up to three groups.
            List<string> uniqUidr = relatedElementsList.Select(rel => new { uid = rel.MainElement.UniqueId }).Distinct().Select(a => a.uid).ToList();



            foreach (string uidR in uniqUidr)
            {
                // Deferred query, evaluated again on each use. It selects every group whose main
                // element is this room.
                var itemRoomsFirst = relatedElementsList.
                    Select(rel => new
                        {
                            uid = rel.MainElement.UniqueId,
                            item = rel
                        }).Where(a => a.uid == uidR).Select(a => a.item);
                // All groups for this uid share the same room, so the first group's main element
                // is the room to write to.
                Element elementR = itemRoomsFirst.FirstOrDefault().MainElement;
                // The sum restarts for each room, and the value is written even when nothing was
                // counted.
                double sum = 0;


                foreach (RelatedElementsList rel in itemRoomsFirst)
                {

                    // Group filter: floor groups always fail it, and door or window groups fail
                    // when their category is switched off.
                    if (!IsIncluedInCalculations(rel, calculateDoors, calculateWindows)) continue;

                    foreach (Element o in rel.RelatedElements)
                    {

                        FamilyInstance fiElement = o as FamilyInstance;
                        if (fiElement == null) continue;
                        // Instance filter: the opening must belong to this room on one side only.
                        // See the other IsIncluedInCalculations overload for the rules.
                        if (!IsIncluedInCalculations(fiElement, rpRoomsNameExcluded, elementR as Room)) continue;

                        // Width × height mode: a door of 3 by 7 adds 21 to the sum, in whatever
                        // units GetWidthAndHeight returns.
                        if (CalculateWH(rel, whDoors, whWindows))
                        {
                            double wWh = 0, hWh = 0; 
                            RoomWalls.GetWidthAndHeight(fiElement, ref wWh, ref hWh);
                            sum += wWh * hWh ;
                        }
                        else
                        {
                            // Material mode: the selected material names for this group's
                            // category. Null means none can be read, and the instance is skipped.
                            List<string> materialValueStrings = GetMaterialsValueStrings(rel, rpDoorMaterials, rpWindowMaterials);
                            if (materialValueStrings == null) continue;

                            List<Solid> solids = new List<Solid>();
                            SolidExtensionUtils.GetSolids(o, ref solids, true);

                            // For each selected name, adds the area of every face whose material
                            // name equals it. If the same name is in the list twice, its faces are
                            // added twice.
                            foreach (String s in materialValueStrings)
                            {
                                foreach (Solid solid in solids)
                                foreach (Face face in FaceUtils.GetFacesAll(solid))
                                {
                                    
                                    // Faces under 0.001 in Revit's internal area units are ignored
                                    // as negligible.
                                    if (face.Area < 0.001) continue;

                                    string matName = ElementInfoUtils.GetFaceMaterialName(_document, face);
                                    if (matName == s)
                                        sum += face.Area;
                                }
                            }
                        }
                    }
                }

                // Writes the total to the room, replacing any earlier value.
                ParameterUtils.SetParameterValue(elementR, paramName, sum);
            }
        }

        /// <summary>
        /// Counts an opening for a room only when the room itself is not excluded, is the FromRoom
        /// or ToRoom of the instance, and exactly one side of the instance is a room that is not
        /// excluded.
        /// </summary>
        private bool IsIncluedInCalculations(FamilyInstance familyInstance, RuleParameter rpRoomsNameExcluded, Room room) 
        {
            try
            {
                // A null room is never counted. That is the case when the group's main element is
                // not a Room.
                if (room == null) return false;
                String UniqueIdR = room.UniqueId;

                Boolean match = false;
                // Each side starts as counted and drops out when it has no room or its room name
                // is excluded.
                Boolean caFromAlready = true;
                Boolean caToAlready = true;

                // When the list is null, the foreach throws and the catch returns false, so every
                // instance is skipped.
                List<string> excluded = rpRoomsNameExcluded.DataSource.ValueStrings;
                string roomName = ParameterUtils.GetParameterValueString(room, BuiltInParameter.ROOM_NAME);
                // Names are compared exactly, so "Hall" and "hall" differ.
                foreach (string s in excluded)
                    if (s == roomName) return false;


                // An instance found by the bounding box search but belonging to other rooms leaves
                // match false and is rejected below.
                if (familyInstance.FromRoom == null)
                    caFromAlready = false;
                else if (familyInstance.FromRoom.UniqueId == UniqueIdR)
                    match = true;

                if (familyInstance.ToRoom == null)
                    caToAlready = false;
                else if (familyInstance.ToRoom.UniqueId == UniqueIdR)
                    match = true;


                if (!match) return false;

                if (caFromAlready)
                {
                    string roomNewName = ParameterUtils.GetParameterValueString(familyInstance.FromRoom, BuiltInParameter.ROOM_NAME);
                    foreach (string s in excluded)
                        if (s == roomNewName)
                        {
                            caFromAlready = false;
                            break;
                        }
                }
                if (caToAlready)
                {
                    string roomNewName = ParameterUtils.GetParameterValueString(familyInstance.ToRoom, BuiltInParameter.ROOM_NAME);
                    foreach (string s in excluded)
                        if (s == roomNewName)
                        {
                            caToAlready = false;
                        }
                }


                // XOR of the two sides. An exterior door with From null and To set to this room
                // counts. A door between two rooms that are not excluded gives true XOR true and
                // is not counted. A door to an excluded corridor counts.
                Boolean result = caFromAlready ^ caToAlready;
                return result;
            }
            catch (Exception ex)
            {
                // Any exception rejects the instance.
                DebugUtils.WriteLine(" IsIncluedInCalculations(FamilyInstance familyInstance, RuleParameter rpRoomsNameExcluded, Room room)  ", ex); 
            }

            return false;
        }

        private void CalculateFloors(List<RelatedElementsList> relatedElementsList, RuleParameterSet ruleParameterSet)
        {
            // The floor materials whose position inside the slab defines the rough elevation.
            RuleParameter rpFloorMaterials = ruleParameterSet.GetRuleParameter(FloorsMaterial_RuleParameterName);


            // CommandUpdateFloorElevations checks both ParameterInfo values first. A null here
            // would throw out of this method to the command's catch.
            ParameterInfo piRoomFloorAltitude = ruleParameterSet.GetRuleParameter(RoomParameter4FloorAltitudeTop_RuleParameterName).DataSource.GetObjectValueBySelectedDisplayName() as ParameterInfo;
            string paramNameFloorAltitude = piRoomFloorAltitude.Name;

            ParameterInfo piRoomFloorAltitudeRough = ruleParameterSet.GetRuleParameter(RoomParameter4FloorAltitudeRough_RuleParameterName).DataSource.GetObjectValueBySelectedDisplayName() as ParameterInfo;
            string paramNameFloorAltitudeRough = piRoomFloorAltitudeRough.Name;


            // Same one-entry-per-room grouping as CalculateArea.
            List<string> uniqUidr = relatedElementsList.Select(rel => new { uid = rel.MainElement.UniqueId }).Distinct().Select(a => a.uid).ToList();



            foreach (string uidR in uniqUidr)
            {
                var itemRoomsFirst = relatedElementsList.
                    Select(rel => new
                    {
                        uid = rel.MainElement.UniqueId,
                        item = rel
                    }).Where(a => a.uid == uidR).Select(a => a.item);
                // The room that receives both elevation values.
                Element elementR = itemRoomsFirst.FirstOrDefault().MainElement;



                // Collects every horizontal planar face origin of this room's floors, with the
                // floor that owns it.
                List<PointAndElement> pae = new List<PointAndElement>(); 

                foreach (RelatedElementsList rel in itemRoomsFirst)
                {
                    // Only groups tagged as floors matter. GetRoomsData adds at most one such
                    // group per room.
                    if ((BuiltInCategory)rel.AdditionalObject != BuiltInCategory.OST_Floors) continue;

                    foreach (Element o in rel.RelatedElements)
                    {
                        List<Face> facesO = FaceUtils.GetFacesAll(o);
                        foreach (Face face in facesO)
                        {
                            PlanarFace pf = face as PlanarFace;
                            // A planar face is kept when its normal is collinear with the Z axis
                            // within 0.001.
                            if (pf != null &&  VectorUtils.IsCollinearVectors( pf.Normal, XYZ.BasisZ, 0.001))
                            {
                                pae.Add(new PointAndElement(pf.Origin, o)); 
                            }
                        }
                    }

                    // Sorted by origin height, highest first. Deferred, so it is evaluated again
                    // on each use below.
                    IEnumerable<PointAndElement> sss = pae.Select(item => new
                    {
                        item = item,
                        z = item.Point.Z
                    }).OrderByDescending(a=>a.z).Select(a=>a.item);

                    Dictionary<string, double> compliatedFloors = new Dictionary<string, double>();

                    if (sss.Count() > 0)
                    {
                        PointAndElement first2 = sss.FirstOrDefault();
                        // The first point is the highest face, which becomes the top elevation.
                        // zMin is replaced below by the top of the floor in which a material is
                        // found.
                        double zMax = first2.Point.Z;
                        double zMin = first2.Point.Z;

                        double xc = 0;
                        
                        List<double>  zn = new List<double>();

                        // Walks faces from high to low. A floor is handled the first time it
                        // appears, at its highest face, and that face's Z becomes zMin.
                        foreach (PointAndElement ppp in sss)
                        {
                            Floor floor = ppp.Element as Floor;
                            // Related elements come only from Floor collectors in GetRoomsData, so
                            // the cast is expected to succeed.
                            if (!compliatedFloors.ContainsKey(floor.UniqueId))
                            {
                                zn = new List<double>();
                                zMin = ppp.Point.Z;
                                compliatedFloors.Add(floor.UniqueId, ppp.Point.Z);


                                // For each selected material, xc sums the widths of the layers
                                // before the first layer of that material, in the order the layers
                                // are returned. With layers 0.05 then 0.25 and the second one
                                // selected, 0.05 is recorded.
                                foreach (string matName in rpFloorMaterials.DataSource.ValueStrings)
                                {
                                    // Names that do not resolve to a Material in the current
                                    // tables are skipped.
                                    Material mat = rpFloorMaterials.DataSource.GetObjectValueByName(matName) as Material;



                                    if (mat != null && floor != null)
                                    {
                                        xc = 0;

                                        int iMatId = mat.Id.IntegerValue;
                                        List<CompoundStructureLayer> layers = CompoundStructureLayerUtils.GetCompoundStructureLayers(floor.FloorType);
                                        if (layers != null && layers.Count > 0)
                                            foreach (CompoundStructureLayer layer in layers)
                                            {
                                                // Layers are matched by integer id. Only the first
                                                // layer of a material is used, and later layers of
                                                // the same material are ignored.
                                                if (layer.MaterialId.IntegerValue == iMatId)
                                                {
                                                    zn.Add(xc);
                                                    break;
                                                }
                                                else
                                                {
                                                    xc += layer.Width;
                                                }
                                            }

                                    }
                                }


                                // Stops at the highest floor that contains any selected material.
                                // zn and zMin then refer to that floor.
                                if (zn.Count > 0) break;
                            }
                        }
                        // The smallest offset wins. With zMin 10.0 and offsets {0.05, 0.25}, the
                        // rough elevation is 10.0 - 0.05 = 9.95.
                        var xxx = zn.OrderBy(i => i);
                        // When no floor holds a selected material, zn is empty and the rough
                        // parameter is left unchanged.
                        if (xxx != null && xxx.Count() > 0)
                            ParameterUtils.SetParameterValue(elementR, paramNameFloorAltitudeRough, zMin - xxx.First());
                        // The top elevation is written whenever any horizontal face was found,
                        // even if no material matched.
                        ParameterUtils.SetParameterValue(elementR, paramNameFloorAltitude, zMax);
                    }
                }
            }
        }




        /// <summary>
        /// True only for a door group with door width × height on, or a window group with window
        /// width × height on. Floor groups always give false.
        /// </summary>
        private Boolean CalculateWH(RelatedElementsList rel, Boolean whDoors, Boolean whWindows)
        {

            switch ((BuiltInCategory)rel.AdditionalObject)
            {
                case BuiltInCategory.OST_Doors:
                    if (whDoors)
                        return true;
                    break;
                case BuiltInCategory.OST_Windows:
                    if (whWindows)
                        return true;
                    break;
            }

            return false;
        }

        private double GetFactor(RelatedElementsList rel, double fDoors, double fWindows)
        {

            switch ((BuiltInCategory)rel.AdditionalObject)
            {
                case BuiltInCategory.OST_Doors:
                    return fDoors;

                case BuiltInCategory.OST_Windows:
                    return fWindows;
            }

            return 0;

        }

        /// <summary>
        /// True for a door group when doors are included and for a window group when windows are
        /// included. Any other category, including floors, gives false.
        /// </summary>
        private Boolean IsIncluedInCalculations(RelatedElementsList rel, Boolean includeDoors, Boolean includeWindows)
        {
            switch ((BuiltInCategory)rel.AdditionalObject)
            {
                case BuiltInCategory.OST_Doors:
                    if (includeDoors)
                        return true;

                    break;
                case BuiltInCategory.OST_Windows:
                    if (includeWindows)
                        return true;
                    break;
            }

            return false;
        }

        private Material GetMaterial(RelatedElementsList rel, RuleParameter rpDoorMaterials, RuleParameter rpWindowMaterials, string materialName)
        {
            try
            {
                switch ((BuiltInCategory)rel.AdditionalObject)
                {
                    case BuiltInCategory.OST_Doors:
                        return rpDoorMaterials.DataSource.GetObjectValueByName(materialName) as Material;

                    case BuiltInCategory.OST_Windows:
                        return rpWindowMaterials.DataSource.GetObjectValueByName(materialName) as Material;
                }
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(" GetMaterial(RelatedElementsList rel, RuleParameter rpDoorMaterials, RuleParameter rpWindowMaterials, string materialName)  ", ex); 
            }

            return null;
        }

        /// <summary>
        /// Picks the rooms to process, then builds up to three groups per placed room: doors and
        /// windows near its bounding box, and floors near its location height. Each group is tagged
        /// with its category in AdditionalObject.
        /// </summary>
        private List<RelatedElementsList> GetRoomsData(bool trySelected, ref bool canceled)
        {
            try
            {
                List<Element> rooms = null;
                // With trySelected, only selected Room elements are used. An empty selection falls
                // through to the whole model.
                if (trySelected)
                    rooms = SelectionUtils.GetElementsSelected(this._uiApp, BuiltInCategory.OST_Rooms, typeof(Room));

                // Collects every spatial element and keeps only Rooms, which drops areas and
                // spaces.
                if (rooms == null || rooms.Count == 0)
                    rooms = CollectorUtils.GetElementsOfClass(this._document, typeof(SpatialElement)).Where(item => item is Room).ToList();


                // When no rooms are found, the user is told and null is returned.
                if (rooms == null || rooms.Count == 0)
                {
                    String temp;
                    temp = Mui.Localization.GetString("messageNoRelatedElements", Utilities.Utilities.GetLabelFor(this._document, BuiltInCategory.OST_Rooms));

                    MessageBoxUtilities.ShowMessage1(temp, MessageBoxIcon.Exclamation, true, false );

                    return null;
                }

                List<RelatedElementsList> list = new List<RelatedElementsList>();

                int count = rooms.Count;
                string text = count.ToString();


                // Each room advances the progress bar and shows a counter such as "3 / 12". Cancel
                // returns null and discards every group built so far.
                Progress.ShowCancelButton();
                int k = 0;
                Progress.ProgressInit(count);
                foreach (Element item in rooms)
                {

                    k++;
                    Progress.ProgressNext();
                    Progress.SetComment(k.ToString() + " / " + text);
                    if (Progress.WasTerminatedByUser)
                    {
                        canceled = true;
                        list = null;
                        return null;
                    }

                    Room room = item as Room;
                    // Skips unplaced or unenclosed rooms, which report an area of zero.
                    if (room != null && room.Area > 0.001)
                    {
                        try
                        {
                            // The room's location point height is the reference for finding floors
                            // below.
                            XYZ pRoom = LocationUtils.GetLocationPointPoint(item);
                            double rlpz = pRoom.Z;
                            // Collector limited by the room's bounding box, then narrowed to
                            // doors. Only family instances are added.
                            FilteredElementCollector filteredElementCollector = FilteredElementCollectorUtils.GetFilteredElementCollectorByBoundingBoxXYZ(item, true);
                            filteredElementCollector.OfCategory(BuiltInCategory.OST_Doors);
                            RelatedElementsList relatedElementsList = new RelatedElementsList(room);
                            relatedElementsList.AdditionalObject = BuiltInCategory.OST_Doors;
                            foreach (Element current in filteredElementCollector)
                            {
                                FamilyInstance familyInstace = current as FamilyInstance;

                                if (familyInstace != null)
                                    relatedElementsList.AddRelatedElement(current);
                            }
                            // Groups are added only when they contain elements, so a room may have
                            // no door group.
                            if (relatedElementsList.RelatedElements.Count > 0)
                                list.Add(relatedElementsList);


                            // A fresh collector is needed because OfCategory narrows the existing
                            // collector in place. Adding the windows filter to the door collector
                            // would yield nothing.
                            filteredElementCollector = FilteredElementCollectorUtils.GetFilteredElementCollectorByBoundingBoxXYZ(item, true);
                            filteredElementCollector.OfCategory(BuiltInCategory.OST_Windows);
                            RelatedElementsList relatedElementsListW = new RelatedElementsList(room);
                            relatedElementsListW.AdditionalObject = BuiltInCategory.OST_Windows;
                            foreach (Element current in filteredElementCollector)
                            {
                                FamilyInstance familyInstace = current as FamilyInstance;

                                if (familyInstace != null)
                                    relatedElementsListW.AddRelatedElement(current);
                            }
                            if (relatedElementsListW.RelatedElements.Count > 0)
                                list.Add(relatedElementsListW);




                            // Box from 3.5 below to 2 above the room point, in internal length
                            // units, searched for floors by their bounding boxes.
                            XYZ xyzn = new XYZ( pRoom.X , pRoom.Y , pRoom.Z - 3.5);
                            XYZ xyzp = new XYZ(pRoom.X, pRoom.Y, pRoom.Z + 2);

                            filteredElementCollector = FilteredElementCollectorUtils.GetFilteredElementCollectorByBoundingBoxXYZ(_document, xyzn, xyzp, true);
                            filteredElementCollector.OfCategory(BuiltInCategory.OST_Floors).OfClass(typeof(Floor));

                            RelatedElementsList relatedElementsListF = new RelatedElementsList(room);
                            relatedElementsListF.AdditionalObject = BuiltInCategory.OST_Floors;
                            foreach (Element current in filteredElementCollector)
                            {
                                Floor floor = current as Floor;

                                if (floor != null)
                                {
                                     List<Face> faces = FaceUtils.GetFacesAll(floor);

                                    // A floor is kept when any face is planar with an origin
                                    // within 2 of the room point's height. A room at Z 10 keeps a
                                    // floor whose top face origin is at 9.9. Non-planar faces get
                                    // -99000, so they never pass.
                                    var ww = faces.Select(f => new
                                                                   {
                                                                       f = f,
                                                                       pf = f as PlanarFace
                                                                   }).Select(ssp=>new
                                                                                      {ssp=ssp,
                                                                                       pfo = ssp.pf == null ? null : ssp.pf.Origin
                                                                                      }).Select(sspn=>new
                                                                                                           {
                                                                                                                sspn = sspn,
                                                                                                                pfoZ = sspn.pfo == null ? -99000 : sspn.pfo.Z
                                                                                                           }).Select(s=> new
                                                                                                                        {
                                                                                                                            s=s,
                                                                                                                            dist = Math.Abs(rlpz - s.pfoZ)
                                                                                                                        })
                                                                                                .Where(s => s.dist < 2)
                                                                                                .Select(s1 => s1.s.sspn.ssp.f);

                                    if (ww.Count() > 0)
                                    {
                                        relatedElementsListF.AddRelatedElement(current);
                                    }
                                }
                            }
                            if (relatedElementsListF.RelatedElements.Count > 0)
                                list.Add(relatedElementsListF);
                        }
                        catch
                        {
                        }
                    }
                }

                // Switches the progress window to marquee mode before returning the groups.
                ProgressUtilities.SetProgressMargue(true, true);
                return list;
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(" GetRoomsData(bool trySelected, ref bool canceled)  ", ex); 
            }
            Progress.ProgressMargue();
            return null;
        }

        /// <summary>
        /// Validator for the configuration form. It requires the area target and both elevation
        /// targets to resolve to room parameters. Material and exclusion lists are not checked.
        /// </summary>
        private void ValidateRuleParameterSet(object sender, System.ComponentModel.CancelEventArgs e)
        {
            try
            {
                // The sender is expected to be the edited rule set. Any other sender throws below
                // and the catch cancels.
                RuleParameterSet ruleParameterSet = sender as RuleParameterSet;
                ParameterInfo piRoomArea = ruleParameterSet.GetRuleParameter(RoomParameter_RuleParameterName).DataSource.GetObjectValueBySelectedDisplayName() as ParameterInfo;
                if (piRoomArea == null)
                {
                    MessageBoxUtilities.ShowMessage1(ML.GetString(AreasCalculatorML.message004 ) , MessageBoxIcon.Exclamation, true, false );
                    // Setting Cancel tells the form to reject the values, after the message has
                    // named the missing choice.
                    e.Cancel = true;
                    return;
                }

                ParameterInfo piRoomFloorAltitude = ruleParameterSet.GetRuleParameter(RoomParameter4FloorAltitudeTop_RuleParameterName).DataSource.GetObjectValueBySelectedDisplayName() as ParameterInfo;
                if (piRoomFloorAltitude == null)
                {
                    MessageBoxUtilities.ShowMessage1(ML.GetString(AreasCalculatorML.message005 ) , MessageBoxIcon.Exclamation, true, false );
                    e.Cancel = true;
                    return;
                }
                ParameterInfo piRoomFloorAltitudeRough = ruleParameterSet.GetRuleParameter(RoomParameter4FloorAltitudeRough_RuleParameterName).DataSource.GetObjectValueBySelectedDisplayName() as ParameterInfo;
                if (piRoomFloorAltitudeRough == null)
                {
                    MessageBoxUtilities.ShowMessage1(ML.GetString(AreasCalculatorML.message003 ), MessageBoxIcon.Exclamation, true, false );
                    e.Cancel = true;
                    return;
                }
                // Accepts only when all three targets resolve.
                e.Cancel = false;
                return;
            }
            catch(Exception ex)
            {
                DebugUtils.WriteLine(" ValidateRuleParameterSet(object sender, System.ComponentModel.CancelEventArgs e)  ", ex); 
            }
            // Reached only through the catch, so any failure during validation rejects the values.
            e.Cancel = true; 
        }

        /// <summary>
        /// Returns the non-empty names of all rooms in the model, sorted, with duplicates removed.
        /// Several rooms called "Office" give one entry.
        /// </summary>
        private List<string> GetRoomNames()
        {
            try
            {
                List<Element> elementsRooms = CollectorUtils.GetElementsOfCategory(_document, BuiltInCategory.OST_Rooms);
                List<string> rn = elementsRooms.Select(e => new
                                                                {
                                                                    e=e,
                                                                    name = ParameterUtils.GetParameterValueString(e, BuiltInParameter.ROOM_NAME)
                                                                })
                                               .OrderBy(s => s.name)
                                               .Where(s=>!string.IsNullOrEmpty(s.name))
                                               .Select(a => a.name) 
                                               .Distinct().ToList();
                return rn;
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(" GetRoomNames()  ", ex); 
            }
            return null;
        }

        private List<string> GetMaterialsValueStrings(RelatedElementsList rel, RuleParameter rpDoorMaterials, RuleParameter rpWindowMaterials)
        {
            try
            {
                // Picks the door or window material selection by the group's category. Floor
                // groups, or any failure, give null, and the caller skips the instance.
                switch ((BuiltInCategory)rel.AdditionalObject)
                {
                    case BuiltInCategory.OST_Doors:
                        return rpDoorMaterials.DataSource.ValueStrings;

                    case BuiltInCategory.OST_Windows:
                        return rpWindowMaterials.DataSource.ValueStrings;
                }
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(" GetMaterial(RelatedElementsList rel, RuleParameter rpDoorMaterials, RuleParameter rpWindowMaterials, string materialName)  ", ex); 
            }

            return null;
        }


        #region Implementation of IMulticonfigurationController

        public string GetLibraryLocation()
        {
            throw new NotSupportedException("GetLibraryLocation not implemented");
        }

        public string GetSerializationName()
        {
            throw new NotSupportedException("GetSerializationName not implemented");
        }

        public IDefaultConfigurationControler DefaultConfiguration
        {
            get
            {
                throw new NotSupportedException();
            }
            set
            {
                throw new NotSupportedException();
            }
        }
        #endregion

        /// <summary>
        /// Each name keys both a rule parameter in the saved set and a table in dataTables. Both
        /// lookups use the same value, so they must stay in step.
        /// </summary>
        public static string DoorsMaterial_RuleParameterName = "DoorsMaterial";

        public static string FloorsMaterial_RuleParameterName = "FloorsMaterial";
        public static string IncludedDoors_RuleParameterName = "IncludedDoors";
        public static string IncludedWindows_RuleParameterName = "IncludedWindows";
        public static string RoomsNameExcluded_RuleParameterName = "RoomsNameExcluded";
        public static string RoomParameter_RuleParameterName = "RoomParameter";
        public static string RoomParameter4FloorAltitudeTop_RuleParameterName = "RoomParameter4FloorAltitude";
        public static string RoomParameter4FloorAltitudeRough_RuleParameterName = "RoomParameter4FloorAltitudeRough";
        
        public static string WidthHeightDoors_RuleParameterName = "WidthHeightDoors";
        public static string WidthHeightWindows_RuleParameterName = "WidthHeightWindows";

        public static string WindowsMaterial_RuleParameterName = "WindowsMaterial";
    }

}
