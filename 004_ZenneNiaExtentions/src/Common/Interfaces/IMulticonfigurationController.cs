namespace ZenneNia.Extentions.Common.Interfaces
{
    /// <summary>
    /// A simplified manner to save / reuse multiple configurations generically (not default configurations controller) 
    /// from same serialization file.
    /// Intended for generic personalization control.
    /// The last active one will be restored in the same form.
    /// </summary>
    public interface IMulticonfigurationController
    {
        IDefaultConfigurationControler DefaultConfiguration { get; set; }

        /// <summary>
        /// Returns false when the rename is not applied.
        /// </summary>
        bool ChangeConfigurationName(string newName);

        string GetConfigurationName();

        string GetLibraryLocation();

        string GetSerializationName();
    }
}
