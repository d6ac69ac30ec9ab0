using System.IO;
using System.Windows.Forms;

namespace ZenneNia.Extentions.Utilities
{
    public static class BrowseUtilities
    {
        /// <summary>
        /// Asks for a file to open (or, with saveFile, to save), starting at the given path's folder;
        /// null when the user cancels.
        /// </summary>
        public static string BrowseForFilePath(string initialPath, string filter, bool saveFile, bool checkFileExists)
        {
            using (FileDialog dialog = saveFile ? (FileDialog)new SaveFileDialog() : new OpenFileDialog())
            {
                dialog.Filter = filter;
                dialog.CheckFileExists = checkFileExists;
                if (!string.IsNullOrWhiteSpace(initialPath))
                {
                    dialog.FileName = Path.GetFileName(initialPath);
                    string folder = Path.GetDirectoryName(initialPath);
                    if (Directory.Exists(folder))
                        dialog.InitialDirectory = folder;
                }
                return dialog.ShowDialog() == DialogResult.OK ? dialog.FileName : null;
            }
        }
    }
}
