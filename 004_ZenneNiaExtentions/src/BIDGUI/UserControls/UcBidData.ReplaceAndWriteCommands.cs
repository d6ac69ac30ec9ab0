/*
 * Implements the bid data grid's context-menu commands that replace curtain walls, doors, windows
 * and family types, and that write computed values into a text parameter: areas, host marks, swing
 * direction, orientation and hand/flip state. Each *_Click handler hands its *_Task counterpart to
 * TaskExecutor.ExecuteTaskModalOrModless under ModelessDomainName. Each task clears ExecuteUpdater
 * while it runs and sets it back at the end. The parameter-writing tasks follow one order:
 * StartTransaction, gather the elements and the parameter name, write the values, call
 * EndTransaction(false) on success, then AddToSelectedAndAllParametersIfNotExist and
 * RefreshDataLIGHT to update the grid, with a further EndTransaction in finally.
 */
#region Namespaces

using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Windows.Forms;
using System.Text;

using Autodesk.Revit.DB;
using Autodesk.Revit.UI;


using TelveTor.ElementUtils;
using TelveTor.MepUtils;
using TelveTor.Utilities;
using TelveTor.ElementExtentions;
using TelveTor.Geometry;
using TelveTor.DebugUtilities;
using Tallenex.Mui;

using ZenneNia.Extentions.BID;
using ZenneNia.Extentions.BIDGUI;
using ZenneNia.Extentions.BIDGUI.Utils;
using ZenneNia.Extentions.BID.ModifyElementsMenuItems;

using ZenneNia.Extentions.Forms;
using ZenneNia.Extentions.Common.Controls;
using ZenneNia.Extentions.Common.Controls.SortMark;
using ZenneNia.Extentions.Common.Controls.Modify2MenuCommands;
using ZenneNia.Extentions.Common.Controls.Modify2.Controllers.ModifyModlessFormControls;
using ZenneNia.Extentions.Common.Controls.SwingDirection;
using DataTable = System.Data.DataTable;
using ZenneNia.Extentions.Utilities;

#endregion

namespace ZenneNia.Extentions.BIDGUI.UserControls
{
    public partial class UcBidData : UserControl
    {
        #region REPLACE_CURTAIN_WALL

        /// <summary>
        /// Replaces curtain walls with window family instances through the category browser dialog.
        /// It works on the curtain walls selected in the grid, or on every curtain wall the holder
        /// knows when none are selected. The dialog's OK button performs the replacement. When the
        /// dialog closes with OK, the processed walls go through CheckBidDataElementsForClean.
        /// </summary>
        public void menuItemReplaceCurtainWall_Click_Task(Object sender, EventArgs e)
        {
            // The flag stays off for the whole command and is set back to true only after all the
            // branches below.
            ExecuteUpdater = false;

            List<Element> selectedCurtainWalls = BidDataUtils.GetSelectedCurtainWallsElements(this.dataGridView);
            // A null result and an empty result both count as "nothing selected", so either one
            // falls back to all curtain walls.
            if (selectedCurtainWalls == null || (selectedCurtainWalls != null && selectedCurtainWalls.Count == 0))
            {
                selectedCurtainWalls = this.BidDataHolder.GetAllCurtainWallsElements();
            }

            // If the holder also has no curtain walls, nothing is shown and the method only
            // restores ExecuteUpdater.
            if (selectedCurtainWalls != null && selectedCurtainWalls.Count > 0)
            {
                List<int> elementsIds = TelveTor.ElementUtils.GeneralUtils.GetElementIds(selectedCurtainWalls);
                if (elementsIds != null && elementsIds.Count > 0)
                {
                    // Go straigth to Windows 
                    ElementId categoryId = new ElementId(BuiltInCategory.OST_Windows);

                    //Show categories
                    System.Windows.Forms.Form nullForm = new System.Windows.Forms.Form();

                    // Passing null here and the empty nullForm to both Initialize calls means the
                    // browser and controller get a fresh Form instead of this control's parent.
                    CategoryBrowserForm categoryBrowserForm = new CategoryBrowserForm(null);
                    CategoryBrowserController categoryBrowserController = new CategoryBrowserController();

                    // The controller has to be initialized before its methods are registered as
                    // callbacks and before the form's Initialize, which takes the controller as
                    // its last argument.
                    categoryBrowserController.Initialize(DocumentHolder.UiApp, categoryId, elementsIds, nullForm);
                    
                        // Binds the OK button to the controller's curtain-wall-to-window
                        // replacement. The dialog itself does not change the model; the callback
                        // does.
                        categoryBrowserForm.buttonOkCallBack(categoryBrowserController.replaceCurtainWallWithWindowCall);
                        // Ties the keep-old-dimensions check box to the controller, so the
                        // replacement can read the user's choice.
                        categoryBrowserForm.cbKeepOldDimensionsCallBack(categoryBrowserController.cbKeepOldDimensionsCheckedChanged);
                    

                    categoryBrowserForm.Initialize(DocumentHolder.UiApp, categoryId, elementsIds, nullForm, categoryBrowserController);
                    int pt = 4;
                    // Hides families of the Windows category whose integer FAMILY_HOSTING_BEHAVIOR
                    // parameter has the value in pt. The skylight branch of window replacement
                    // uses the same value with the include filter instead.
                    categoryBrowserForm.ExcludeCategoryFamilyHavingBuiltinParameter(categoryId, BuiltInParameter.FAMILY_HOSTING_BEHAVIOR, StorageType.Integer, pt);

                    categoryBrowserForm.ShowKeepOldDimensionsCheckBox(true);
                    categoryBrowserForm.buttonTypeNameConfigurationVisible(true);

                    categoryBrowserForm.SetFormCaption(Localization.GetString("menuItemReplaceCurtainWallWithWindow"));
                    // Any result other than OK, such as closing the dialog, leaves the grid as it
                    // was.
                    if (categoryBrowserForm.ShowDialog() == DialogResult.OK)
                    {
                        //chages made by the user
                        CheckBidDataElementsForClean(selectedCurtainWalls);
                    }
                }
            }
            // Runs after all branches, including when no curtain walls were found or the dialog
            // was cancelled.
            ExecuteUpdater = true;
        }

