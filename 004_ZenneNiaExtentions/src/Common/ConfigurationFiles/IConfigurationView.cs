using System;
using System.Collections.Generic;

namespace ZenneNia.Extentions.Common.ConfigurationFiles
{
    /// <summary>
    /// Interface for configuration view.
    /// </summary>
    public interface IConfigurationView<T>
    {
        #region Streamers

        /// <summary>
        /// Triggers when configuration changed.
        /// </summary>
        event EventHandler ConfigurationChanged;

        /// <summary>
        /// Triggers when new configuration saved.
        /// </summary>
        event EventHandler NewConfiguration; 

        /// <summary>
        /// Triggers when configuration saved.
        /// </summary>
        event EventHandler SaveConfiguration;

        /// <summary>
        /// Triggers when configuration is deleted.
        /// </summary>
        event EventHandler DeleteConfiguration;

        /// <summary>
        /// Triggesr when configuration is renamed.
        /// </summary>
        event EventHandler RenameConfiguration;

        /// <summary>
        /// Triggers when configuration set as default one.
        /// </summary>
        event EventHandler SetDefaultConfiguration;
        #endregion

        /// <summary>
        /// This is the configuration the view currently shows. The events carry no configuration
        /// argument, so handlers are expected to read this property.
        /// </summary>
        T SelectedConfiguration { get; set; }

        /// <summary>
        /// Loads configurations to certain control.
        /// </summary>
        void LoadConfigurations(IEnumerable<T> configurations);
        
        /// <summary>
        /// Loads configuration to certain control.
        /// </summary>
        void LoadConfiguration(T configuration);

        /// <summary>
        /// Sets configuration.
        /// </summary>
        void SetConfiguration(T item);
    }
}
