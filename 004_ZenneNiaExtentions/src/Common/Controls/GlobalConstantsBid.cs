/*
 * Collects the string constants that the browser code uses as DataTable column names, grouping
 * keys, settings file names and application-domain keys. Sharing them lets the table builders, the
 * openings code and the window look up the same columns by the same text. A column is only found
 * when the side that writes it and the side that reads it use the same constant, so changing a
 * value renames the column for both.
 */
namespace ZenneNia.Extentions.Common.Controls
{
    /// <summary>
    /// Names shared by the BID browsers: hidden grid columns, grouping groups and fields, settings
    /// files and application-domain keys. Field names are the keys saved in grouping files.
    /// </summary>
    public static class GlobalConstantsBid
    {
        // Hidden grid columns
        public const string BidBrowserField_ZALTEZAElementHid = "ZALTEZAElementHid";
        public const string BidBrowserField_ParameterInfoList = "ParameterInfoList";
        /// <summary>
        /// ElementsToDataTable fills this column with each row's set of editable parameter names
        /// and adds it to the hidden columns, next to the element column.
        /// </summary>
        public const string ZALTEZAElementHIDParameters_ParameterName = "ZALTEZAElementHIDParameters";
        /// <summary>
        /// This boolean column is set by the openings code. It is true for rows of elements listed
        /// in the relations table and for virtual rows, and false for the other rows, the hosts.
        /// </summary>
        public const string ZALTEZARowVisible_ParameterName = "ZALTEZARowVisible";
        /// <summary>
        /// The openings code writes the element's UniqueId here. The column's presence in a table
        /// shows that the opening columns were already added to it.
        /// </summary>
        public const string ColumnName_UNIQUE_ID = "UNIQUE_ID";
        /// <summary>
        /// This object column takes the OpeningInfo value of the additional-info row found for the
        /// row's unique id, or DBNull when there is none.
        /// </summary>
        public const string ColumnName_OpeningInfo = "OpeningInfo";
        public const string ColumnName_COPseudoUID = "COPseudoUID";
        /// <summary>
        /// This boolean column is true only for rows made from virtual-row data rather than from an
        /// element of the table.
        /// </summary>
        public const string ColumnName_IS_VIRTUAL_ROW = "IS_VIRTUAL_ROW";
        /// <summary>
        /// This alias has the same text, so both names address one column.
        /// </summary>
        public const string VIRTUAL_ROW = ColumnName_IS_VIRTUAL_ROW;
        public const string ColumnName_PelreLiaHasWHParam = "PelreLiaHasWHParam";
        /// <summary>
        /// In the element relations table, this column is compared with elements' UniqueId strings,
        /// not with integer ids. It differs from ColumnName_ElementId only in letter case.
        /// </summary>
        public const string ColumnName_ElementID = "ElementID";
        public const string ColumnName_ElementId = "ElementId";
        public const string ColumnName_ElementName = "ElementName";
        public const string ColumnName_JoinsToElementID = "JoinsToElementID";
        public const string ColumnName_Parameter = "Parameter";
        public const string ColumnName_Parameter_Name = "Parameter_Name";
        public const string ColumnName_Zone = "Zone";

        // Grouping groups
        public const string GroupingCategory_Architectural = "Architectural";
        public const string GroupingCategory_Common = "Common";
        public const string GroupingCategory_Mechanical = "Mechanical";
        public const string GroupingCategory_Costs = "Costs";
        public const string GroupingCategory_Host = "Host";
        public const string GroupingCategory_Assembly = "Assembly";
        public const string GroupingCategory_Structural = "Structural";
        public const string GroupingCategory_RoomNumber = "RoomNumber";
        public const string GroupingCategory_Selected_Parameters = "Selected Parameters";
        public const string GroupingParameter_OpeningUID = "OpeningUID";
        public const string GroupingParameter_DamperUID = "DamperUID";

