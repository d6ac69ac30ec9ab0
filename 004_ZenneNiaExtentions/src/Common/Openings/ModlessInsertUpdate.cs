/*
 * Opens the openings inspection browser form and keeps it in step with the model.
 * ModifyElementsModless builds and wires the form, then either shows it modally or subscribes to
 * Revit's Idling, DialogBoxShowing and document events so the form is shown on a later Idling
 * tick. The Idling handler shows the form once, and when it later finds the form hidden again it
 * removes those subscriptions and unregisters the updater. While a form exists, each Idling tick
 * also runs at most one action from a static queue. InspectStructuralOpeningsChanges and
 * RefreshChanges re-run the linked-file recheck through sofm and reapply the show-host checkbox to
 * the display controller.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using TelveTor.ElementUtils;
using TelveTor.ElementExtentions;
using ZenneNia.Extentions.Common.Controls;
using System.Data;
using ZenneNia.Extentions.Common.Controls.Modify2.Controllers.ModifyModlessFormControls;
using ZenneNia.Extentions.Common.Controls.Modify3.Interfaces;
using System.Windows.Forms;
using Tallenex.Mui;
using TelveTor.DebugUtilities;
using TelveTor.Utilities;
using System.Collections.Concurrent;

namespace ZenneNia.Extentions.Common.Openings
{
   //MODLESS
    public class ModlessInsertUpdate
    {
        #region Partial Methods
        /// <summary>
        /// Adds work for the Idling handler under a lock on the shared static queue; it runs only
        /// on a tick where some instance still holds a form.
        /// </summary>
        public static void EnqueueTask(Action task)
        {
            lock (_tasks) { _tasks.Enqueue(task); }
        }
        /// <summary>
        /// Runs on each Revit Idling tick and does nothing while modifyFormModless is null. A
        /// hidden form with CanShowForm true is shown. A hidden form with CanShowForm false has
        /// been shown and closed, or was never allowed to show, and this triggers teardown.
        /// </summary>
        private void revitApp_Idling(object sender, Autodesk.Revit.UI.Events.IdlingEventArgs e)
        {
            if (modifyFormModless != null)
            {
                if (!modifyFormModless.Visible)
                {
                    if (CanShowForm)
                    {
                        
                        // Cleared before showing, so the next time the form is seen hidden it is
                        // treated as closed rather than shown again.
                        CanShowForm = false;
                        // The selection filled by InspectStructuralOpeningsChanges is handed to
                        // the browser, and the tree-select handler is hooked, only when at least
                        // one element was selected.
                        if (selectedElements.Count > 0)
                        {
                            BidBrowserModify2 cah = modifyFormModless.elementBrowser.bidBrowser;
                            cah.TreeAfterSelect += modifyFormModless.elementBrowser.bidBrowser_TreeAfterSelect;
                            modifyFormModless.elementBrowser.selectedElements = selectedElements;
                        }
                        try
                        {
                            // Only before the first Show is _deleteCompleted set to false;
                            // MODIFY2_TEST_Load sets it to true when the form loads.
                            if (firstTimeShowing)
                            {
                                modifyFormModless.elementBrowser._bem._deleteCompleted = false;
                                firstTimeShowing = false;
                            }
                        }
                        catch
                        { }
                        modifyFormModless.Show(new FormWrapper());
                    }
                    else
                    {
                        // Teardown: nulling the form stops later ticks from doing anything. Each
                        // handler removed here matches one added in ModifyElementsModless.
                        modifyFormModless = null;
                        revitApp.Idling -= revitApp_Idling;
                        revitApp.DialogBoxShowing -= ZenneNia.Extentions.Utilities.RevitDialogs.RevitDialogSupressor.Application_DialogBoxShowing_NoGoodViewFound;
                        revitApp.Application.DocumentClosing -= Application_DocumentClosing;
                        revitApp.Application.DocumentClosed -= Application_DocumentClosed;

                        if (_uiApp != null)
                        {
                            try
                            {
                                // Any failure while unregistering the updater is swallowed, so
                                // teardown always completes.
                                OpeningModlessTrigger.UnregisterUpdater(_uiApp.ActiveAddInId);
                            }
                            catch
                            {
                            }
                        }
                    }
                }
                try
                {
                    // Dequeues and runs a single action per tick, even on the tick that tears the
                    // form down. Because the action is dequeued before it runs, one that throws is
                    // dropped and its exception is swallowed.
                    lock (_tasks) { if (_tasks.Count > 0) { var t = _tasks.Dequeue(); t(); } }
                }
                catch { }
            }


        }
        /// <summary>
        /// Shared by every instance; EnqueueTask and the Idling handler both lock on it.
        /// </summary>
        private static Queue<Action> _tasks = new Queue<Action>();
        public static Queue<Action> Tasks
        {
            get { return _tasks; }
            set { _tasks = value; }
        }

        #endregion
        /// <summary>
        /// Chooses the branch in ModifyElementsModless: true subscribes to Idling and returns at
        /// once, false blocks in ShowDialog.
        /// </summary>
        public bool UseModelessDialog = true;
        public UIApplication _uiApp;
        /// <summary>
        /// The live browser form; null means no form, and then the Idling handler skips all work.
        /// </summary>
        public Controls.MODIFY2_TEST modifyFormModless;
        UIApplication revitApp;
        private StructuralOpeningsFormManger sofm;
        /// <summary>
        /// Set from the ShowDialogOPENINGS2MODLESS result and used once by the Idling handler to
        /// decide whether the form is shown at all.
        /// </summary>
        private bool CanShowForm = true;

        /// <summary>
        /// Becomes the form's multi-configuration controller; its show/hide-host checkbox drives
        /// showHostRows on the openings display controller.
        /// </summary>
        ShowOpeningHostControl browseControl = new ShowOpeningHostControl("OPNS01");

        public ModlessInsertUpdate(UIApplication uiApp)
        {
            _uiApp = uiApp;
            sofm = new StructuralOpeningsFormManger(uiApp);
        }

        private bool enableMultipleCategories = true;

        public Result InspectStructuralOpeningsChanges(bool showOpeningHost = false)
        {
            foreach (System.Windows.Forms.Form f in System.Windows.Forms.Application.OpenForms)
            {
                if (f.Name.Equals("ModlessInsertUpdate"))
                {
                    return Result.Succeeded;
                }
            }
            // Fills the selectedElements field, which the Idling handler later passes to the
            // browser.
            sofm.RecheckWithLikedFile(this, out selectedElements, showOpeningHost);
            // The cast fails, and is ignored, when the form is null or its display controller is
            // not ShowDataTableOpenings.
            try
            {
                ((Controls.Modify2.Controllers.ShowDataTableOpenings)(object)modifyFormModless.elementBrowser.bidBrowser._displayDTController).showHostRows = browseControl._checkBoxShowHideHost.Checked;
            }
            catch { }
            return Result.Succeeded;
        }
        bool firstTimeShowing = true;
        /// <summary>
        /// The field read by the Idling handler. ModifyElementsModless has a parameter of the same
        /// name that hides it.
        /// </summary>
        HashSet<ElementInfoCS> selectedElements = new HashSet<ElementInfoCS>();

        /// <summary>
        /// Called after every selected row has been deleted; it rebuilds the data and tree through
        /// RefreshChanges.
        /// </summary>
        protected void bidBrowser_AfterDelete(object sender, EventArgs e)
        {
            this.RefreshChanges(true);
        }

        /// <summary>
        /// Captures the current tree view controller, re-runs the linked-file recheck, reapplies
        /// the show-host state, then assigns the saved controller back before UpdateTree.
        /// UpdateTree then runs with the same controller that was in place before the recheck.
        /// </summary>
        public void RefreshChanges(bool temp)
        {
            ITreeViewController itnv = null;
            try
            {
                // Fails silently when no form exists, which leaves itnv null so no controller is
                // reassigned.
                itnv = modifyFormModless.elementBrowser.bidBrowser.treeViewController;
            }
            catch
            {
            }


            sofm.RecheckWithLikedFileRefresh(this);
            try
            {
                ((Controls.Modify2.Controllers.ShowDataTableOpenings)(object)modifyFormModless.elementBrowser.bidBrowser._displayDTController).showHostRows = browseControl._checkBoxShowHideHost.Checked;
            }
            catch { }
            if (itnv != null)
            {
                modifyFormModless.elementBrowser.bidBrowser.treeViewController = itnv;
            }
            modifyFormModless.elementBrowser.bidBrowser.UpdateTree();
        }

        /// <summary>
        /// Rebuilds the browser after the user picks parameters. Six internal fields are always
        /// loaded, each once, and the same six are added to hiddenColumns. As a result they exist
        /// in the data but are not displayed, while the user's chosen parameters are.
        /// </summary>
        private void AfterSelectParameters(object sender, EventArgs e)
        {
            var additionalFieldsToShow = new List<string>();

            if (!additionalFieldsToShow.Contains(GlobalConstantsBid.ColumnName_IS_VIRTUAL_ROW))
            {
                additionalFieldsToShow.Add(GlobalConstantsBid.ColumnName_IS_VIRTUAL_ROW);
            }
            if (!additionalFieldsToShow.Contains(GlobalConstantsBid.ColumnName_UNIQUE_ID))
            {
                additionalFieldsToShow.Add(GlobalConstantsBid.ColumnName_UNIQUE_ID);
            }
            if (!additionalFieldsToShow.Contains(GlobalConstantsBid.ZALTEZARowVisible_ParameterName))
            {
                additionalFieldsToShow.Add(GlobalConstantsBid.ZALTEZARowVisible_ParameterName);
            }

            if (!additionalFieldsToShow.Contains(GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid))
            {
                additionalFieldsToShow.Add(GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid);
            }
            if (!additionalFieldsToShow.Contains(GlobalConstantsBid.ZALTEZAElementHIDParameters_ParameterName))
            {
                additionalFieldsToShow.Add(GlobalConstantsBid.ZALTEZAElementHIDParameters_ParameterName);
            }

            if (!additionalFieldsToShow.Contains(GlobalConstantsBid.ColumnName_OpeningInfo))
            {
                additionalFieldsToShow.Add(GlobalConstantsBid.ColumnName_OpeningInfo);
            }

            // User-selected parameters are appended after the internal fields.
            if(modifyFormModless.elementBrowser.selectedParameters!=null && modifyFormModless.elementBrowser.selectedParameters.Count > 0)
            {
                additionalFieldsToShow.AddRange(modifyFormModless.elementBrowser.selectedParameters);
            }

            // Created on demand, so the Contains and Add calls below never meet a null set.
            if (modifyFormModless.elementBrowser.hiddenColumns == null)
            {
                modifyFormModless.elementBrowser.hiddenColumns = new HashSet<string>();
            }
            if (!modifyFormModless.elementBrowser.hiddenColumns.Contains(GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid))
            {
                modifyFormModless.elementBrowser.hiddenColumns.Add(GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid);
            }
            if (!modifyFormModless.elementBrowser.hiddenColumns.Contains(GlobalConstantsBid.ZALTEZAElementHIDParameters_ParameterName))
            {
                modifyFormModless.elementBrowser.hiddenColumns.Add(GlobalConstantsBid.ZALTEZAElementHIDParameters_ParameterName);
            }
            if (!modifyFormModless.elementBrowser.hiddenColumns.Contains(GlobalConstantsBid.ColumnName_UNIQUE_ID))
            {
                modifyFormModless.elementBrowser.hiddenColumns.Add(GlobalConstantsBid.ColumnName_UNIQUE_ID);
            }
            if (!modifyFormModless.elementBrowser.hiddenColumns.Contains(GlobalConstantsBid.ColumnName_OpeningInfo))
            {
                modifyFormModless.elementBrowser.hiddenColumns.Add(GlobalConstantsBid.ColumnName_OpeningInfo);
            }
            if (!modifyFormModless.elementBrowser.hiddenColumns.Contains(GlobalConstantsBid.ZALTEZARowVisible_ParameterName))
            {
                modifyFormModless.elementBrowser.hiddenColumns.Add(GlobalConstantsBid.ZALTEZARowVisible_ParameterName);
            }
            if (!modifyFormModless.elementBrowser.hiddenColumns.Contains(GlobalConstantsBid.ColumnName_IS_VIRTUAL_ROW))
            {
                modifyFormModless.elementBrowser.hiddenColumns.Add(GlobalConstantsBid.ColumnName_IS_VIRTUAL_ROW);
            }
  
            // Re-initialises the browser with the existing data table and controller, so the new
            // field list takes effect.
            modifyFormModless.elementBrowser.bidBrowser.Init(_uiApp, modifyFormModless.elementBrowser._dataTable, additionalFieldsToShow,
                 modifyFormModless.elementBrowser.bidBrowser._controler);
        }

        /// <summary>
        /// Creates and configures a new form each call, replacing any earlier reference. It returns
        /// Cancelled only when multiple categories are disabled and several are selected; every
        /// other path returns Succeeded.
        /// </summary>
        public Result ModifyElementsModless(
            List<Tuple<ElementInfoCS, DataRow>> dTuples, List<Document> allDocuments,
            List<ElementInfoCS> elements, HashSet<ElementInfoCS> selectedElements,
            string categorySelectedParametersXmlFile,
            List<DocumentInfo> SelectedLinkedDocumentInformationData, List<OpeningInfo> allOpenings,
            DataTable ElementRelations, DataTable AditionalInfo, Controls.Modify2.Controllers.MultiConfigurationController2 controllerMC = null
            , bool showOpeningHost = false)
        {
            Tallenex.Gui.Forms.Progress.Hide();
            if (!enableMultipleCategories)
            {
                if (SelectionUtils.IsMultipleCategoriesSelected(_uiApp.ActiveUIDocument))
                {
                    return Result.Cancelled;
                }
            }

            modifyFormModless = new Controls.MODIFY2_TEST();

            
            modifyFormModless.Load += MODIFY2_TEST_Load;
            // InspectStructuralOpeningsChanges searches open forms for this name to avoid opening
            // a second browser.
            modifyFormModless.Name = "ModlessInsertUpdate";
            modifyFormModless.Size = new System.Drawing.Size(1090, 450);
            modifyFormModless.elementBrowser.bidBrowser.SelectAllRowsAfterTreeViewSelectionChanged = true;
            modifyFormModless.FormController = new ZenneNia.Extentions.Utilities.Modify2CommonCommandsForInterference();

            // Replaces the controller assigned just above. Its RefreshChanges delegate points back
            // to this instance, so menu commands can trigger the recheck and tree update.
            Common.Openings.Controllers.MenuCommandsController jjkk = new Controllers.MenuCommandsController();
            jjkk.RefreshChanges = this.RefreshChanges;

            modifyFormModless.FormController = jjkk;

            if(controllerMC!=null)
            {
                modifyFormModless.FormMultiConfigurationController = controllerMC;
            }
            // browseControl is the multi-configuration controller in every case. The checkbox
            // starts in the requested show-host state.
            modifyFormModless.FormMultiConfigurationController = browseControl;
            browseControl._checkBoxShowHideHost.Checked = showOpeningHost;

            if (!enableMultipleCategories)
            {
                modifyFormModless.DissablePickCategoriesButton(false);
            }
            modifyFormModless.Text = Localization.GetString("commandInspectChanges");
            modifyFormModless.elementBrowser.MultiSelect = enableMultipleCategories;
            modifyFormModless.MinimizeFormOnAdjustView = true;
            // The boolean result is only used later, in the modeless branch, to set CanShowForm.
            bool result = modifyFormModless.ShowDialogOPENINGS2MODLESS(_uiApp,
                dTuples, allDocuments, elements, selectedElements,
                categorySelectedParametersXmlFile, SelectedLinkedDocumentInformationData, allOpenings,
                ElementRelations, AditionalInfo, this.RefreshChanges);

            // Event wiring and layout tweaks happen after the form's data is loaded. If one step
            // throws, the remaining steps are skipped and the exception is only logged.
            try
            {
                modifyFormModless.elementBrowser.bidBrowser.AfterDeletedAllOfSelected += bidBrowser_AfterDelete;
                modifyFormModless.elementBrowser.bidBrowser.initTransaction4Modless = true;
                modifyFormModless.buttonAdjustView.Visible = false;
                modifyFormModless.elementBrowser.AfterSelectParameters += AfterSelectParameters;
                modifyFormModless.elementBrowser.CellFormatting += DataGridView_CellFormattingITX;
                modifyFormModless.buttonCancel.Visible = false;
                // Assumes the layout has at least three column styles; otherwise the catch below
                // logs the error.
                modifyFormModless.tableLayoutPanel1.ColumnStyles[2] = new ColumnStyle(SizeType.AutoSize);
                modifyFormModless.tableLayoutPanel1.ColumnStyles[1] = new ColumnStyle(SizeType.AutoSize);

                browseControl._checkBoxShowHideHost.CheckStateChanged += CheckBoxShowHideHost_CheckedChanged;

            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(" ModifyElementsModless - modifyFormModless.buttonAdjustView.Visible = false; ", ex);
            }

            // Modeless path: nothing is shown here. The form appears on the next Idling tick if
            // CanShowForm is true. If it is false, that tick runs teardown instead.
            if (UseModelessDialog)
            {
                // add the instance as an event listener
                revitApp = _uiApp;
                revitApp.Idling += revitApp_Idling;
                revitApp.DialogBoxShowing += ZenneNia.Extentions.Utilities.RevitDialogs.RevitDialogSupressor.Application_DialogBoxShowing_NoGoodViewFound;
                // Document events are subscribed in their own try, so a failure there does not
                // skip setting CanShowForm.
                try
                {
                    revitApp.Application.DocumentClosing += Application_DocumentClosing;
                    revitApp.Application.DocumentClosed += Application_DocumentClosed;
                }
                catch
                {
                }
                if (result)
                {
                    CanShowForm = true;
                }
                else
                {
                    CanShowForm = false;
                }
                return Result.Succeeded;
            }
            else
            {
                //to show form as modal 
                ((System.Windows.Forms.Form)modifyFormModless).ShowDialog(new FormWrapper());
                // The modal branch blocks in ShowDialog until the form closes. Idling is never
                // subscribed, so queued tasks do not run for this instance.
                return Result.Succeeded;
            }
        }

        /// <summary>
        /// Marks deletion as completed when the form loads, which undoes the false set before the
        /// first Show. Any exception is swallowed.
        /// </summary>
        private void MODIFY2_TEST_Load(object sender, EventArgs e)
        {
            try
            {
                try
                {
                    modifyFormModless.elementBrowser._bem._deleteCompleted = true;
                }
                catch
                { }
            }
            catch
            { }
        }

        /// <summary>
        /// Closes the form when any document starts closing. Once the form is no longer visible,
        /// the next Idling tick, with CanShowForm already cleared, tears down the subscriptions.
        /// </summary>
        void Application_DocumentClosing(object sender, Autodesk.Revit.DB.Events.DocumentClosingEventArgs e)
        {
            try
            {
                if (modifyFormModless != null)
                {
                    modifyFormModless.Close();
                }
            }
            catch
            { }
        }
        /// <summary>
        /// Same close on DocumentClosed. If the form is already closed, any exception from Close is
        /// swallowed.
        /// </summary>
        private void Application_DocumentClosed(object sender, Autodesk.Revit.DB.Events.DocumentClosedEventArgs e)
        {
            try
            {
                if (modifyFormModless != null)
                {
                    modifyFormModless.Close();
                }
            }
            catch
            { }
        }

        /// <summary>
        /// Acts only when the sender is a CheckBox and the display controller is
        /// ShowDataTableOpenings. It repaints only when the table has rows, so an empty table just
        /// stores the flag.
        /// </summary>
        private void CheckBoxShowHideHost_CheckedChanged(object sender, EventArgs e)
        {
            System.Windows.Forms.CheckBox cb = sender as System.Windows.Forms.CheckBox;
            if (cb != null)
            {
                if (modifyFormModless.elementBrowser.bidBrowser._displayDTController != null)
                {
                    if ((object)modifyFormModless.elementBrowser.bidBrowser._displayDTController is Controls.Modify2.Controllers.ShowDataTableOpenings)
                    {
                        ((Controls.Modify2.Controllers.ShowDataTableOpenings)(object)modifyFormModless.elementBrowser.bidBrowser._displayDTController).showHostRows = cb.Checked;
                        if (modifyFormModless.elementBrowser._dataTable != null && modifyFormModless.elementBrowser._dataTable.Rows.Count > 0)
                        {
                            modifyFormModless.elementBrowser.bidBrowser.Refresh();
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Re-runs the linked-file recheck without the controller restore and tree update that
        /// RefreshChanges does.
        /// </summary>
        public void buttonAdjustView_Click(object sender, EventArgs e)
        {
            sofm.RecheckWithLikedFileRefresh(this);
        }

        /// <summary>
        /// Colours and locks grid cells from hidden per-row data; any failure leaves the cell
        /// unstyled rather than throwing out of painting.
        /// </summary>
        public void DataGridView_CellFormattingITX(object sender, DataGridViewCellFormattingEventArgs e)
        {
            try
            {
                DataGridView dgv = (DataGridView)sender;

                HashSet<string> enabledCollumns;
                ElementInfoCS ELECS;
                try
                {
                    // Each row carries a set of editable column names and its ElementInfoCS in
                    // hidden cells. For example, if the set holds only "Width", the "Height" cell
                    // turns grey and becomes read-only. Cells in columns already marked read-only
                    // keep their style.
                    enabledCollumns = ((HashSet<string>)dgv.Rows[e.RowIndex].Cells[GlobalConstantsBid.ZALTEZAElementHIDParameters_ParameterName].Value);
                    ELECS = ((ElementInfoCS)dgv.Rows[e.RowIndex].Cells[GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid].Value);
                    if (!enabledCollumns.Contains(dgv.Columns[e.ColumnIndex].Name) || ELECS.ReadOnly)
                    {
                        if (!dgv.Columns[e.ColumnIndex].ReadOnly)
                        {
                            e.CellStyle.BackColor = System.Drawing.Color.LightGray;
                            dgv.Rows[e.RowIndex].Cells[e.ColumnIndex].ReadOnly = true;
                        
                        }
                    }
                }
                catch
                {
                }

                // frm stays null when the grid is not inside a MODIFY2_TEST. Group colouring then
                // throws inside the inner try and is skipped, but the red row rule below still
                // applies.
                System.Windows.Forms.Form fParrent = dgv.FindForm();
                MODIFY2_TEST frm = null;
                if (fParrent is Controls.MODIFY2_TEST)
                {
                    frm = (Controls.MODIFY2_TEST)fParrent;
                }

                System.Drawing.Color notBetter = System.Drawing.Color.Red;

                // Colouring happens only when the hole-info column exists and the row's value is
                // not DBNull.
                if (dgv.Columns.Contains(GlobalConstantsBid.ColumnName_PelreLiaHasWHParam) &&
                    !(dgv.Rows[e.RowIndex].Cells[GlobalConstantsBid.ColumnName_PelreLiaHasWHParam].Value is System.DBNull))
                {
                    bool HasZALTEZAHoleInfo = ValueParser.TryParseToBool(dgv.Rows[e.RowIndex].Cells[GlobalConstantsBid.ColumnName_PelreLiaHasWHParam].Value);
                    try
                    {
                        bool IsOnNewLevel = ValueParser.TryParseToBool(dgv.Rows[e.RowIndex].Cells[GlobalConstantsBid.VIRTUAL_ROW].Value);
                        bool rowVisible = (ValueParser.TryParseToBool(dgv.Rows[e.RowIndex].Cells[GlobalConstantsBid.ZALTEZARowVisible_ParameterName].Value));
                        // Priority on group-field columns: a hidden row is yellow, otherwise a
                        // virtual (new-level) row is orange, otherwise light green. For example, a
                        // row that is both hidden and virtual shows yellow. Non-group columns are
                        // left unchanged.
                        if (rowVisible == false)
                        {
                            if (frm.elementBrowser.bidBrowser.GroupFields.Contains(dgv.Columns[e.ColumnIndex].Name))
                            {
                                e.CellStyle.BackColor = System.Drawing.Color.FromArgb(255, 255, 255, 128); //yelow
                            }
                        }
                        else if (IsOnNewLevel)
                        {
                            if (frm.elementBrowser.bidBrowser.GroupFields.Contains(dgv.Columns[e.ColumnIndex].Name))
                            {
                                e.CellStyle.BackColor = System.Drawing.Color.FromArgb(255, 243, 170, 11); //orange

                            }
                        }
                        else
                        {
                            if (frm.elementBrowser.bidBrowser.GroupFields.Contains(dgv.Columns[e.ColumnIndex].Name))
                            {
                                e.CellStyle.BackColor = System.Drawing.Color.LightGreen;
                            }
                        }
                    }
                    catch
                    { }
                    // A row without hole info gets a red default background on the whole row, set
                    // after the group colours.
                    if (HasZALTEZAHoleInfo == false)
                    {
                        dgv.Rows[e.RowIndex].DefaultCellStyle.BackColor = notBetter;
                    }
                }
                
            }
            catch
            {
                // Any failure, including a bad cast of sender, ends formatting for this cell
                // silently.
                return;
            }
        }
    }
}
