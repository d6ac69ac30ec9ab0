namespace ZenneNia.Extentions.Common
{
    /// <summary>
    /// Command types carried by tree view nodes.
    /// </summary>
    public enum TreeViewNodeCommandType
    {
        Filter = 1,
        GetChildChild = 2,
        GetChildFields = 3,
        GetChildRoomNumbers = 4,
        ShowChildFieldsData = 5,
        NodeDataObject = 6,
        /// <summary>
        /// DataSource and Other are set apart from the consecutive range 1 to 6.
        /// </summary>
        DataSource = 10,
        Other = 999
    }
}