        #endregion

        #region REPLACE_DOOR

        /// <summary>
        /// Sends the door replacement to the task executor, which runs it modal or modeless under
        /// this control's domain name.
        /// </summary>
        public void menuItemReplaceDoor_Click(Object sender, EventArgs e)
        {
            TaskExecutor.ExecuteTaskModalOrModless(() => menuItemReplaceDoor_Click_Task(sender, e),
                                       ModelessDomainName);
        }

        /// <summary>
        /// Replaces the selected grid elements with door family instances through the category
        /// browser. It uses the same controller and callback wiring as the curtain wall command,
        /// with replaceWithDoorCall bound to OK. Unlike the curtain wall command, it does not fall
        /// back to all elements when nothing is selected.
        /// </summary>
        public void menuItemReplaceDoor_Click_Task(Object sender, EventArgs e)
        {
            ExecuteUpdater = false;

            List<Element> selectedElements = BidDataUtils.GetSelectedElements(this.dataGridView);
            if (selectedElements != null && selectedElements.Count > 0)
            {
                // Removes null entries and elements without a Location before the ids are taken.
                // For example, three selected rows where one element has no Location leave two ids
                // for the dialog.
                selectedElements.RemoveAll((el) => (el == null || (el != null && el.Location == null)));
                // All selected elements may be removed by the filter above. In that case the
                // dialog is not shown.
                if (selectedElements != null && selectedElements.Count > 0)
                {
                    List<int> elementsIds = TelveTor.ElementUtils.GeneralUtils.GetElementIds(selectedElements);
                    if (elementsIds != null && elementsIds.Count > 0)
                    {
                        //Doors
                        ElementId categoryId = new ElementId(BuiltInCategory.OST_Doors);

                        //Show categories
                        System.Windows.Forms.Form nullForm = new System.Windows.Forms.Form();


                        CategoryBrowserForm categoryBrowserForm = new CategoryBrowserForm(null);
                        CategoryBrowserController categoryBrowserController = new CategoryBrowserController();

                        categoryBrowserController.Initialize(DocumentHolder.UiApp, categoryId, elementsIds, nullForm);
                        categoryBrowserForm.buttonOkCallBack(categoryBrowserController.replaceWithDoorCall);
                        categoryBrowserForm.cbKeepOldDimensionsCallBack(categoryBrowserController.cbKeepOldDimensionsCheckedChanged);

                        categoryBrowserForm.Initialize(DocumentHolder.UiApp, categoryId, elementsIds, nullForm, categoryBrowserController);

                        categoryBrowserForm.ShowKeepOldDimensionsCheckBox(true);
                        categoryBrowserForm.buttonTypeNameConfigurationVisible(true);

                        categoryBrowserForm.SetFormCaption(Localization.GetString("menuItemReplaceDoor"));
                        // On OK, only the info of the originally selected elements is refreshed
                        // with RefreshElementInfoCS, not the whole grid.
                        if (categoryBrowserForm.ShowDialog() == DialogResult.OK)
                        {
                            //chages made by the user
                            RefreshElementInfoCS(selectedElements);
                        }
                    }
                }
            }
            ExecuteUpdater = true;
        }

        #endregion

        #region REPLACE_WINDOW

