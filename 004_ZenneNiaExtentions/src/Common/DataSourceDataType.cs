namespace ZenneNia.Extentions.Common
{
    /// <summary>
    /// Type of the data held by a data source.
    /// </summary>
    public enum DataSourceDataType
    {
        /// <summary>
        /// Undefined is the zero value, so a default-initialized field reads as Undefined.
        /// </summary>
        DataSet = 1,
        Undefined = 0
    }
}
