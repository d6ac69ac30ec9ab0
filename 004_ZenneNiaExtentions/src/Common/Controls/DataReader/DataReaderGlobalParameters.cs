namespace ZenneNia.Extentions.Common.Controls.DataReader
{
    /// <summary>
    /// Глобальные параметры, необходимые для работы интерфейса извлечения\загрузки данных из Excel
    /// </summary>
    public class DataReaderGlobalParameters
    {
        /// <summary>
        /// Название колонки параметра "Name"
        /// </summary>
        public static string columnName_Name = "Name";
        /// <summary>
        /// Название колонки параметра "Type"
        /// </summary>
        public static string columnName_Type = "Type";
        /// <summary>
        /// Название колонки параметра "Guid"
        /// </summary>
        public static string columnName_Guid = "guid";
        /// <summary>
        /// Название колонки "ID"
        /// </summary>
        public static string header_ID = "ID";
    }
}