        /// <summary>
        /// Sends the window replacement to the task executor in the same way as the door command.
        /// </summary>
        public void menuItemReplaceWindow_Click(Object sender, EventArgs e)
        {
            TaskExecutor.ExecuteTaskModalOrModless(() => menuItemReplaceWindow_Click_Task(sender, e),
                                       ModelessDomainName);
        }

        /// <summary>
        /// Replaces the selected elements with window family instances. It chooses between a
        /// skylight path and a plain window path from what is selected, and both paths use a
        /// category browser set to the Windows category.
        /// </summary>
        public void menuItemReplaceWindow_Click_Task(Object sender, EventArgs e)
        {
            ExecuteUpdater = false;

            List<Element> selectedElements = BidDataUtils.GetSelectedElements(this.dataGridView);
            if (selectedElements != null && selectedElements.Count > 0)
            {
                List<int> elementsIds = TelveTor.ElementUtils.GeneralUtils.GetElementIds(selectedElements);
                if (elementsIds != null && elementsIds.Count > 0)
                {
                    //Windows
                    ElementId categoryId = new ElementId(BuiltInCategory.OST_Windows);

                    //Show categories
                    System.Windows.Forms.Form nullForm = new System.Windows.Forms.Form();

                    CategoryBrowserForm categoryBrowserForm = new CategoryBrowserForm(null);

                    // The skylight path is taken only when isAllSelectedSkylights reports that the
                    // selected ids are all skylights. A mix of skylights and other windows goes to
                    // the plain window path.
                    if (SelectionUtils.isAllSelectedSkylights(elementsIds, DocumentHolder.UiApp))
                    {
                        //Skylights
                        CategoryBrowserController categoryBrowserController = new CategoryBrowserController();

                        categoryBrowserController.Initialize(DocumentHolder.UiApp, categoryId, elementsIds, nullForm);
                        // Skylights are replaced through replaceWithSkylightCall. This path does
                        // not show the type name configuration button.
                        categoryBrowserForm.buttonOkCallBack(categoryBrowserController.replaceWithSkylightCall);
                        categoryBrowserForm.cbKeepOldDimensionsCallBack(categoryBrowserController.cbKeepOldDimensionsCheckedChanged);

                        categoryBrowserForm.Initialize(DocumentHolder.UiApp, categoryId, elementsIds, nullForm, categoryBrowserController);
                        int pt = 4;
                        // The reverse of the window path's filter: only families whose
                        // FAMILY_HOSTING_BEHAVIOR integer matches pt are listed. This makes the
                        // two paths offer disjoint family sets for the same pt.
                        categoryBrowserForm.IncludeOnlyCategoryFamilyHavingBuiltinParameter(categoryId, BuiltInParameter.FAMILY_HOSTING_BEHAVIOR, StorageType.Integer, pt);
                    }
                    else
                    {
                        //Windows
                        CategoryBrowserController categoryBrowserController = new CategoryBrowserController();

                        categoryBrowserController.Initialize(DocumentHolder.UiApp, categoryId, elementsIds, nullForm);
                        // Ordinary windows are replaced through replaceWithWindowCall, with the
                        // matching families excluded below.
                        categoryBrowserForm.buttonOkCallBack(categoryBrowserController.replaceWithWindowCall);
                        categoryBrowserForm.cbKeepOldDimensionsCallBack(categoryBrowserController.cbKeepOldDimensionsCheckedChanged);

                        categoryBrowserForm.Initialize(DocumentHolder.UiApp, categoryId, elementsIds, nullForm, categoryBrowserController);
                        categoryBrowserForm.buttonTypeNameConfigurationVisible(true);

                        int pt = 4;
                        // Uses the same exclusion as the curtain wall command, so the families
                        // listed here are the ones left out of the skylight path.
                        categoryBrowserForm.ExcludeCategoryFamilyHavingBuiltinParameter(categoryId, BuiltInParameter.FAMILY_HOSTING_BEHAVIOR, StorageType.Integer, pt);
                    }

                    // The caption is set after either branch, so both paths share the same dialog
                    // title.
                    categoryBrowserForm.SetFormCaption(Localization.GetString("menuItemReplaceWindow"));
                    if (categoryBrowserForm.ShowDialog() == DialogResult.OK)
                    {
                        //chages made by the user
                        RefreshElementInfoCS(selectedElements);
                    }
                }
            }
            ExecuteUpdater = true;
        }

        #endregion

        #region CALCULATE_AREAS

        /// <summary>
        /// Sends the area calculation to the task executor.
        /// </summary>
        public void menuItemCalculateAreas_Click(Object sender, EventArgs e)
        {
            TaskExecutor.ExecuteTaskModalOrModless(() => menuItemCalculateAreas_ClickTask(sender, e), ModelessDomainName);
        }

