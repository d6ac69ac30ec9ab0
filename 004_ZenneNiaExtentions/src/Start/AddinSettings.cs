using System.Configuration;
using System.IO;

namespace ZenneNia.Extentions.Start
{
    /// <summary>
    /// The add-in's own settings: the appSettings of its config file (ZenneNia.Extentions.dll.config
    /// beside the assembly), which the commands read before they call the program's classes.
    /// </summary>
    public static class AddinSettings
    {
        private static string _libraryPath;
        private static string _updateServiceAddress;

        public static string Get(string key)
        {
            string assembly = typeof(AddinSettings).Assembly.Location;
            if (!File.Exists(assembly + ".config"))
                return null;
            KeyValueConfigurationElement setting = ConfigurationManager.OpenExeConfiguration(assembly).AppSettings.Settings[key];
            return setting?.Value;
        }

        /// <summary>
        /// The add-in's library (normatives, configurations): the "LibraryPath" setting, a path relative
        /// to the assembly's folder or a full one; "Library" beside the assembly when there is none.
        /// </summary>
        public static string LibraryPath
        {
            get
            {
                if (_libraryPath == null)
                    _libraryPath = Path.Combine(Path.GetDirectoryName(typeof(AddinSettings).Assembly.Location), Get("LibraryPath") ?? "Library");
                return _libraryPath;
            }
            set { _libraryPath = value; }
        }

        /// <summary>
        /// The package update web service that the version check asks: the "UpdateServiceAddress"
        /// setting (null when there is none).
        /// </summary>
        public static string UpdateServiceAddress
        {
            get { return _updateServiceAddress ?? Get("UpdateServiceAddress"); }
            set { _updateServiceAddress = value; }
        }
    }
}
