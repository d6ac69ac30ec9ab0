/*
 * Builds the FormBidData grid for elements gathered from the Revit model and shows it as a modal
 * dialog or as a modeless window run from Revit's Idling event. A caller sets the public
 * configuration members, calls InitBidDataForm, and calls ShowBidData only when that returns true.
 * In modeless mode the form appears on an Idling tick, a document updater is registered for it,
 * and each tick runs at most one action from the static Tasks queue. Once the form is disposed,
 * one more queued action is run, the Idling handler is removed and the updater is unregistered.
 */
using System;
using System.Collections.Generic;
using System.Collections.Concurrent;
using System.Text;
using System.Threading;

using System.Windows.Forms;

// Revit API
using Autodesk.Revit.UI;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;

using ZenneNia.Extentions.Common.Controls.Controllers;
using ZenneNia.Extentions.BIDGUI.ElementViewController;
using ZenneNia.Extentions.BIDGUI.Utils;
using ZenneNia.Extentions.Common.Controls.Modify2.Controllers.ModifyModlessFormControls;
using ZenneNia.Extentions.BIDGUI.UpdateTriggers;
using ZenneNia.Extentions.BIDGUI.CommandsController;
using ZenneNia.Extentions.BIDGUI.BidDataFormMultiConfiguration;
using ZenneNia.Extentions.BIDGUI.BidDataFormInfoPersistance;
using ZenneNia.Extentions.Utilities;
using TelveTor.ElementExtentions; 
using TelveTor.ElementUtils;
using TelveTor.MepUtils;
using TelveTor.Global;
using TelveTor.Utilities;
using Mui = Tallenex.Mui;


namespace ZenneNia.Extentions.BIDGUI.Forms
{    
    public class BidDataShowManger
    {
        /// <summary>
        /// Created by InitBidDataForm and set to null by the Idling handler after the form is
        /// disposed.
        /// </summary>
        public FormBidData formBidData;

        Autodesk.Revit.UI.UIApplication revitApp;

        /// <summary>
        /// Set by ShowBidData in modeless mode; the Idling handler shows the form only while this
        /// is true.
        /// </summary>
        protected bool CanShowForm;

        protected DocumentContainer _docHolder;
        
        /// <summary>
        /// Handed to the data holder, which calls it per element.
        /// </summary>
        public Action<ElementInfoCS> CollectAdditionalInfoForElement;

        /// <summary>
        /// Static, so the queue is shared by every instance. Replacing it through the setter
        /// changes the object that EnqueueTask and ProceedTasks lock on.
        /// </summary>
        public static Queue<Action> Tasks
        {
            get { return _tasks; }
            set { _tasks = value; }
        }

        static Queue<Action> _tasks = new Queue<Action>();
        /// <summary>
        /// Takes the same lock as ProceedTasks, so adding and removing never interleave.
        /// </summary>
        public static void EnqueueTask(Action task)
        {
            lock (_tasks)
            {
                _tasks.Enqueue(task);
            }
        }

        /// <summary>
        /// When set, it is bound to the grid before the grid's command manager is initialized with
        /// it.
        /// </summary>
        public BidDataCommandsController PredefinedCommandsController;        

        public List<string> HiddenColumns { get; set; }

        public List<ParameterInfo> FormDefaultParameters { get; set; }

        public Dictionary<string, List<string>> FormDefaultGrouping { get; set; }

        public Func<Element, bool> FilterElementFunction { get; set; }

        public Func<ElementSet, ElementSet> FilterElementsForDelete { get; set; }



        /// <summary>
        /// Passed to the data holder; also used for updater registration when extraction produced
        /// no categories.
        /// </summary>
        public HashSet<int> PredefinedCategories
        { get; set; }

        public FormDialogType FormDialogType = FormDialogType.modless;

        /// <summary>
        /// When false, InitBidDataForm refuses a starting selection that spans more than one
        /// category.
        /// </summary>
        public bool AllowMultiCategory = true;
        /// <summary>
        /// When true, the content controllers check for schedule columns and schedulable fields are
        /// extracted before the table is built.
        /// </summary>
        public bool CheckForScheduleColumns = true;
        public bool IncludeFormulaRecalculate = true;

        public bool CategoryMultiSelect = true;

        /// <summary>
        /// Only wraps the application in a DocumentContainer; the form is created by
        /// InitBidDataForm.
        /// </summary>
        public BidDataShowManger(Autodesk.Revit.UI.UIApplication uiApp)
        {
            _docHolder = new DocumentContainer(uiApp);
        }

