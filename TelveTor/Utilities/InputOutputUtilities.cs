using System.IO;

namespace TelveTor.Utilities
{
    /// <summary>
    /// File and folder operations used for saved configurations. A missing source is not an
    /// error: nothing is copied or moved.
    /// </summary>
    public static class InputOutputUtilities
    {
        public static bool FileExists(string fileName)
        {
            return !string.IsNullOrEmpty(fileName) && File.Exists(fileName);
        }

        /// <summary>
        /// Copies over an existing destination, creating the destination folder when needed.
        /// </summary>
        public static void CopyFile(string sourceFileName, string destinationFileName)
        {
            if (!FileExists(sourceFileName) || string.IsNullOrEmpty(destinationFileName))
                return;
            CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(destinationFileName)));
            File.Copy(sourceFileName, destinationFileName, true);
        }

        /// <summary>
        /// Moves a file, replacing an existing destination.
        /// </summary>
        public static void MoveFile(string sourceFileName, string destinationFileName)
        {
            if (!FileExists(sourceFileName) || string.IsNullOrEmpty(destinationFileName))
                return;
            DeleteFile(destinationFileName);
            CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(destinationFileName)));
            File.Move(sourceFileName, destinationFileName);
        }

        public static void DeleteFile(string fileName)
        {
            if (FileExists(fileName))
                File.Delete(fileName);
        }

        public static void CreateDirectory(string directory)
        {
            if (!string.IsNullOrEmpty(directory) && !Directory.Exists(directory))
                Directory.CreateDirectory(directory);
        }

        /// <summary>
        /// True when the name can be used as a file name: not blank and without characters a file
        /// name may not hold.
        /// </summary>
        public static bool ValidateFileName(string fileName)
        {
            return !string.IsNullOrWhiteSpace(fileName) && fileName.IndexOfAny(Path.GetInvalidFileNameChars()) < 0;
        }
    }
}
