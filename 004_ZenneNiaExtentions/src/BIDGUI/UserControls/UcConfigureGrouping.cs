/*
 * Lets a user pick and order the fields used for grouping: the upper checkbox list holds fields
 * (Tag = field Name, Text = display caption) and the lower one holds field groups. Init must be
 * called first; it forces the Common group into the selection, keeps the selection's incoming
 * Fields and Groups lists, and fills both lists either from stored state that the filter
 * deserializes or from fixed per-group ordering rules. Checking a group later rewrites the
 * selection from the checked items and then adds or removes that group's fields in the field list.
 * Both check handlers make sure the Level field stays checked whenever no other field is. OK
 * passes both lists to the filter for serialization, and both OK and Cancel put the selection's
 * original lists back before closing the form.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using ZenneNia.Extentions.Common.Controls.DataSerializations;
using Tallenex.Mui;
using System.Linq;
using System.Collections.Generic;
using TelveTor.Global;

namespace ZenneNia.Extentions.BIDGUI.UserControls
{
    public class UcConfigureGrouping : UserControl
    {
        /// <summary>
        /// The full catalogue of fields and groups, set by Init; every rebuild and lookup reads
        /// fields and groups from it.
        /// </summary>
        private ElementFilter _filter;

        /// <summary>
        /// The live selection of field names, group names and optional stored indexes.
        /// RefreshFieldData replaces its Fields and Groups with fresh lists built from the checked
        /// items, and OK and Cancel assign the captured originals back.
        /// </summary>
        public ElementFilterSelected _filterSelected;

        /// <summary>
        /// Gate for the check handlers. Init sets it to false; while it is false, the group handler
        /// returns at once and the field handler only clears the selection.
        /// </summary>
        public bool _isLoaded = false;

        private bool _sys = true;

        /// <summary>
        /// The Fields list reference captured in Init after EnforceCommonGroup has run, so it
        /// already holds any Level entry added there. RefreshFieldData assigns new lists rather
        /// than editing this one, which keeps it intact for the restore in OK and Cancel.
        /// </summary>
        private List<string> originalSelectedFields;

        /// <summary>
        /// The Groups list reference captured in Init; it is restored the same way as
        /// originalSelectedFields.
        /// </summary>
        private List<string> originalSelectedGroups;

        private IContainer components;
        private TableLayoutPanel tableLayoutPanel1;
        internal ListView listViewGroups;
        internal Panel bottomnPanel;
        private TableLayoutPanel tableLayoutPanel2;
        private Button buttonMoveUp;
        private Button buttonCancel;
        private Button buttonMoveDown;
        private Button buttonOK;
        private TableLayoutPanel tableLayoutPanel3;
        /// <summary>
        /// One column, checkboxes on, full-row selection; items carry the field Name in Tag, and
        /// every name lookup in this class goes through that Tag.
        /// </summary>
        public ListView listViewFields;
        private TableLayoutPanel tlpMain;
        public SplitContainer splitContainer1;
        public ColumnHeader columnHeader1;


        /// <summary>
        /// Builds the child controls, then replaces their texts through Localization except when
        /// hosted in the designer.
        /// </summary>
        public UcConfigureGrouping()
        {
            this.InitializeComponent();
            if (!this.DesignMode)
            {
                Localization.SetControlsText(this);
            }
        }

        /// <summary>
        /// Returns the same selection object the control edits, not a copy, so callers see the
        /// in-dialog changes until OK or Cancel restores the original lists.
        /// </summary>
        public ElementFilterSelected GetElementFilterSelected
        {
            get { return _filterSelected; }
        }

        /// <summary>
        /// Removes from the field list every item whose Tag equals the Name of a field that belongs
        /// to group. A field that is also in another checked group is removed as well, because only
        /// membership in the given group is tested.
        /// </summary>
        public void RemoveFormListView(ElementFilter filter, string group, string groupName)
        {
            foreach (var item in filter.Fields)
            {
                if (item.GroupCollection.Any(x => x == group))
                {
                    foreach (ListViewItem it in listViewFields.Items)
                    {
                        if (it.Tag.ToString() == item.Name)
                        {
                            listViewFields.Items.Remove(it);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Acts only when group equals the localized caption for groupName, and matches list items
        /// by their displayed Text against field Names rather than by Tag.
        /// </summary>
        public void RemoveFormListViewByViewIfChecked(ElementFilter filter, string group, string groupName)
        {
            if (group == Localization.GetString(groupName))
            {
                foreach (var item in filter.Fields)
                {
                    if (item.GroupCollection.Any(x => x == Localization.GetString(groupName)))
                    {
                        foreach (ListViewItem it in listViewFields.Items)
                        {
                            if (it.Text == item.Name)
                            {
                                listViewFields.Items.Remove(it);
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Adds the fields of a newly checked group so that each group's fields stay in one block.
        /// For Common, Mechanical, Architectural and Host, the block goes right after an anchor
        /// item from another group that is already selected; if no such group is selected, the
        /// block starts at the top. Every other group is appended at the end. The selection's
        /// Groups already include the new group here, because RefreshFieldData runs first. The
        /// method ends by re-checking the selected fields.
        /// </summary>
        private void InsertIntoListView(string group, ElementFilter filter, ElementFilterSelected filterSelected)
        {
            // With no groups selected there is no block ordering, so every field of the filter is
            // listed.
            if (filterSelected.Groups.Count == 0)
            {
                foreach (Field field in filter.Fields)
                {
                    this.AddNewField(field, false);
                }
                SelectSelected(filterSelected);
                return;
            }

            // Document and Level get dedicated slots: InsertInListViewAfterIndex skips them, and
            // they are inserted at indexes 0 and 1 afterwards, so Common always opens with
            // Document followed by Level.
            if (group == "Common")
            {
                var Rooms = filter.Fields.Where(x => x.Name == "Document").ToList();
                var rl = filter.Fields.Where(x => x.Name == "Level").ToList();
                // The anchor group is chosen by testing Architectural, then Mechanical, then Host.
                // For example, Groups {Common, Mechanical, Host} takes the Mechanical branch and
                // places Common's fields after "Space Number".
                if (filterSelected.Groups.Any(x => x == "Architectural"))
                {
                    // If no item has the anchor tag, the loop ends without inserting, and only
                    // Document and Level are added below.
                    foreach (ListViewItem it in listViewFields.Items)
                    {
                        if (it.Tag.ToString() == "Room Number")
                        {
                            this.InsertInListViewAfterIndex(listViewFields, it.Index, group, filter);
                            break;
                        }
                    }
                    // Display text follows the same precedence as AddNewField: Caption, then the
                    // localized mlCode with Name as fallback, then Name. The item is inserted
                    // unchecked; SelectSelected checks it later if it is selected.
                    if (Rooms != null && 0 < Rooms.Count)
                    {
                        Field field = Rooms[0];
                        ListViewItem lvi = new ListViewItem();
                        string text = field.Name;
                        if (!string.IsNullOrEmpty(field.Caption))
                        {
                            text = field.Caption;
                        }
                        else if (!string.IsNullOrEmpty(field.mlCode))
                        {
                            text = Localization.GetString(field.mlCode, field.Name);
                        }
                        lvi.Text = text;
                        lvi.Tag = field.Name;
                        lvi.Checked = false;
                        listViewFields.Items.Insert(0, lvi);
                    }

                    // Inserted at index 1, directly after the Document item placed at index 0 just
                    // above.
                    if (rl != null && 0 < rl.Count)
                    {
                        Field Level = rl[0];
                        ListViewItem lvi = new ListViewItem();
                        string text = Level.Name;
                        if (!string.IsNullOrEmpty(Level.Caption))
                        {
                            text = Level.Caption;
                        }
                        else if (!string.IsNullOrEmpty(Level.mlCode))
                        {
                            text = Localization.GetString(Level.mlCode, Level.Name);
                        }
                        lvi.Text = text;
                        lvi.Tag = Level.Name;
                        lvi.Checked = false;
                        listViewFields.Items.Insert(1, lvi);
                    }
                }
                else if (filterSelected.Groups.Any(x => x == "Mechanical"))
                {
                    foreach (ListViewItem lvi in this.listViewFields.Items)
                    {
                        if (lvi.Tag.ToString() == "Space Number")
                        {
                            this.InsertInListViewAfterIndex(this.listViewFields, lvi.Index, group, filter);
                            break;
                        }
                    }

                    if (Rooms != null && 0 < Rooms.Count)
                    {
                        Field room = Rooms[0];
                        ListViewItem lvi = new ListViewItem();
                        string text = room.Name;
                        if (!string.IsNullOrEmpty(room.Caption))
                        {
                            text = room.Caption;
                        }
                        else if (!string.IsNullOrEmpty(room.mlCode))
                        {
                            text = Localization.GetString(room.mlCode, room.Name);
                        }
                        lvi.Text = text;
                        lvi.Tag = room.Name;
                        lvi.Checked = false;
                        listViewFields.Items.Insert(0, lvi);
                    }

                    if (rl != null && 0 < rl.Count)
                    {
                        Field Level = rl[0];
                        ListViewItem lvi = new ListViewItem();
                        string text = Level.Name;
                        if (!string.IsNullOrEmpty(Level.Caption))
                        {
                            text = Level.Caption;
                        }
                        else if (!string.IsNullOrEmpty(Level.mlCode))
                        {
                            text = Localization.GetString(Level.mlCode, Level.Name);
                        }
                        lvi.Text = text;
                        lvi.Tag = Level.Name;
                        lvi.Checked = false;
                        listViewFields.Items.Insert(1, lvi);
                    }
                }
                else if (filterSelected.Groups.Any(x => x == "Host"))
                {
                    foreach (ListViewItem lvi in this.listViewFields.Items)
                    {
                        if (lvi.Tag.ToString() == "Host ID")
                        {
                            this.InsertInListViewAfterIndex(this.listViewFields, lvi.Index, group, filter);
                            break;
                        }
                    }

                    if (Rooms != null && 0 < Rooms.Count)
                    {
                        Field level = Rooms[0];
                        ListViewItem lvi = new ListViewItem();
                        string text = level.Name;
                        if (!string.IsNullOrEmpty(level.Caption))
                        {
                            text = level.Caption;
                        }
                        else if (!string.IsNullOrEmpty(level.mlCode))
                        {
                            text = Localization.GetString(level.mlCode, level.Name);
                        }
                        lvi.Text = text;
                        lvi.Tag = level.Name;
                        lvi.Checked = false;
                        listViewFields.Items.Insert(0, lvi);
                    }

                    if (rl != null && 0 < rl.Count)
                    {
                        Field Level = rl[0];
                        ListViewItem lvi = new ListViewItem();
                        string text = Level.Name;
                        if (!string.IsNullOrEmpty(Level.Caption))
                        {
                            text = Level.Caption;
                        }
                        else if (!string.IsNullOrEmpty(Level.mlCode))
                        {
                            text = Localization.GetString(Level.mlCode, Level.Name);
                        }
                        lvi.Text = text;
                        lvi.Tag = Level.Name;
                        lvi.Checked = false;
                        listViewFields.Items.Insert(1, lvi);
                    }
                }
                else
                {
                    // No anchor group is selected. This loop only confirms that some field belongs
                    // to Common and then inserts from index -1, so the first field lands at 0.
                    // Document and Level, inserted next at 0 and 1, end up above them.
                    foreach (Field field in filter.Fields)
                    {
                        if (field.GroupCollection.Any(x => x == "Common"))
                        {
                            this.InsertInListViewAfterIndex(this.listViewFields, -1, group, filter);
                            break;
                        }
                    }

                    if (Rooms != null && 0 < Rooms.Count)
                    {
                        Field level = Rooms[0];
                        ListViewItem lvi = new ListViewItem();
                        string text = level.Name;
                        if (!string.IsNullOrEmpty(level.Caption))
                        {
                            text = level.Caption;
                        }
                        else if (!string.IsNullOrEmpty(level.mlCode))
                        {
                            text = Localization.GetString(level.mlCode, level.Name);
                        }
                        lvi.Text = text;
                        lvi.Tag = level.Name;
                        lvi.Checked = false;
                        listViewFields.Items.Insert(0, lvi);
                    }

                    if (rl != null && 0 < rl.Count)
                    {
                        Field Level = rl[0];
                        ListViewItem lvi = new ListViewItem();
                        string text = Level.Name;
                        if (!string.IsNullOrEmpty(Level.Caption))
                        {
                            text = Level.Caption;
                        }
                        else if (!string.IsNullOrEmpty(Level.mlCode))
                        {
                            text = Localization.GetString(Level.mlCode, Level.Name);
                        }
                        lvi.Text = text;
                        lvi.Tag = Level.Name;
                        lvi.Checked = false;
                        listViewFields.Items.Insert(1, lvi);
                    }
                }
            }
            else if (group == "Mechanical")
            {
                if (filterSelected.Groups.Any(x => x == "Common"))
                {
                    foreach (ListViewItem lvi in this.listViewFields.Items)
                    {
                        if (lvi.Tag.ToString() == "Level")
                        {
                            this.InsertInListViewAfterIndex(this.listViewFields, lvi.Index, group, filter);
                            break;
                        }
                    }
                }
                else if (filterSelected.Groups.Any(x => x == "Architectural"))
                {
                    foreach (ListViewItem lvi in this.listViewFields.Items)
                    {
                        if (lvi.Tag.ToString() == "Department")
                        {
                            this.InsertInListViewAfterIndex(this.listViewFields, lvi.Index, group, filter);
                            break;
                        }
                    }
                }
                else
                {
                    foreach (Field field in filter.Fields)
                    {
                        if (field.GroupCollection.Any(x => x == "Mechanical"))
                        {
                            this.InsertInListViewAfterIndex(this.listViewFields, -1, group, filter);
                            break;
                        }
                    }
                }
            }
            else if (group == "Architectural")
            {
                // Architectural goes after "Space Number" when Mechanical is selected (that test
                // comes first), otherwise after Level when Common is selected, otherwise at the
                // top.
                if (filterSelected.Groups.Any(x => x == "Mechanical"))
                {
                    foreach (ListViewItem lvi in this.listViewFields.Items)
                    {
                        if (lvi.Tag.ToString() == "Space Number")
                        {
                            this.InsertInListViewAfterIndex(this.listViewFields, lvi.Index, group, filter);
                            break;
                        }
                    }
                }
                else if (filterSelected.Groups.Any(x => x == "Common"))
                {
                    foreach (ListViewItem lvi in this.listViewFields.Items)
                    {
                        // An item whose Tag is null makes ToString throw; the empty catch skips
                        // that item and the search continues.
                        try
                        {
                            if (lvi.Tag.ToString() == "Level")
                            {
                                this.InsertInListViewAfterIndex(this.listViewFields, lvi.Index, group, filter);
                                break;
                            }
                            else continue;
                        }
                        catch { }
                    }
                }
                else
                {
                    foreach (Field field in filter.Fields)
                    {
                        if (field.GroupCollection.Any(x => x == "Architectural"))
                        {
                            this.InsertInListViewAfterIndex(this.listViewFields, -1, group, filter);
                            break;
                        }
                    }
                }
            }
            else if (group == "Host")
            {
                // Host anchors are tried in this order: after Level (Common), after "System Type"
                // (Mechanical), after "Department" (Architectural); with none of these selected it
                // starts at the top.
                if (filterSelected.Groups.Any(x => x == "Common"))
                {
                    foreach (ListViewItem lvi in this.listViewFields.Items)
                    {
                        if (lvi.Tag.ToString() == "Level")
                        {
                            this.InsertInListViewAfterIndex(listViewFields, lvi.Index, group, filter);
                            break;
                        }
                    }
                }
                else if (filterSelected.Groups.Any(x => x == "Mechanical"))
                {
                    foreach (ListViewItem lvi in this.listViewFields.Items)
                    {
                        if (lvi.Tag.ToString() == "System Type")
                        {
                            this.InsertInListViewAfterIndex(this.listViewFields, lvi.Index, group, filter);
                            break;
                        }
                    }
                }
                else if (filterSelected.Groups.Any(x => x == "Architectural"))
                {
                    foreach (ListViewItem lvi in this.listViewFields.Items)
                    {
                        if (lvi.Tag.ToString() == "Department")
                        {
                            this.InsertInListViewAfterIndex(this.listViewFields, lvi.Index, group, filter);
                            break;
                        }
                    }
                }
                else
                {
                    foreach (Field field in filter.Fields)
                    {
                        if (field.GroupCollection.Any(x => x == "Host"))
                        {
                            this.InsertInListViewAfterIndex(this.listViewFields, -1, group, filter);
                            break;
                        }
                    }
                }
            }
            else
            {
                // Every other group, for example Costs or Assembly, is appended at the end through
                // AddNewField. The quantity parameter named by
                // GlobalConstants.ParameterName_res_Quantity is left out.
                foreach (Field field in filter.Fields)
                {
                    if ((from field1 in field.GroupCollection
                         where field1 == @group
                         select 0).Any() && field.Name != GlobalConstants.ParameterName_res_Quantity)
                    {
                        this.AddNewField(field, false);
                    }
                }
            }
            // Newly inserted items start unchecked, so this restores checks from the selection's
            // field names.
            SelectSelected(filterSelected);
        }

        /// <summary>
        /// Checks each listed item whose Tag is among the selection's field names. It only ever
        /// sets checks and never clears one that is already on.
        /// </summary>
        private void SelectSelected(ElementFilterSelected filterSelected)
        {
            foreach (ListViewItem it in this.listViewFields.Items)
            {
                if (filterSelected.Fields.Any(x => x == it.Tag.ToString()))
                {
                    it.Checked = true;
                }
            }
        }

        /// <summary>
        /// Inserts every field of groupName except Level and Document, one after another, starting
        /// just after index. Because index is a local copy, ++index walks forward: with the anchor
        /// at 4 and three group fields, they land at 5, 6 and 7 in the filter's order. Unlike
        /// AddNewField, it does not test whether a field is already listed.
        /// </summary>
        private void InsertInListViewAfterIndex(ListView listViewFields, int index, string groupName, ElementFilter filter)
        {
            foreach (Field field in filter.Fields)
            {
                if ((from field1 in field.GroupCollection
                     where field1 == groupName
                     select 0).Any() && field.Name != "Level" && field.Name != "Document")
                {
                    ListViewItem item = new ListViewItem();
                    string text = field.Name;
                    if (!string.IsNullOrEmpty(field.Caption))
                    {
                        text = field.Caption;
                    }
                    else if (!string.IsNullOrEmpty(field.mlCode))
                    {
                        text = Localization.GetString(field.mlCode, field.Name);
                    }
                    item.Text = text;
                    item.Tag = field.Name;
                    item.Checked = false;
                    listViewFields.Items.Insert(++index, item);
                    this.AutoResizeColumns();
                }
            }
        }

        /// <summary>
        /// Reacts to one group's check state changing, after RefreshFieldData has already written
        /// the checked groups and fields into filterSelected. An unchecked group has its fields
        /// removed; a checked group has its fields inserted by InsertIntoListView.
        /// </summary>
        public void FillFieldsListView(ElementFilter filter, ElementFilterSelected filterSelected, ListViewItem selectedGroupItem)
        {
            string tag = selectedGroupItem.Tag.ToString();
            bool Checked = selectedGroupItem.Checked;

            // When the last group has been unchecked, the list is rebuilt with every field, and
            // previously selected ones are re-checked.
            if (filterSelected.Groups.Count == 0)
            {
                this.listViewFields.Items.Clear();
                    foreach (Field field in filter.Fields)
                    {
                        this.AddNewField(field, false);
                    }
                SelectSelected(filterSelected);
                return;
            }
            if (!Checked)
            {
                // Each known group tag is routed to RemoveFormListView; a tag not named here
                // removes nothing.
                if (tag == "Common")
                {
                     this.RemoveFormListView(filter, tag, "globalCaptionCommon");
                }
                if (tag == "Mechanical")
                {
                     this.RemoveFormListView(filter, tag, "globalCaptionMechanical");
                }
                if (tag == "Architectural")
                {
                     this.RemoveFormListView(filter, tag, "globalCaptionArchitectural");
                }
                if (tag == "Host")
                {
                     this.RemoveFormListView(filter, tag, "globalCaptionHost");
                }
                if (tag == "Costs")
                {
                     this.RemoveFormListView(filter, tag, "globalCaptionCosts");
                }
                if (tag == "Selected Parameters")
                {
                    this.RemoveFormListView(filter, tag, "globalCaptionSelectedParemeters");
                }
                if (tag == "Child")
                {
                     this.RemoveFormListView(filter, tag, "globalCaptionChild");
                }
                if (tag == "Assembly")
                {
                     this.RemoveFormListView(filter, tag, "globalCaptionAssembly");
                }
                if (tag == "Group")
                {
                     this.RemoveFormListView(filter, tag, "globalCaptionGroup");
                }
            }
            else
            {
                // When the group just checked is the only one selected, the list still holds every
                // field from the no-group state, so it is cleared before the group's fields are
                // inserted.
                if (filterSelected.Groups.Count == 1)
                {
                     this.listViewFields.Items.Clear();
                }
                if (filterSelected.Groups.Count == 0)
                {
                     this.listViewFields.Items.Clear();
                }
                this.InsertIntoListView(tag, filter, filterSelected);
            }
        }

        /// <summary>
        /// Initial fill in fixed group order. AddFieldEPP2 skips names already listed, so a field
        /// shared by several groups appears where it is first reached. With Common selected, the
        /// order is Document, Level, Mechanical, Architectural, Common (with Host fields placed
        /// right after the Id field), Costs, Selected Parameters, Assembly, Group. Without Common,
        /// the order is Mechanical, Architectural, Host, Costs, Selected Parameters, Assembly,
        /// Group, and Common's own fields are not added.
        /// </summary>
        public virtual void FillFieldsListView(ElementFilter filter, ElementFilterSelected filterSelected)
        {
            if (filterSelected.Groups.Any(x => x == "Common"))
            {
                Field document = filter.GetField("Document");
                Field level = filter.GetField("Level");
                this.AddFieldEPP2(document);
                this.AddFieldEPP2(level);
                if (filterSelected.Groups.Any(x => x == "Mechanical"))
                {
                    foreach (Field field in filter.Fields)
                    {
                        if (field.GroupCollection.Any(x => x == "Mechanical"))
                        {
                            this.AddFieldEPP2(field);
                        }
                    }
                }
                if (filterSelected.Groups.Any(x => x == "Architectural"))
                {
                    foreach (Field field in filter.Fields)
                    {
                        if (field.GroupCollection.Any(x => x == "Architectural"))
                        {
                            this.AddFieldEPP2(field);
                        }
                    }
                }
                if (filterSelected.Groups.Any(x => x == "Common"))
                {
                    foreach (Field field in filter.Fields)
                    {
                        if (field.GroupCollection.Any(x => x == "Common"))
                        {
                            if (field.Name != "Level" || field.Name != "Document")
                            {
                                this.AddFieldEPP2(field);
                                // Host fields are added only at this point in the Common path,
                                // directly after the Id item. If Common has no field named Id,
                                // Host fields are not listed even when Host is selected.
                                if (field.Name == "Id")
                                {
                                    if (filterSelected.Groups.Any(x => x == "Host"))
                                    {
                                        if (filterSelected.Groups.Any(x => x == "Host"))
                                        {
                                            foreach (Field field1 in filter.Fields)
                                            {
                                                if (field1.GroupCollection.Any(x => x == "Host"))
                                                {
                                                    this.AddFieldEPP2(field1);
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
                if (filterSelected.Groups.Any(x => x == "Costs"))
                {
                    foreach (Field field in filter.Fields)
                    {
                        if (field.GroupCollection.Any(x => x == "Costs"))
                        {
                            this.AddFieldEPP2(field);
                        }
                    }
                }
                if (filterSelected.Groups.Any(x => x == "Selected Parameters"))
                {
                    foreach (Field field in filter.Fields)
                    {
                        // Both the literal "Quantity" and the quantity constant are excluded from
                        // the Selected Parameters block.
                        if (field.GroupCollection.Any(x => x == "Selected Parameters") && 
                            field.Name != "Quantity" && field.Name != GlobalConstants.ParameterName_res_Quantity)
                        {
                            this.AddFieldEPP2(field);
                        }
                    }
                }
                if (filterSelected.Groups.Any(x => x == "Assembly"))
                {
                    foreach (Field field in filter.Fields)
                    {
                        if (field.GroupCollection.Any(x => x == "Assembly"))
                        {
                            this.AddFieldEPP2(field);
                        }
                    }
                }
                if (filterSelected.Groups.Any(x => x == "Group"))
                {
                    foreach (Field field in filter.Fields)
                    {
                        if (field.GroupCollection.Any(x => x == "Group"))
                        {
                            this.AddFieldEPP2(field);
                        }
                    }
                }
                // Returns so the Common-free sequence below does not run a second time.
                return;
            }
            if (filterSelected.Groups.Any(x => x == "Mechanical"))
            {
                foreach (Field field in filter.Fields)
                {
                    if (field.GroupCollection.Any(x => x == "Mechanical"))
                    {
                        this.AddFieldEPP2(field);
                    }
                }
            }
            if (filterSelected.Groups.Any(x => x == "Architectural"))
            {
                foreach (Field field in filter.Fields)
                {
                    if (field.GroupCollection.Any(x => x == "Architectural"))
                    {
                        this.AddFieldEPP2(field);
                    }
                }
            }
            if (filterSelected.Groups.Any(x => x == "Host"))
            {
                if (filterSelected.Groups.Any(x => x == "Host"))
                {
                    foreach (Field field in filter.Fields)
                    {
                        if (field.GroupCollection.Any(x => x == "Host"))
                        {
                            this.AddFieldEPP2(field);
                        }
                    }
                }
            }
            if (filterSelected.Groups.Any(x => x == "Costs"))
            {
                foreach (Field field in filter.Fields)
                {
                    if (field.GroupCollection.Any(x => x == "Costs"))
                    {
                        this.AddFieldEPP2(field);
                    }
                }
            }
            if (filterSelected.Groups.Any(x => x == "Selected Parameters"))
            {
                foreach (Field field in filter.Fields)
                {
                    if (field.GroupCollection.Any(x => x == "Selected Parameters") &&
                        field.Name != "Quantity" && field.Name != GlobalConstants.ParameterName_res_Quantity)
                    {
                        this.AddFieldEPP2(field);
                    }
                }
            }
            if (filterSelected.Groups.Any(x => x == "Assembly"))
            {
                foreach (Field field in filter.Fields)
                {
                    if (field.GroupCollection.Any(x => x == "Assembly"))
                    {
                        this.AddFieldEPP2(field);
                    }
                }
            }
            if (filterSelected.Groups.Any(x => x == "Group"))
            {
                foreach (Field field in filter.Fields)
                {
                    if (field.GroupCollection.Any(x => x == "Group"))
                    {
                        this.AddFieldEPP2(field);
                    }
                }
            }
        }

        /// <summary>
        /// Handles only the first element of the list, with the same add-once logic as
        /// AddFieldEPP2; a null list adds nothing.
        /// </summary>
        public void AddFieldEPP(List<Field> document)
        {
            if (document != null)
            {
                Field field = document[0];
                if (this._filterSelected.Fields.Any(x => x == field.Name) && !this.ContainsField(field.Name))
                {
                     this.AddNewField(field, true);
                }
                if (!this.ContainsField(field.Name))
                {
                     this.AddNewField(field, false);
                }
            }
        }

        /// <summary>
        /// Adds the field checked if its name is in the selection's Fields, otherwise unchecked.
        /// After the first add, ContainsField (a Tag match) is true, so the second test cannot add
        /// it again, and a field already listed is left as it is.
        /// </summary>
        public virtual void AddFieldEPP2(Field field)
        {
            if (this._filterSelected.Fields.Any(x => x == field.Name) && !this.ContainsField(field.Name))
            {
                 this.AddNewField(field, true);
            }
            if (!this.ContainsField(field.Name))
            {
                 this.AddNewField(field, false);
            }
        }

        /// <summary>
        /// Makes sure the selection names the Common group and has at least one field. If Groups is
        /// null or lacks "Common", Groups is replaced by a list holding only "Common", which drops
        /// any other groups that were there. For example, {Mechanical} becomes {Common}.
        /// </summary>
        private void EnforceCommonGroup(ElementFilterSelected selectedFilter)
        {
            if (selectedFilter.Groups != null)
            {
                var groupFound = false;
                foreach (string g in selectedFilter.Groups)
                {
                    if (!string.IsNullOrWhiteSpace(g) &&
                        g == "Common")
                    {
                        // A repeated "Common" entry calls this again, which does no harm because
                        // AddLevelField only adds to an empty list.
                        AddLevelField(selectedFilter);
                        groupFound = true;
                    }
                }
                if (!groupFound)
                {
                    selectedFilter.Groups = new List<string> { "Common" };
                    AddLevelField(selectedFilter);
                }
            }
            else
            {
                selectedFilter.Groups = new List<string> { "Common" };
                AddLevelField(selectedFilter);
            }
        }

        /// <summary>
        /// Adds "Level" only when Fields is null or empty; a non-empty field list is left
        /// unchanged. For example, {} becomes {Level}, while {Department} stays {Department}.
        /// </summary>
        private static void AddLevelField(ElementFilterSelected selectedFilter)
        {
            if (selectedFilter.Fields != null)
            {
                if (selectedFilter.Fields.Count == 0)
                {
                    selectedFilter.Fields.Add("Level");
                }
            }
            else
            {
                selectedFilter.Fields = new List<string> { "Level" };
            }
        }

        /// <summary>
        /// Entry point; call it before showing the control. EnforceCommonGroup runs before the
        /// originals are captured, so the lists that OK and Cancel restore already include Common
        /// and any added Level. Both lists are cleared so that a second Init starts from scratch.
        /// </summary>
        public void Init(ElementFilter filter, ElementFilterSelected filterSelected)
        {
            this.EnforceCommonGroup(filterSelected);
            this._isLoaded = false;
            this._filterSelected = filterSelected;
            this._filter = filter;
            this.originalSelectedFields = filterSelected.Fields;
            this.originalSelectedGroups = filterSelected.Groups;
            this.listViewFields.Items.Clear();
            this.listViewGroups.Items.Clear();
            // FromXml fills both lists itself when stored data is usable. Otherwise the lists are
            // built from the group rules, and the groups list must be filled before
            // RefreshSelectedParametersFields, which reads it.
            if (!this.FromXml())
            {
                this.listViewFields.Items.Clear();
                this.FillFieldsListView(this._filter, this._filterSelected);
                this.AddGroups(filter, filterSelected);
                this.RefreshSelectedParametersFields(filter, filterSelected);
            }
            else
            {
                this.RefreshSelectedParametersFields(filter, filterSelected);
                // On this path the stored indexes are applied after
                // RefreshSelectedParametersFields, which can remove and re-add items and so shift
                // positions.
                this.AddSelectedFieldsWithIndexes(this._filterSelected);
            }
            // Nothing is selected after a rebuild, so this disables both move buttons.
            this.SetMoveButtons();
        }

        /// <summary>
        /// Lists the selected groups first, checked and in selection order, then every other group
        /// of the filter unchecked. Any exception for one group, such as a name that the filter
        /// cannot resolve, is swallowed and that group is left out. Any ItemChecked event raised
        /// while adding returns early because Init has cleared _isLoaded.
        /// </summary>
        private void AddGroups(ElementFilter filter, ElementFilterSelected filterSelected)
        {
            foreach (string groupName in filterSelected.Groups)
            {
                try
                {
                    Group group = filter.GetGroup(groupName);
                    ListViewItem lvi = new ListViewItem();
                    lvi.Text = Localization.GetString(group.mlCode, group.Name);
                    lvi.Tag = group.Name;
                    lvi.Checked = true;
                    this.listViewGroups.Items.Add(lvi);
                }
                catch { }
            }
            // A filter without a group list yields only the selected groups.
            if (this._filter.Groups != null)
            {
                foreach (Group g in this._filter.Groups)
                {
                    try
                    {
                        if (!this.ContainsGroup(g.Name))
                        {
                            ListViewItem lvi = new ListViewItem();
                            lvi.Text = Localization.GetString(g.mlCode, g.Name);
                            lvi.Tag = g.Name;
                            this.listViewGroups.Items.Add(lvi);
                        }
                    }
                    catch { }
                }
            }
        }

        /// <summary>
        /// When the Selected Parameters group row is checked (matched by its localized caption),
        /// this rebuilds that group's block. A field item is kept only when its Text equals the
        /// Name of a field outside that group. Items whose Text matches a Selected Parameters
        /// field, or matches no field Name at all (for instance an item showing a Caption that
        /// differs from its Name), are removed. The group's fields are then re-added through
        /// InsertIntoListView.
        /// </summary>
        private void RefreshSelectedParametersFields(ElementFilter filter, ElementFilterSelected filterSelected)
        {
            foreach (ListViewItem it in this.listViewGroups.Items)
            {
                if (it.Text == Localization.GetString("globalCaptionSelectedParemeters") && it.Checked)
                {
                    foreach (ListViewItem it1 in listViewFields.Items)
                    {
                        bool flag = true;
                        foreach (Field field in this._filter.Fields)
                        {
                            if (it1.Text == field.Name && field.GroupCollection.Any(x => x == "Selected Parameters"))
                            {
                                flag = true;
                                break;
                            }
                            else if (it1.Text == field.Name)
                            {
                                flag = false;
                                break;
                            }
                        }
                        if (flag)
                        {
                            listViewFields.Items.Remove(it1);
                        }
                    }
                    this.InsertIntoListView(it.Tag.ToString(), filter, filterSelected);
                }
            }
        }

        /// <summary>
        /// Restores the lists from the stored full field order the filter deserializes. It returns
        /// false when that data or the current selection is null, and Init then builds the lists
        /// from the group rules instead. Fields are listed in stored order, checked when selected;
        /// stored groups are listed and checked when the selection contains them. An exception
        /// while handling one field or group skips only that entry.
        /// </summary>
        private bool FromXmlOld()
        {
            ElementFilterSelected elementFilterSelected = this._filter.DeserializeAllFields();
            this._filter.DeserializeSelected();
            ElementFilterSelected filterSelected = this._filterSelected;
            if (elementFilterSelected == null | filterSelected == null)
            {
                return false;
            }
            foreach (string name in elementFilterSelected.Fields)
            {
                Field field = _filter.GetField(name);
                try
                {
                    if (_filterSelected.Fields.Any(x => x == field.Name) && !this.ContainsField(field.Name))
                    {
                        this.AddNewField(field, true);
                    }
                    if (!this.ContainsField(field.Name))
                    {
                        this.AddNewField(field, false);
                    }
                }
                catch { }
            }
            if (elementFilterSelected.Groups != null)
            {
                foreach (string groupName in elementFilterSelected.Groups)
                {
                    try
                    {
                        Group group = this._filter.GetGroup(groupName);
                        if (!this.ContainsGroup(group.Name))
                        {
                            ListViewItem lvi = new ListViewItem();
                            lvi.Text = Localization.GetString(group.mlCode, group.Name);
                            lvi.Tag = group.Name;
                            if (filterSelected.Groups.Any(x => x == group.Name))
                            {
                                lvi.Checked = true;
                            }
                            this.listViewGroups.Items.Add(lvi);
                        }
                    }
                    catch { }
                }
            }
            return true;
        }

        /// <summary>
        /// Uses the stored per-field positions only when there is exactly one index per selected
        /// field name. In that case the list is built from the group rules and the selected fields
        /// are moved into place; otherwise the older stored-order path is used.
        /// </summary>
        private bool FromXml()
        {
            if (this._filterSelected.Indexes != null && this._filterSelected.Indexes.Count == this._filterSelected.Fields.Count)
            {
                this.listViewFields.Items.Clear();
                FillFieldsListView(this._filter, this._filterSelected);
                this.AddGroups(this._filter, this._filterSelected);
                this.AddSelectedFieldsWithIndexes(this._filterSelected);
                return true;
            }
            return this.FromXmlOld();
        }

        /// <summary>
        /// Walks the filter's fields in filter order and moves each selected, listed field to the
        /// index stored at the same position as its name in Fields. For example, Fields {Level,
        /// Document} with Indexes {0, 1} moves Level to 0 and then Document to 1. A later move can
        /// shift an item placed earlier by one row, so the final position depends on the filter's
        /// order. An exception for one field, such as a missing index, skips that field.
        /// </summary>
        private void AddSelectedFieldsWithIndexes(ElementFilterSelected _filterSelected)
        {
            foreach (Field field in this._filter.Fields)
            {
                try
                {
                    if (this._filterSelected.Fields.Any(x => x == field.Name) && this.ContainsField(field.Name))
                    {
                        this.SelectField(field.Name, this._filterSelected.Indexes[this._filterSelected.Fields.IndexOf(field.Name)]);
                    }
                }
                catch { }
            }
        }

        /// <summary>
        /// Moves the item tagged name to newIndex, clamping to the last row: with 5 items, a target
        /// of 9 becomes 4. When several items share the tag, the last one found is moved. With an
        /// empty list, num stays -1 and nothing moves.
        /// </summary>
        private void SelectField(string name, int newIndex)
        {
            int itemsCount = this.listViewFields.Items.Count;
            if (newIndex >= itemsCount)
            {
                newIndex = itemsCount - 1;
            }
            int num = -1;
            foreach (ListViewItem item in this.listViewFields.Items)
            {
                string item2 = item.Tag as string;
                if (item2 == name)
                {
                    num = item.Index;
                }
            }
            if (num != -1 && num != newIndex)
            {
                ListViewItem item = this.listViewFields.Items[num];
                this.listViewFields.Items.RemoveAt(num);
                this.listViewFields.Items.Insert(newIndex, item);
            }
        }

        /// <summary>
        /// Display text precedence is Caption, then the localized mlCode with Name as fallback,
        /// then Name; Tag always holds Name. The duplicate test passes the Name to
        /// ListViewItemsConains, which compares it with each item's displayed Text.
        /// </summary>
        public void AddNewField(Field field, bool itemChecked)
        {
            ListViewItem lvi = new ListViewItem();
            string text = field.Name;
            if (!string.IsNullOrEmpty(field.Caption))
            {
                text = field.Caption;
            }
            else if (!string.IsNullOrEmpty(field.mlCode))
            {
                text = Localization.GetString(field.mlCode, field.Name);
            }
            lvi.Text = text;
            lvi.Tag = field.Name;
            lvi.Checked = itemChecked;
            if (!this.ListViewItemsConains(lvi.Tag as string))
            {
                this.listViewFields.Items.Add(lvi);
            }
            this.AutoResizeColumns();
        }

        /// <summary>
        /// Linear scan with exact, case-sensitive comparison against each item's Text, not its Tag.
        /// </summary>
        public bool ListViewItemsConains(string value)
        {
            foreach (ListViewItem item in listViewFields.Items)
            {
                if (item.Text == value)
                {
                    return true;
                }
            }
            return false;
        }

        private void AddNewFieldString(string field, bool itemChecked)
        {
            ListViewItem lvi = new ListViewItem();
            string text = field;
            if (!string.IsNullOrEmpty(field))
            {
                text = field;
            }
            lvi.Text = text;
            lvi.Tag = field;
            lvi.Checked = itemChecked;
            if (this.ListViewItemsConains(lvi.Tag as string))
            {
                this.listViewFields.Items.Add(lvi);
            }
        }

        /// <summary>
        /// Case-sensitive match on the Tag string. Items whose Tag is not a string compare as null.
        /// </summary>
        public bool ContainsField(string name)
        {
            foreach (ListViewItem item in this.listViewFields.Items)
            {
                string item2 = item.Tag as string;
                if (item2 == name)
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Same Tag match as ContainsField, over the groups list.
        /// </summary>
        private bool ContainsGroup(string name)
        {
            foreach (ListViewItem item in this.listViewGroups.Items)
            {
                string item2 = item.Tag as string;
                if (item2 == name)
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Runs after a group's check state has changed. Common can never be unchecked, and the
        /// field list is then resynchronised with the checked groups. Any exception is swallowed,
        /// so a failed rebuild leaves the lists as they stood at the point of failure.
        /// </summary>
        public virtual void listViewGroups_ItemChecked(object sender, ItemCheckedEventArgs e)
        {
            try
            {
                if (!this._isLoaded)
                {
                    return;
                }

                String tag = e.Item.Tag as string;
                if (!string.IsNullOrWhiteSpace(tag) &&
                    tag == "Common")
                {
                    // Unchecking common and not alllowed
                    if (!e.Item.Checked)
                    {
                        // Setting Checked raises this handler again; the nested call sees the item
                        // checked and returns through this same branch.
                        e.Item.Checked = true;
                    }
                    return;
                }         

                this.RefreshFieldData(e.Item);   

                // If the rebuild left no field checked, the Level item is checked so the grouping
                // always has at least one field. When several items are tagged Level, the last one
                // is used.
                if (this.listViewFields.CheckedItems.Count == 0 )
                {                    
                    ListViewItem uhohFixIt = null;
                    foreach (ListViewItem item in this.listViewFields.Items)
                    {
                        string req = item.Tag as string;
                        if (!string.IsNullOrWhiteSpace(req) &&
                            req == "Level")
                        {
                            uhohFixIt = item;
                        }
                    }
                    if (uhohFixIt != null)
                    {
                        this.listViewFields.Items[this.listViewFields.Items.IndexOf(uhohFixIt)].Checked = true;
                    }
                }
            }
            catch
            {

            }
        }

        /// <summary>
        /// Copies the checked field names and checked group names, in list order, into new lists on
        /// the selection, and then updates the field list. The copy must come first, because
        /// FillFieldsListView decides between clearing, rebuilding and inserting from Groups.Count.
        /// For example, if only the group just checked is now checked, the count is 1 and the field
        /// list is cleared before insertion.
        /// </summary>
        public void RefreshFieldData(ListViewItem selectedGroupItem)
        {     
            List<string> Fields = new List<string>();
            foreach (ListViewItem it in listViewFields.Items)
            {
                if (it.Checked)
                {
                    Fields.Add(it.Tag as string);
                }
            }


            List<string> selectedGroup = new List<string>();
            foreach (ListViewItem it in listViewGroups.Items)
            {
                if (it.Checked)
                {
                    selectedGroup.Add(it.Tag as string);
                }
            }
            this._filterSelected.Fields = Fields;
            this._filterSelected.Groups = selectedGroup;
            this.FillFieldsListView(this._filter, this._filterSelected, selectedGroupItem);
        }

        private void RemoveNotChecked()
        {
            foreach (ListViewItem it in listViewFields.Items)
            {
                if (!it.Checked)
                {
                    this.listViewFields.Items.Remove(it);
                }
                else
                {
                    List<string> selectedGroup = new List<string>();
                    foreach (ListViewItem it1 in listViewGroups.Items)
                    {
                        if (it1.Checked)
                        {
                            selectedGroup.Add(it1.Tag as string);
                        }
                    }
                    if (0 < selectedGroup.Count)
                    {
                        foreach (string s in selectedGroup)
                        {
                            foreach (Field field in this._filter.Fields)
                            {
                                if (field.Name == it.Tag.ToString())
                                {
                                    bool flag = false;
                                    if (0 < field.GroupCollection.Count)
                                    {
                                        for (int i = 0; i < field.GroupCollection.Count; i++)
                                        {
                                            if (field.GroupCollection[i] == s)
                                            {
                                                flag = true;
                                            }
                                        }
                                    }
                                    if (!flag)
                                    {
                                        this.listViewFields.Items.Remove(it);
                                    }
                                    else
                                    {
                                        this.listViewFields.Items.Remove(it);
                                    }
                                }
                            }
                        }
                    }

                }
            }
        }

        /// <summary>
        /// Moves each selected item up one row; an item already at the top stays where it is. Going
        /// from top to bottom keeps the relative order of a selected run: rows 2 and 3 become rows
        /// 1 and 2.
        /// </summary>
        private void btMoveUp_Click(object sender, EventArgs e)
        {
            foreach (ListViewItem item in
                this.listViewFields.SelectedItems)
            {
                if (item.Index > 0)
                {
                    int index = item.Index;
                    ListViewItem item2 = item;
                    // Removing an item deselects it, so the re-inserted item is selected again;
                    // this lets repeated clicks keep moving the same items.
                    this.listViewFields.Items.RemoveAt(index);
                    this.listViewFields.Items.Insert(index - 1, item2).Selected = true;
                }
            }
            this.SetMoveButtons();
        }

        /// <summary>
        /// Goes from the last selected item to the first, so the lower of two adjacent selected
        /// rows moves before the upper one needs its slot. In a list of 6, rows 2 and 3 become rows
        /// 3 and 4, and an item on the last row does not move.
        /// </summary>
        private void btMoveDown_Click(object sender, EventArgs e)
        {
            for (int i = this.listViewFields.SelectedItems.Count - 1; i >= 0; i--)
            {
                ListViewItem listViewItem = this.listViewFields.SelectedItems[i];
                if (listViewItem.Index < this.listViewFields.Items.Count - 1)
                {
                    int index = listViewItem.Index;
                    ListViewItem item = listViewItem;
                    this.listViewFields.Items.RemoveAt(index);
                    this.listViewFields.Items.Insert(index + 1, item).Selected = true;
                }
            }
            this.SetMoveButtons();
        }

        /// <summary>
        /// Both buttons start enabled. Both are disabled when nothing is selected; up is disabled
        /// if any selected item is on the first row, and down if any is on the last. When a single
        /// item is the only row, both end up disabled.
        /// </summary>
        public void SetMoveButtons()
        {
            this.buttonMoveUp.Enabled = true;
            this.buttonMoveDown.Enabled = true;
            if (this.listViewFields.SelectedItems.Count == 0)
            {
                this.buttonMoveUp.Enabled = false;
                this.buttonMoveDown.Enabled = false;
                return;
            }
            foreach (ListViewItem item in
            this.listViewFields.SelectedItems)
            {
                if (item.Index == 0)
                {
                    this.buttonMoveUp.Enabled = false;
                }
                if (item.Index == this.listViewFields.Items.Count - 1)
                {
                    this.buttonMoveDown.Enabled = false;
                }
            }
        }

        /// <summary>
        /// The filter serializes the checked state and order straight from the two list views. The
        /// full field order is also saved when indexes are absent or do not match the field count,
        /// which is the same test FromXml uses to choose the older path. The selection object then
        /// gets its original lists back, so the result lives in what was serialized, and the
        /// hosting form is closed with DialogResult.OK.
        /// </summary>
        private void btOK_Click(object sender, EventArgs e)
        {
            this._filter.SerializeSelected(this.listViewFields, this.listViewGroups);
            if (this._filterSelected.Indexes == null || this._filterSelected.Indexes.Count != this._filterSelected.Fields.Count)
            {
                this._filter.SerializeAllFields(this.listViewFields, this.listViewGroups);
            }
            this._filterSelected.Fields = this.originalSelectedFields;
            this._filterSelected.Groups = this.originalSelectedGroups;
            Form form = this.FindForm();
            form.DialogResult = DialogResult.OK;
            form.Close();
        }

        /// <summary>
        /// Keeps the move buttons in step with the current selection.
        /// </summary>
        public virtual void listViewFields_ItemSelectionChanged(object sender, ListViewItemSelectionChangedEventArgs e)
        {
            this.SetMoveButtons();
        }

        /// <summary>
        /// ItemCheck fires before the new state is applied: CurrentValue is the old state, NewValue
        /// the pending one, and CheckedItems still counts the item being changed. The selection is
        /// cleared on every call. When the handlers are active, an item being checked becomes the
        /// only selected item, which enables the move buttons for it. When unchecking would leave
        /// no field checked, Level is kept or re-checked instead.
        /// </summary>
        public virtual void listViewFields_ItemCheck(object sender, ItemCheckEventArgs e)
        {
            try
            {
                foreach (ListViewItem item in this.listViewFields.SelectedItems)
                {
                    item.Selected = false;
                }
                if (e.CurrentValue == CheckState.Unchecked && this._isLoaded)
                {
                    this.listViewFields.Items[e.Index].Selected = true;
                }
                else if (this._isLoaded)
                {
                    string tag = this.listViewFields.Items[e.Index].Tag as string;
                    if (!string.IsNullOrWhiteSpace(tag))
                    {
                        if (tag == "Level")
                        {
                            // Unchecking Level when it is the only checked field is cancelled by
                            // changing the pending value.
                            if (e.NewValue == CheckState.Unchecked && this.listViewFields.CheckedItems.Count == 1)
                            {
                                e.NewValue = CheckState.Checked;
                            }
                        }
                        else
                        {
                            // Unchecking the last checked non-Level field checks the Level item
                            // instead. For example, with only "Department" checked, unchecking it
                            // leaves Level checked.
                            if (this.listViewFields.CheckedItems.Count == 1 && e.NewValue == CheckState.Unchecked)
                            {
                                ListViewItem uhohFixIt = null;
                                foreach (ListViewItem item in this.listViewFields.Items)
                                {
                                    string req = item.Tag as string;
                                    if (!string.IsNullOrWhiteSpace(req) &&
                                        req == "Level")
                                    {
                                        uhohFixIt = item;
                                    }
                                }
                                if (uhohFixIt != null)
                                {
                                    this.listViewFields.Items[this.listViewFields.Items.IndexOf(uhohFixIt)].Checked = true;
                                }
                            }
                        }
                    }
                }
            }
            catch
            {

            }
        }

        /// <summary>
        /// Sizes the field column to its content once the control loads.
        /// </summary>
        private void ElementFilterControl_Load(object sender, EventArgs e)
        {
            this._sys = true;
            this.AutoResizeColumns();
        }

        private void AutoResizeColumns()
        {
            try
            {
                // For a ListView column, a width of -1 sizes the column to its longest item. The
                // empty catch covers a list that has no column.
                this.listViewFields.Columns[0].Width = -1;
            }
            catch
            { }
        }

        private void listViewGroups_SelectedIndexChanged(object sender, EventArgs e)
        {
        }

        private void listViewGroups_Click(object sender, EventArgs e)
        {
            _sys = false;
        }

        /// <summary>
        /// Puts the original lists back and closes without serializing, so nothing stored by the
        /// filter changes.
        /// </summary>
        private void btCancel_Click(object sender, System.EventArgs e)
        {
            this._filterSelected.Fields = this.originalSelectedFields;
            this._filterSelected.Groups = this.originalSelectedGroups;
            FindForm().Close();
        }

        private void bottomnPanel_Paint(object sender, PaintEventArgs e)
        {

        }

        /// <summary>
        /// Widens the split container to the button panel's width once that panel grows past 168,
        /// which is the control's designer width.
        /// </summary>
        private void tableLayoutPanel2_Resize(object sender, EventArgs e)
        {
            if (tableLayoutPanel2.Width > 168)
            {
                splitContainer1.Width = tableLayoutPanel2.Width;
            }
        }

        private void listViewGroups_Click_1(object sender, EventArgs e)
        {
            this.listViewGroups_SelectedIndexChanged(sender, e);
        }

        /// <summary>
        /// Disposes the designer component container, if any, before the base disposal.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && this.components != null)
            {
                this.components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Builds the layout: tlpMain holds a horizontal split whose upper pane is the field list
        /// and whose lower pane, fixed in height with a minimum of 100, holds the group list above
        /// a 2 by 2 grid of Move Up, Move Down, OK and Cancel. The group list's Click event is
        /// wired to the same handler as its SelectedIndexChanged event.
        /// </summary>
        private void InitializeComponent()
        {
            this.splitContainer1 = new SplitContainer();
            this.tableLayoutPanel3 = new TableLayoutPanel();
            this.listViewFields = new ListView();
            this.columnHeader1 = new ColumnHeader();
            this.tableLayoutPanel1 = new TableLayoutPanel();
            this.listViewGroups = new ListView();
            this.bottomnPanel = new Panel();
            this.tableLayoutPanel2 = new TableLayoutPanel();
            this.buttonMoveUp = new Button();
            this.buttonCancel = new Button();
            this.buttonMoveDown = new Button();
            this.buttonOK = new Button();
            this.tlpMain = new TableLayoutPanel();
            ((ISupportInitialize)this.splitContainer1).BeginInit();
            this.splitContainer1.Panel1.SuspendLayout();
            this.splitContainer1.Panel2.SuspendLayout();
            this.splitContainer1.SuspendLayout();
            this.tableLayoutPanel3.SuspendLayout();
            this.tableLayoutPanel1.SuspendLayout();
            this.bottomnPanel.SuspendLayout();
            this.tableLayoutPanel2.SuspendLayout();
            this.tlpMain.SuspendLayout();
            this.SuspendLayout();
            // 
            // splitContainer1
            // 
            this.splitContainer1.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            this.splitContainer1.FixedPanel = FixedPanel.Panel2;
            this.splitContainer1.Location = new Point(3, 3);
            this.splitContainer1.Name = "splitContainer1";
            this.splitContainer1.Orientation = Orientation.Horizontal;
            this.splitContainer1.Panel1.Controls.Add(this.tableLayoutPanel3);
            this.splitContainer1.Panel1.RightToLeft = RightToLeft.No;
            this.splitContainer1.Panel2.Controls.Add(this.tableLayoutPanel1);
            this.splitContainer1.Panel2.RightToLeft = RightToLeft.No;
            this.splitContainer1.Panel2MinSize = 100;
            this.splitContainer1.Size = new Size(162, 453);
            this.splitContainer1.SplitterDistance = 241;
            this.splitContainer1.TabIndex = 6;
            // 
            // tableLayoutPanel3
            // 
            this.tableLayoutPanel3.AutoSize = true;
            this.tableLayoutPanel3.AutoSizeMode = AutoSizeMode.GrowAndShrink;
            this.tableLayoutPanel3.ColumnCount = 1;
            this.tableLayoutPanel3.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 50F));
            this.tableLayoutPanel3.Controls.Add(this.listViewFields, 0, 0);
            this.tableLayoutPanel3.Dock = DockStyle.Fill;
            this.tableLayoutPanel3.Location = new Point(0, 0);
            this.tableLayoutPanel3.Name = "tableLayoutPanel3";
            this.tableLayoutPanel3.RowCount = 1;
            this.tableLayoutPanel3.RowStyles.Add(new RowStyle(SizeType.Percent, 50F));
            this.tableLayoutPanel3.Size = new Size(162, 241);
            this.tableLayoutPanel3.TabIndex = 6;
            // 
            // listViewFields
            // 
            this.listViewFields.CheckBoxes = true;
            this.listViewFields.Columns.AddRange(new ColumnHeader[] { this.columnHeader1 });
            this.listViewFields.Dock = DockStyle.Fill;
            this.listViewFields.FullRowSelect = true;
            this.listViewFields.HeaderStyle = ColumnHeaderStyle.None;
            this.listViewFields.HideSelection = false;
            this.listViewFields.Location = new Point(3, 3);
            this.listViewFields.Name = "listViewFields";
            this.listViewFields.Size = new Size(156, 235);
            this.listViewFields.TabIndex = 4;
            this.listViewFields.UseCompatibleStateImageBehavior = false;
            this.listViewFields.View = View.Details;
            this.listViewFields.ItemCheck += new ItemCheckEventHandler(this.listViewFields_ItemCheck);
            this.listViewFields.ItemSelectionChanged += new ListViewItemSelectionChangedEventHandler(this.listViewFields_ItemSelectionChanged);
            // 
            // columnHeader1
            // 
            this.columnHeader1.Width = 25;
            // 
            // tableLayoutPanel1
            // 
            this.tableLayoutPanel1.AutoSize = true;
            this.tableLayoutPanel1.AutoSizeMode = AutoSizeMode.GrowAndShrink;
            this.tableLayoutPanel1.ColumnCount = 1;
            this.tableLayoutPanel1.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
            this.tableLayoutPanel1.Controls.Add(this.listViewGroups, 0, 0);
            this.tableLayoutPanel1.Controls.Add(this.bottomnPanel, 0, 1);
            this.tableLayoutPanel1.Dock = DockStyle.Fill;
            this.tableLayoutPanel1.Location = new Point(0, 0);
            this.tableLayoutPanel1.Name = "tableLayoutPanel1";
            this.tableLayoutPanel1.RowCount = 2;
            this.tableLayoutPanel1.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
            this.tableLayoutPanel1.RowStyles.Add(new RowStyle());
            this.tableLayoutPanel1.RowStyles.Add(new RowStyle(SizeType.Absolute, 20F));
            this.tableLayoutPanel1.Size = new Size(162, 208);
            this.tableLayoutPanel1.TabIndex = 1;
            // 
            // listViewGroups
            // 
            this.listViewGroups.CheckBoxes = true;
            this.listViewGroups.Dock = DockStyle.Fill;
            this.listViewGroups.FullRowSelect = true;
            this.listViewGroups.HideSelection = false;
            this.listViewGroups.Location = new Point(3, 3);
            this.listViewGroups.Name = "listViewGroups";
            this.listViewGroups.Size = new Size(156, 144);
            this.listViewGroups.TabIndex = 4;
            this.listViewGroups.UseCompatibleStateImageBehavior = false;
            this.listViewGroups.View = View.List;
            this.listViewGroups.ItemChecked += new ItemCheckedEventHandler(this.listViewGroups_ItemChecked);
            this.listViewGroups.SelectedIndexChanged += new EventHandler(this.listViewGroups_SelectedIndexChanged);
            this.listViewGroups.Click += new EventHandler(this.listViewGroups_SelectedIndexChanged);
            // 
            // bottomnPanel
            // 
            this.bottomnPanel.Anchor = AnchorStyles.Bottom;
            this.bottomnPanel.AutoSize = true;
            this.bottomnPanel.AutoSizeMode = AutoSizeMode.GrowAndShrink;
            this.bottomnPanel.Controls.Add(this.tableLayoutPanel2);
            this.bottomnPanel.Location = new Point(0, 150);
            this.bottomnPanel.Margin = new Padding(0);
            this.bottomnPanel.Name = "bottomnPanel";
            this.bottomnPanel.Size = new Size(162, 58);
            this.bottomnPanel.TabIndex = 5;
            // 
            // tableLayoutPanel2
            // 
            this.tableLayoutPanel2.AutoSize = true;
            this.tableLayoutPanel2.AutoSizeMode = AutoSizeMode.GrowAndShrink;
            this.tableLayoutPanel2.ColumnCount = 2;
            this.tableLayoutPanel2.ColumnStyles.Add(new ColumnStyle());
            this.tableLayoutPanel2.ColumnStyles.Add(new ColumnStyle());
            this.tableLayoutPanel2.Controls.Add(this.buttonMoveUp, 0, 0);
            this.tableLayoutPanel2.Controls.Add(this.buttonCancel, 1, 1);
            this.tableLayoutPanel2.Controls.Add(this.buttonMoveDown, 1, 0);
            this.tableLayoutPanel2.Controls.Add(this.buttonOK, 0, 1);
            this.tableLayoutPanel2.Location = new Point(0, 0);
            this.tableLayoutPanel2.Margin = new Padding(0);
            this.tableLayoutPanel2.Name = "tableLayoutPanel2";
            this.tableLayoutPanel2.RowCount = 2;
            this.tableLayoutPanel2.RowStyles.Add(new RowStyle());
            this.tableLayoutPanel2.RowStyles.Add(new RowStyle());
            this.tableLayoutPanel2.Size = new Size(162, 58);
            this.tableLayoutPanel2.TabIndex = 2;
            // 
            // buttonMoveUp
            // 
            this.buttonMoveUp.AutoSize = true;
            this.buttonMoveUp.Location = new Point(3, 3);
            this.buttonMoveUp.MinimumSize = new Size(75, 23);
            this.buttonMoveUp.Name = "buttonMoveUp";
            this.buttonMoveUp.Size = new Size(75, 23);
            this.buttonMoveUp.TabIndex = 0;
            this.buttonMoveUp.Text = "btMoveUp";
            this.buttonMoveUp.UseVisualStyleBackColor = true;
            this.buttonMoveUp.Click += new EventHandler(this.btMoveUp_Click);
            // 
            // buttonCancel
            // 
            this.buttonCancel.AutoSize = true;
            this.buttonCancel.Location = new Point(84, 32);
            this.buttonCancel.MinimumSize = new Size(75, 23);
            this.buttonCancel.Name = "buttonCancel";
            this.buttonCancel.Size = new Size(75, 23);
            this.buttonCancel.TabIndex = 1;
            this.buttonCancel.Text = "Cancel";
            this.buttonCancel.UseVisualStyleBackColor = true;
            this.buttonCancel.Click += new EventHandler(this.btCancel_Click);
            // 
            // buttonMoveDown
            // 
            this.buttonMoveDown.AutoSize = true;
            this.buttonMoveDown.Location = new Point(84, 3);
            this.buttonMoveDown.MinimumSize = new Size(75, 23);
            this.buttonMoveDown.Name = "buttonMoveDown";
            this.buttonMoveDown.Size = new Size(75, 23);
            this.buttonMoveDown.TabIndex = 0;
            this.buttonMoveDown.Text = "btMoveDo";
            this.buttonMoveDown.UseVisualStyleBackColor = true;
            this.buttonMoveDown.Click += new EventHandler(this.btMoveDown_Click);
            // 
            // buttonOK
            // 
            this.buttonOK.AutoSize = true;
            this.buttonOK.Location = new Point(3, 32);
            this.buttonOK.MinimumSize = new Size(75, 23);
            this.buttonOK.Name = "buttonOK";
            this.buttonOK.Size = new Size(75, 23);
            this.buttonOK.TabIndex = 0;
            this.buttonOK.Text = "OK";
            this.buttonOK.UseVisualStyleBackColor = true;
            this.buttonOK.Click += new EventHandler(this.btOK_Click);
            // 
            // tlpMain
            // 
            this.tlpMain.ColumnCount = 1;
            this.tlpMain.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
            this.tlpMain.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 20F));
            this.tlpMain.Controls.Add(this.splitContainer1, 0, 0);
            this.tlpMain.Dock = DockStyle.Fill;
            this.tlpMain.Location = new Point(0, 0);
            this.tlpMain.Name = "tlpMain";
            this.tlpMain.RowCount = 1;
            this.tlpMain.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
            this.tlpMain.RowStyles.Add(new RowStyle(SizeType.Absolute, 394F));
            this.tlpMain.Size = new Size(168, 459);
            this.tlpMain.TabIndex = 7;
            // 
            // UcConfigureGrouping
            // 
            this.AutoScaleDimensions = new SizeF(6F, 13F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.Controls.Add(this.tlpMain);
            this.Margin = new Padding(3, 3, 3, 0);
            this.Name = "ElementFilterControlModify2";
            this.Size = new Size(168, 459);
            this.Load += new EventHandler(this.ElementFilterControl_Load);
            this.splitContainer1.Panel1.ResumeLayout(false);
            this.splitContainer1.Panel1.PerformLayout();
            this.splitContainer1.Panel2.ResumeLayout(false);
            this.splitContainer1.Panel2.PerformLayout();
            ((ISupportInitialize)this.splitContainer1).EndInit();
            this.splitContainer1.ResumeLayout(false);
            this.tableLayoutPanel3.ResumeLayout(false);
            this.tableLayoutPanel1.ResumeLayout(false);
            this.tableLayoutPanel1.PerformLayout();
            this.bottomnPanel.ResumeLayout(false);
            this.bottomnPanel.PerformLayout();
            this.tableLayoutPanel2.ResumeLayout(false);
            this.tableLayoutPanel2.PerformLayout();
            this.tlpMain.ResumeLayout(false);
            this.ResumeLayout(false);
        }
    }
}