        /// <summary>
        /// Returns false on a rejected multi-category selection, on no extracted data, or on a
        /// cancelled extraction; the form object exists in each case. Otherwise, in this order:
        /// settings are copied, the multi-configuration controller is assigned, elements are
        /// extracted, and commands, content controllers, table, tree, sort/filter and section box
        /// are set up.
        /// </summary>
        public virtual bool InitBidDataForm(string libraryLocation)
        {
            formBidData = new FormBidData();

            if (!AllowMultiCategory && SelectionUtils.IsMultipleCategoriesSelected(_docHolder.SelectedElementSet))
            {
                ZenneNia.Extentions.Utilities.MessageBoxUtilities.ShowMessage("messageBoxMultipleCategoriesSelected", MessageBoxIcon.Exclamation);        
                return false;
            }

            
            formBidData.bidData.performColoring = false;
            AssignMainDataForBidDataControl(libraryLocation);

            AssignMultiConfigurationController();

            if (!CollectElementsForBid())
            {
                return false;
            }

            formBidData.bidData.SetFormNameByCategories();

            if (PredefinedCommandsController != null)
            {
                PredefinedCommandsController.BidData = formBidData.bidData;
            }

            formBidData.bidData.InitializeCommandsManager(PredefinedCommandsController);
            

           // This runs after AssignMultiConfigurationController, so the sort filter's
           // FromSelection reflects the selection as it was when the command started.
           SelectionUtils.ClearSelection(_docHolder.ActiveUiDocument);
            
           formBidData.bidData.InitializeContentControllers(CheckForScheduleColumns, IncludeFormulaRecalculate, true);


            if (CheckForScheduleColumns)
            { 
                formBidData.bidData.BidDataHolder.ExtractSchedulableFields();
            }

            formBidData.bidData.BidDataHolder.BuildTable(false);
            formBidData.bidData.UpdateTree();

            // Sorting and filtering are applied only when a multi-configuration controller was
            // assigned.
            if (formBidData.bidData.FormMultiConfigurationController != null)
            {
                formBidData.bidData.FormMultiConfigurationController.SetSortFilter();
            }


            formBidData.bidData.InitializeDynamicSectionBox();

            return true;
        }

