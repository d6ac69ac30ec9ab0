using System.Collections.Generic;

namespace ZenneNia.Extentions.Common.ConfigurationFiles
{
    /// <summary>
    /// Interface for repository containing configurations to be loaded from serialized files.
    /// </summary>
    /// <typeparam name="T"></typeparam>
    public interface IConfigurationFilesRepository<T>
    {
        /// <summary>
        /// Gets a list object containing all loaded configurations.
        /// </summary>
        IEnumerable<DeserializedObjectFromFile<T>> Configurations { get;  }

        /// <summary>
        /// Saves the configuration.
        /// </summary>
        void Save(DeserializedObjectFromFile <T> item);

        /// <summary>
        /// Deletes the configuratyion.
        /// </summary>
        /// <param name="item"></param>
        void Delete(DeserializedObjectFromFile<T> item);

        /// <summary>
        /// Renames the configuration.
        /// </summary>
        /// <param name="item"></param>
        /// <param name="newName"></param>
        void Rename(DeserializedObjectFromFile<T> item, string newName);

        /// <summary>
        /// Gets new configuration instance from a specified configuration.
        /// </summary>
        /// <param name="itemFrom"></param>
        /// <param name="configurationName"></param>
        /// <returns></returns>
        DeserializedObjectFromFile<T> New(DeserializedObjectFromFile<T> itemFrom, string configurationName);

        /// <summary>
        /// Gets the default configuration item for the configuration repository.
        /// </summary>
        DeserializedObjectFromFile<T> GetDefaultConfig();

        /// <summary>
        /// Makes the specified item the default configuration for the configurations repository.
        /// </summary>
        /// <param name="item"></param>
        void SetDefaultConfig(DeserializedObjectFromFile<T> item);

        /// <summary>
        /// Reloads the configurations.
        /// </summary>
        void ReLoad();
    }
}
