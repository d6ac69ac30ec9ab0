/*
 * Builds the list of fields and groups an element browser can show, loads the saved choice of
 * fields, and decides whether an element delete menu item may be enabled. GetFilter puts together
 * five groups and a set of fields, each field tagged with the names of the groups it belongs to.
 * It then reads the saved selection through the filter, and if none can be read it writes a
 * default that holds only Level. CheckFilterSelected4Delete calls GetFilter and returns the
 * selected field names that match no given parameter. EnableElementDeleteMenu is static and looks
 * only at the grid rows and the active document, not at the instance state.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;

using ZenneNia.Extentions.Common;
using ZenneNia.Extentions.Common.Controls.DataSerializations;
using TelveTor.ElementExtentions;
using TelveTor.ElementUtils;
using TelveTor.DebugUtilities;
using TelveTor.Utilities;
using Autodesk.Revit.UI;


namespace ZenneNia.Extentions.Common.Controls
{
    /// <summary>
    /// Overrides GetFilter from BidBrowserControler; its only instance state is serializationName,
    /// which each call to GetFilter copies into the filter it builds.
    /// </summary>
    public class ElementInfoControler : BidBrowserControler
    {
        /// <summary>
        /// Default value assigned to ElementFilter.SerializationName; the constructor below
        /// replaces it only with a non-empty string.
        /// </summary>
        public string serializationName = @"_ElementInfoData.xml";

        public ElementInfoControler() { }

        /// <summary>
        /// A null or empty argument keeps the default, so new ElementInfoControler("") still uses
        /// "_ElementInfoData.xml".
        /// </summary>
        public ElementInfoControler(string serializationName)
        {
            if (!String.IsNullOrEmpty(serializationName))
                this.serializationName = serializationName;
        }
        /// <summary>
        /// Builds a new filter and reads or creates the selection on every call, so callers get
        /// fresh objects each time rather than cached ones.
        /// </summary>
        public override void GetFilter(
            out ElementFilter filter, out ElementFilterSelected filterSelected)
        {
            // Out parameters must be set on every path; these nulls are what the caller gets if an
            // exception is thrown before the filter is assigned below.
            filter = null; filterSelected = null;
            // The matching catch is empty, so the method never throws; the outputs keep whatever
            // had been assigned when the failure happened.
            try
            {
                ElementFilter elementFilter = new ElementFilter();
                elementFilter.Fields = new List<Field>();
                elementFilter.Groups = new List<Group>();
                elementFilter.SerializationName = this.serializationName;

                // Each group has a Name taken from GlobalConstantsBid and an mlCode caption key;
                // fields refer to groups only through these Name strings, so a group's Name must
                // match the entries in each field's GroupCollection.
                Group architectural = new Group();
                architectural.Name = GlobalConstantsBid.GroupingCategory_Architectural;
                architectural.mlCode = "globalCaptionArchitectural";
                elementFilter.Groups.Add(architectural);

                Group structural = new Group();
                structural.Name = GlobalConstantsBid.GroupingCategory_Structural;
                structural.mlCode = "globalCaptionStructural";
                elementFilter.Groups.Add(structural);

                Group mechanical = new Group();
                mechanical.Name = GlobalConstantsBid.GroupingCategory_Mechanical;
                mechanical.mlCode = "globalCaptionMechanical";
                elementFilter.Groups.Add(mechanical);

                Group room = new Group();
                room.Name = GlobalConstantsBid.GroupingCategory_RoomNumber;
                room.mlCode = "globalCaptionRoomNumber";
                elementFilter.Groups.Add(room);

                Group costs = new Group();
                costs.Name = GlobalConstantsBid.GroupingCategory_Costs;
                costs.mlCode = "globalCaptionCosts";
                elementFilter.Groups.Add(costs);

                // Each field gets a Name, an mlCode caption key and a GroupCollection of group
                // names; fields are added to the list in the order they are built here.
                Field DOCUMENT = new Field();
                DOCUMENT.Name = @"Document";
                DOCUMENT.mlCode = @"globalCaptionDocument";
                DOCUMENT.GroupCollection = new List<string>();
                DOCUMENT.GroupCollection.Add(architectural.Name);
                DOCUMENT.GroupCollection.Add(structural.Name);
                elementFilter.Fields.Add(DOCUMENT);

                Field LEVELNAME = new Field();
                LEVELNAME.Name = @"Level";
                LEVELNAME.mlCode = @"globalCaptionLevel";
                LEVELNAME.GroupCollection = new List<string>();
                LEVELNAME.GroupCollection.Add(architectural.Name);
                LEVELNAME.GroupCollection.Add(structural.Name);
                elementFilter.Fields.Add(LEVELNAME);

                // Department, Room Name and Room Number are linked to the architectural and room
                // groups instead of architectural and structural.
                Field DEPARTMENTNAME = new Field();
                DEPARTMENTNAME.Name = @"Department";
                DEPARTMENTNAME.mlCode = @"globalCaptionDepartment";
                DEPARTMENTNAME.GroupCollection = new List<string>();
                DEPARTMENTNAME.GroupCollection.Add(architectural.Name);
                DEPARTMENTNAME.GroupCollection.Add(room.Name);
                elementFilter.Fields.Add(DEPARTMENTNAME);

                Field ROOMNAME = new Field();
                ROOMNAME.Name = @"Room Name";
                ROOMNAME.mlCode = @"globalCaptionRoomName";
                ROOMNAME.GroupCollection = new List<string>();
                ROOMNAME.GroupCollection.Add(architectural.Name);
                ROOMNAME.GroupCollection.Add(room.Name);
                elementFilter.Fields.Add(ROOMNAME);

                Field ROOMNUMBER = new Field();
                ROOMNUMBER.Name = @"Room Number";
                ROOMNUMBER.mlCode = @"globalCaptionRoomNumber";
                ROOMNUMBER.GroupCollection = new List<string>();
                ROOMNUMBER.GroupCollection.Add(architectural.Name);
                ROOMNUMBER.GroupCollection.Add(room.Name);
                elementFilter.Fields.Add(ROOMNUMBER);

                Field CATEGORY = new Field();
                CATEGORY.Name = @"Category";
                CATEGORY.mlCode = @"globalCaptionCategory";
                CATEGORY.GroupCollection = new List<string>();
                CATEGORY.GroupCollection.Add(architectural.Name);
                CATEGORY.GroupCollection.Add(structural.Name);
                elementFilter.Fields.Add(CATEGORY);

                Field FAMILY = new Field();
                FAMILY.Name = @"Family";
                FAMILY.mlCode = @"globalCaptionFamily";
                FAMILY.GroupCollection = new List<string>();
                FAMILY.GroupCollection.Add(architectural.Name);
                FAMILY.GroupCollection.Add(structural.Name);
                elementFilter.Fields.Add(FAMILY);

                Field TYPE = new Field();
                TYPE.Name = @"Type";
                TYPE.mlCode = @"globalCaptionType";
                TYPE.GroupCollection = new List<string>();
                TYPE.GroupCollection.Add(architectural.Name);
                TYPE.GroupCollection.Add(structural.Name);
                elementFilter.Fields.Add(TYPE);

                Field PHASENAME = new Field();
                PHASENAME.Name = @"Phase";
                PHASENAME.mlCode = @"globalCaptionPhase";
                PHASENAME.GroupCollection = new List<string>();
                PHASENAME.GroupCollection.Add(architectural.Name);
                PHASENAME.GroupCollection.Add(structural.Name);
                elementFilter.Fields.Add(PHASENAME);

                Field MARK = new Field();
                MARK.Name = @"Mark";
                MARK.mlCode = @"globalCaptionMark";
                MARK.GroupCollection = new List<string>();
                MARK.GroupCollection.Add(architectural.Name);
                MARK.GroupCollection.Add(structural.Name);
                elementFilter.Fields.Add(MARK);

                Field ID = new Field();
                ID.Name = @"Id";
                ID.mlCode = @"globalCaptionId";
                ID.GroupCollection = new List<string>();
                ID.GroupCollection.Add(architectural.Name);
                ID.GroupCollection.Add(structural.Name);
                elementFilter.Fields.Add(ID);

                // Functionality is the only field linked to the architectural group alone.
                Field FUNC = new Field();
                FUNC.Name = @"Functionality";
                FUNC.mlCode = @"globalCaptionFunctionality";
                FUNC.GroupCollection = new List<string>();
                FUNC.GroupCollection.Add(architectural.Name);
                elementFilter.Fields.Add(FUNC);

                Field HOST_FAMILY = new Field();
                HOST_FAMILY.Name = @"Host Family";
                HOST_FAMILY.mlCode = @"globalCaptionHostFamily";
                HOST_FAMILY.GroupCollection = new List<string>();
                HOST_FAMILY.GroupCollection.Add(architectural.Name);
                HOST_FAMILY.GroupCollection.Add(structural.Name);
                elementFilter.Fields.Add(HOST_FAMILY);

                Field HOST_TYPE = new Field();
                HOST_TYPE.Name = @"Host Type";
                HOST_TYPE.mlCode = @"globalCaptionHostType";
                HOST_TYPE.GroupCollection = new List<string>();
                HOST_TYPE.GroupCollection.Add(architectural.Name);
                HOST_TYPE.GroupCollection.Add(structural.Name);
                elementFilter.Fields.Add(HOST_TYPE);

                Field HOST_MARK = new Field();
                HOST_MARK.Name = @"Host Mark";
                HOST_MARK.mlCode = @"globalCaptionHostMark";
                HOST_MARK.GroupCollection = new List<string>();
                HOST_MARK.GroupCollection.Add(architectural.Name);
                HOST_MARK.GroupCollection.Add(structural.Name);
                elementFilter.Fields.Add(HOST_MARK);

                Field HOST_ID = new Field();
                HOST_ID.Name = @"Host ID";
                HOST_ID.mlCode = @"globalCaptionHostID";
                HOST_ID.GroupCollection = new List<string>();
                HOST_ID.GroupCollection.Add(architectural.Name);
                HOST_ID.GroupCollection.Add(structural.Name);
                elementFilter.Fields.Add(HOST_ID);

                // Space Name through Section are linked only to the mechanical group.
                Field SPACE_NAME = new Field();
                SPACE_NAME.Name = @"Space Name";
                SPACE_NAME.mlCode = @"globalCaptionSpaceName";
                SPACE_NAME.GroupCollection = new List<string>();
                SPACE_NAME.GroupCollection.Add(mechanical.Name);
                elementFilter.Fields.Add(SPACE_NAME);

                Field SPACE_NUMBER = new Field();
                SPACE_NUMBER.Name = @"Space Number";
                SPACE_NUMBER.mlCode = @"globalCaptionSpaceNumber";
                SPACE_NUMBER.GroupCollection = new List<string>();
                SPACE_NUMBER.GroupCollection.Add(mechanical.Name);
                elementFilter.Fields.Add(SPACE_NUMBER);

                Field ZONE_NAME = new Field();
                ZONE_NAME.Name = @"Zone Name";
                ZONE_NAME.mlCode = @"globalCaptionZoneName";
                ZONE_NAME.GroupCollection = new List<string>();
                ZONE_NAME.GroupCollection.Add(mechanical.Name);
                elementFilter.Fields.Add(ZONE_NAME);

                Field SYSTEM_TYPE = new Field();
                SYSTEM_TYPE.Name = @"System Type";
                SYSTEM_TYPE.mlCode = @"globalCaptionSystemType";
                SYSTEM_TYPE.GroupCollection = new List<string>();
                SYSTEM_TYPE.GroupCollection.Add(mechanical.Name);
                elementFilter.Fields.Add(SYSTEM_TYPE);

                Field SYSTEM_NAME = new Field();
                SYSTEM_NAME.Name = @"System Name";
                SYSTEM_NAME.mlCode = @"globalCaptionSystemName";
                SYSTEM_NAME.GroupCollection = new List<string>();
                SYSTEM_NAME.GroupCollection.Add(mechanical.Name);
                elementFilter.Fields.Add(SYSTEM_NAME);

                Field SECTION = new Field();
                SECTION.Name = @"Section";
                SECTION.mlCode = @"globalCaptionSection";
                SECTION.GroupCollection = new List<string>();
                SECTION.GroupCollection.Add(mechanical.Name);
                elementFilter.Fields.Add(SECTION);

                // The two BID fields are linked only to the costs group.
                Field BIDPHASE = new Field();
                BIDPHASE.Name = @"BID_Phase";
                BIDPHASE.mlCode = @"globalCaptionBID_Phase";
                BIDPHASE.GroupCollection = new List<string>();
                BIDPHASE.GroupCollection.Add(costs.Name);
                elementFilter.Fields.Add(BIDPHASE);

                Field BIDKEYNOTE = new Field();
                BIDKEYNOTE.Name = @"BID_Keynote";
                BIDKEYNOTE.mlCode = @"globalCaptionBID_Keynote";
                BIDKEYNOTE.GroupCollection = new List<string>();
                BIDKEYNOTE.GroupCollection.Add(costs.Name);
                elementFilter.Fields.Add(BIDKEYNOTE);

                // The filter is handed out before the selection is loaded, so a failure while
                // loading still leaves the caller with the full list of fields.
                filter = elementFilter;

                try
                {
                    // Any exception from DeserializeSelected becomes null, so an unreadable saved
                    // selection takes the same path as having no saved selection.
                    filterSelected = filter.DeserializeSelected();
                }
                catch
                {
                    filterSelected = null;
                }

                // Default selection: the Level field only and no groups. It is written back
                // through SerializeSelected, so the next call can read it instead of rebuilding
                // it.
                if (filterSelected == null)
                {
                    filterSelected = new ElementFilterSelected();
                    filterSelected.Fields = new List<string>();
                    filterSelected.Groups = new List<string>();
                    filterSelected.Fields.Add(LEVELNAME.Name);
                    filter.SerializeSelected(filterSelected);
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Returns each selected field name that has no parameter with an equal Name, using a
        /// case-sensitive ordinal comparison. For example, with selected fields {Level, Mark} and
        /// parameters named {Level}, the result is {Mark}; with an empty parameter list every
        /// selected field is returned. Because it calls GetFilter, this may also write the default
        /// selection.
        /// </summary>
        public List<string> CheckFilterSelected4Delete(
            List<TelveTor.ElementExtentions.ParameterInfo> SelectedParameters)
        {
            List<string> list = new List<string>();

            ElementFilter filter;
            ElementFilterSelected filterSelected;
            GetFilter(out filter, out filterSelected);

            foreach (string fieldName in filterSelected.Fields)
            {
                // c records whether some parameter matched this field; the break stops scanning at
                // the first match.
                var c = false;

                foreach (TelveTor.ElementExtentions.ParameterInfo p in SelectedParameters)
                    if (p.Name == fieldName)
                    {
                        c = true;
                        break;
                    }
                if (!c)
                    list.Add(fieldName);
            }

            return list;
        }

        /// <summary>
        /// Leaves the item enabled only when at least one row is selected and every selected row
        /// holds an ElementInfoCS with a non-null Element whose Document is the active UI document
        /// of uiApp. For example, if two rows are selected and the second one's element belongs to
        /// another open document, the item ends up disabled.
        /// </summary>
        public static void EnableElementDeleteMenu(ref ToolStripMenuItem menuItem,
          DataGridView dataGridView, Autodesk.Revit.UI.UIApplication uiApp)
        {
            try
            {
                // Disabled up front, so every early return and any exception caught below leave
                // the item disabled.
                menuItem.Enabled = false;

                // An empty selection returns at once with the item disabled.
                if (dataGridView.SelectedRows.Count == 0)
                {
                    menuItem.Enabled = false;
                    return;
                }

                foreach (DataGridViewRow row in dataGridView.SelectedRows)
                {
                    // The hidden column's value is read with as, so a cell holding null or a value
                    // of another type gives null and disables the item.
                    ElementInfoCS elementInfo =
                        row.Cells[GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid].Value as ElementInfoCS;

                    if (elementInfo == null || elementInfo.Element == null)
                    {
                        menuItem.Enabled = false;
                        return;
                    }

                    // The first row whose element is not in the active document disables the item
                    // and ends the loop; rows after it are not checked.
                    if (!DocumentUtils.IsActiveUIDocument(uiApp, elementInfo.Element.Document))
                    {
                        menuItem.Enabled = false;
                        return;
                    }
                }
                // Reached only after every selected row has passed both checks.
                menuItem.Enabled = true;
            }
            catch (Exception ex)
            {
                // The exception is only logged and not rethrown; by then the item has already been
                // set to disabled.
                DebugUtils.WriteLine(" EnableElementDeleteMenu  ", ex);
            }
        }
    }
}
