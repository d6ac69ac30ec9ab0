/*
 * Keeps a grid of model elements in step with the Revit document. Releasing the left mouse button
 * on the grid selects the matching elements in the project. Context-menu commands refresh the
 * view, show the selected elements, isolate them in the active view by hiding everything else, and
 * unhide what was hidden. InitializeConroller must run after construction; it wires the commands
 * and events and sets _isLoaded, which gates SelectElementsInProject. HiddenElements is shared by
 * isolate, unhide and the form-closing handler, which puts hidden elements back when the form
 * closes. Outer transactions are opened only when FormDialogType is modless.
 */
using System;
using System.Collections.Generic;
using System.Text;

using System.Windows.Forms;
using System.Drawing;
using System.Xml.Serialization;

// Revit API
using Autodesk.Revit.UI;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;

using ZenneNia.Extentions.Common.Controls.Modify2.Controllers.ModifyModlessFormControls;
using ZenneNia.Extentions.BIDGUI.UserControls;
using ZenneNia.Extentions.BIDGUI.Utils;
using TelveTor.ElementExtentions;
using TelveTor.ElementUtils;
using TelveTor.Global;
using TelveTor.MepUtils;
using TelveTor.Utilities;
using Tallenex.Mui;
using ZenneNia.Extentions.BIDGUI.CommandManager;
using ZenneNia.Extentions.BIDGUI.CommandsController;
using ZenneNia.Extentions.Utilities;


namespace ZenneNia.Extentions.BIDGUI.ElementViewController
{
    public class ElementViewControl
    {
        protected DocumentContainer _docHolder;
        protected UcBidData _bidData;

        /// <summary>
        /// Filled by SelectElementsInProject from the grid's selected rows. It stays null until
        /// that method first runs with _isLoaded true; if it is still null, the loops in
        /// ShowElement and IsoleteSelectedElementsInDataGrid throw, the outer catch absorbs it, and
        /// nothing happens.
        /// </summary>
        protected List<Element> _selectedElements;
        /// <summary>
        /// Elements this controller hid in the active view; created lazily by HiddenElements.
        /// </summary>
        private ElementSet _hiddenElements;
        /// <summary>
        /// Selection sync is on only while this is true: set at the end of InitializeConroller,
        /// cleared during a left mouse press and between the Before and After column-select or
        /// delete events.
        /// </summary>
        public bool _isLoaded = false;

        /// <summary>
        /// Falls back to an empty string when no grid control is attached.
        /// </summary>
        private string ModelessDomainName
        {
            get
            {
                if (_bidData != null)
                {
                    return _bidData.ModelessDomainName;
                }
                else { return ""; }
            }
        }

        public ElementSet HiddenElements
        {
            get
            {
                if (_hiddenElements == null)
                {
                    _hiddenElements = new ElementSet();
                }
                return _hiddenElements;
            }
        }

        /// <summary>
        /// When modless, IsolateElements and UnhideHiddenElements start and commit their own outer
        /// transaction; for any other value only the sub-transaction calls are made.
        /// </summary>
        public FormDialogType FormDialogType = FormDialogType.modless;
        /// <summary>
        /// False between the Before and After column-select or delete events, so grid clicks in
        /// that window neither clear nor set _isLoaded and push no selection.
        /// </summary>
        public bool _execute = true;

        /// <summary>
        /// Only stores the grid and the document container; no handlers are attached until
        /// InitializeConroller is called.
        /// </summary>
        public ElementViewControl(UcBidData formBidBrowser, 
                                  string elementObjectColumnName,  
                                  DocumentContainer docHolder)
             
        {
            _bidData = formBidBrowser;
            _docHolder = docHolder;
        }
        
