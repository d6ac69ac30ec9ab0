using System.IO;
using Autodesk.Revit.DB;

namespace ZenneNia.UnitUtilities
{
    public static class LibraryUtilities
    {
        /// <summary>
        /// The family library folder for a unit system: the "Metric" or "Imperial" subfolder of the library
        /// when it exists (or is to be created), else the library folder itself.
        /// </summary>
        public static string GetLibraryLocation(DisplayUnit unitSystem, string libraryPath, bool create)
        {
            string folder = Path.Combine(libraryPath, unitSystem == DisplayUnit.METRIC ? "Metric" : "Imperial");
            if (create)
                Directory.CreateDirectory(folder);
            return Directory.Exists(folder) ? folder + Path.DirectorySeparatorChar : libraryPath;
        }
    }
}
