/*
 * Implements commands for a Revit element browser's modify panel. It writes computed coordinate
 * text into a text parameter, and it opens category browser dialogs that replace windows,
 * skylights, doors or curtain walls with chosen families. It also decides whether the
 * replace-window and replace-door commands apply to a selection, and narrows the browser grid to
 * the current Revit selection. Click handlers pass their work to
 * TaskExecutor.ExecuteTaskModalOrModless. Each replace task pairs a CategoryBrowserForm with a
 * CategoryBrowserController, whose registered callback performs the replacement when the dialog is
 * confirmed.
 */
using Tallenex.Mui;
using ZenneNia.Extentions.Common.Controls.Modify2.Controllers.ModifyModlessFormControls;
using ZenneNia.Extentions.Common.Controls.Modify2MenuCommands;
using ZenneNia.Extentions.Common.Controls.SortMark;
using ZenneNia.Extentions.Common.Interfaces;
using ZenneNia.Extentions.Forms;
using ZenneNia.Extentions.Utilities;
using TelveTor.ElementExtentions;
using TelveTor.ElementUtils;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Architecture;
using Autodesk.Revit.DB.ExtensibleStorage;
using Autodesk.Revit.DB.Mechanical;
using Autodesk.Revit.UI.Selection;
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Text;
using System.Windows.Forms;
using System.Xml.Linq;
using TelveTor.DebugUtilities;
using TelveTor.MepUtils;
using Autodesk.Revit.DB.Plumbing;
using Autodesk.Revit.UI;
using ZenneNia.ExcelReader;
using TelveTor.Geometry;

namespace ZenneNia.Extentions.Common.Controls.Modify2.Controllers
{
    public partial class Modify2CommonCommandsCntroller : ElementInfoControlerModify2, IModifyElementsController2
    {
        /// <summary>
        /// Computes a coordinate string for each target element according to pointType and stores
        /// it in a text parameter, then refreshes the grid so that parameter's column shows the new
        /// values.
        /// </summary>
        void CalculateCoordinates(CalculateCoordinates.CurveCalculationtype pointType)
        {
            string paramName = null;
            List<Element> elements = null;
            System.Windows.Forms.DataGridView dataGridView = _elementBrowser.bidBrowser.DataGridView;
            bool hasCategory = false;
            Category categorySource = null;
            // Reads the parameter name, source category and candidate elements from the grid
            // through the ref and out arguments; nothing happens at all unless this returns true.
            if (CopyHostElementMarkCommand.CopyHostElementMarkGetDataFromDataGridREFACTORED(out hasCategory, ref categorySource, ref paramName, ref elements, ref dataGridView, _uiApp.ActiveUIDocument.Document, StorageType.String))
            {
                try
                {
                    // The transaction opened here is committed in the finally block on every path
                    // after this point, including the early return below and any exception that
                    // the empty catch swallows.
                    StartTransactionForModeless(Localization.GetString("menuItemCalculateCoordinates"));
                    if(hasCategory)
                    {
                        // When the grid data came from a category, the parameter name is replaced
                        // by whatever this helper returns for that category, asking for a text
                        // parameter.
                        paramName = InstaceTextParametersGetter.GetParameter(_uiApp.ActiveUIDocument.Document, categorySource, "", ParameterType.Text);
                    }
                    if(string.IsNullOrWhiteSpace(paramName))
                    {
                        // Returning inside the try still runs the finally block, so the
                        // transaction that was just started is committed with no changes.
                        return;
                    }

                    // An empty element list falls back to the browser's selected elements of the
                    // source category.
                    if (elements.Count == 0)
                    {
                        elements = _elementBrowser.GetSelectedElementsCategory(categorySource.Id.IntegerValue);
                    }
                    // A single element widens to every element of the category. Because this check
                    // follows the one above, an empty list whose fallback yields one element is
                    // also widened, so one selected door means all doors get coordinates.
                    if (elements.Count == 1)
                    {
                        elements = _elementBrowser.GetAllElementsAsElementsForCategory(categorySource.Id.IntegerValue);
                    }
                    CalculateCoordinates _calculateCoordinates = new  CalculateCoordinates(_uiApp, true);
                    foreach (Element e in elements)
                    {
                        Parameter param = ParameterUtils.GetParameter(e, paramName);
                        // Elements that lack the parameter, or whose parameter is not of Text
                        // type, are skipped silently.
                        if (param != null && param.Definition.ParameterType == ParameterType.Text)
                        {
                            string newValue = _calculateCoordinates.CalculateCoordinatess(e, pointType);
                            param.Set(newValue);
                        }
                    }
                    // An empty definition dictionary is passed, so this call gets no extra
                    // definitions from this method.
                    Dictionary<string, SharedParameters.Definition> params4SharedFile = new Dictionary<string, SharedParameters.Definition>();
                    Utilities.SharedParameters.CreateSharedParametersNew(_uiApp.ActiveUIDocument.Document, InstaceTextParametersGetter.tools4RevitSharedFile, "", params4SharedFile);
                    // These three calls make sure the written parameter is listed, selected as a
                    // visible column and refreshed in the grid.
                    _elementBrowser.AddToAllParametersIfNeeded(paramName, elements);
                    _elementBrowser.AddToSelectedParameters(paramName);
                    _elementBrowser.RefreshDataLIGHT(paramName, null, true, true);                    
                }
                catch { }
                finally
                {
                    CommitModelessTransaction(false);
                }
            }
        }