        /// <summary>
        /// Each of the four commands is registered with the command manager, and a context-menu
        /// item is added under the same constant, which serves as both its name and its caption.
        /// Calling this twice would subscribe every event handler twice.
        /// </summary>
        public virtual void InitializeConroller()
        {
            if (_bidData.CommandsController != null)
            {
                _bidData.CommandsController._commandManager.Commands.Add(new Command(GlobalConstants.menuItemRefreshView,
                                            new Command.ExecuteHandler(menuItemRefreshView_Click), null));


                _bidData.CommandsController._commandManager.Commands.Add(new Command(GlobalConstants.menuItemShowElementById,
                                            new Command.ExecuteHandler(menuItemShowElementById_Click), null));

                _bidData.CommandsController._commandManager.Commands.Add(new Command(GlobalConstants.menuItemIsolateSelectedElementsInActiveView,
                                            new Command.ExecuteHandler(menuItemIsolateSelectedElementsInActiveView_Click), null));

                _bidData.CommandsController._commandManager.Commands.Add(new Command(GlobalConstants.menuItemUnhideHiddenElements,
                                                           new Command.ExecuteHandler(menuItemUnhideHiddenElements_Click), null));

                ToolStripMenuItem tsm = BidDataCommandsController.CreateToolStripMenuItem(GlobalConstants.menuItemRefreshView,
                                                                             GlobalConstants.menuItemRefreshView,
                                                            "", "");
                _bidData.CommandsController._contextMenuItems.Add(tsm.Name, tsm);


                tsm = BidDataCommandsController.CreateToolStripMenuItem(GlobalConstants.menuItemShowElementById,
                                                                              GlobalConstants.menuItemShowElementById,
                                                             "","");
                _bidData.CommandsController._contextMenuItems.Add(tsm.Name, tsm);

                tsm = BidDataCommandsController.CreateToolStripMenuItem(GlobalConstants.menuItemIsolateSelectedElementsInActiveView,
                                                                             GlobalConstants.menuItemIsolateSelectedElementsInActiveView,
                                                            "","");
                _bidData.CommandsController._contextMenuItems.Add(tsm.Name, tsm);

                tsm = BidDataCommandsController.CreateToolStripMenuItem(GlobalConstants.menuItemUnhideHiddenElements,
                                                                             GlobalConstants.menuItemUnhideHiddenElements,
                                                            "", "");
                _bidData.CommandsController._contextMenuItems.Add(tsm.Name, tsm);
            }


            // Selection sync is switched off before columns are re-chosen or rows deleted, then
            // switched back on and re-applied afterwards. This stops a half-changed grid from
            // driving the Revit selection.
            _bidData.BeforeSelectColumns += DisableSelection;
            _bidData.AfterSelectColumns += EnableSelectionAndSelect;

            _bidData.BeforeDelete += DisableSelection;
            _bidData.AfterDelete += EnableSelectionAndSelect;

            // The press clears _isLoaded and the release sets it again and selects, so the Revit
            // selection is updated once per click instead of while the button is held.
            _bidData.dataGridView.MouseUp += dataGridView_MouseUp;
            _bidData.dataGridView.MouseDown += dataGridView_MouseDown;

            // If the control is not on a form, the failure is ignored and hidden elements are not
            // restored when the window closes.
            try
            {
                _bidData.FindForm().FormClosing += ElementViewControl_FormClosing;
            }
            catch { }
            _isLoaded = true;
        }



        private void dataGridView_MouseDown(object sender, MouseEventArgs e)
        {
            if (e.Button == MouseButtons.Left && _execute)
            {
                _isLoaded = false;
            }
        }


        private void dataGridView_MouseUp(object sender, MouseEventArgs e)
        {
            if (e.Button == MouseButtons.Left && _execute)
            {
                _isLoaded = true;
                SelectElementsInProject(true);
            }
        }

        /// <summary>
        /// Any failure while refreshing is ignored.
        /// </summary>
        private void menuItemRefreshView_Click(object sender, EventArgs e)
        {
            try
            {
                _docHolder.RefreshActiveView();
            }
            catch { }
        }


        public virtual void menuItemShowElementById_Click(object sender, EventArgs e)
        {
            ShowElement();
        }

        /// <summary>
        /// Re-reads the grid selection without a view refresh. It keeps non-null elements that do
        /// not come from a linked document and passes them to ViewUtils.ShowElements. A failing
        /// check on one element skips only that element.
        /// </summary>
        public virtual void ShowElement()
        {
            try
            {
                SelectElementsInProject(false);

                ElementSet toShowElements = new ElementSet();
                foreach (Element el in _selectedElements)
                {
                    try
                    {
                        if (el != null && !DocumentUtils.IsElementLinked(el, _docHolder.CurrentProjectDocument))
                        {
                            toShowElements.Insert(el);
                        }
                    }
                    catch { }
                }
                ViewUtils.ShowElements(_docHolder.ActiveUiDocument, toShowElements);
            }
            catch { }
        }