        /// <summary>
        /// Computes area values for the selected elements, or for a whole category, and writes them
        /// into a parameter chosen through CalculateAreasGetDataFromDataGrid. The calculation runs
        /// inside a sub-transaction. The parameter writes run in the outer transaction that
        /// StartTransaction opens first.
        /// </summary>
        public void menuItemCalculateAreas_ClickTask(Object sender, EventArgs e)
        {

            ExecuteUpdater = false;

            // These locals are filled by reference by CalculateAreasGetDataFromDataGrid. The grid
            // is also passed by ref through a local copy of this.dataGridView.
            Autodesk.Revit.DB.Category elementsCategory = null;
            string parameterToSetName = string.Empty;
            List<Element> selectedOrAllElements = new List<Element>();
            DataGridView dataGridView = this.dataGridView;

            try
            {
                // The transaction is opened before the data-gathering call, so any model change
                // made while choosing the parameter falls inside it.
                StartTransaction(Localization.GetString("menuItemCalculateAreas"));

                // A false result skips all the work. Control then goes to the finally block, which
                // ends the transaction.
                if (ZenneNia.Extentions.Common.Controls.Modify2MenuCommands.CalculateAreas.CalculateAreasGetDataFromDataGrid(ref elementsCategory, ref parameterToSetName, ref selectedOrAllElements, ref dataGridView, DocumentHolder.CurrentProjectDocument))
                {
                    ProgressUtilities.ShowByCode("globalCaptionProceedingData");

                    if (!string.IsNullOrWhiteSpace(parameterToSetName))
                    {
                        // This replaces the element list that came back from
                        // CalculateAreasGetDataFromDataGrid with the current grid selection. Only
                        // the category and the parameter name from that call are used further on.
                        selectedOrAllElements = BidDataUtils.GetSelectedElements(this.dataGridView);
                        // A single selected row widens the run to the whole category. For example,
                        // one selected row in a category of 12 elements processes all 12, while 3
                        // selected rows process just those 3.
                        if (selectedOrAllElements != null && selectedOrAllElements.Count == 1 && elementsCategory != null)
                        {
                            selectedOrAllElements = BidDataHolder.GetAllElementsAsElementsForCategory(elementsCategory.Id.IntegerValue);
                        }

                        if (selectedOrAllElements != null && selectedOrAllElements.Count > 0)
                        {
                            ZenneNia.Extentions.BID.ModifyElementsMenuItems.CalculateAreas calculateAreas = new ZenneNia.Extentions.BID.ModifyElementsMenuItems.CalculateAreas(DocumentHolder.UiApp);

                            // The sub-transaction covers only the Calculate call. The parameter
                            // writes that follow happen after EndSubTransaction(true), in the
                            // outer transaction.
                            StartSubTransaction();

                            // Calculate returns pairs of element and computed value. The value is
                            // written into parameterToSetName, not kept on the element.
                            List<TelveTor.ElementUtils.StorageClasses.ElementAndObject> elementsToUpdate = calculateAreas.Calculate(selectedOrAllElements);

                            EndSubTransaction(true);


                            if (elementsToUpdate != null && elementsToUpdate.Count > 0)
                            {

                                if (elementsToUpdate != null && elementsToUpdate.Count > 0)
                                {
                                    List<Element> affectedElements = new List<Element>();
                                    foreach (TelveTor.ElementUtils.StorageClasses.ElementAndObject elementAndObject in elementsToUpdate)
                                    {
                                        // Each write has its own try, so a failure on one element
                                        // does not stop the others.
                                        try
                                        {
                                            // Only elements whose SetParameterValue returned true
                                            // are collected. The grid refresh below therefore
                                            // covers just the elements that really changed.
                                            if (ParameterUtils.SetParameterValue(elementAndObject.Element, parameterToSetName, elementAndObject.Value))
                                            {
                                                affectedElements.Add(elementAndObject.Element);
                                            }
                                        }
                                        catch { }

                                    }
                                    if (affectedElements != null && affectedElements.Count > 0)
                                    {

                                        // Ends the transaction before the grid is refreshed. If no
                                        // element changed, this call is skipped and only the
                                        // finally block ends it.
                                        EndTransaction(false);

                                        // Adds the parameter to the grid's parameter lists when it
                                        // is missing. The returned flag tells RefreshDataLIGHT
                                        // whether a new parameter was added.
                                        bool addedParameter = AddToSelectedAndAllParametersIfNotExist(parameterToSetName, affectedElements);


                                        RefreshDataLIGHT(affectedElements, new List<string> { parameterToSetName }, addedParameter);
                                    }
                                }
                            }
                        }
                    }
                }
            }
            catch { }
            finally { EndTransaction(true); }

            // Hides the progress display shown earlier. This runs after the try/finally, so it
            // also runs when an exception was caught by the empty catch.
            ProgressUtilities.Hide();

            ExecuteUpdater = true;
        }

        #endregion 

        #region COPY_HOST_ELEMENT_MARK

