/*
 * Adds Revit model-editing commands to the bid data grid control. The commands change family
 * types, replace nested types, write orientation values, draw area boundaries, build or update a
 * schedule, and create project or shared parameters. Each command reads its elements from the rows
 * selected in dataGridView and changes the document between StartTransaction and EndTransaction.
 * On a kept change it ends the transaction with false first and only then refreshes the grid, tree
 * or cached parameter lists. Most commands set the shared ExecuteUpdater flag to false while they
 * run and back to true afterwards. The _Click handlers hand their _Task method to TaskExecutor
 * under ModelessDomainName.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using ZenneNia.Extentions.BID;
using ZenneNia.Extentions.BIDGUI.BidDataFormInfoPersistance;
using ZenneNia.Extentions.BIDGUI.BidDataTableBuilder;
using ZenneNia.Extentions.BIDGUI.Utils;
using ZenneNia.Extentions.Common;
using ZenneNia.Extentions.Common.Normatives;
using Autodesk.Revit.UI;
using ZenneNia.Extentions.Migrate2013.Schedules;
using ZenneNia.Extentions.Utilities;
using TelveTor.ElementExtentions.StorageClasses;
using Tallenex.Mui;
using ZenneNia.Extentions.Common.Forms;
using TelveTor.ElementExtentions;
using TelveTor.ElementUtils;
using TelveTor.DebugUtilities;
using TelveTor.ElementUtils.StorageClasses;
using ZenneNia.Extentions.Forms;
using ZenneNia.Extentions.Common.Controls;
using ZenneNia.Extentions.Common.Controls.DataReader;
using ZenneNia.Extentions.Common.Controls.SortMark;
using ZenneNia.Extentions.Common.Controls.Modify2;
using TaskExecutor = ZenneNia.Extentions.Common.Controls.Modify2.Controllers.ModifyModlessFormControls.TaskExecutor;

namespace ZenneNia.Extentions.BIDGUI.UserControls
{
    public partial class UcBidData : UserControl
    {
        ///////// REPLACE FAMILY TYPE /////// //StartAddReplaceFamilyTypeContext
        public void menuItemChangeType_ClickTask(Object sender, EventArgs e)
        {
            ExecuteUpdater = false;
            try
            {
                List<Element> selectedElements = ZenneNia.Extentions.BIDGUI.Utils.BidDataUtils.GetSelectedElements(dataGridView);
                if (selectedElements != null && selectedElements.Count > 0)
                {
                    Family family = null;
                    // The check fills family through the ref argument; the type list is built only
                    // when the selection allows a type change and a family was returned.
                    if (ElementInfoUtils.CheckIfChangeTypeIsAvailable(selectedElements, ref family) && family != null)
                    {
                        DataTable table = new DataTable();
                        table.Columns.Add("FamilySymbolName", typeof(string));
                        table.Columns.Add("FamilySymbolId", typeof(ElementId));

                        // Builds one row per type of the family: the display name and the
                        // ElementId that is read back from the chosen row later.
                        foreach (FamilySymbol symb in family.Symbols)
                            table.Rows.Add(symb.Name, symb.Id);

                        if (table.Rows != null && table.Rows.Count > 0)
                        {
                            // Sorts the view by name so the dialog lists the types alphabetically;
                            // the same view, not the raw table, is passed to the form.
                            table.DefaultView.Sort = "FamilySymbolName";
                            // The bool, width and caption arrays line up with the two columns: the
                            // name column is shown 300 wide under "Family Type", and the id column
                            // gets an empty caption.
                            FormShowData fDataGrid = new FormShowData(table.DefaultView, "Change Family Type",
                                DataGridViewSelectionMode.FullRowSelect, new bool[] { true, false }, new int[] { 300 },
                                new string[] { "Family Type", "" }, 0);
                            // Double-click and a single-row selection let the user pick exactly
                            // one type; the loop below still takes only the first selected row.
                            fDataGrid.EnableDoubleClick();
                            fDataGrid.dataGrid.MultiSelect = false;

                            if (fDataGrid.ShowDialog() == System.Windows.Forms.DialogResult.OK)
                            {
                                DataGridViewSelectedRowCollection rows = fDataGrid.dataGrid.SelectedRows;
                                if (rows != null && rows.Count > 0)
                                {
                                    ElementId selectedFamilySymbolId = null;
                                    foreach (System.Windows.Forms.DataGridViewRow row in rows)
                                    {
                                        selectedFamilySymbolId = (Autodesk.Revit.DB.ElementId)row.Cells["FamilySymbolId"].Value;
                                        break;
                                    }
                                    bool propertyUpdated = false;
                                    // With no valid id nothing is changed, propertyUpdated stays
                                    // false, and the finally block closes the transaction.
                                    if (selectedFamilySymbolId != null && selectedFamilySymbolId != ElementId.InvalidElementId)
                                    {
                                        StartTransaction(sender.ToString());

                                        foreach (Element element in selectedElements)
                                        {
                                            FamilyInstance instance = element as FamilyInstance;
                                            // Only family instances whose current type differs
                                            // from the chosen one are changed, so picking the type
                                            // the elements already have counts as no update.
                                            if (instance != null && instance.Symbol.Id != selectedFamilySymbolId)
                                            {
                                                element.ChangeTypeId(selectedFamilySymbolId);
                                                propertyUpdated = true;
                                            }
                                        }
                                    }
                                    // Ends the transaction and refreshes only the selected
                                    // elements when at least one element really changed type.
                                    if (propertyUpdated)
                                    {
                                        EndTransaction(false, false);
                                        RefreshDataLightByUpdatingInfoAndSavedParameters(selectedElements);
                                        ProgressUtilities.Hide(true);
                                    }
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception exc)
            {
                // Errors are only written to the debug output; the user gets no message, and the
                // finally block still runs.
                DebugUtils.WriteLine(" ReplaceFamilyType()  ", exc);
            }
            finally
            {
                // Runs on every path, including after a successful EndTransaction(false, false)
                // above, and closes with the first argument true.
                EndTransaction(true, false);
            }
            ProgressUtilities.Hide(true);
            ExecuteUpdater = true;
        }
        ///////// END REPLACE FAMILY TYPE ///////
        ///////// REPLACE NESTED TYPE /////// StartAddReplaceNestedTypeContext
        public void menuItemReplaceNestedType_Click(Object sender, EventArgs e)
        {
            // Runs the task through the executor under ModelessDomainName instead of calling it
            // directly from the UI event.
            TaskExecutor.ExecuteTaskModalOrModless(() =>
            {
                this.menuItemReplaceNestedType_Click_Task(sender, e);
            }, ModelessDomainName);
        }
        public void menuItemReplaceNestedType_Click_Task(Object sender, EventArgs e)
        {
            ExecuteUpdater = false;
            // Names the transaction after the localized menu text when the sender's text contains
            // "datagrid" in any letter case. For other senders, such as a menu item, the sender's
            // own text is used.
            StartTransaction(sender.ToString().ToLower().Contains("datagrid") ? Localization.GetString("menuItemReplaceNestedType") : sender.ToString());

            // The command reads its selection from the grid itself and reports through its return
            // value whether anything was replaced.
            if (ZenneNia.Extentions.Common.Controls.Modify2MenuCommands.ReplaceNestedTypeCommand.ReplaceNestedType(DocumentHolder.UiApp, dataGridView))
            {
                EndTransaction(false, false);
                // A replacement can change any row, so the whole data set and the saved parameters
                // are reloaded rather than only the selected rows.
                RefreshAllDataByUpdatingInfoAndSavedParameters();
            }
            else
            {
                EndTransaction(true, false);
            }

            ExecuteUpdater = true;
        }
        ///////// END REPLACE NESTED TYPE ///////
        ///////// CALCULATE HOST COORDINATE FOR POINT BASED ELEMENT ///////START_menuItemCalculateOrientationConf
        public void menuItemCalculateOrientationConf_Click(Object sender, EventArgs e)
        {
            TaskExecutor.ExecuteTaskModalOrModless(() =>
            {
                this.menuItemCalculateOrientationConf_ClickTask(sender, e);
            }, ModelessDomainName);
        }
        /// <summary>
        /// Writes a computed orientation value into a text parameter. This runs for the selected
        /// elements, or for every element of their category when only one row is selected.
        /// </summary>
        public void menuItemCalculateOrientationConf_ClickTask(Object sender, EventArgs e)
        {
            ExecuteUpdater = false;
            string selectedParameterCaption = null;
            List<Element> selectedElements = null;
            DataGridView dataGrid = dataGridView;
            bool isInstance = false;
            Category category = null;

            // Fills isInstance, category, the target parameter caption and the element list from
            // the grid, limited to string-stored parameters. The command goes on only when this
            // returns true.
            if (ZenneNia.Extentions.Common.Controls.Modify2MenuCommands.CopyHostElementMarkCommand.CopyHostElementMarkGetDataFromDataGridREFACTORED(out isInstance, ref category,
                ref selectedParameterCaption, ref selectedElements, ref dataGrid, DocumentHolder.CurrentProjectDocument, StorageType.String))
            {
                try
                {
                    // The transaction opens before the parameter and configuration dialogs, so
                    // cancelling any of them leaves only the finally block to close it.
                    StartTransaction(sender.ToString());
                    if (isInstance)
                    {
                        // For instance parameters the caption from the grid is replaced by the
                        // text parameter the user picks for the category; an empty pick ends the
                        // command at the next check.
                        selectedParameterCaption = InstaceTextParametersGetter.GetParameter(DocumentHolder.CurrentProjectDocument, category, "", ParameterType.Text, "", 0, 0, false, false);
                    }
                    if (!string.IsNullOrWhiteSpace(selectedParameterCaption))
                    {
                        // One selected row widens the run to every element of that category held
                        // in BidDataHolder. For example, one selected door means every door in the
                        // loaded data is processed.
                        if (selectedElements.Count == 1)
                        {
                            selectedElements = this.BidDataHolder.GetAllElementsAsElementsForCategory(category.Id.IntegerValue);
                        }
                        if (selectedElements != null && selectedElements.Count > 0)
                        {
                            // Loads the saved configuration and binds it as the form's
                            // DataContext, so the settings edited in the dialog are the ones
                            // passed to the calculation.
                            ZenneNia.Extentions.Common.Controls.Modify2MenuCommands.OrientationForm.CalculateOrientationConfig calculateOrientationConfig =
                                ZenneNia.Extentions.Common.Controls.Modify2MenuCommands.OrientationForm.CalculateOrientationConfig.GetConfiguration();
                            
                                ZenneNia.Extentions.Common.Controls.Modify2MenuCommands.CalculateOrientationForm frm =
                                    new ZenneNia.Extentions.Common.Controls.Modify2MenuCommands.CalculateOrientationForm();
                            frm.Title = Localization.GetString("menuItemCalculateOrientationConf");
                            frm.DataContext = calculateOrientationConfig;
                            // ShowDialog returns a nullable bool here; .Value is read directly and
                            // compared with true.
                            if (frm.ShowDialog().Value == true)
                            {
                                List<Element> calculatedElements = new List<Element>();
                                // Keeps only the elements for which the orientation service
                                // reports success, so that the refresh below covers just those
                                // elements.
                                foreach (Element elm in selectedElements)
                                {
                                    if (ZenneNia.Extentions.Common.Controls.Modify2MenuCommands.OrientationServices.CalculateElementOrientation(elm, calculateOrientationConfig, selectedParameterCaption))
                                    {
                                        calculatedElements.Add(elm);
                                    }
                                }
                                if (calculatedElements != null && calculatedElements.Count > 0)
                                {
                                    EndTransaction(false, false);
                                    // Ends the transaction before the parameter lists are changed.
                                    // The returned flag tells RefreshDataLIGHT whether the value
                                    // must also be saved for all elements.
                                    var saveToAllElementsFlag = AddToSelectedAndAllParametersIfNotExist(selectedParameterCaption, calculatedElements);
                                    RefreshDataLIGHT(calculatedElements, new List<string>() { selectedParameterCaption }, saveToAllElementsFlag);
                                }
                            }
                        }
                    }
                }
                catch { }
                finally
                {
                    EndTransaction(true, false);
                }
            }
            ExecuteUpdater = true;
        }
        ///////// END CALCULATE HOST COORDINATE FOR POINT BASED ELEMENT ///////END_menuItemCalculateOrientationConf
        ///////// DRAW AREA BOUNDARIES /////// START_menuItemDrawAreaBoundaries
        public void menuItemDrawAreaBoundaries_Click(Object sender, EventArgs e)
        {
            TaskExecutor.ExecuteTaskModalOrModless(() =>
            {
                this.menuItemDrawAreaBoundaries_Click_Task(sender, e);
            }, ModelessDomainName);
        }
        public void menuItemDrawAreaBoundaries_Click_Task(Object sender, EventArgs e)
        {
            ExecuteUpdater = false;
            try
            {
                // The area manager is created from the current document before the selection is
                // checked, so it exists even when no rows are selected.
                AreaManager areaManager = new AreaManager(this.DocumentHolder.CurrentProjectDocument);
                List<Element> selectedElements = ZenneNia.Extentions.BIDGUI.Utils.BidDataUtils.GetSelectedElements(this.dataGridView);
                if (selectedElements != null && selectedElements.Count > 0)
                {
                    StartTransaction(sender.ToString());
                    Autodesk.Revit.UI.Result res = areaManager.DrawAreaBoundaryCurves(selectedElements);
                    if (res == Autodesk.Revit.UI.Result.Succeeded)
                    {
                        EndTransaction(false, false);
                        // After drawing boundaries, the tree is rebuilt by dropping elements that
                        // no longer exist in the main table instead of reloading all data.
                        RefreshTreeByEliminatingDestryedElementsInMainTable();
                    }
                }
            }
            catch
            {
            }
            finally
            {
                EndTransaction(true, false);
            }
            ExecuteUpdater = true;
        }
        ///////// END DRAW AREA BOUNDARIES /////// END_menuItemDrawAreaBoundaries
        ///////// DISPLAY (CREATE OR UPDATE) SCHEDULE /////// START_menuItemDisplayOrUpdateSchedule
        public void menuItemCreateSchedule_Click(Object sender, EventArgs e)
        {
            TaskExecutor.ExecuteTaskModalOrModless(() =>
            {
                this.menuItemCreateSchedule_ClickTask(sender, e);
            }, ModelessDomainName);
        }
        /// <summary>
        /// Creates a schedule for the active saved configuration, or updates the schedule already
        /// linked to it. The schedule is filtered by the grouping chosen in the tree and by the
        /// selected elements.
        /// </summary>
        public void menuItemCreateSchedule_ClickTask(Object sender, EventArgs e)
        {
            ExecuteUpdater = false;
            List<Element> selectedElements = ZenneNia.Extentions.BIDGUI.Utils.BidDataUtils.GetSelectedElements(dataGridView);
            if (selectedElements != null && selectedElements.Count > 0)
            {
                // Resolves one schedule category from the loaded categories; without a valid id
                // the command does nothing.
                ElementId categoryId = ScheduleUtils.GetCategoryIdForSchedule(BidDataHolder.Categories); 
                if (categoryId != null && categoryId != ElementId.InvalidElementId)
                {
                    // When no parameters are selected in memory, the saved selection is loaded
                    // first, because the grouping field ids and GetElementsAndPars both read it.
                    if (BidDataHolder.SelectedParameters.Count == 0)
                        BidDataHolder.SelectedParameters = FormContentController.LoadSelectedParameters();
                    List<ElementId> groupParametersIds = ParameterInfo.GetFieldsParametrIds(this._groupFields,
                        BidDataBidGroupingConstants.GetBidGroupingParameterInfos(true),
                        this.BidDataHolder.SelectedParameters,
                        this.BidDataHolder.AllParameters);
                    // The tags along the selected tree node become row-filter key/value pairs, one
                    // per grouping level, which are then matched to element parameters.
                    TreeNode selectedNode = treeView.SelectedNode;
                    List<BidBrowserTreeViewTag> tags = new List<BidBrowserTreeViewTag>();
                    FilterAndSortControl.SetRowFilter(selectedNode, ref tags);

                    List<KeyValue> kvps = ZenneNia.Extentions.Utilities.DataSetUtilities.GetKeyValueList4RowFilter(tags);
                    List<ElementAndParameter> elAndPar = new List<ElementAndParameter>();
                    GetElementsAndPars(selectedElements, kvps, elAndPar);
                    string _activeConfigurationUID = "";
                    // A failure to read the active configuration leaves the UID empty; an empty
                    // UID later makes a new schedule get a new GUID.
                    try { if (FormMultiConfigurationController != null) _activeConfigurationUID = FormMultiConfigurationController.GetActiveConfigurationUID(); }
                    catch { }

                    string _activeConfigurationName = "";
                    try { if (FormMultiConfigurationController != null) _activeConfigurationName = FormMultiConfigurationController.GetActiveConfigurationName(); }
                    catch { }

                    // A schedule is tied to a named saved configuration, so without one the user
                    // is warned and the method returns early. ExecuteUpdater is restored first
                    // because the final reset is skipped.
                    if (string.IsNullOrWhiteSpace(_activeConfigurationName))
                    {
                        MessageBoxUtilities.ShowMessage1(Localization.GetString("messageNoScheduleSavedConf"), MessageBoxIcon.Warning, true, false);
                        ExecuteUpdater = true;
                        return;
                    }

                    ViewSchedule schedule = null;
                    if (!string.IsNullOrWhiteSpace(_activeConfigurationName))
                    {
                        // Finds a schedule whose stored extended data carries this configuration
                        // UID; null means none is linked yet and a new one is created.
                        schedule = ScheduleInfoDataPersistance.GetScheduleByExtendedDataScheduleInfo(this.DocumentHolder.CurrentProjectDocument, _activeConfigurationUID);
                    }
                    ScheduleManager scheduleManager = new ScheduleManager();
                    try
                    {
                        if (schedule == null)
                        {
                            // The creation call receives the configuration name and the modeless
                            // flag, and is not wrapped in a StartTransaction call from this
                            // method.
                            ViewSchedule vs = scheduleManager.CreateShedule(this.DocumentHolder.CurrentProjectDocument, categoryId, groupParametersIds, elAndPar, 
                                _activeConfigurationName, this.IsModeless, null);

                            if (!string.IsNullOrWhiteSpace(_activeConfigurationName))
                            {
                                // A configuration without a UID gets a new GUID here. The GUID is
                                // stored on the configuration and on the schedule, so the next run
                                // finds and updates this schedule instead of creating another.
                                if (string.IsNullOrWhiteSpace(_activeConfigurationUID))
                                    _activeConfigurationUID = Guid.NewGuid().ToString();
                                if (vs != null && !string.IsNullOrWhiteSpace(_activeConfigurationUID))
                                {
                                    StartTransaction(Localization.GetString("menuItemCreateUpdateSchedule"));
                                    FormMultiConfigurationController.SetConfigurationUID(_activeConfigurationUID);
                                    ScheduleInfo scheduleInfo = new ScheduleInfo(_activeConfigurationUID);
                                    // Writes the UID onto the new schedule inside its own
                                    // transaction, then regenerates and refreshes the active view
                                    // before ending it.
                                    scheduleInfo.PersistOn(vs);
                                    DocumentRefreshUtils.RegenerateWithRefreshActiveView(this.DocumentHolder.CurrentProjectDocument);
                                    EndTransaction(false, false);
                                }
                            }
                        }
                        else
                        {
                            StartTransaction(Localization.GetString("menuItemCreateUpdateSchedule"));
                            // An existing linked schedule is updated in place with the current
                            // grouping parameters and filter pairs.
                            scheduleManager.UpdateSchedule(this.DocumentHolder.CurrentProjectDocument, categoryId, groupParametersIds, elAndPar, schedule, null);
                            DocumentRefreshUtils.RegenerateWithRefreshActiveView(this.DocumentHolder.CurrentProjectDocument);
                            EndTransaction(false, false);
                        }
                    }
                    catch
                    {
                    }
                    finally
                    {
                        EndTransaction(true, false);
                    }
                }
            }
            ExecuteUpdater = true;
        }

        /// <summary>
        /// Turns each filter key into at most one ElementAndParameter entry, in the order of kvps.
        /// Only built-in parameters can match, and keys that match nothing add no entry.
        /// </summary>
        private void GetElementsAndPars(List<Element> selectedElements, List<KeyValue> kvps, List<ElementAndParameter> elAndPar)
        {
            foreach (KeyValue kvp in kvps)
            {
                bool parameterFound = false;
                // Grouping parameters are tried first, matched by the name GetParameterInfoName
                // gives each info.
                foreach (ParameterInfo info in BidDataBidGroupingConstants.GetBidGroupingParameterInfos(true))
                {
                    if (kvp.Key == ParameterInfo.GetParameterInfoName(info))
                    {
                        // Elements are tried in order until one carries the parameter. The entry
                        // always uses the first selected element, not the one that matched,
                        // together with the parameter id.
                        foreach (Element el in selectedElements)
                        {
                            if (el != null && info.IsBuiltinParameter)
                            {
                                Parameter par = ParameterUtils.GetParameter(el, (Autodesk.Revit.DB.BuiltInParameter)info.ParameterId);
                                if (par == null)
                                {
                                    // Falls back to the element's type, so a type-only built-in
                                    // parameter still counts as found.
                                    par = ParameterUtils.GetParameter(ElementInfoUtils.GetObjectTypeAsElement(el), (Autodesk.Revit.DB.BuiltInParameter)info.ParameterId);
                                }
                                if (par != null)
                                {
                                    parameterFound = true;
                                    elAndPar.Add(new ElementAndParameter(selectedElements.First(), new ElementId(info.ParameterId), false));
                                    break;
                                }
                            }
                        }
                        if (parameterFound)
                            break;
                    }
                }
                // Only keys that are not grouping parameters fall back to the user's selected
                // parameters.
                if (!parameterFound)
                {
                    foreach (ParameterInfo info in BidDataHolder.SelectedParameters)
                    {
                        if (ParameterInfo.GetParameterInfoName(info) == kvp.Key)
                        {
                            foreach (Element el in selectedElements)
                            {
                                if (el != null && info.IsBuiltinParameter)
                                {
                                    // Here one call checks the instance and then the type, instead
                                    // of the two-step lookup used for grouping parameters.
                                    Parameter par = ParameterUtils.GetParameter_InstanceOrType(el, (Autodesk.Revit.DB.BuiltInParameter)info.ParameterId);
                                    if (par != null)
                                    {
                                        parameterFound = true;
                                        elAndPar.Add(new ElementAndParameter(selectedElements.First(), new ElementId(info.ParameterId), false));
                                        break;
                                    }
                                }
                            }
                            // Stops at the first selected parameter whose name matches, whether or
                            // not any element carried it.
                            break;
                        }
                    }
                }
            }
        }
        ///////// END DISPLAY (CREATE OR UPDATE) SCHEDULE ///////// END_menuItemDisplayOrUpdateSchedule
        ///////// CREATE GENERAL PARAMETERS /////// START_menuItemShowGeneralParameterCreationForm
        public void menuItemShowGeneralParameterCreationForm_Click(Object sender, EventArgs e)
        {
            // This handler runs directly, not through the TaskExecutor, and does not change
            // ExecuteUpdater.
            List<Element> selectedElements = ZenneNia.Extentions.BIDGUI.Utils.BidDataUtils.GetSelectedElements(dataGridView);
            if (selectedElements != null && selectedElements.Count > 0)
            {
                // Collects distinct category ids from selected elements with a valid category;
                // elements without one are skipped.
                HashSet<int> categoryIds = new HashSet<int>();
                foreach (Element el in selectedElements)
                {
                    if (el != null && el.Category != null && el.Category.Id != null && el.Category.Id != ElementId.InvalidElementId && !categoryIds.Contains(el.Category.Id.IntegerValue))
                        categoryIds.Add(el.Category.Id.IntegerValue);
                }
                // Parameters are created for a single category, so a mixed selection is refused
                // before any transaction starts.
                if (categoryIds.Count > 1)
                {
                    MessageBox.Show(Localization.GetString("messagePleaseSelectOnlyOneCartegory"), Localization.GetString("messageBoxCaptionMessage"),
                        MessageBoxButtons.OK, MessageBoxIcon.Information);
                    return;
                }

                // With a library location set, the normative library drives the creation inside a
                // transaction and a sub-transaction. Without one, the general parameter creator
                // form is shown and handles the document itself.
                if (!string.IsNullOrWhiteSpace(LibraryLocation))
                {
                    StartTransaction(sender.ToString());
                    StartSubTransaction();
                    try
                    {
                        NormativeData normativeData = new NormativeData(DocumentHolder.UiApp, LibraryLocation, null);
                        // Takes the one category collected above. If no selected element had a
                        // valid category, the set is empty, ElementAt throws, and the catch closes
                        // both transactions with true.
                        normativeData.CategoryId = categoryIds.ElementAt(0);
                        normativeData.Elements = selectedElements;
                        string action2Localize = Localization.GetString("menuItemShowGeneralParameterCreationForm");
                        // The GlobalConstantsBid.Prefix_PV_M prefix and the localized action name
                        // are passed to the library manager, which returns a Revit Result.
                        Autodesk.Revit.UI.Result res = normativeData.ManageData(GlobalConstantsBid.Prefix_PV_M, action2Localize);
                        if (res == Autodesk.Revit.UI.Result.Succeeded)
                        {
                            // Regenerates before the full refresh and again after it, so the
                            // refresh reads the new parameters and the document is regenerated
                            // once more before the sub-transaction and then the outer transaction
                            // end.
                            DocumentRefreshUtils.RegenerateDocument(DocumentHolder.CurrentProjectDocument);
                            RefreshAllDataByUpdatingInfoAndSavedParameters();
                            DocumentRefreshUtils.RegenerateDocument(DocumentHolder.CurrentProjectDocument);
                            EndSubTransaction(false, false);
                            EndTransaction(false, false);
                        }
                        else
                        {
                            // Every failure path closes the inner sub-transaction before the outer
                            // transaction, in the same order as the success path.
                            EndSubTransaction(true, false);
                            EndTransaction(true, false);
                        }
                    }
                    catch
                    {
                        EndSubTransaction(true, false);
                        EndTransaction(true, false);
                    }
                }
                else
                {
                    GeneralParameterCreatorForm generalParameterCreatorForm = new GeneralParameterCreatorForm(DocumentHolder.UiApp, Localization.GetString("commandCreateParametes"), selectedElements, true);
                    if (generalParameterCreatorForm.ShowDialog() == System.Windows.Forms.DialogResult.OK)
                    {
                        // The form handles the creation itself, so this path only reloads all data
                        // when the form reports OK.
                        RefreshAllDataByUpdatingInfoAndSavedParameters();
                    }
                }
            }
            else
            {
                // Shown when no row is selected; nothing else happens.
                MessageBox.Show(Localization.GetString("messagePleaseSelectOneDataRow"), Localization.GetString("messageBoxCaptionMessage"),
                        MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
        }
        ///////// END CREATE GENERAL PARAMETERS /////// END_menuItemShowGeneralParameterCreationForm
        ///////// CREAT SHARED PARAMETERS /////// START_menuItemCreateSharedParameters
        public void menuItemCreateSharedParameters_Click(Object sender, EventArgs e)
        {
            TaskExecutor.ExecuteTaskModalOrModless(() =>
            {
                this.menuItemCreateSharedParameters_Click_Task(sender, e);
            }, ModelessDomainName);
        }
        public void menuItemCreateSharedParameters_Click_Task(Object sender, EventArgs e)
        {
            ExecuteUpdater = false;
            List<Element> elements = ZenneNia.Extentions.BIDGUI.Utils.BidDataUtils.GetSelectedElements(dataGridView);
            if (elements != null && elements.Count > 0)
            {
                // Only categories of the selected elements that accept bound parameters are
                // offered. If none remain, no form opens.
                List<Category> categories = CategoryUtils.ExtractAvailableCategoriesFromElements(elements);
                // filter categories which do not support bound parameters
                categories = CategoryUtils.FilterOutCategoriesWHichDoNotAllowBounding(categories);

                if (categories != null && categories.Count > 0)
                {
                    try
                    {
                        // The form gets the parameter types grouped by unit group and the shared
                        // parameters that already exist, so the user can choose a type or reuse a
                        // parameter.
                        var unitTypes =
                            UnitTypeEnumerator.GetGroupedParameterTypesByUnitGroup(this.DocumentHolder.CurrentProjectDocument);
                        var existingParameters = SharedParameterInfo.GetExistingSharedParameters(this.DocumentHolder.CurrentProjectDocument, false);
                        FormAddSharedParameter frm = new FormAddSharedParameter(this.DocumentHolder.CurrentProjectDocument, existingParameters, unitTypes);
                        if (frm.ShowDialog() == DialogResult.OK && frm.ParameterForCreation != null)
                        {
                            {
                                StartTransaction(sender.ToString());
                                string spFile = ZenneNia.Extentions.Utilities.SharedParameters.tools4RevitSharedFile;
                                string spFileGroup = ConfigAppDomain.GetComponentDisplayName();
                                bool useGeneral = true;
                                bool useCustom = false;
                                try
                                {
                                    if (frm.Settings != null && !frm.Settings.UseGeneral && !string.IsNullOrWhiteSpace(frm.Settings.File) && !string.IsNullOrWhiteSpace(frm.Settings.Group)
                                        && System.IO.File.Exists(frm.Settings.File))
                                    {
                                        spFile = frm.Settings.File;
                                        spFileGroup = frm.Settings.Group;
                                        useGeneral = false;
                                        useCustom = true;
                                    }
                                }
                                catch
                                {
                                }

                                Dictionary<string, ZenneNia.Extentions.Utilities.SharedParameters.Definition> profileParNames = new Dictionary<string, ZenneNia.Extentions.Utilities.SharedParameters.Definition>();
                                CategorySet categorySet = new CategorySet();
                                foreach (Category cat in categories)
                                {
                                    categorySet.Insert(cat);
                                }
                                // Builds a single definition keyed by name and bound to all
                                // allowed categories. The last argument is true when the parameter
                                // is not an instance parameter, which makes it a type parameter.
                                profileParNames[frm.ParameterForCreation.Name] = new ZenneNia.Extentions.Utilities.SharedParameters.Definition(frm.ParameterForCreation.Name,
                                    frm.ParameterForCreation.ParameterType, categorySet, frm.ParameterForCreation.ParameterGroup, true, !frm.ParameterForCreation.Instance);
                                // The creation call reports its results through the static
                                // CreatedParameters and ExistingParameters strings read below.
                                ZenneNia.Extentions.Utilities.SharedParameters.CreateSharedParametersNew(this.DocumentHolder.CurrentProjectDocument, spFile, spFileGroup, profileParNames, false, useGeneral, useCustom, true, false, false);

                                // Sets the storage type of the new parameter info from the
                                // elements loaded in the holder, so the grid can show its values.
                                frm.ParameterForCreation.StorageType = ParameterInfo.GetStorageType(this.BidDataHolder.AllElements, frm.ParameterForCreation);

                                string createdParameters = ZenneNia.Extentions.Utilities.SharedParameters.CreatedParameters;
                                string existingParameters1 = ZenneNia.Extentions.Utilities.SharedParameters.ExistingParameters;
                                // The result is shown when at least one name was created or found
                                // already present. If both lists are empty, the transaction is
                                // closed only by the finally block, with the first argument true.
                                if (!string.IsNullOrWhiteSpace(createdParameters) || !string.IsNullOrWhiteSpace(existingParameters1))
                                {
                                    string messageStr = string.Empty;
                                    // An empty list is replaced by " - " and a newline, so each
                                    // part of the message still shows a placeholder. For example,
                                    // creating a new "Width" shows " - " under existing and
                                    // "Width" under created.
                                    if (string.IsNullOrEmpty(existingParameters1)) existingParameters1 += " - \n";
                                    messageStr += string.Format(Localization.GetString("messageSharedParametersExist"), existingParameters1);
                                    messageStr += "\n";
                                    if (string.IsNullOrEmpty(createdParameters)) createdParameters += " - \n";
                                    messageStr += string.Format(Localization.GetString("messageSharedParametersCreatedNew"), createdParameters);
                                    if (!string.IsNullOrEmpty(messageStr))
                                        MessageBox.Show(messageStr, ConfigAppDomain.GetComponentDisplayName(),
                                            MessageBoxButtons.OK,
                                            MessageBoxIcon.Information);

                                    EndTransaction(false, false);
                                    // Adds the new parameter to the selected and all-parameter
                                    // lists after the transaction ends. The returned flag controls
                                    // whether its values are saved for all elements.
                                    var saveToAllElementsFlag = AddToSelectedAndAllParametersIfNotExist(frm.ParameterForCreation);

                                    // Refreshes every loaded element, not just the selected ones,
                                    // because a bound parameter appears on all elements of the
                                    // chosen categories.
                                    RefreshDataLIGHT(this.BidDataHolder.AllElementsAsElements, new List<string>() { frm.ParameterForCreation.Name }, saveToAllElementsFlag);
                                }
                            }
                        }
                    }
                    catch
                    {
                    }
                    finally
                    {
                        EndTransaction(true, false);
                    }
                }
            }
            ExecuteUpdater = true;
        }
        ///////// END CREAT SHARED PARAMETERS /////// END_menuItemCreateSharedParameters
    }
}
