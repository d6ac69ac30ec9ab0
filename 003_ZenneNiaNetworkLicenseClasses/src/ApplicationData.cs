using System;
using System.IO;
using ZenneNia.NetworkLicense.ExtentionFunctions;

namespace ZenneNia.NetworkLicense.Classes.Util
{
    /// <summary>
    /// The library's settings store: one XML file per setting in the user's application data folder.
    /// </summary>
    public static class ApplicationData
    {
        public static string Folder { get; set; } =
            Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "ZenneNia", "NetworkLicense");

        /// <summary>Reads the object stored in the file, or null when there is none.</summary>
        public static object DeserializeXml(Type type, string fileName)
        {
            var path = Path.Combine(Folder, fileName);
            if (!File.Exists(path))
                return null;
            return File.ReadAllText(path).DeserializeFromXmlString(type);
        }

        public static void SerializeXml(object value, string fileName)
        {
            Directory.CreateDirectory(Folder);
            File.WriteAllText(Path.Combine(Folder, fileName), value.SerializeToXmlString());
        }
    }
}