        /// <summary>
        /// Sends the copy-host-mark command to the task executor.
        /// </summary>
        public void menuItemCopyHostElementMark_Click(Object sender, EventArgs e)
        {
            TaskExecutor.ExecuteTaskModalOrModless(() => menuItemCopyHostElementMark_ClickTask(sender, e),
                                       ModelessDomainName);
        }

        /// <summary>
        /// Copies each element's host mark into a text parameter. It first asks
        /// CopyHostElementMarkGetDataFromDataGridREFACTORED for the category, the parameter name
        /// and the elements, then hands them to CopyHostElementMarkCommand.CopyHostElementMark.
        /// </summary>
        public void menuItemCopyHostElementMark_ClickTask(Object sender, EventArgs e)
        {
            ExecuteUpdater = false;
            // These values, and the out flag below, are all filled by the data-gathering call that
            // follows.
            string parameterName = null;
            List<Element> selectedOrAllElements = null;
            DataGridView dataGridView = this.dataGridView;

            bool isTransactionStartedAndIsProgressBarVisible = false;
            Autodesk.Revit.DB.Category selectedCategory = null;
            // If this call returns false, the method does nothing except hide the progress display
            // and set ExecuteUpdater back.
            if (CopyHostElementMarkCommand.CopyHostElementMarkGetDataFromDataGridREFACTORED(out isTransactionStartedAndIsProgressBarVisible, ref selectedCategory, ref parameterName, ref selectedOrAllElements, ref dataGridView, DocumentHolder.CurrentProjectDocument, StorageType.String))
            {
                try
                {
                    StartTransaction(Localization.GetString("menuItemCopyHostElementMark"));
                    if (isTransactionStartedAndIsProgressBarVisible)
                    {
                        // When the flag is set, the parameter name from the data-gathering call is
                        // replaced with the one picked through InstaceTextParametersGetter for the
                        // chosen category, restricted to text parameters.
                        parameterName = InstaceTextParametersGetter.GetParameter(DocumentHolder.CurrentProjectDocument, selectedCategory, "", ParameterType.Text, "", 0, 0, false, false);
                    }
                    if (!string.IsNullOrWhiteSpace(parameterName))
                    {
                        // An empty element list falls back to the grid's selected elements of the
                        // chosen category. This check runs before the single-element check, so a
                        // selection of exactly one element in that category is then widened to the
                        // whole category.
                        if (selectedOrAllElements != null && selectedOrAllElements.Count == 0 && selectedCategory != null)
                        {
                            selectedOrAllElements = BidDataUtils.GetSelectedElementsOfCategory(dataGridView, selectedCategory.Id.IntegerValue);
                        }
                        // One element means the whole category. With two or more, only those
                        // elements are written.
                        if (selectedOrAllElements != null && selectedOrAllElements.Count == 1 && selectedCategory != null)
                        {
                            selectedOrAllElements = BidDataHolder.GetAllElementsAsElementsForCategory(selectedCategory.Id.IntegerValue);
                        }

                        if (selectedOrAllElements != null && selectedOrAllElements.Count > 0)
                        {
                            ProgressUtilities.ShowByCode("globalCaptionProceedingData");

                            // The transaction is ended early and the grid refreshed only when
                            // CopyHostElementMark reports success. Otherwise the finally block
                            // ends the transaction.
                            if (CopyHostElementMarkCommand.CopyHostElementMark(parameterName, selectedOrAllElements))
                            {

                                EndTransaction(false);

                                bool addedParameter = AddToSelectedAndAllParametersIfNotExist(parameterName, selectedOrAllElements);

                                // The refresh covers every element in the list that was passed in,
                                // not just the ones whose mark changed.
                                RefreshDataLIGHT(selectedOrAllElements, new List<string> { parameterName }, addedParameter);
                            }
                        }
                    }
                }
                catch { }
                finally { EndTransaction(); }
            }

            ProgressUtilities.Hide();

            ExecuteUpdater = true;
        }

        /// <summary>
        /// Sends the swing direction command to the task executor.
        /// </summary>
        public void menuItemSetSwingDirection_Click(Object sender, EventArgs e)
        {
            TaskExecutor.ExecuteTaskModalOrModless(() => menuItemSetSwingDirection_ClickTask(sender, e),
                               ModelessDomainName);
        }