        /// <summary>
        /// Runs the isolate through TaskExecutor under the grid's modeless domain name.
        /// </summary>
        public virtual void menuItemIsolateSelectedElementsInActiveView_Click(object sender, EventArgs e)
        {
            TaskExecutor.ExecuteTaskModalOrModless(() => IsoleteSelectedElementsInDataGrid(), ModelessDomainName);
        }

        /// <summary>
        /// Filters like ShowElement but without a per-element catch, so one failing check aborts
        /// the whole isolate. Example: three selected rows, one from a linked model, isolate the
        /// other two; if none remain, nothing is hidden.
        /// </summary>
        public void IsoleteSelectedElementsInDataGrid()
        {
            try
            {
                SelectElementsInProject(false);

                ElementSet toHideElements = new ElementSet();
                foreach (Element el in _selectedElements)
                {
                    if (el != null && !DocumentUtils.IsElementLinked(el, _docHolder.CurrentProjectDocument)) 
                    { 
                        toHideElements.Insert(el);
                    }
                }

                 
                if (toHideElements != null && toHideElements.Size > 0)
                {
                    InitIsolateElements(toHideElements);
                }
            }
            catch { }
        }

        /// <summary>
        /// Targets the document's active view and does nothing when there is none.
        /// </summary>
        public virtual void InitIsolateElements(ElementSet elementsToIsolate)
        {
            try
            {
                Autodesk.Revit.DB.View view = _docHolder.CurrentProjectDocument.ActiveView;
                if (view != null)
                {
                    IsolateElements(elementsToIsolate, view);
                }
            }
            catch { }
        }

        /// <summary>
        /// Hides every non-type element in the view except elementsToIsolate. First, earlier hidden
        /// elements are unhidden; UnhideHiddenElements empties HiddenElements when it unhides
        /// anything, so isolations do not pile up. Then the view's remaining elements that are
        /// local, hideable and not yet hidden are added to HiddenElements and hidden.
        /// </summary>
        public virtual void IsolateElements(ElementSet elementsToIsolate, Autodesk.Revit.DB.View view)
        {
            if (FormDialogType == FormDialogType.modless)
                _docHolder.StartTransaction(Localization.GetString("menuItemIsolateSelectedElementsInActiveView"), null);

            try
            {
                _docHolder.StartSubTransaction();

                if (HiddenElements.Size > 0)
                {
                    UnhideHiddenElements(HiddenElements);
                }

                FilteredElementCollector fec = new FilteredElementCollector(view.Document, view.Id);
                List<ElementId> ilementIds = GeneralUtils.ConvertToListOfIds(elementsToIsolate);
                ICollection<Element> elements = fec.WhereElementIsNotElementType().Excluding(ilementIds).ToElements();
                foreach (Element el in elements)
                {
                    if (!DocumentUtils.IsElementLinked(el, _docHolder.CurrentProjectDocument) && el.CanBeHidden(view) && !el.IsHidden(view))
                    {
                        HiddenElements.Insert(el);
                    }
                }

                try
                {
                    ViewUtils.HideElements(view, HiddenElements);
                }
                catch { }

                // The sub-transaction is committed and the view regenerated before HiddenElements
                // is checked against the view's hidden state.
                _docHolder.CommitSubTransaction(false);
                _docHolder.RegenerateWithRefreshActiveView();

                foreach (Element el in HiddenElements)
                {
                    if (!el.IsHidden(view))
                    {
                        HiddenElements.Erase(el);
                    }
                }

                if (FormDialogType == FormDialogType.modless)
                    _docHolder.CommitTransaction(false);
            }
            catch { }
            finally
            {
                // These calls with true run on every path, including after the explicit commits
                // with false above.
                _docHolder.CommitSubTransaction(true);
                
                if (FormDialogType == FormDialogType.modless)
                    _docHolder.CommitTransaction(true);
            }
        }

        private void menuItemUnhideHiddenElements_Click(object sender, EventArgs e)
        {
            UnhideHiddenElemens();
        }

