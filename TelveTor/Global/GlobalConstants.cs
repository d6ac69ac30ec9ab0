namespace TelveTor.Global
{
    /// <summary>
    /// Names shared by the browsers: parameter and field names, the folders that hold saved
    /// configurations, file extensions and the keys of the view commands.
    /// </summary>
    public static class GlobalConstants
    {
        public const string ParameterName_Name = "Name";
        public const string ParameterName_Type = "Type";
        public const string ParameterName_Mark = "Mark";
        public const string ParameterName_Zone_Name = "Zone Name";
        public const string ParameterName_res_Quantity = "res_Quantity";

        public const string Folder_MultiConfigurations = "MultiConfigurations";
        public const string Folder_MultiConfigurationSortingFilters = "MultiConfigurationSortingFilters";
        public const string Folder_SortingFilters = "SortingFilters";

        public const string FileExtention_XML = ".xml";
        public const string FileExtention_HTM = ".htm";
        public const string FileExtention_HTML = ".html";

        // Command names; they double as the keys of the menu captions.
        public const string menuItemRefreshView = "menuItemRefreshView";
        public const string menuItemShowElementById = "menuItemShowElementById";
        public const string menuItemIsolateSelectedElementsInActiveView = "menuItemIsolateSelectedElementsInActiveView";
        public const string menuItemUnhideHiddenElements = "menuItemUnhideHiddenElements";
    }
}