        /// <summary>
        /// Writes each element's swing direction into a text parameter. It chooses the category,
        /// the parameter name and the elements the same way as the copy-host-mark command, and then
        /// calls SwingDirection.Write with its optional text arguments set to null and its flags
        /// set to false.
        /// </summary>
        public void menuItemSetSwingDirection_ClickTask(Object sender, EventArgs e)
        {
            ExecuteUpdater = false;
            string parameterName = null;
            List<Element> selectedOrAllElements = null;
            DataGridView dataGridView = this.dataGridView;

            bool isTransactionStartedAndIsProgressBarVisible = false;
            Autodesk.Revit.DB.Category selectedCategory = null;
            if (CopyHostElementMarkCommand.CopyHostElementMarkGetDataFromDataGridREFACTORED(out isTransactionStartedAndIsProgressBarVisible, ref selectedCategory, ref parameterName, ref selectedOrAllElements, ref dataGridView, DocumentHolder.CurrentProjectDocument, StorageType.String))
            {
                try
                {
                    StartTransaction(Localization.GetString("menuItemSetSwingDirection"));

                    if (isTransactionStartedAndIsProgressBarVisible)
                    {
                        parameterName = InstaceTextParametersGetter.GetParameter(DocumentHolder.CurrentProjectDocument, selectedCategory, "", ParameterType.Text, "", 0, 0, false, false);
                    }

                    if (!string.IsNullOrWhiteSpace(parameterName))
                    {
                        // Unlike the copy-host-mark command, this fallback and the widening below
                        // do not check selectedCategory for null before reading its Id.
                        if (selectedOrAllElements != null && selectedOrAllElements.Count == 0)
                        {
                            selectedOrAllElements = BidDataUtils.GetSelectedElementsOfCategory(dataGridView, selectedCategory.Id.IntegerValue);
                        }
                        if (selectedOrAllElements != null && selectedOrAllElements.Count == 1)
                        {
                            selectedOrAllElements = BidDataHolder.GetAllElementsAsElementsForCategory(selectedCategory.Id.IntegerValue);
                        }

                        if (selectedOrAllElements != null && selectedOrAllElements.Count > 0)
                        {
                            // The list is passed by ref, so the list used for the parameter lists
                            // and the refresh below is whatever SwingDirection.Write leaves in it.
                            if (SwingDirection.Write(DocumentHolder.CurrentProjectDocument, selectedCategory, parameterName, ref selectedOrAllElements, null,
                                null, false, null, false, false))
                            {
                                EndTransaction(false);

                                bool addedParameter = AddToSelectedAndAllParametersIfNotExist(parameterName, selectedOrAllElements);

                                RefreshDataLIGHT(selectedOrAllElements, new List<string> { parameterName }, addedParameter);
                            }
                        }
                    }
                }
                catch { }
                finally { EndTransaction(); }

            }
            // This method does not call ProgressUtilities.Hide before setting ExecuteUpdater back.
            ExecuteUpdater = true;
        }

        #endregion

        #region CALCULATE_BOW

        /// <summary>
        /// Sends the orientation calculation to the task executor.
        /// </summary>
        public void menuItemCalculateOrientation_Click(Object sender, EventArgs e)
        {
            TaskExecutor.ExecuteTaskModalOrModless(() => menuItemCalculateOrientation_ClickTask(sender, e),
                                       ModelessDomainName);
        }

        /// <summary>
        /// Saves each element's orientation into a text parameter through
        /// OrientationServices.SaveElementOrientation. The parameter and the category come from the
        /// same data-gathering call as the host-mark command.
        /// </summary>
        public void menuItemCalculateOrientation_ClickTask(Object sender, EventArgs e)
        {
            ExecuteUpdater = false;
            string parameterName = null;
            List<Element> selectedOrAllElements = null;
            DataGridView dataGridView = this.dataGridView;

            bool isTransactionStartedAndIsProgressBarVisible = false;
            Autodesk.Revit.DB.Category categoryToProcess = null;
            if (CopyHostElementMarkCommand.CopyHostElementMarkGetDataFromDataGridREFACTORED(out isTransactionStartedAndIsProgressBarVisible, ref categoryToProcess, ref parameterName, ref selectedOrAllElements, ref dataGridView, DocumentHolder.CurrentProjectDocument, StorageType.String))
            {
                try
                {
                    StartTransaction(Localization.GetString("menuItemCalculateOrientation"));
                    if (isTransactionStartedAndIsProgressBarVisible)
                    {
                        parameterName = InstaceTextParametersGetter.GetParameter(DocumentHolder.CurrentProjectDocument, categoryToProcess, "", ParameterType.Text, "", 0, 0, false, false);
                    }

                    if (!string.IsNullOrWhiteSpace(parameterName))
                    {
                        // Only the single-element widening applies here. An empty list is not
                        // replaced with the grid's selection, so nothing is written.
                        if (selectedOrAllElements != null && selectedOrAllElements.Count == 1)
                        {
                            selectedOrAllElements = BidDataHolder.GetAllElementsAsElementsForCategory(categoryToProcess.Id.IntegerValue);
                        }

                        if (selectedOrAllElements != null && selectedOrAllElements.Count > 0)
                        {
                            ProgressUtilities.ShowByCode("globalCaptionProceedingData");

                            List<Element> affectedElements = new List<Element>();
                            // Each element is saved on its own. Only those for which
                            // SaveElementOrientation returns true go into affectedElements, and
                            // only they are refreshed.
                            foreach (Element element in selectedOrAllElements)
                            {
                                if (OrientationServices.SaveElementOrientation(element, parameterName))
                                {
                                    affectedElements.Add(element);
                                }
                            }

                            // If no element was saved, the early EndTransaction and the refresh
                            // are skipped, and the finally block ends the transaction.
                            if (affectedElements != null && affectedElements.Count > 0)
                            {
                                EndTransaction(false);

                                bool addedParameter = AddToSelectedAndAllParametersIfNotExist(parameterName, affectedElements);

                                RefreshDataLIGHT(affectedElements, new List<string> { parameterName }, addedParameter);
                            }
                        }
                    }
                }
                catch { }
                finally { EndTransaction(); }
            }

            ProgressUtilities.Hide();

            ExecuteUpdater = true;
        }