        /// <summary>
        /// Dispatches the unhide only when this controller has hidden something.
        /// </summary>
        public void UnhideHiddenElemens()
        { 
            try
            {
                if (HiddenElements.Size > 0)
                {
                    TaskExecutor.ExecuteTaskModalOrModless(() => UnhideHiddenElements(HiddenElements),
                        ModelessDomainName);
                }
            }
            catch { }
        }

        /// <summary>
        /// Unhides the non-null, non-linked elements of the set that are hidden in the active view.
        /// After a successful unhide the passed set is cleared; when it is HiddenElements, the
        /// tracking set is emptied. If no element qualifies, no transaction starts and the set is
        /// left as it is.
        /// </summary>
        public void UnhideHiddenElements(ElementSet elements)
        {
            try
            {
                if (elements != null && elements.Size > 0)
                {
                    ElementSet toUnhide = new ElementSet();
                    foreach (Element el in elements)
                    {
                        if (el != null && !DocumentUtils.IsElementLinked(el, _docHolder.CurrentProjectDocument) && el.IsHidden(_docHolder.CurrentProjectDocument.ActiveView)) 
                        {
                            toUnhide.Insert(el);
                        }
                    }
                    if (toUnhide != null && toUnhide.Size > 0)
                    {
                        if (FormDialogType == FormDialogType.modless)
                            _docHolder.StartTransaction(Localization.GetString("menuItemUnhideHiddenElements"), null);

                        
                        _docHolder.StartSubTransaction();                        

                        ViewUtils.UnHideElements(_docHolder.CurrentProjectDocument.ActiveView, toUnhide);

                        toUnhide.Clear();
                        elements.Clear();

                        _docHolder.CommitSubTransaction(false);
                        _docHolder.RegenerateWithRefreshActiveView();
                        

                        if (FormDialogType == FormDialogType.modless)
                            _docHolder.CommitTransaction(false);
                    }
                }
            }
            catch { }
            finally
            {
                _docHolder.CommitSubTransaction(true);
                if (FormDialogType == FormDialogType.modless)
                    _docHolder.CommitTransaction(true);
            }
        }

        /// <summary>
        /// Handler for the Before column-select and delete events; turns selection sync off.
        /// </summary>
        public void DisableSelection(object sender, EventArgs e)
        {
            _isLoaded = false;
            _execute = false;
        }

        /// <summary>
        /// Turns sync back on, then re-selects the grid's rows in Revit with a view refresh through
        /// TaskExecutor.
        /// </summary>
        public void EnableSelectionAndSelect(object sender, EventArgs e)
        {
            try
            {
                _isLoaded = true;
                _execute = true;
                TaskExecutor.ExecuteTaskModalOrModless(() => SelectElementsInProject(true), ModelessDomainName);
            }
            catch { }
        }


        /// <summary>
        /// Does nothing unless _isLoaded. It replaces _selectedElements with the grid's selected
        /// elements and selects them in the active UI document. A null or empty result becomes an
        /// empty list and leaves the Revit selection untouched. With refresh true the active view
        /// is also refreshed.
        /// </summary>
        public void SelectElementsInProject(bool refresh = false)
        {
            try
            {
                if (_isLoaded)
                {
                    _selectedElements = BidDataUtils.GetSelectedElements(_bidData.dataGridView);

                    if (!CollectionUtils.IsNullOrEmpty(_selectedElements))
                    {
                        SelectionUtils.SelectElements(_docHolder.ActiveUiDocument, _selectedElements, true);                       
                    }
                    else
                    {
                        _selectedElements = new List<Element>();
                    }

                    if (refresh && _docHolder != null)
                    {
                        _docHolder.RefreshActiveView();
                    }
                }
            }
            catch { }
        }

        /// <summary>
        /// Restores hidden elements when the hosting form closes.
        /// </summary>
        private void ElementViewControl_FormClosing(object sender, FormClosingEventArgs e)
        {
            try
            {
                if (HiddenElements.Size > 0)
                {
                    TaskExecutor.ExecuteTaskModalOrModless(() => UnhideHiddenElements(HiddenElements),
                            ModelessDomainName);
                }
            }
            catch { }
        }


    }
}
