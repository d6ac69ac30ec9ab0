/*
 * Builds a fixed catalogue of filter groups and fields for Revit elements (common, mechanical,
 * architectural, host, costs, assembly, plus user-chosen parameters), pairs it with a selection of
 * fields and groups, and derives group flags from that selection. GetFilter is the core path: it
 * creates the catalogue, appends parameters read from the selected-parameters file, then obtains
 * the selection and falls back to defaults when it is missing or has no fields. The two file-name
 * fields are shared state read by GetFilter, so Init must run before GetFilter for new names to
 * take effect. DefaultConfiguration, FormDefaultParameters and FormDefaultGrouping only matter on
 * the default paths, and those paths write their result back through serialization.
 * CheckFilterSelected4Delete and GetAgregattedGroups both start by calling GetFilter, so they
 * share its side effects.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI.Selection;
using ZenneNia.Extentions.Common.Controls.DataSerializations; 
using ZenneNia.Extentions.Common.Controls.Modify2.Controllers;
using TelveTor.ElementExtentions;
using TelveTor.Geometry;
using TelveTor.Global;
using TelveTor.Utilities;
using ZenneNia.Extentions.Utilities; 
using R = ZenneNia.Extentions.Properties.Resources;
using GC = TelveTor.Global.GlobalConstants;
using GCBID = ZenneNia.Extentions.Common.Controls.GlobalConstantsBid;
using ElementFilter = ZenneNia.Extentions.Common.Controls.DataSerializations.ElementFilter;
using Group = ZenneNia.Extentions.Common.Controls.DataSerializations.Group;

namespace ZenneNia.Extentions.Common.Controls
{
    /// <summary>
    /// Overrides GetFilter from ElementInfoControler. All configuration is held in public mutable
    /// fields, so callers can change them between calls.
    /// </summary>
    public class ElementInfoControlerModify2 : ElementInfoControler
    {
        /// <summary>
        /// Becomes the SerializationName of every filter GetFilter builds. Init replaces it only
        /// with a non-empty value.
        /// </summary>
        public string groupingFileName = GCBID.File_grouping_Default;
        /// <summary>
        /// Read by GetFilter to load the user's columns, and written by
        /// DefaultColumnsInitialization when no readable list exists.
        /// </summary>
        public string selectedParametersFileName = GCBID.File_sp_Default;
        /// <summary>
        /// When set, it takes over both default paths completely, and the FormDefault fields below
        /// are then ignored.
        /// </summary>
        public DefaultConfigurationControler DefaultConfiguration;
        public string LibraryLocation;

        /// <summary>
        /// Used only by DefaultColumnsInitialization: null or empty falls back to the Mark
        /// parameter alone. GetAgregattedGroups passes it on to another controller only when it has
        /// entries.
        /// </summary>
        public List<ParameterInfo> FormDefaultParameters;
        /// <summary>
        /// Maps a group name to the field names chosen under it. SetDefaultFilterSelected skips
        /// entries whose list is null or empty.
        /// </summary>
        public Dictionary<string, List<string>> FormDefaultGrouping;

        /// <summary>
        /// Keeps the default file names; call Init later to point the controller at other files.
        /// </summary>
        public ElementInfoControlerModify2()
        {
        }

        /// <summary>
        /// Delegates to Init, so a null or empty name keeps the corresponding default.
        /// </summary>
        public ElementInfoControlerModify2(string serializationName, string selectedParametersFileName, List<ParameterInfo> defaultParameters = null)
        {

            Init(serializationName, selectedParametersFileName);

        }

        /// <summary>
        /// Null or empty arguments leave the current value untouched. A reused controller therefore
        /// keeps its previous file names for any argument passed empty.
        /// </summary>
        public void Init(string serializationName, string selectedParametersFileName)
        {
            if (!string.IsNullOrEmpty(serializationName))
            {
                groupingFileName = serializationName;
            }

            if (!string.IsNullOrEmpty(selectedParametersFileName))
            {
                this.selectedParametersFileName = selectedParametersFileName;
            }
        }

        /// <summary>
        /// Both outputs start null and every exception is swallowed, so callers can get a null
        /// filter. If the failure comes after the filter is assigned, they can get a filter paired
        /// with a null selection.
        /// </summary>
        public override void GetFilter(out ElementFilter filter, out ElementFilterSelected filterSelected)
        {
            filter = null;
            filterSelected = null;

            try
            {
                // The catalogue is rebuilt from scratch on each call, so changes to the
                // selected-parameters file show up on the next call.
                var filterConvertor = new ElementFilter();
                filterConvertor.Fields = new List<Field>();
                filterConvertor.Groups = new List<Group>();
                // Captures the grouping file name at call time; later changes to groupingFileName
                // do not affect this instance.
                filterConvertor.SerializationName = groupingFileName;

                #region Groups

                // Seven groups are registered in this order: architectural, common, mechanical,
                // costs, host, selected parameters, assembly. Each mlCode is a caption key carried
                // alongside the name.
                var groupArhitectural = new Group();
                groupArhitectural.Name = GCBID.GroupingCategory_Architectural;
                groupArhitectural.mlCode = "globalCaptionArchitectural";
                filterConvertor.Groups.Add(groupArhitectural);

                var groupCommon = new Group();
                groupCommon.Name = GCBID.GroupingCategory_Common;
                groupCommon.mlCode = "globalCaptionCommon";
                filterConvertor.Groups.Add(groupCommon);

                var groupMechanical = new Group();
                groupMechanical.Name = GCBID.GroupingCategory_Mechanical;
                groupMechanical.mlCode = "globalCaptionMechanical";
                filterConvertor.Groups.Add(groupMechanical);

                var groupCosts = new Group();
                groupCosts.Name = GCBID.GroupingCategory_Costs;
                groupCosts.mlCode = "globalCaptionCosts";
                filterConvertor.Groups.Add(groupCosts);

                var groupHost = new Group();
                groupHost.Name = GCBID.GroupingCategory_Host;
                groupHost.mlCode = "globalCaptionHost";
                filterConvertor.Groups.Add(groupHost);

                var groupingSelectedParameters = new Group();
                groupingSelectedParameters.Name = GCBID.GroupingCategory_Selected_Parameters;
                groupingSelectedParameters.mlCode = "globalCaptionSelectedParemeters";
                filterConvertor.Groups.Add(groupingSelectedParameters);

                var groupAssembly = new Group();
                groupAssembly.Name = GCBID.GroupingCategory_Assembly;
                groupAssembly.mlCode = "globalCaptionAssembly";
                filterConvertor.Groups.Add(groupAssembly);

                #endregion

                #region Fields

                //Common

                var fieldDocument = new Field();
                // The document field is the only one given a fieldOrderIndex entry; every other
                // field gets just its group membership.
                fieldDocument.Name = GCBID.ParameterName_Document;
                fieldDocument.mlCode = "globalCaptionDocument";
                fieldDocument.GroupCollection = new List<string>();
                fieldDocument.GroupCollection.Add(groupCommon.Name);
                fieldDocument.fieldOrderIndex = new List<FieldOrderParameter>();
                // Pins the document field to position 0 within the common group.
                var order = new FieldOrderParameter(fieldDocument.Name, groupCommon.Name, 0);
                fieldDocument.fieldOrderIndex.Add(order);
                filterConvertor.Fields.Add(fieldDocument);


                var fieldLevel = new Field();
                fieldLevel.Name = GCBID.ParameterName_Level;
                fieldLevel.mlCode = "globalCaptionLevel";
                fieldLevel.GroupCollection = new List<string>();
                fieldLevel.GroupCollection.Add(groupCommon.Name);
                filterConvertor.Fields.Add(fieldLevel);

                var fieldCategory = new Field();
                fieldCategory.Name = GCBID.ParameterName_Category;
                fieldCategory.mlCode = "globalCaptionCategory";
                fieldCategory.GroupCollection = new List<string>();
                fieldCategory.GroupCollection.Add(groupCommon.Name);
                filterConvertor.Fields.Add(fieldCategory);

                var fieldFamily = new Field();
                fieldFamily.Name = GCBID.ParameterName_Family;
                fieldFamily.mlCode = "globalCaptionFamily";
                fieldFamily.GroupCollection = new List<string>();
                fieldFamily.GroupCollection.Add(groupCommon.Name);
                filterConvertor.Fields.Add(fieldFamily);

                var fieldType = new Field();
                // Type and Mark take their names from GC, while the other common fields use GCBID
                // constants.
                fieldType.Name = GC.ParameterName_Type;
                fieldType.mlCode = "globalCaptionType";
                fieldType.GroupCollection = new List<string>();
                fieldType.GroupCollection.Add(groupCommon.Name);
                filterConvertor.Fields.Add(fieldType);

                var fieldTypeMark = new Field();
                fieldTypeMark.Name = GCBID.ParameterName_Type_Mark;
                fieldTypeMark.mlCode = "globalCaptionTypeMark";
                fieldTypeMark.GroupCollection = new List<string>();
                fieldTypeMark.GroupCollection.Add(groupCommon.Name);
                filterConvertor.Fields.Add(fieldTypeMark);

                var fieldPhase = new Field();
                fieldPhase.Name = GCBID.ParameterName_Phase;
                fieldPhase.mlCode = "globalCaptionPhase";
                fieldPhase.GroupCollection = new List<string>();
                fieldPhase.GroupCollection.Add(groupCommon.Name);
                filterConvertor.Fields.Add(fieldPhase);

                var fieldMark = new Field();
                fieldMark.Name = GC.ParameterName_Mark;
                fieldMark.mlCode = "globalCaptionMark";
                fieldMark.GroupCollection = new List<string>();
                fieldMark.GroupCollection.Add(groupCommon.Name);
                filterConvertor.Fields.Add(fieldMark);

                var fieldId = new Field();
                fieldId.Name = GCBID.ParameterName_Id;
                fieldId.mlCode = "globalCaptionId";
                fieldId.GroupCollection = new List<string>();
                fieldId.GroupCollection.Add(groupCommon.Name);
                filterConvertor.Fields.Add(fieldId);

                var fieldBlockLevel = new Field();
                // Despite the variable name, this field carries the nest-level parameter name.
                fieldBlockLevel.Name = GCBID.ParameterName_NestLevel;
                fieldBlockLevel.mlCode = "globalCaptionNestLevel";
                fieldBlockLevel.GroupCollection = new List<string>();
                fieldBlockLevel.GroupCollection.Add(groupCommon.Name);
                filterConvertor.Fields.Add(fieldBlockLevel);

                //Mechanical

                var fieldSystemType = new Field();
                // Mechanical fields: system type and name, zone, and space name and number, all in
                // the mechanical group.
                fieldSystemType.Name = GCBID.ParameterName_System_Type;
                fieldSystemType.mlCode = "globalCaptionSystemType";
                fieldSystemType.GroupCollection = new List<string>();
                fieldSystemType.GroupCollection.Add(groupMechanical.Name);
                filterConvertor.Fields.Add(fieldSystemType);

                var fieldSystemName = new Field();
                fieldSystemName.Name = GCBID.ParameterName_System_Name;
                fieldSystemName.mlCode = "globalCaptionSystemName";
                fieldSystemName.GroupCollection = new List<string>();
                fieldSystemName.GroupCollection.Add(groupMechanical.Name);
                filterConvertor.Fields.Add(fieldSystemName);

                var fieldZoneName = new Field();
                fieldZoneName.Name = GC.ParameterName_Zone_Name;
                fieldZoneName.mlCode = "globalCaptionZoneName";
                fieldZoneName.GroupCollection = new List<string>();
                fieldZoneName.GroupCollection.Add(groupMechanical.Name);
                filterConvertor.Fields.Add(fieldZoneName);

                var fieldSpaceName = new Field();
                fieldSpaceName.Name = GCBID.ParameterName_Space_Name;
                fieldSpaceName.mlCode = "globalCaptionSpaceName";
                fieldSpaceName.GroupCollection = new List<string>();
                fieldSpaceName.GroupCollection.Add(groupMechanical.Name);
                filterConvertor.Fields.Add(fieldSpaceName);

                var fieldSpaceNumber = new Field();
                fieldSpaceNumber.Name = GCBID.ParameterName_Space_Number;
                fieldSpaceNumber.mlCode = "globalCaptionSpaceNumber";
                fieldSpaceNumber.GroupCollection = new List<string>();
                fieldSpaceNumber.GroupCollection.Add(groupMechanical.Name);
                filterConvertor.Fields.Add(fieldSpaceNumber);

                //Arhitectural

                var fieldDepartment = new Field();
                // Architectural fields: department, room name and room number.
                fieldDepartment.Name = GCBID.ParameterName_Department;
                fieldDepartment.mlCode = "globalCaptionDepartment";
                fieldDepartment.GroupCollection = new List<string>();
                fieldDepartment.GroupCollection.Add(groupArhitectural.Name);
                filterConvertor.Fields.Add(fieldDepartment);

                var fieldRoomName = new Field();
                fieldRoomName.Name = GCBID.ParameterName_Room_Name;
                fieldRoomName.mlCode = "globalCaptionRoomName";
                fieldRoomName.GroupCollection = new List<string>();
                fieldRoomName.GroupCollection.Add(groupArhitectural.Name);
                filterConvertor.Fields.Add(fieldRoomName);

                var fieldNumberName = new Field();
                fieldNumberName.Name = GCBID.ParameterName_Room_Number;
                fieldNumberName.mlCode = "globalCaptionRoomNumber";
                fieldNumberName.GroupCollection = new List<string>();
                fieldNumberName.GroupCollection.Add(groupArhitectural.Name);
                filterConvertor.Fields.Add(fieldNumberName);

                //Datum

                var fieldHostCategory = new Field();
                // These fields go into the host group; GetAgregattedGroups later maps that group
                // to the Datum flag.
                fieldHostCategory.Name = GCBID.ParameterName_Host_Category;
                fieldHostCategory.mlCode = "globalCaptionHostCategory";
                fieldHostCategory.GroupCollection = new List<string>();
                fieldHostCategory.GroupCollection.Add(groupHost.Name);
                filterConvertor.Fields.Add(fieldHostCategory);

                var fieldHostFamily = new Field();
                fieldHostFamily.Name = GCBID.ParameterName_Host_Family;
                fieldHostFamily.mlCode = "globalCaptionHostFamily";
                fieldHostFamily.GroupCollection = new List<string>();
                fieldHostFamily.GroupCollection.Add(groupHost.Name);
                filterConvertor.Fields.Add(fieldHostFamily);

                var fieldHostType = new Field();
                fieldHostType.Name = GCBID.ParameterName_Host_Type;
                fieldHostType.mlCode = "globalCaptionHostType";
                fieldHostType.GroupCollection = new List<string>();
                fieldHostType.GroupCollection.Add(groupHost.Name);
                filterConvertor.Fields.Add(fieldHostType);

                var fieldHostMark = new Field();
                fieldHostMark.Name = GCBID.ParameterName_Host_Mark;
                fieldHostMark.mlCode = "globalCaptionHostMark";
                fieldHostMark.GroupCollection = new List<string>();
                fieldHostMark.GroupCollection.Add(groupHost.Name);
                filterConvertor.Fields.Add(fieldHostMark);

                var fieldHostKeynote = new Field();
                fieldHostKeynote.Name = GCBID.ParameterName_Host_Keynote;
                fieldHostKeynote.mlCode = "globalCaptionHostKeynote";
                fieldHostKeynote.GroupCollection = new List<string>();
                fieldHostKeynote.GroupCollection.Add(groupHost.Name);
                filterConvertor.Fields.Add(fieldHostKeynote);

                var fieldHostTypeMark = new Field();
                fieldHostTypeMark.Name = GCBID.ParameterName_Host_Type_Mark;
                fieldHostTypeMark.mlCode = "globalCaptionHostTypeMark";
                fieldHostTypeMark.GroupCollection = new List<string>();
                fieldHostTypeMark.GroupCollection.Add(groupHost.Name);
                filterConvertor.Fields.Add(fieldHostTypeMark);

                var fieldHostTypeDescription = new Field();
                // Several host fields take their names from ColumnName constants rather than
                // ParameterName constants, so their names follow the column constants.
                fieldHostTypeDescription.Name = GCBID.ColumnName_Host_Type_Description;
                fieldHostTypeDescription.mlCode = "globalCaptionHostTypeDescription";
                fieldHostTypeDescription.GroupCollection = new List<string>();
                fieldHostTypeDescription.GroupCollection.Add(groupHost.Name);
                filterConvertor.Fields.Add(fieldHostTypeDescription);

                var fieldHostTypeFireRating = new Field();
                fieldHostTypeFireRating.Name = GCBID.ColumnName_Host_Type_FireRating;
                fieldHostTypeFireRating.mlCode = "globalCaptionHostTypeFireRating";
                fieldHostTypeFireRating.GroupCollection = new List<string>();
                fieldHostTypeFireRating.GroupCollection.Add(groupHost.Name);
                filterConvertor.Fields.Add(fieldHostTypeFireRating);

                var fieldHostTypeAssemblyCode = new Field();
                fieldHostTypeAssemblyCode.Name = GCBID.ColumnName_Host_Type_AssemblyCode;
                fieldHostTypeAssemblyCode.mlCode = "globalCaptionHostTypeAssemblyCode";
                fieldHostTypeAssemblyCode.GroupCollection = new List<string>();
                fieldHostTypeAssemblyCode.GroupCollection.Add(groupHost.Name);
                filterConvertor.Fields.Add(fieldHostTypeAssemblyCode);

                var fieldHostTypeAssemblyDescription = new Field();
                fieldHostTypeAssemblyDescription.Name = GCBID.ColumnName_Host_Type_AssemblyDescription;
                fieldHostTypeAssemblyDescription.mlCode = "globalCaptionAssemblyDescription";
                fieldHostTypeAssemblyDescription.GroupCollection = new List<string>();
                fieldHostTypeAssemblyDescription.GroupCollection.Add(groupHost.Name);
                filterConvertor.Fields.Add(fieldHostTypeAssemblyDescription);

                var fieldHostTypeManufacturer = new Field();
                fieldHostTypeManufacturer.Name = GCBID.ColumnName_Host_Type_Manufacturer;
                fieldHostTypeManufacturer.mlCode = "globalCaptionHostTypeManufacturer";
                fieldHostTypeManufacturer.GroupCollection = new List<string>();
                fieldHostTypeManufacturer.GroupCollection.Add(groupHost.Name);
                filterConvertor.Fields.Add(fieldHostTypeManufacturer);

                var fieldHostComments = new Field();
                fieldHostComments.Name = GCBID.ParameterName_Host_Comments;
                fieldHostComments.mlCode = "globalCaptionHostComments";
                fieldHostComments.GroupCollection = new List<string>();
                fieldHostComments.GroupCollection.Add(groupHost.Name);
                filterConvertor.Fields.Add(fieldHostComments);

                var fieldHostId = new Field();
                fieldHostId.Name = GCBID.ParameterName_Host_ID;
                fieldHostId.mlCode = "globalCaptionHostID";
                fieldHostId.GroupCollection = new List<string>();
                fieldHostId.GroupCollection.Add(groupHost.Name);
                filterConvertor.Fields.Add(fieldHostId);

                //Assembly
                var fieldAssemblyCategory = new Field();
                fieldAssemblyCategory.Name = GCBID.ParameterName_Assembly_Category;
                fieldAssemblyCategory.mlCode = "globalCaptionAssemblyCategory";
                fieldAssemblyCategory.GroupCollection = new List<string>();
                fieldAssemblyCategory.GroupCollection.Add(groupAssembly.Name);
                filterConvertor.Fields.Add(fieldAssemblyCategory);

                var fieldAssemblyFamily = new Field();
                fieldAssemblyFamily.Name = GCBID.ParameterName_Assembly_Family;
                fieldAssemblyFamily.mlCode = "globalCaptionAssemblyFamily";
                fieldAssemblyFamily.GroupCollection = new List<string>();
                fieldAssemblyFamily.GroupCollection.Add(groupAssembly.Name);
                filterConvertor.Fields.Add(fieldAssemblyFamily);

                var fieldAssemblyType = new Field();
                fieldAssemblyType.Name = GCBID.ParameterName_Assembly_Type;
                fieldAssemblyType.mlCode = "globalCaptionAssemblyType";
                fieldAssemblyType.GroupCollection = new List<string>();
                fieldAssemblyType.GroupCollection.Add(groupAssembly.Name);
                filterConvertor.Fields.Add(fieldAssemblyType);

                var fieldAssemblyMark = new Field();
                fieldAssemblyMark.Name = GCBID.ParameterName_Assembly_Mark;
                fieldAssemblyMark.mlCode = "globalCaptionAssemblyMark";
                fieldAssemblyMark.GroupCollection = new List<string>();
                fieldAssemblyMark.GroupCollection.Add(groupAssembly.Name);
                filterConvertor.Fields.Add(fieldAssemblyMark);

                var fieldAssemblyId = new Field();
                fieldAssemblyId.Name = GCBID.ParameterName_Assembly_ID;
                fieldAssemblyId.mlCode = "globalCaptionAssemblyID";
                fieldAssemblyId.GroupCollection = new List<string>();
                fieldAssemblyId.GroupCollection.Add(groupAssembly.Name);
                filterConvertor.Fields.Add(fieldAssemblyId);

                // Functionality gets an empty GroupCollection, so it belongs to no group, unlike
                // every other built-in field.
                var fieldFunctionality = new Field();
                fieldFunctionality.Name = GCBID.ParameterName_Functionality;
                fieldFunctionality.mlCode = "globalCaptionFunctionality";
                fieldFunctionality.GroupCollection = new List<string>();
                filterConvertor.Fields.Add(fieldFunctionality);

                // Costs

                var fieldBidPhase = new Field();
                // The two cost fields use literal names rather than constants, so renaming them
                // means editing these strings directly.
                fieldBidPhase.Name = "BID_Phase";
                fieldBidPhase.mlCode = "globalCaptionBID_Phase";
                fieldBidPhase.GroupCollection = new List<string>();
                fieldBidPhase.GroupCollection.Add(groupCosts.Name);
                filterConvertor.Fields.Add(fieldBidPhase);

                var fieldBidKeynote = new Field();
                fieldBidKeynote.Name = "BID_Keynote";
                fieldBidKeynote.mlCode = "globalCaptionBID_Keynote";
                fieldBidKeynote.GroupCollection = new List<string>();
                fieldBidKeynote.GroupCollection.Add(groupCosts.Name);
                filterConvertor.Fields.Add(fieldBidKeynote);

                #endregion

                #region SendUserColumns // groupingSelectedParameters

                // Any failure while reading the selected-parameters file, such as a missing or
                // malformed file, is swallowed and leaves this null, which sends control to the
                // default path below.
                List<ParameterInfo> SelectedParameters = null;
                try
                {
                    // The result is cast with "as", so a file holding some other type also yields
                    // null rather than an exception.
                    SelectedParameters = ApplicationData.DeserializeXml(typeof(List<ParameterInfo>), selectedParametersFileName) as List<ParameterInfo>;
                }
                catch { }

                // When the list loads, each parameter becomes a field in the selected-parameters
                // group. A name that matches a built-in field is added again, since nothing
                // removes duplicates. Otherwise the default path runs instead. Without
                // DefaultConfiguration, that path only writes the default list to the file and
                // adds no fields now, so those columns first appear on the next GetFilter call.
                if (SelectedParameters != null)
                {
                    foreach (var param in SelectedParameters)
                    {
                        var field = new Field();
                        field.Name = param.Name;
                        field.mlCode = param.mlCode;
                        field.GroupCollection = new List<string>();
                        field.GroupCollection.Add(groupingSelectedParameters.Name);
                        filterConvertor.Fields.Add(field);
                    }
                }
                else
                    SetDefaultSelectedParameters(groupingSelectedParameters, ref filterConvertor);

                #endregion

                // The filter is assigned before its selection is fetched, so a failure in
                // DeserializeSelected still returns the catalogue, with a null selection.
                filter = filterConvertor;
                filterSelected = filter.DeserializeSelected();

                // Three outcomes follow. A null selection is replaced by the configured defaults.
                // A selection with zero fields is reset to Level under the common group and
                // written back. Any other selection is returned as is.
                if (filterSelected == null)
                {
                    SetDefaultFilterSelected(filter, ref filterSelected);
                }
                else if (filterSelected.Fields.Count == 0)
                {
                    // A fresh object replaces the empty selection, so any groups it listed are
                    // dropped along with it.
                    filterSelected = new ElementFilterSelected();
                    filterSelected.Fields = new List<string>();
                    filterSelected.Groups = new List<string>();
                    filterSelected.Fields.Add(GCBID.ParameterName_Level);
                    if(!filterSelected.Groups.Any(x => x == GCBID.GroupingCategory_Common))
                        filterSelected.Groups.Add(GCBID.GroupingCategory_Common);
                    filter.SerializeSelected(filterSelected);
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// The ref filter is passed only to DefaultConfiguration. The fallback writes a file
        /// instead and never touches elementFilter.
        /// </summary>
        public virtual void SetDefaultSelectedParameters(Group groupingSelectedParameters, ref ElementFilter elementFilter)
        {
            if (DefaultConfiguration != null)
            {
                DefaultConfiguration.SetDefaultSelectedParameters(groupingSelectedParameters, ref elementFilter);
                return;
            }
            DefaultColumnsInitialization();
        }

        /// <summary>
        /// For example, with FormDefaultParameters null or empty, a one-item list holding the Mark
        /// parameter is written to selectedParametersFileName. With three entries, those three are
        /// written.
        /// </summary>
        public virtual void DefaultColumnsInitialization()
        {
            var SelectedForSerializationParameters = new List<ParameterInfo>();
            if (FormDefaultParameters == null || FormDefaultParameters != null && FormDefaultParameters.Count == 0)
            {
                SelectedForSerializationParameters.Add(ParameterInfo.GetMarkParameterInfo());
            }
            else
            {
                // Assigns the same list instance rather than a copy.
                SelectedForSerializationParameters = FormDefaultParameters;
            }
            ApplicationData.SerializeXml(SelectedForSerializationParameters, selectedParametersFileName);
        }

        /// <summary>
        /// DefaultConfiguration, when set, decides the selection alone. Otherwise the selection is
        /// built from FormDefaultGrouping, or set to Level under common when that dictionary is
        /// null, and the result is written back through the filter in both cases.
        /// </summary>
        public virtual void SetDefaultFilterSelected(ElementFilter filter, ref ElementFilterSelected filterSelected)
        {
            if (DefaultConfiguration != null)
            {
                DefaultConfiguration.SetDefaultFilterSelected(filter, ref filterSelected);
                return;
            }
            filterSelected = new ElementFilterSelected();
            filterSelected.Fields = new List<string>();
            filterSelected.Groups = new List<string>();
            // For example, common mapped to two field names and host mapped to an empty list
            // yields one group and two fields. A non-null but empty dictionary yields empty groups
            // and fields, not the Level fallback.
            if (FormDefaultGrouping != null)
            {
                foreach (var item in FormDefaultGrouping)
                {
                    if (item.Value != null && item.Value.Count > 0)
                    {
                        filterSelected.Groups.Add(item.Key);
                        foreach (var field in item.Value)
                        {
                            // A field listed under two groups is added twice, since nothing
                            // removes duplicates.
                            filterSelected.Fields.Add(field);
                        }
                    }
                }
            }
            else
            {
                filterSelected.Fields.Add(GCBID.ParameterName_Level);
                filterSelected.Groups.Add(GCBID.GroupingCategory_Common);
            }
            filter.SerializeSelected(filterSelected);
        }

        /// <summary>
        /// Returns the names in the current selection that match no parameter's Name, using
        /// case-sensitive ordinal string equality. For example, selected fields Level and Mark
        /// checked against a list holding only Mark return Level. An empty parameter list returns
        /// every selected field.
        /// </summary>
        public List<string> CheckFilterSelected4Delete(List<ParameterInfo> SelectedParameters)
        {
            #region CheckUserGroup

            var deleteFields = new List<string>();

            ElementFilter elementConvertor;
            ElementFilterSelected convertorFilterSelected;

            // GetFilter can write default files as a side effect, so this check may also create
            // them.
            GetFilter(out elementConvertor, out convertorFilterSelected);

            // Built-in selections such as Level are compared too, so they appear in the result
            // unless a parameter carries the same name.
            foreach (var field in convertorFilterSelected.Fields)
            {
                var contains = false;
                foreach (var param in SelectedParameters)
                {
                    if (param.Name == field)
                    {
                        contains = true;
                        break;
                    }
                }
                
                if (!contains)
                {
                    deleteFields.Add(field);
                }
            }
            return deleteFields;
            #endregion
        }


        /// <summary>
        /// Chooses the per-category selected-parameters file. With exactly one category, the name
        /// comes from the category of the first element in elements that has one, not from the
        /// categories set. Any other count, including null, returns the default file and clears
        /// selectedCategoriesName.
        /// </summary>
        public virtual string GetCategorySelectedParameterXmlFile
            (HashSet<ElementId> categories, SelElementSet elements, ref string selectedCategoriesName, ref string message, Autodesk.Revit.UI.UIApplication uiApp = null, HashSet<int> CategoryIds = null)
        {

            #region GetCategorySelectedParameters

            string categorySelectedParametersXmlFile = null;

            if (categories != null && categories.Count == 1)
            {
                // If elements is null or no element has a category, the result stays null and
                // selectedCategoriesName keeps its incoming value.
                if (elements != null)
                {
                    foreach (Element element in elements)
                    {
                        if (element != null && element.Category != null)
                        {
                            // For example, a first element in the Walls category gives "sp_Walls"
                            // followed by the XML extension constant.
                            categorySelectedParametersXmlFile = "sp_" + element.Category.Name + GC.FileExtention_XML;
                            selectedCategoriesName = element.Category.Name;
                            break;
                        }
                    }
                }
            }
            else
            {
                categorySelectedParametersXmlFile = GCBID.File_sp_Default;
                selectedCategoriesName = "";
            }
            return categorySelectedParametersXmlFile;

            #endregion
        }

        /// <summary>
        /// Derives group flags from the selection stored for a category file, with the grouping
        /// file name built as groupingPrefix plus that file name. When FormController is given, it
        /// is re-initialized in place, so its file names stay changed after this call.
        /// </summary>
        public ElementFieldGroups GetAgregattedGroups(string categorySelectedParametersXmlFile, bool getAllGroups = false, ElementInfoControlerModify2 FormController = null, string groupingPrefix = "grouping_")
        {
            ElementInfoControlerModify2 initer = null;
            if (FormController == null)
            {
                initer = new ElementInfoControlerModify2(groupingPrefix + categorySelectedParametersXmlFile, categorySelectedParametersXmlFile);
            }
            else
            {
                initer = FormController;
                initer.Init(groupingPrefix + categorySelectedParametersXmlFile, categorySelectedParametersXmlFile);
            }

            // The defaults are passed on only when this controller has some, so an empty list here
            // does not wipe the target controller's own defaults.
            if (FormDefaultParameters != null && FormDefaultParameters.Count > 0)
            {
                initer.FormDefaultParameters = this.FormDefaultParameters;
            }
            

            ElementFilter elementConvertor;
            ElementFilterSelected convertorFilterSelected;

            // Runs the whole GetFilter path, so missing files may be written with defaults before
            // the flags are read.
            initer.GetFilter(out elementConvertor, out convertorFilterSelected);

            // The common flag is set from the start, so the result includes it even when the
            // common group is not selected. A null selection returns common alone.
            ElementFieldGroups selectedGroupsForSerialization = ElementFieldGroups.Common;

            try
            {
                #region ChecekFilter

                if (convertorFilterSelected != null)
                {
                    #region CheckConvertorFilter

                    // The selected-parameters group maps to no flag and adds nothing here.
                    foreach (var group in convertorFilterSelected.Groups)
                    {
                        // getAllGroups sets all the optional flags on the first pass through the
                        // loop. With zero selected groups the loop never runs, so getAllGroups
                        // then has no effect.
                        if (group == GCBID.GroupingCategory_Architectural || getAllGroups == true)
                            selectedGroupsForSerialization = selectedGroupsForSerialization | ElementFieldGroups.Arhitectural;

                        if (group == GCBID.GroupingCategory_Common)
                            selectedGroupsForSerialization = selectedGroupsForSerialization | ElementFieldGroups.Common;

                        // The host group sets the Datum flag.
                        if (group == GCBID.GroupingCategory_Host || getAllGroups == true)
                            selectedGroupsForSerialization = selectedGroupsForSerialization | ElementFieldGroups.Datum;

                        if (group == GCBID.GroupingCategory_Mechanical || getAllGroups == true)
                            selectedGroupsForSerialization = selectedGroupsForSerialization | ElementFieldGroups.Mechanical;

                        if (group == GCBID.GroupingCategory_Costs || getAllGroups == true)
                            selectedGroupsForSerialization = selectedGroupsForSerialization | ElementFieldGroups.Costs;

                        if (group == GCBID.GroupingCategory_Assembly || getAllGroups == true)
                            selectedGroupsForSerialization = selectedGroupsForSerialization | ElementFieldGroups.Assembly;
                    }

                    // When groups are empty but fields exist, the flags are replaced entirely by
                    // those derived from the fields, which can drop the initial common flag.
                    if (convertorFilterSelected.Groups.Count == 0 && convertorFilterSelected.Fields.Count != 0)
                    {
                        selectedGroupsForSerialization = GroupUtils.GetAgregattedGroupsFromFields(convertorFilterSelected, elementConvertor);
                    }
                    #endregion
                }
                #endregion
            }
            catch
            {
            }
            // After a swallowed exception, this returns whatever flags had been gathered by then.
            return selectedGroupsForSerialization;
        }
    }
}