        #endregion

        #region WRITE_FLIP_HAND_ORIENTATION

        /// <summary>
        /// Sends the hand/flip orientation command to the task executor.
        /// </summary>
        public void menuItemWriteHandFlipOrientation_Click(Object sender, EventArgs e)
        {
            TaskExecutor.ExecuteTaskModalOrModless(() => menuItemWriteHandFlipOrientation_ClickTask(sender, e),
                                       ModelessDomainName);
        }

        /// <summary>
        /// Writes whether each element is flipped or mirrored into a text parameter. It reuses
        /// SwingDirection.Write with the localized "not flipped/mirrored" and "flipped/mirrored"
        /// captions, sender.ToString() and flag values that differ from the swing direction
        /// command.
        /// </summary>
        public void menuItemWriteHandFlipOrientation_ClickTask(Object sender, EventArgs e)
        {
            ExecuteUpdater = false;

            string parameterName = null;
            List<Element> selectedOrAllElements = null;
            DataGridView dataGridView = this.dataGridView;

            bool isTransactionStartedAndIsProgressBarVisible = false;
            Autodesk.Revit.DB.Category categoryToProcess = null;

            if (CopyHostElementMarkCommand.CopyHostElementMarkGetDataFromDataGridREFACTORED(out isTransactionStartedAndIsProgressBarVisible, ref categoryToProcess, ref parameterName, ref selectedOrAllElements, ref dataGridView, DocumentHolder.CurrentProjectDocument, StorageType.String))
            {
                try
                {
                    StartTransaction(Localization.GetString("menuItemWriteHandFlipOrientation"));

                    if (isTransactionStartedAndIsProgressBarVisible)
                    {
                        parameterName = InstaceTextParametersGetter.GetParameter(DocumentHolder.CurrentProjectDocument, categoryToProcess, "", ParameterType.Text, "", 0, 0, false, false);
                    }

                    if (!string.IsNullOrWhiteSpace(parameterName))
                    {
                        // As in the orientation command, only a single element is widened to its
                        // whole category. An empty list writes nothing.
                        if (selectedOrAllElements != null && selectedOrAllElements.Count == 1)
                        {
                            selectedOrAllElements = BidDataHolder.GetAllElementsAsElementsForCategory(categoryToProcess.Id.IntegerValue);
                        }

                        if (selectedOrAllElements != null && selectedOrAllElements.Count > 0)
                        {
                            // The two localized strings are the values written for the two states,
                            // and the menu item text is passed as sender.ToString(). The list is
                            // passed by ref, so the refresh below uses the list Write leaves
                            // behind.
                            if (SwingDirection.Write(DocumentHolder.CurrentProjectDocument, categoryToProcess, parameterName, ref selectedOrAllElements, Localization.GetString("globalCaptionNotFlippedMirrored"),
                                Localization.GetString("globalCaptionFlippedMirrored"),
                                true,
                                sender.ToString(),
                                true, false))
                            {
                                EndTransaction(false);

                                bool addedParameter = AddToSelectedAndAllParametersIfNotExist(parameterName, selectedOrAllElements);

                                RefreshDataLIGHT(selectedOrAllElements, new List<string> { parameterName }, addedParameter);
                            }
                        }
                    }
                }
                catch { }
                finally { EndTransaction(); }
            }
            // There is no ProgressUtilities.Hide here either before ExecuteUpdater is set back.
            ExecuteUpdater = true;
        }
        #endregion

        #region REPLACE_TYPE

        /// <summary>
        /// Sends the type replacement to the task executor.
        /// </summary>
        public void menuItemReplaceType_Click(Object sender, EventArgs e)
        {
            TaskExecutor.ExecuteTaskModalOrModless(() => menuItemReplaceType_ClickTask(sender, e),
                                       ModelessDomainName);
        }

