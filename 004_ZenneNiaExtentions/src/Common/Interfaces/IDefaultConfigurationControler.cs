using System;
using System.Data;

namespace ZenneNia.Extentions.Common.Interfaces
{
    /// <summary>
    /// Simplified interface standardizing configuration controller.
    /// </summary>
    public interface IDefaultConfigurationControler
    {
        /// <summary>
        /// Sets configuration to default, be applying the delegate set.
        /// </summary>
        void SetDefault();

        /// <summary>
        /// Invokes the function set as delegate.
        /// </summary>
        event EventHandler ExternalEventHandler;

        /// <summary>
        /// Implements delegate to be used with ExternalEventHandler.
        /// </summary>
        /// <param name="dt"></param>
        void AddDefaultConfigurations(ref DataTable dt);
    }
}
