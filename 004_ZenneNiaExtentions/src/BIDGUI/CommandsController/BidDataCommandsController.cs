/*
 * Registers the BID data grid's commands, each with a context menu item of the same name, and
 * assembles the grid's context menu from them. InitializeCommands must run, with BidData set,
 * before BuildContextMenu. Each Add stores a Command, with an optional category check, in the
 * command manager, and stores a menu item in the item dictionary. BuildContextMenu walks the
 * commands in order, wiring every item to MenuItem_Click and nesting items under parent items
 * created on demand. Each time the menu opens, visibility is recomputed from each command's
 * availability, and a right click first moves the selection to the clicked cell.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Tallenex.Mui;
using ZenneNia.Extentions.BIDGUI.CommandManager;
using ZenneNia.Extentions.BIDGUI.UserControls;
using ZenneNia.Extentions.BIDGUI.Utils;

namespace ZenneNia.Extentions.BIDGUI.CommandsController
{
    /// <summary>
    /// The commands of the BID data grid and its context menu. A menu item runs the command of its
    /// name; an item made with a parent name is shown in that parent item's submenu. Commands that
    /// fit only some categories are shown only when every selected row's element is of one of them.
    /// </summary>
    public class BidDataCommandsController
    {
        /// <summary>
        /// Must be set before InitializeCommands and BuildContextMenu, which read its handlers and
        /// its grid.
        /// </summary>
        public UcBidData BidData { get; set; }

        /// <summary>
        /// Shared by Add, MenuItem_Click and the Opening handler. GetCommand returns the first
        /// command of a name, so names are kept unique by the dictionary below.
        /// </summary>
        public CommandsManager _commandManager = new CommandsManager();

        /// <summary>
        /// Keyed by item name, which equals the command name. Dictionary.Add throws on a repeated
        /// key, so each command name can be added only once.
        /// </summary>
        public Dictionary<string, ToolStripMenuItem> _contextMenuItems = new Dictionary<string, ToolStripMenuItem>();

        public ContextMenuStrip GridContextMenu { get; private set; }

        /// <summary>
        /// A menu item captioned by the localised text of captionCode; toolTipCode gives its tool tip
        /// and parentName the item it is shown under (both optional).
        /// </summary>
        public static ToolStripMenuItem CreateToolStripMenuItem(string name, string captionCode, string toolTipCode, string parentName)
        {
            ToolStripMenuItem item = new ToolStripMenuItem(Localization.GetString(captionCode));
            item.Name = name;
            if (!string.IsNullOrEmpty(toolTipCode))
                item.ToolTipText = Localization.GetString(toolTipCode);
            // The parent name travels in Tag, and BuildContextMenu reads it back to nest the item.
            // An item without a parent keeps a null Tag and goes on the top level.
            if (!string.IsNullOrEmpty(parentName))
                item.Tag = parentName;
            return item;
        }

        /// <summary>The grid commands of the BID data control.</summary>
        public virtual void InitializeCommands()
        {
            // Every handler is a method of the BID data control, so a null BidData fails on the
            // first Add.
            UcBidData b = BidData;
            Add("menuItemCopyToClipboard", b.menuItemCopyToClipboard_Click);
            Add("menuItemCopy", b.menuItemCopy_Click);
            Add("menuItemPaste", b.menuItemPaste_Click);
            Add("menuItemSelectColumn", b.menuItemSelectColumn_Click);
            Add("menuItemChangeValue", b.menuItemChangeValue_Click);
            Add("menuItemCopyValue", b.menuItemCopyValue_Click);
            Add("menuItemCalculateValue", b.menuItemCalculateValue_Click_WithFormulasPersistance);
            Add("menuItemSort", b.menuItemSort_Click);
            Add("menuItemDistinctValues", b.menuItemDistinctValues_Click);
            Add("menuItemFilterBySelectedData", b.menuItemFilterBySelectedData_Click);
            Add("menuItemFilterSelectedEleemnts", b.menuItemFilterSelectedEleemnts_Click);
            Add("menuItemRemoveFilter", b.menuItemRemoveFilter_Click);
            Add("menuItemSortMark", b.menuItemSortMark_Click);
            Add("menuItemReplaceType", b.menuItemReplaceType_Click);
            Add("menuItemChangeType", b.menuItemChangeType_Click);
            Add("menuItemReplaceNestedType", b.menuItemReplaceNestedType_Click);
            // Commands given a category are shown only when every selected row's element is of
            // that category, for example only doors for this one.
            Add("menuItemReplaceDoor", b.menuItemReplaceDoor_Click, null, BuiltInCategory.OST_Doors);
            Add("menuItemReplaceWindow", b.menuItemReplaceWindow_Click, null, BuiltInCategory.OST_Windows);
            Add("menuItemReplaceCurtainWallWithWindow", b.menuItemReplaceCurtainWall_Click, null, BuiltInCategory.OST_Walls);
            Add("menuItemCalculateAreas", b.menuItemCalculateAreas_Click);
            Add("menuItemCopyHostElementMark", b.menuItemCopyHostElementMark_Click);
            Add("menuItemSetSwingDirection", b.menuItemSetSwingDirection_Click, null, BuiltInCategory.OST_Doors);
            Add("menuItemCalculateOrientation", b.menuItemCalculateOrientation_Click);
            Add("menuItemCalculateOrientationConf", b.menuItemCalculateOrientationConf_Click);
            Add("menuItemWriteHandFlipOrientation", b.menuItemWriteHandFlipOrientation_Click);
            // The six elevation commands share this parent name. BuildContextMenu gathers them
            // under one item whose caption is the localised text of the same code.
            const string elevations = "menuItemCalculateElevations";
            Add("menuItemCalculateElevationsProjectTop", b.menuItemCalculateElevationsProjectTop_Click, elevations);
            Add("menuItemCalculateElevationsProjectBottom", b.menuItemCalculateElevationsProjectBottom_Click, elevations);
            Add("menuItemCalculateElevationsLevelTop", b.menuItemCalculateElevationsLevelTop_Click, elevations);
            Add("menuItemCalculateElevationsLevelBottom", b.menuItemCalculateElevationsLevelBottom_Click, elevations);
            Add("menuItemCalculateElevationsSharedTop", b.menuItemCalculateElevationsSharedTop_Click, elevations);
            Add("menuItemCalculateElevationsSharedBottom", b.menuItemCalculateElevationsSharedBottom_Click, elevations);
            // The six coordinate commands are grouped the same way under their own parent item.
            const string coordinates = "menuItemCalculateCoordinates";
            Add("menuItemCalculateCoordinatesSharedByStartPoint", b.menuItemCalculateCoordinatesSharedByStartPoint_Click, coordinates);
            Add("menuItemCalculateCoordinatesSharedByMiddlePoint", b.menuItemCalculateCoordinatesSharedByMiddlePoint_Click, coordinates);
            Add("menuItemCalculateCoordinatesSharedByEndPoint", b.menuItemCalculateCoordinatesSharedByEndPoint_Click, coordinates);
            Add("menuItemCalculateCoordinatesProjectByStartPoint", b.menuItemCalculateCoordinatesProjectByStartPoint_Click, coordinates);
            Add("menuItemCalculateCoordinatesProjectByMiddlePoint", b.menuItemCalculateCoordinatesProjectByMiddlePoint_Click, coordinates);
            Add("menuItemCalculateCoordinatesProjectByEndPoint", b.menuItemCalculateCoordinatesProjectByEndPoint_Click, coordinates);
            Add("menuItemSetFramingLocationMarkStart", b.menuItemSetFramingLocationMarkStart_Click, null, BuiltInCategory.OST_StructuralFraming);
            Add("menuItemSetFramingLocationMark", b.menuItemSetFramingLocationMark_Click, null, BuiltInCategory.OST_StructuralFraming);
            Add("menuItemSetFramingLocationMarkEnd", b.menuItemSetFramingLocationMarkEnd_Click, null, BuiltInCategory.OST_StructuralFraming);
            Add("menuItemSetZone", b.menuItemSetZone_Click, null, BuiltInCategory.OST_MEPSpaces);
            Add("menuItemShowRoomDataLessWall", b.menuItemShowRoomDataLessWall_Click, null, BuiltInCategory.OST_Rooms);
            Add("menuItemShowRoomsDataByCeilingHeight", b.menuItemShowRoomsDataByCeilingHeight_Click, null, BuiltInCategory.OST_Rooms);
            Add("menuItemDrawAreaBoundaries", b.menuItemDrawAreaBoundaries_Click, null, BuiltInCategory.OST_Lines);
            Add("menuItemCreateUpdateSchedule", b.menuItemCreateSchedule_Click);
            Add("menuItemShowGeneralParameterCreationForm", b.menuItemShowGeneralParameterCreationForm_Click);
            Add("menuItemCreateSharedParameters", b.menuItemCreateSharedParameters_Click);
            Add("menuItemDeleteRows", b.menuItemDeleteRows_Click);
        }

        private void Add(string name, EventHandler handler, string parentName = null, params BuiltInCategory[] categories)
        {
            // With no categories, isAvailable stays null, which Command treats as always
            // available.
            Func<bool> isAvailable = null;
            if (categories.Length > 0)
                isAvailable = () => SelectionIsOf(categories);
            _commandManager.Commands.Add(new Command(name, new Command.ExecuteHandler(handler), isAvailable));
            // The name also serves as the caption code, and the empty tool tip code leaves the
            // item without a tool tip.
            ToolStripMenuItem item = CreateToolStripMenuItem(name, name, "", parentName);
            _contextMenuItems.Add(item.Name, item);
        }

        private bool SelectionIsOf(BuiltInCategory[] categories)
        {
            List<Element> elements = BidDataUtils.GetSelectedElements(BidData.dataGridView);
            // An empty selection hides category commands, and an element with no category fails
            // the check. Categories are compared by integer id: an element matches OST_Doors when
            // its Category.Id.IntegerValue equals (int)BuiltInCategory.OST_Doors.
            return elements.Count > 0 && elements.All(e => e.Category != null && categories.Any(c => (int)c == e.Category.Id.IntegerValue));
        }

        /// <summary>
        /// Gives the grid its context menu, with the items in the order the commands were added. A
        /// right click on a cell that is not selected selects that cell first.
        /// </summary>
        public void BuildContextMenu()
        {
            // Each call makes a new strip and moves the stored items into it; the parent items are
            // created afresh.
            GridContextMenu = new ContextMenuStrip();
            Dictionary<string, ToolStripMenuItem> parents = new Dictionary<string, ToolStripMenuItem>();
            foreach (Command command in _commandManager.Commands)
            {
                ToolStripMenuItem item;
                // A command with no menu item of its name is skipped, and a stored item with no
                // command is never added.
                if (!_contextMenuItems.TryGetValue(command.Name, out item))
                    continue;
                // Removing before adding keeps one Click handler per item, even when the menu is
                // built again.
                item.Click -= MenuItem_Click;
                item.Click += MenuItem_Click;
                string parentName = item.Tag as string;
                if (string.IsNullOrEmpty(parentName))
                {
                    GridContextMenu.Items.Add(item);
                    continue;
                }
                ToolStripMenuItem parent;
                // A parent item is created when its first child is met, so it sits where that
                // child's command was added. Later children join its dropdown in order.
                if (!parents.TryGetValue(parentName, out parent))
                {
                    parent = CreateToolStripMenuItem(parentName, parentName, "", "");
                    parents.Add(parentName, parent);
                    GridContextMenu.Items.Add(parent);
                }
                parent.DropDownItems.Add(item);
            }
            GridContextMenu.Opening += GridContextMenu_Opening;
            BidData.dataGridView.ContextMenuStrip = GridContextMenu;
            BidData.dataGridView.CellMouseDown += DataGridView_CellMouseDown;
        }

        /// <summary>Runs the command named like the clicked item, with the item as sender.</summary>
        public void MenuItem_Click(object sender, EventArgs e)
        {
            ToolStripItem item = sender as ToolStripItem;
            // The lookup goes by the item's Name, which is why an item and its command share a
            // name. A click on a parent item finds no command and does nothing.
            Command command = item == null ? null : _commandManager.GetCommand(item.Name);
            if (command != null)
                command.Execute(sender, e);
        }

        private void GridContextMenu_Opening(object sender, System.ComponentModel.CancelEventArgs e)
        {
            foreach (ToolStripItem item in GridContextMenu.Items)
            {
                ToolStripMenuItem menuItem = item as ToolStripMenuItem;
                if (menuItem == null)
                    continue;
                // A parent is recognised by having dropdown items, and each of its children is
                // shown according to its own command's availability.
                if (menuItem.DropDownItems.Count > 0)
                {
                    foreach (ToolStripItem child in menuItem.DropDownItems)
                        child.Visible = IsAvailable(child.Name);
                    // Available is read rather than Visible, because Visible reports false while
                    // the menu is not yet displayed, whereas Available returns the value just set.
                    // A parent with no available child is hidden.
                    menuItem.Visible = menuItem.DropDownItems.Cast<ToolStripItem>().Any(c => c.Available);
                }
                else
                {
                    menuItem.Visible = IsAvailable(menuItem.Name);
                }
            }
        }

        private bool IsAvailable(string name)
        {
            Command command = _commandManager.GetCommand(name);
            // An unknown name counts as available, so an item with no command stays visible.
            return command == null || command.IsAvailable;
        }

        private void DataGridView_CellMouseDown(object sender, DataGridViewCellMouseEventArgs e)
        {
            DataGridView grid = (DataGridView)sender;
            // Only a right click on a real cell that is not already selected changes the
            // selection. Header clicks (index -1) and clicks inside the selection keep it, so
            // commands act on the existing multi-cell selection.
            if (e.Button != MouseButtons.Right || e.RowIndex < 0 || e.ColumnIndex < 0 || grid[e.ColumnIndex, e.RowIndex].Selected)
                return;
            // Clearing the selection first makes the clicked cell the only one selected, so the
            // category checks and commands then see just that cell's row.
            grid.ClearSelection();
            grid[e.ColumnIndex, e.RowIndex].Selected = true;
        }
    }
}