        /// <summary>
        /// Switches the selected family instances to a type picked in the category browser, keeping
        /// the values of the parameters shown in the grid's selected columns. Any exception is
        /// logged through DebugUtils. The finally block ends the transaction whether or not it was
        /// started.
        /// </summary>
        public void menuItemReplaceType_ClickTask(Object sender, EventArgs e)
        {
            ExecuteUpdater = false;
            try
            {
                List<Element> selectedElements = BidDataUtils.GetSelectedElements(dataGridView);

                if (selectedElements != null && selectedElements.Count > 0)
                {
                    // The selected column names are read before the dialog opens. They decide
                    // which parameter values are saved and restored around each type change.
                    List<string> selectedColumnsNames = TelveTor.Utilities.DgvUtils.GetSelectedColumnsNames(dataGridView);

                    // When CheckIfChangeTypeIsAvailable returns false for the selection, no dialog
                    // is shown.
                    if (ElementInfoUtils.CheckIfChangeTypeIsAvailable(selectedElements))
                    {
                        CategoryBrowserForm categoryBrowserForm = new CategoryBrowserForm(null);

                        categoryBrowserForm.ShowKeepOldDimensionsCheckBox(false);
                        categoryBrowserForm.buttonEditFamilySetVisible(false);
                        categoryBrowserForm.buttonCloseVisible(true);
                        categoryBrowserForm.buttonOkVisible(true);

                        // The type list is built from the first selected element's category, so
                        // the other selected elements are expected to accept a type from that
                        // category. IsValidType below filters out those that do not.
                        categoryBrowserForm.InitializeForTypeChange(DocumentHolder.UiApp, selectedElements[0].Category.Id, selectedElements);
                        categoryBrowserForm.Text = Localization.GetString("menuItemReplaceElement");
                        if ((categoryBrowserForm.ShowDialog() == DialogResult.OK))
                        {
                            // The transaction opens only after the user confirms, and it is named
                            // after the menu item text.
                            StartTransaction(sender.ToString());
                            if (categoryBrowserForm.SelectedElementId != null)
                            {
                                // Avoids a second progress window when one is already on screen.
                                if (!Tallenex.Gui.Forms.Progress.IsShown)
                                {
                                    ProgressUtilities.Show(Localization.GetString("globalCaptionProceedingData"), true);
                                }

                                //save parameters
                                List<ParameterInformation> savedParameters = null;
                                bool parametersChanged = false;
                                foreach (Element element in selectedElements)
                                {
                                    // Elements for which the chosen type is not valid are skipped
                                    // and keep their current type.
                                    if (element.IsValidType(categoryBrowserForm.SelectedElementId))
                                    {
                                        // Elements that already have the chosen type are left
                                        // alone, so they do not set parametersChanged. The cast
                                        // assumes elements that pass IsValidType are
                                        // FamilyInstance objects.
                                        if (((element as FamilyInstance).Symbol).Id != categoryBrowserForm.SelectedElementId)
                                        {
                                            // Save, change and restore must run in this order.
                                            // Values are read from the old type before
                                            // ChangeTypeId and written back by name afterwards, so
                                            // the selected columns keep their values.
                                            savedParameters = ParameterInformation.SaveParameters((element as FamilyInstance), selectedColumnsNames);
                                            element.ChangeTypeId(categoryBrowserForm.SelectedElementId);
                                            ParameterInformation.RestoreParameterByName((element as FamilyInstance), savedParameters);
                                            parametersChanged = true;
                                        }

                                    }
                                }

                                // If no element actually changed type, the transaction is left to
                                // the finally block and the grid is not refreshed.
                                if (parametersChanged)
                                {
                                    EndTransaction(false);

                                    // Refreshes the selected elements, including the saved
                                    // parameter values, after the transaction ends. The list
                                    // passed is the full selection, including elements that were
                                    // skipped.
                                    RefreshDataLightByUpdatingInfoAndSavedParameters(selectedElements);

                                    ProgressUtilities.Hide();
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception ex) { TelveTor.DebugUtilities.DebugUtils.WriteLine(" ReplaceFamilyType()  ", ex); }
            finally
            {
                EndTransaction();
            }
            // Runs after the finally block, so the progress display is hidden even when no type
            // change happened or an exception was logged.
            ProgressUtilities.Hide();

            ExecuteUpdater = true;
        }

        #endregion

        #region CHANGE_TYPE

        /// <summary>
        /// Hands menuItemChangeType_ClickTask to the task executor under the same modeless domain
        /// name as the other commands.
        /// </summary>
        public void menuItemChangeType_Click(Object sender, EventArgs e)
        {
            TaskExecutor.ExecuteTaskModalOrModless(() => menuItemChangeType_ClickTask(sender, e),
                                       ModelessDomainName);
        }

        #endregion
    }

}