        /// <summary>
        /// Thin wrapper so the replace work runs through the executor rather than directly inside
        /// the click event.
        /// </summary>
        void ReplaceWindowClick(Object sender, EventArgs e)
        {
            TaskExecutor.ExecuteTaskModalOrModless(() => ReplaceWindowClickTask(sender, e));
        }

        void ReplaceWindowClickTask(Object sender, EventArgs e)
        {
            // The browser's selected elements are converted to integer ids, which are what the
            // category browser and its controller take.
            List<Element> selectedElements = _elementBrowser.GetSelectedElements();
            List<int> selectedElementsIntIds = GeneralUtils.GetElementIds(selectedElements);
            ElementId elementIdTool = new ElementId(BuiltInCategory.OST_Windows);

            System.Windows.Forms.Form invisibleForm = new System.Windows.Forms.Form();
            CategoryBrowserForm cb = new CategoryBrowserForm(null);

            // An all-skylight selection gets the skylight replacement callback and a family list
            // limited to skylight families. Any other selection gets the window callback, and
            // skylight families are excluded from its list.
            if (SelectionUtils.isAllSelectedSkylights(selectedElementsIntIds, _elementBrowser.uiApp))
            {
                CategoryBrowserController cbController = new CategoryBrowserController();
                // The controller is initialized and its callbacks are registered on the form
                // before the form itself is initialized with that controller.
                cbController.Initialize(_elementBrowser.uiApp, elementIdTool, selectedElementsIntIds, invisibleForm);
                cb.buttonOkCallBack(cbController.replaceWithSkylightCall);
                cb.cbKeepOldDimensionsCallBack(cbController.cbKeepOldDimensionsCheckedChanged);
                cb.Initialize(_elementBrowser.uiApp, elementIdTool, selectedElementsIntIds, invisibleForm, cbController);
                int builtInCategoryId = 4;
                cb.IncludeOnlyCategoryFamilyHavingBuiltinParameter(elementIdTool, BuiltInParameter.FAMILY_TYPE_IS_SKYLIGHT, StorageType.Integer, builtInCategoryId);
            }
            else
            {
                CategoryBrowserController cbController = new CategoryBrowserController();
                cbController.Initialize(_elementBrowser.uiApp, elementIdTool, selectedElementsIntIds, invisibleForm);
                cb.buttonOkCallBack(cbController.replaceWithWindowCall);
                cb.cbKeepOldDimensionsCallBack(cbController.cbKeepOldDimensionsCheckedChanged);
                cb.Initialize(_elementBrowser.uiApp, elementIdTool, selectedElementsIntIds, invisibleForm, cbController);
                cb.buttonTypeNameConfigurationVisible(true);
                int builtInCategoryId = 4;
                cb.ExcludeCategoryFamilyHavingBuiltinParameter(elementIdTool, BuiltInParameter.FAMILY_TYPE_IS_SKYLIGHT, StorageType.Integer, builtInCategoryId);
            }
            cb.SetFormCaption(Localization.GetString("menuItemReplaceWindow"));
            cb.ShowDialog();
        }

