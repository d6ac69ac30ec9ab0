using System.IO;
using System.Reflection;
using Autodesk.Revit.DB;
using ZenneNia.Extentions.Common.Normatives;

namespace ZenneNia.Extentions.Utilities
{
    /// <summary>
    /// The program's data files in its library: those of the project's calculation standard first.
    /// </summary>
    public static class ProgramData
    {
        /// <summary>
        /// The library folder, set by the caller from the add-in's settings; without it, "Library"
        /// beside the assembly.
        /// </summary>
        public static string LibraryPath;

        /// <summary>
        /// The file in the normatives folder of the document's calculation standard, else in the
        /// normatives folder, else in the library (where it is looked for when it is nowhere).
        /// </summary>
        public static string GetFullPath(Assembly assembly, Document document, string fileName)
        {
            string library = LibraryPath ?? Path.Combine(Path.GetDirectoryName(assembly.Location), "Library");
            string normatives = CalculationStandard.GetNormativeLibraryPath(library);
            string standard = document == null ? null : CalculationStandard.GetDirectory(document, normatives, true, false, true);
            foreach (string path in new[] { string.IsNullOrEmpty(standard) ? null : Path.Combine(normatives, standard, fileName), Path.Combine(normatives, fileName) })
            {
                if (path != null && File.Exists(path))
                    return path;
            }
            return Path.Combine(library, fileName);
        }
    }
}
