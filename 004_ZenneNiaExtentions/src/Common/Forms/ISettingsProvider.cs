using System.Windows.Forms;
using ZenneNia.Extentions.Common.FormSettings;

namespace ZenneNia.Extentions.Common.Forms
{
    /// <summary>
    /// Provides interface for forms with settings.
    /// </summary>
    public interface ISettingsProvider
    {
        #region Properties

        /// <summary>
        /// Values are stored as object, so they must be types the XML serializer can handle.
        /// </summary>
        SerializableDictionary<string, object> Settings { get; set; }

        #endregion
    }
}
