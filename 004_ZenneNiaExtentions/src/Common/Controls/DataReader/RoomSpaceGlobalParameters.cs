namespace ZenneNia.Extentions.Common.Controls.DataReader
{
    /// <summary>
    /// Глобальные параметры, необходимые для работы интерфейса извлечения\загрузки данных из помещений и пространств
    /// </summary>
    public class RoomSpaceGlobalParameters
    {
        /// <summary>
        /// Название файла с общими параметрами для настройки категорий и открытия проекта
        /// </summary>
        public static string ProjectSharedParametersFile = "ProjectParametes.txt";
        /// <summary>
        /// Название группы параметров в общем, общими параметрами для настройки категорий и открытия проекта
        /// </summary>
        public static string ProjectSharedParametersGroupName = "GeneralParameter";
        /// <summary>
        /// Название файла с общими параметрами Tools4Revit
        /// </summary>
        public static string tools4RevitSharedFile = "T4R_SharedParameters.txt";
        /// <summary>
        /// Слово, содержащееся в имени постоянных категорий для пространств (технологических пространств HVAC-систем и пространств пожаротушения)
        /// </summary>
        public static string wordMEPSpaces = "OST_MEPSpaces";
        /// <summary>
        /// Слово, содержащееся в имени постоянных категорий для помещений
        /// </summary>
        public static string wordRooms = "OST_Rooms";
        /// <summary>
        /// Слово, содержащееся в имени любых постоянных категорий
        /// </summary>
        public static string wordOST = "OST_";
        /// <summary>
        /// Название параметра "HVAC ID"
        /// </summary>
        public static string parameterName_HVACId = "HVAC ID";
    }
}