        /// <summary>
        /// Decides whether the replace-window command applies. It returns false if any non-null
        /// element belongs to a document other than the active UI document.
        /// </summary>
        public bool SetReplaceWindowVisible(List<Element> selectedElements, UIApplication uiApp)
        {
            int categoryCounter = 0;
            foreach (var el in selectedElements)
            {
                if (el != null && !DocumentUtils.IsActiveUIDocument(uiApp, el.Document))
                {
                    return false;
                }
            }

            // Indexes the first element directly, so the list needs at least one element. That
            // first element's category picks the branch.
            if (selectedElements[0].Category.Id.IntegerValue == (int)BuiltInCategory.OST_Windows)
            {
                var selectedElementsIntIds = GeneralUtils.GetElementIds(selectedElements);
                // A selection that mixes skylights with plain windows is rejected. Every other
                // window selection returns true, whether or not it is all skylights.
                if (SelectionUtils.isAtLeastOneSkylightAndOneWindow(selectedElementsIntIds, _uiApp))
                {
                    return false;
                }
                if (SelectionUtils.isAllSelectedSkylights(selectedElementsIntIds, _uiApp))
                {
                    return true;
                }
                return true;
            }
            else
            {
                // Counts windows and returns true only when every element is a window; an element
                // without a category returns false at once.
                foreach (var el in selectedElements)
                {
                    if (el.Category == null)
                        return false;
                    if (el.Category.Id.IntegerValue == (int)BuiltInCategory.OST_Windows)
                    {
                        categoryCounter++;
                    }
                }
                if (categoryCounter == selectedElements.Count && categoryCounter != 0)
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Returns true only for a non-empty selection in which every element is in the active
        /// document and is a door. Three doors give counter 3 against count 3, so true; two doors
        /// and a wall give 2 against 3, so false; an empty list gives 0, so false.
        /// </summary>
        public bool SetReplaceDoorVisible(List<Element> selectedElements, UIApplication uiApp)
        {
            int categoryCounter = 0;
            foreach (var el in selectedElements)
            {
                if (!DocumentUtils.IsActiveUIDocument(uiApp, el.Document))
                    return false;
                if (el.Category == null)
                    return false;
                if (el.Category.Id.IntegerValue == (int)BuiltInCategory.OST_Doors)
                {
                    categoryCounter++;
                }
            }
            if (categoryCounter == selectedElements.Count && categoryCounter != 0)
            {
                return true;
            }
            return false;
        }

        void ReplaceDoorClick(Object sender, EventArgs e)
        {
            TaskExecutor.ExecuteTaskModalOrModless(() => ReplaceDoorClickTask(sender, e));
        }

        void ReplaceDoorClickTask(Object sender, EventArgs e)
        {
            List<Element> selectedElements = _elementBrowser.GetSelectedElements();
            // Elements with no Location are dropped before their ids are collected, so the door
            // replacement only receives located elements.
            selectedElements.RemoveAll(x => x.Location == null);
            List<int> selectedElementsIntIds = GeneralUtils.GetElementIds(selectedElements);
            // Uses the doors category as the source of the replacement families, and also shows
            // the keep-old-dimensions check box.
            ElementId elementIdTool = new ElementId(BuiltInCategory.OST_Doors);
            System.Windows.Forms.Form invisibleForm = new System.Windows.Forms.Form();
            CategoryBrowserForm cb = new CategoryBrowserForm(null);
            CategoryBrowserController cbController = new CategoryBrowserController();
            cbController.Initialize(_uiApp, elementIdTool, selectedElementsIntIds, invisibleForm);
            cb.buttonOkCallBack(cbController.replaceWithDoorCall);
            cb.cbKeepOldDimensionsCallBack(cbController.cbKeepOldDimensionsCheckedChanged);

            cb.Initialize(_uiApp, elementIdTool, selectedElementsIntIds, invisibleForm, cbController);
            cb.ShowKeepOldDimensionsCheckBox(true);
            cb.buttonTypeNameConfigurationVisible(true);
            cb.SetFormCaption(Localization.GetString("menuItemReplaceDoor"));
            cb.ShowDialog();
        }

        void ReplaceCurtainWallClick(Object sender, EventArgs e)
        {
            TaskExecutor.ExecuteTaskModalOrModless(() => ReplaceCurtainWallClickTask(sender, e));
        }

        void ReplaceCurtainWallClickTask(Object sender, EventArgs e)
        {
            List<Element> selectedElements = _elementBrowser.GetSelectedElements();
            List<int> selectedElementsIntIds = GeneralUtils.GetElementIds(selectedElements);
            // The windows category is used here because the curtain wall is replaced with window
            // families; skylight families are excluded from that list.
            ElementId elementIdTool = new ElementId(BuiltInCategory.OST_Windows);
            System.Windows.Forms.Form invisibleForm = new System.Windows.Forms.Form();
            CategoryBrowserForm cb = new CategoryBrowserForm(null);
            CategoryBrowserController cbController = new CategoryBrowserController();
            cbController.Initialize(_uiApp, elementIdTool, selectedElementsIntIds, invisibleForm);
            cb.buttonOkCallBack(cbController.replaceCurtainWallWithWindowCall);
            cb.cbKeepOldDimensionsCallBack(cbController.cbKeepOldDimensionsCheckedChanged);

            cb.Initialize(_uiApp, elementIdTool, selectedElementsIntIds, invisibleForm, cbController);
            int builtInCategoryId = 4;
            cb.ExcludeCategoryFamilyHavingBuiltinParameter(elementIdTool, BuiltInParameter.FAMILY_TYPE_IS_SKYLIGHT, StorageType.Integer, builtInCategoryId);
            cb.ShowKeepOldDimensionsCheckBox(true);
            cb.buttonTypeNameConfigurationVisible(true);
            cb.SetFormCaption(Localization.GetString("menuItemReplaceCurtainWallWithWindow"));
            cb.ShowDialog();
        }

        /// <summary>
        /// Narrows the browser's selected set to the given Revit elements, or to the current Revit
        /// selection when none are given, and redraws the grid for the tree's first node.
        /// </summary>
        public void FilterSelectedElements(SelElementSet es = null)
        {
            TreeNode selectedCategoryTreeNode = null;
            try
            {
                // A tree with no nodes throws here; the exception is swallowed and the method
                // returns without changing anything.
                selectedCategoryTreeNode = _elementBrowser.bidBrowser.treeView.Nodes[0];
            }
            catch { }
            if (selectedCategoryTreeNode == null)
            {
                return;
            }

            var elements = _elementBrowser._allElements;
            // The selected set is reset before the selection is checked, so an empty selection
            // still leaves the browser with nothing selected.
            _elementBrowser.selectedElements = new HashSet<ElementInfoCS>();
            if (es == null || es.Size == 0)
            {
                es = GetSelectedElementsOfBrowserCategories();                
            }
            if (es.Size == 0)
            {
                return;
            }

            foreach (Element e in es)
            {
                var ei = new ElementInfoCS(e, true);
                // Matches on FullId against the cached element list. An element is added only when
                // exactly one cached entry matches, so missing ids and duplicate ids are both
                // skipped.
                var items = elements.Where(item => item.FullId == ei.FullId).ToList();
                if (items.Count == 1)
                {
                    ElementInfoCS eClone = items.FirstOrDefault();
                    _elementBrowser.selectedElements.Add(eClone);
                }
            }
            
            // Rebuilds the temporary table for the root node, shows it, then runs the tree-select
            // handler directly so the dependent views update.
            var dt = _elementBrowser.bidBrowser.GetTmpTable();
            _elementBrowser.bidBrowser.ViewGridRows(dt, selectedCategoryTreeNode);
            _elementBrowser.bidBrowser.ShowTmpTable(dt);
            _elementBrowser.bidBrowser_TreeAfterSelect(null, null);
        }
        
        /// <summary>
        /// Returns the active selection with every element removed whose category id is not a key
        /// in the browser's category collection.
        /// </summary>
        public SelElementSet GetSelectedElementsOfBrowserCategories()
        {
            SelElementSet allSelElemnts = _elementBrowser.uiApp.ActiveUIDocument.Selection.Elements;
            var categoriesd = _elementBrowser.GetAllElementsCategories();

            bool removed = true;
            while (removed)
            {
                removed = false;
                foreach (Element el in allSelElemnts)
                {
                    bool found = false;
                    foreach (var item in categoriesd)
                    {
                        if (item.Key == el.Category.Id.IntegerValue)
                        {
                            found = true;
                            break;
                        }
                    }
                    if (!found)
                    {
                        // The scan breaks right after each Remove, so enumeration never continues
                        // over the changed set; the while loop then restarts until a full pass
                        // removes nothing. For example, with a selection of a wall, a door and a
                        // view and browser categories walls and doors, pass one removes the view
                        // and pass two ends the loop.
                        allSelElemnts.Remove(el);
                        removed = true;
                        break;
                    }
                }
            }
            
            return allSelElemnts;
        }

        /// <summary>
        /// Does nothing here; it is virtual so derived controllers can add work after the menu
        /// commands are set up.
        /// </summary>
        public virtual void AfterInitalizeMenuCommands()
        {

        }
    }
}
