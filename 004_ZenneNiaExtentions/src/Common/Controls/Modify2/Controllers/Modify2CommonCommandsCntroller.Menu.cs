/*
 * Adds model-editing commands to the element browser's grid context menu and runs them against the
 * selected rows' elements. InitController must run first: it stores the browser, application,
 * document and menu, builds the items, places them above the delete-rows item, and hooks the
 * menu's Opening event. On each opening, GridContextMenu_Opening shows only the items that suit
 * the current selection. Each click handler runs through TaskExecutor.ExecuteTaskModalOrModless,
 * wraps its work in StartTransactionForModeless and CommitModelessTransaction, and then refreshes
 * the affected grid column.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Tallenex.Mui;
using ZenneNia.Extentions.Common.Controls.Modify2.Controllers.ModifyModlessFormControls;
using ZenneNia.Extentions.Common.Controls.Modify2MenuCommands;
using Form = System.Windows.Forms.Form;

namespace ZenneNia.Extentions.Common.Controls.Modify2.Controllers
{
    /// <summary>
    /// The browser's model commands on the grid's context menu: replace windows, doors and curtain
    /// walls, change or replace the type, change a material, allow or disallow wall joins, write the
    /// flip state, orientation, swing direction or coordinates into a parameter. An item shows only
    /// when the selected rows' elements suit it. A command run from a modeless browser opens its own
    /// transaction (StartTransactionForModeless); a modal browser's host holds one.
    /// </summary>
    public partial class Modify2CommonCommandsCntroller
    {
        /// <summary>
        /// These four fields stay null until InitController assigns them, so no handler or helper
        /// here may run before it.
        /// </summary>
        protected ElementBrowserModify2 _elementBrowser;
        protected UIApplication _uiApp;
        protected Document _document;
        protected ContextMenuStrip GridContextMenu;
        /// <summary>Whether the browser's host wants the classification commands (this controller has none).</summary>
        protected bool createClassificationMenu = true;

        /// <summary>
        /// Each item is created once in InitController; GridContextMenu_Opening only toggles its
        /// visibility and never recreates it.
        /// </summary>
        protected ToolStripMenuItem menuItemReplaceElement;
        protected ToolStripMenuItem menuItemReplaceWindow;
        protected ToolStripMenuItem menuItemReplaceDoor;
        protected ToolStripMenuItem menuItemReplaceCurtainWall;
        protected ToolStripMenuItem menuItemChangeType;
        protected ToolStripMenuItem menuItemReplaceType;
        protected ToolStripMenuItem menuItemChangeMaterial;
        protected ToolStripMenuItem menuItemAllowWallJoinsAtEnd;
        protected ToolStripMenuItem menuItemDisallowWallJoinsAtEnd;
        protected ToolStripMenuItem menuItemWriteHandFlipOrientation;
        protected ToolStripMenuItem menuItemCalculateOrientation;
        protected ToolStripMenuItem menuItemSetSwingDirection;
        protected ToolStripMenuItem menuItemCalculateCoordinates;
        protected ToolStripMenuItem menuItemCalculateElevations;
        protected ToolStripMenuItem menuItemSetFramingLocationMark;

        /// <summary>
        /// Non-null only between StartTransactionForModeless and CommitModelessTransaction; while
        /// it is set, further start calls reuse it instead of opening a second transaction.
        /// </summary>
        private Transaction _modelessTransaction;

        public virtual void InitController(ref ElementBrowserModify2 elementBrowser)
        {
            _elementBrowser = elementBrowser;
            _uiApp = elementBrowser.uiApp;
            // The document is taken once, at init; GridContextMenu_Opening compares selected
            // elements against it, so elements from any other document hide every command.
            _document = _uiApp.ActiveUIDocument.Document;
            GridContextMenu = elementBrowser.bidBrowser.GridContextMenu;

            menuItemReplaceWindow = NewItem("menuItemReplaceWindow", "Replace window", ReplaceWindowClick);
            menuItemReplaceDoor = NewItem("menuItemReplaceDoor", "Replace door", ReplaceDoorClick);
            menuItemReplaceCurtainWall = NewItem("menuItemReplaceCurtainWallWithWindow", "Replace curtain wall with window", ReplaceCurtainWallClick);
            // No click handler, because this item only opens the submenu holding the three replace
            // commands.
            menuItemReplaceElement = NewItem("menuItemReplaceElement", "Replace", null);
            menuItemReplaceElement.DropDownItems.AddRange(new ToolStripItem[] { menuItemReplaceWindow, menuItemReplaceDoor, menuItemReplaceCurtainWall });
            menuItemChangeType = NewItem("menuItemChangeType", "Change type", menuItemChangeType_Click);
            menuItemReplaceType = NewItem("menuItemReplaceType", "Replace type keeping values", menuItemReplaceType_Click);
            menuItemChangeMaterial = NewItem("menuItemChangeMaterial", "Change material", menuItemChangeMaterial_Click);
            menuItemAllowWallJoinsAtEnd = NewItem("menuItemAllowWallJoinsAtEnd", "Allow wall joins", menuItemAllowWallJoinsAtEnd_Click);
            menuItemDisallowWallJoinsAtEnd = NewItem("menuItemDisallowWallJoinsAtEnd", "Disallow wall joins", menuItemDisallowWallJoinsAtEnd_Click);
            menuItemWriteHandFlipOrientation = NewItem("menuItemWriteHandFlipOrientation", "Write flip state", menuItemWriteHandFlipOrientation_Click);
            menuItemCalculateOrientation = NewItem("menuItemCalculateOrientation", "Write orientation", menuItemCalculateOrientation_Click);
            menuItemSetSwingDirection = NewItem("menuItemSetSwingDirection", "Write swing direction", menuItemSetSwingDirection_Click);
            menuItemCalculateCoordinates = NewItem("menuItemCalculateCoordinates", "Write coordinates", null);
            // Adds one submenu item per CurveCalculationtype value, labelled with the value's
            // name; clicking it writes coordinates for that calculation type.
            foreach (CalculateCoordinates.CurveCalculationtype pointType in Enum.GetValues(typeof(CalculateCoordinates.CurveCalculationtype)))
            {
                // Each lambda captures its own copy, so every submenu item passes its own enum
                // value to CalculateCoordinates.
                CalculateCoordinates.CurveCalculationtype type = pointType;
                menuItemCalculateCoordinates.DropDownItems.Add(NewItem("menuItemCalculateCoordinates" + type, type.ToString(),
                    (sender, e) => TaskExecutor.ExecuteTaskModalOrModless(() => CalculateCoordinates(type))));
            }
            menuItemCalculateElevations = NewItem("menuItemCalculateElevations", "Write elevations", menuItemCalculateElevations_Click);
            menuItemSetFramingLocationMark = NewItem("menuItemSetFramingLocationMark", "Write location mark", menuItemSetFramingLocationMark_Click);

            // All inserts below use this one index, so each new item lands directly above the
            // items inserted before it.
            int index = GridContextMenu.Items.IndexOf(elementBrowser.bidBrowser.menuItemDeleteRows);
            GridContextMenu.Items.Insert(index, new ToolStripSeparator());
            foreach (ToolStripItem item in new ToolStripItem[]
            {
                menuItemSetFramingLocationMark, menuItemCalculateElevations, menuItemCalculateCoordinates, menuItemSetSwingDirection, menuItemCalculateOrientation, menuItemWriteHandFlipOrientation,
                new ToolStripSeparator(), menuItemDisallowWallJoinsAtEnd, menuItemAllowWallJoinsAtEnd, menuItemChangeMaterial, menuItemReplaceType, menuItemChangeType,
                menuItemReplaceElement, new ToolStripSeparator()
            })
            {
                GridContextMenu.Items.Insert(index, item);
            }
            GridContextMenu.Opening += GridContextMenu_Opening;
            // Called last, so anything it does already sees all the inserted items and the Opening
            // handler.
            AfterInitalizeMenuCommands();
        }

        /// <summary>
        /// The name doubles as the localization key passed with the English text; click is null for
        /// parents that only hold a submenu.
        /// </summary>
        private static ToolStripMenuItem NewItem(string name, string text, EventHandler click)
        {
            ToolStripMenuItem item = new ToolStripMenuItem { Name = name, Text = Localization.GetString(name, text) };
            if (click != null)
                item.Click += click;
            return item;
        }

        /// <summary>Shows the commands the selected elements suit.</summary>
        private void GridContextMenu_Opening(object sender, System.ComponentModel.CancelEventArgs e)
        {
            // The selection is re-read on every opening, so visibility always matches the rows
            // selected right now.
            List<Element> elements = _elementBrowser.GetSelectedElements();
            bool any = elements.Count > 0;
            // The chain builds up: active requires at least one element and all from the stored
            // document; instances additionally requires every element to be a FamilyInstance.
            bool active = any && elements.All(x => x.Document.Equals(_document));
            bool instances = active && elements.All(x => x is FamilyInstance);
            menuItemReplaceWindow.Visible = active && SetReplaceWindowVisible(elements, _uiApp);
            menuItemReplaceDoor.Visible = active && SetReplaceDoorVisible(elements, _uiApp);
            menuItemReplaceCurtainWall.Visible = active && elements.All(x => x is Wall && ((Wall)x).WallType != null && ((Wall)x).WallType.Kind == WallKind.Curtain);
            // Reads Available, not Visible, because Visible reports whether an item is actually
            // displayed, which is false before the menu shows. The parent appears when at least
            // one of its three children will.
            menuItemReplaceElement.Visible = menuItemReplaceWindow.Available || menuItemReplaceDoor.Available || menuItemReplaceCurtainWall.Available;
            Family family;
            menuItemChangeType.Visible = instances && CheckIfChangeTypeIsAvailable(elements, out family);
            menuItemReplaceType.Visible = instances && CheckIfChangeTypeIsAvailable(elements);
            // elements[0] is reached only when active is true, which guarantees at least one
            // element; exactly one grid column must be selected.
            menuItemChangeMaterial.Visible = active && _elementBrowser.GetSelectedColumns().Count == 1 && Check4Material(elements[0]);
            // Unlike most checks, this uses Any, so a mixed selection with a single wall still
            // offers both join commands.
            menuItemAllowWallJoinsAtEnd.Visible = menuItemDisallowWallJoinsAtEnd.Visible = active && elements.Any(x => x is Wall);
            menuItemWriteHandFlipOrientation.Visible = menuItemCalculateOrientation.Visible = menuItemSetSwingDirection.Visible = instances;
            menuItemCalculateCoordinates.Visible = menuItemCalculateElevations.Visible = active;
            // Shown only when every element's category is Structural Framing; an element with a
            // null category hides the item.
            menuItemSetFramingLocationMark.Visible = active && elements.All(x => x.Category != null && x.Category.Id.IntegerValue == (int)BuiltInCategory.OST_StructuralFraming);
        }

        /// <summary>Writes the grid crossing nearest to each selected framing element's middle into its location mark.</summary>
        private void menuItemSetFramingLocationMark_Click(object sender, EventArgs e)
        {
            TaskExecutor.ExecuteTaskModalOrModless(delegate
            {
                try
                {
                    // Opens a transaction only for a modeless browser, named after the item's
                    // localized text.
                    StartTransactionForModeless(menuItemSetFramingLocationMark.Text);
                    new StructuralFramingGrids(_uiApp).SetLocationMarks(_elementBrowser.GetSelectedElements(), FramingLocationGlobalConstants.FramingLocationMark, StructuralFramingGrids.LocationMarkType.LocationMark, true);
                    _elementBrowser.RefreshDataLIGHT(FramingLocationGlobalConstants.FramingLocationMark, null, false, true, false);
                }
                finally
                {
                    // The finally clears the modeless transaction on every exit, including an
                    // exception, so the next command can open a new one.
                    CommitModelessTransaction(false);
                }
            });
        }

        /// <summary>Sets the material chosen for the selected column's material parameter of the selected elements.</summary>
        private void menuItemChangeMaterial_Click(object sender, EventArgs e)
        {
            TaskExecutor.ExecuteTaskModalOrModless(delegate
            {
                List<Element> elements = _elementBrowser.GetSelectedElements();
                List<DataGridViewColumn> columns = _elementBrowser.GetSelectedColumns();
                // Returns before the try block, so no transaction is opened for an empty selection
                // or a column count other than one.
                if (elements.Count == 0 || columns.Count != 1)
                    return;
                try
                {
                    StartTransactionForModeless(menuItemChangeMaterial.Text);
                    // The column is refreshed only when ChangeMaterial returns a non-empty string.
                    if (!string.IsNullOrEmpty(ChangeMaterial(elements[0], columns[0], elements)))
                        _elementBrowser.RefreshDataLIGHT(columns[0].Name, null, false, true, false);
                }
                finally
                {
                    CommitModelessTransaction(false);
                }
            });
        }

        /// <summary>Writes the elements' elevations into a length or text parameter (the bottom of each element, in project coordinates).</summary>
        private void menuItemCalculateElevations_Click(object sender, EventArgs e)
        {
            TaskExecutor.ExecuteTaskModalOrModless(delegate
            {
                string parameterName = null;
                List<Element> elements = null;
                DataGridView dataGridView = _elementBrowser.bidBrowser.DataGridView;
                bool chooseParameter;
                Category category = null;
                // A false return ends the command before any transaction starts.
                if (!CopyHostElementMarkCommand.CopyHostElementMarkGetDataFromDataGridREFACTORED(out chooseParameter, ref category, ref parameterName, ref elements,
                    ref dataGridView, _document, true))
                    return;
                try
                {
                    StartTransactionForModeless(menuItemCalculateElevations.Text);
                    // When the helper asks for a choice, the user picks a Length parameter of the
                    // category, titled with the item's text.
                    if (chooseParameter)
                        parameterName = SortMark.InstaceTextParametersGetter.GetParameter(_document, category, "", ParameterType.Length, menuItemCalculateElevations.Text);
                    // Returning inside the try still runs the finally, which commits the
                    // transaction even though nothing was written.
                    if (string.IsNullOrWhiteSpace(parameterName))
                        return;
                    // With only one element in the list, the command widens to every element of
                    // that category in the browser, e.g. one selected wall means all walls listed.
                    if (elements.Count == 1)
                        elements = _elementBrowser.GetAllElementsAsElementsForCategory(category.Id.IntegerValue);
                    Tallenex.Mui.CalculateElevations.CalculateElevationss("PB", elements, parameterName, _uiApp, false);
                    // The parameter is registered as a column and selected before the refresh, so
                    // the new values become visible.
                    _elementBrowser.AddToAllParametersIfNeeded(parameterName, elements);
                    _elementBrowser.AddToSelectedParameters(parameterName);
                    _elementBrowser.RefreshDataLIGHT(parameterName, null, false, true, false);
                }
                finally
                {
                    CommitModelessTransaction(false);
                }
            });
        }

        /// <summary>Opens a transaction when the browser is modeless.</summary>
        protected void StartTransactionForModeless(string name)
        {
            Form form = _elementBrowser.FindForm();
            // A null form, a modal form, or an already open transaction means nothing is started
            // here.
            if (form == null || form.Modal || _modelessTransaction != null)
                return;
            _modelessTransaction = new Transaction(_document, name);
            _modelessTransaction.Start();
        }

        /// <summary>Commits (or with rollBack rolls back) the transaction StartTransactionForModeless opened.</summary>
        protected void CommitModelessTransaction(bool rollBack)
        {
            if (_modelessTransaction == null)
                return;
            // Commit or roll back only a transaction that is still running, so one already ended
            // elsewhere is not ended twice.
            if (_modelessTransaction.GetStatus() == TransactionStatus.Started)
            {
                if (rollBack)
                    _modelessTransaction.RollBack();
                else
                    _modelessTransaction.Commit();
            }
            // Cleared on every path, so StartTransactionForModeless can open a fresh transaction
            // later.
            _modelessTransaction = null;
        }

        /// <summary>Puts the item just after the other item of the grid's menu (at its end when that one is not there).</summary>
        protected void AddMenuItemAfterItem(ToolStripMenuItem item, ToolStripItem after)
        {
            // An index of -1, from a null or missing item, appends to the end of the menu.
            int index = after == null ? -1 : GridContextMenu.Items.IndexOf(after);
            if (index < 0)
                GridContextMenu.Items.Add(item);
            else
                GridContextMenu.Items.Insert(index + 1, item);
        }

        /// <summary>Hides separators that would show next to another one, first or last.</summary>
        protected void RemoveDoubleSeparators()
        {
            bool previousSeparator = true;
            ToolStripItem lastShown = null;
            foreach (ToolStripItem item in GridContextMenu.Items)
            {
                // Every separator's Available is reassigned on each call, so separators hidden
                // before can reappear when their neighbours change.
                if (item is ToolStripSeparator)
                    item.Available = !previousSeparator;
                // Hidden items are skipped without touching previousSeparator, so separators on
                // both sides of hidden items collapse into one.
                if (!item.Available)
                    continue;
                previousSeparator = item is ToolStripSeparator;
                lastShown = item;
            }
            if (lastShown is ToolStripSeparator)
                lastShown.Available = false;
        }
    }
}