        // Grouping fields
        public const string ParameterName_Document = "Document";
        public const string ParameterName_Level = "Level";
        public const string ParameterName_Category = "Category";
        public const string ParameterName_Family = "Family";
        /// <summary>
        /// Names that contain spaces lose them in the caption key ElementsToDataTable builds: "Type
        /// Mark" gives "globalCaptionTypeMark".
        /// </summary>
        public const string ParameterName_Type_Mark = "Type Mark";
        public const string ParameterName_Phase = "Phase";
        public const string ParameterName_Id = "Id";
        public const string ParameterName_NestLevel = "Nest Level";
        public const string ParameterName_Functionality = "Functionality";
        public const string ParameterName_System_Type = "System Type";
        public const string ParameterName_System_Name = "System Name";
        public const string ParameterName_Space_Name = "Space Name";
        public const string ParameterName_Space_Number = "Space Number";
        public const string ParameterName_Department = "Department";
        public const string ParameterName_Room_Name = "Room Name";
        public const string ParameterName_Room_Number = "Room Number";
        /// <summary>
        /// ElementsToDataTable reads this field from the host element's category itself, not
        /// through ElementInfoCS.GetValueString, and gives null when there is no host or no
        /// category.
        /// </summary>
        public const string ParameterName_Host_Category = "Host Category";
        public const string ParameterName_Host_Family = "Host Family";
        public const string ParameterName_Host_Type = "Host Type";
        public const string ParameterName_Host_Mark = "Host Mark";
        public const string ParameterName_Host_Keynote = "Host Keynote";
        public const string ParameterName_Host_Type_Mark = "Host Type Mark";
        public const string ParameterName_Host_Comments = "Host Comments";
        public const string ParameterName_Host_ID = "Host ID";
        public const string ColumnName_Host_Type_Description = "Host Type Description";
        public const string ColumnName_Host_Type_FireRating = "Host Type Fire Rating";
        public const string ColumnName_Host_Type_AssemblyCode = "Host Type Assembly Code";
        public const string ColumnName_Host_Type_AssemblyDescription = "Host Type Assembly Description";
        public const string ColumnName_Host_Type_Manufacturer = "Host Type Manufacturer";
        public const string ParameterName_Assembly_Category = "Assembly Category";
        public const string ParameterName_Assembly_Family = "Assembly Family";
        public const string ParameterName_Assembly_Type = "Assembly Type";
        public const string ParameterName_Assembly_Mark = "Assembly Mark";
        public const string ParameterName_Assembly_ID = "Assembly ID";
        public const string FamilyHostingBehavior_ParameterName = "FamilyHostingBehavior";

        // Settings files and folders (relative to the add-in's application data folder or library)
        public const string Default_Global = "Default";
        /// <summary>
        /// The value is joined at compile time to "sp_Default.xml".
        /// </summary>
        public const string File_sp_Default = "sp_" + Default_Global + ".xml";
        /// <summary>
        /// This gives "grouping_sp_Default.xml". MODIFY2_TEST.Prepare applies the same "grouping_"
        /// prefix to whatever selected-parameters file it is given.
        /// </summary>
        public const string File_grouping_Default = "grouping_" + File_sp_Default;
        public const string File_SelectedParameters = "SelectedParameters.xml";
        public const string File_CreateSharedParametersOptionsFile = "CreateSharedParametersOptions.xml";
        public const string File_M_FormulaCheckFamily = "FormulaCheck_M.rfa";
        public const string File_I_FormulaCheckFamily = "FormulaCheck_I.rfa";
        public const string Global_Normatives = "Normatives";
        public const string Prefix_PV_M = "PV_M";

        // Application-domain data keys of the insert-elements form
        public const string InsertElementsSelectedForm_Global = "InsertElementsSelectedForm";
        public const string InsertElementsSelectedFields_Global = "InsertElementsSelectedFields";

        /// <summary>
        /// It goes between the window caption and a selected categories name, as in "Modify -
        /// Walls".
        /// </summary>
        public const string FormCaptionSeparator = " - ";
    }
}
