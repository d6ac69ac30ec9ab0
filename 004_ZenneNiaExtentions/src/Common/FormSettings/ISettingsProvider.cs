namespace ZenneNia.Extentions.Common.FormSettings
{
    /// <summary>
    /// Интерфейс для каждого окна, которое хочет использовать класс FormSettings
    /// </summary>
    public interface ISettingsProvider
    {
        /// <summary>
        /// Свойство, в котором храняться все параметры окна. Должно инициализироваться значением из класса  FormSettings при загрузке окна и записывать значения в файл при закрытии.
        /// </summary>
        SerializableDictionary<string, object> Settings { get; set; }
    }
}