        /// <summary>
        /// EmptyData shows a message and returns false, Cancel returns false silently, and any
        /// other result returns true.
        /// </summary>
        protected bool CollectElementsForBid()
        {
            ElementsExtractResult result = formBidData.bidData.ExtractDataFromModel();           

            if (result == ElementsExtractResult.EmptyData)
            {
                ZenneNia.Extentions.Utilities.MessageBoxUtilities.ShowMessage("messageNoDataToProcess", MessageBoxIcon.Exclamation);
                return false;
            }
            else if (result == ElementsExtractResult.Cancel)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Modeless and modal each get their own controller type; either way a fresh sort/filter
        /// controller is attached. It is marked FromSelection when the Revit selection is not
        /// empty.
        /// </summary>
        private void AssignMultiConfigurationController()
        {
            if (FormDialogType == FormDialogType.modless)
            {
                formBidData.bidData.FormMultiConfigurationController = new 
                    MulticonfigurationController_Modless(GlobalConstants.Folder_MultiConfigurations);
                    
            }
            else if (FormDialogType == FormDialogType.modal)
            {
                formBidData.bidData.FormMultiConfigurationController = new MultiConfigurationController(GlobalConstants.Folder_MultiConfigurations);
            }
            SortFilterController sortFilterController = new SortFilterController(GlobalConstants.Folder_MultiConfigurationSortingFilters);
            sortFilterController.FromSelection = !SelectionUtils.IsSelectionEmpy(_docHolder.ActiveUiDocument);
            formBidData.bidData.FormMultiConfigurationController.SortFilterController = sortFilterController;
        }

        /// <summary>
        /// The grid and its data holder get the same DocumentContainer, plus the column, category,
        /// filter and default grouping settings of this manager.
        /// </summary>
        protected void AssignMainDataForBidDataControl(string libraryLocation)
        {
            formBidData.bidData.LibraryLocation = libraryLocation;
            formBidData.bidData.AllowMultiCategory = AllowMultiCategory;
            formBidData.bidData.CategoryMultiSelect = CategoryMultiSelect;
            
            formBidData.bidData.DocumentHolder = _docHolder;

            formBidData.bidData.BidDataHolder.HiddenColumns = HiddenColumns;
            formBidData.bidData.BidDataHolder.DocumentHolder = formBidData.bidData.DocumentHolder;
            formBidData.bidData.BidDataHolder.PredefinedCategories = PredefinedCategories;
            formBidData.bidData.BidDataHolder.CollectAdditionalInfoForElement = CollectAdditionalInfoForElement;

            formBidData.bidData.BidDataHolder.FilterElementFunction = FilterElementFunction;
            formBidData.bidData.BidDataHolder.FilterElementsForDelete = FilterElementsForDelete;

            formBidData.bidData.BidDataHolder.FormDefaultGrouping = FormDefaultGrouping;
            formBidData.bidData.BidDataHolder.FormDefaultParameters = FormDefaultParameters;
        }

        /// <summary>
        /// Modal: blocks in ShowDialog and returns Succeeded only on OK. Modeless: always returns
        /// Cancelled. If a FormBidData is already open it is brought to the front and nothing else
        /// is wired; otherwise the OK button becomes Refresh and the form is shown later from
        /// Idling.
        /// </summary>
        public virtual Result ShowBidData()
        {
            Result exitResult = Result.Cancelled;
            try
            {
                if (FormDialogType == FormDialogType.modal)
                {
                    formBidData.bidData.OKClick += formBidData.bidData_OKClick;
                    if (formBidData.ShowDialog() == DialogResult.OK)
                    {
                        exitResult = Result.Succeeded;
                    }
                }
                else if (FormDialogType == FormDialogType.modless)
                {  
                    if (!FormUtilities.CheckIfFormIsAlreadyOpenAndBringToFron("FormBidData"))
                    {
                        formBidData.bidData.ButtonCancel.Text = Mui.Localization.GetString("buttonClose");

                        formBidData.bidData.ButtonOK.Text = Mui.Localization.GetString("globalCaptionRefresh");
                        formBidData.bidData.ButtonOK.Click += formBidData.bidData_RefreshClick;

                        formBidData.FormClosing += formBidData_FormClosing;
                        _docHolder.UiApp.Idling += revitApp_Idling;

                        CanShowForm = true;
                    }
                }
            }
            catch
            { }
            return exitResult;
        }

        /// <summary>
        /// After disposal, one more queued action runs before the handler is removed and the
        /// updater unregistered. While the form lives, the first tick with the form hidden and
        /// CanShowForm set shows it and registers the updater, and every tick runs one queued
        /// action.
        /// </summary>
        protected void revitApp_Idling(object sender, Autodesk.Revit.UI.Events.IdlingEventArgs e)
        {
            if (formBidData.IsDisposed)
            {
                UIApplication app_ = (UIApplication)sender;

                ProceedTasks();

                formBidData = null;

                app_.Idling -= new EventHandler<Autodesk.Revit.UI.Events.IdlingEventArgs>(revitApp_Idling);
                if (_docHolder.UiApp != null)
                {
                    try
                    {
                        ModifyModlessTriger.UnregisterUpdater(_docHolder.UiApp.Application.ActiveAddInId);
                    }
                    catch { }
                }
            }
            else
            {
                if (formBidData != null)
                {
                    if (!formBidData.Visible && CanShowForm)
                    {
                        formBidData.Show(new FormWrapper());

                        RegisterUpdaterForManageBidDataModlessForm();
                    }

                    ProceedTasks();
                }
            }
        }


        /// <summary>
        /// Dequeues and runs at most one action per call while holding the queue lock. EnqueueTask
        /// on another thread waits until that action finishes, while the same thread may enqueue
        /// because Monitor is reentrant. Exceptions from the action are swallowed, and the lock is
        /// released only if it was taken.
        /// </summary>
        private void ProceedTasks()
        {
                bool lockTaken = false;
                try
                {
                    Monitor.Enter(_tasks, ref lockTaken);

                    if (_tasks.Count > 0)
                    {
                        Action action = _tasks.Dequeue();
                        action();
                    }
                
                }
                catch { }
                finally
                {
                    if (lockTaken)
                        Monitor.Exit(_tasks);
                }
        }

        /// <summary>
        /// Registers the updater for the extracted categories. Without them it uses
        /// PredefinedCategories, and with no form it uses no category filter; any failure is
        /// ignored.
        /// </summary>
        private void RegisterUpdaterForManageBidDataModlessForm()
        {
            if (_docHolder.UiApp != null)
            {
                try
                {
                    BidDataFormModlessTriger managerModlessTriger = new BidDataFormModlessTriger(_docHolder.UiApp.Application.ActiveAddInId);
                    managerModlessTriger._document = _docHolder.CurrentProjectDocument;
                    managerModlessTriger._uiApp = _docHolder.UiApp;
                    managerModlessTriger.SetModifyForm(ref formBidData);


                    if (formBidData != null 
                        && formBidData.bidData.BidDataHolder.Categories != null
                        && formBidData.bidData.BidDataHolder.Categories.Count > 0)
                    {
                        managerModlessTriger.RegisterUpdater(managerModlessTriger, 
                            formBidData.bidData.BidDataHolder.Categories, 
                            null);
                    }
                    else if (formBidData != null)
                    {
                        managerModlessTriger.RegisterUpdater(managerModlessTriger, 
                            null, 
                            formBidData.bidData.BidDataHolder.PredefinedCategories);
                    }

                    else
                    {
                        managerModlessTriger.RegisterUpdater(managerModlessTriger, null, null);
                    }
                }
                catch { }
            }
        }

        /// <summary>
        /// Closing the grid form also closes the form named FormElementsBidInsert.
        /// </summary>
        protected void formBidData_FormClosing(object sender, FormClosingEventArgs e)
        {            
            FormUtilities.CloseForm("FormElementsBidInsert");             
        }

    }
}
