using System;
using System.IO;
using TelveTor.Utilities;
using ZenneNia.Extentions.Common;

namespace ZenneNia.Extentions.Utilities
{
    /// <summary>
    /// The add-in's settings store: XML files under the user's application data folder for the add-in.
    /// File names are relative to that folder (they may hold sub-folders); a full path is kept as it is.
    /// </summary>
    public static class ApplicationData
    {
        /// <summary>
        /// What GetFileName does with a file that already exists under the name.
        /// </summary>
        public enum FileExistsAction
        {
            None,
            Delete
        }

        public static string Folder { get; set; } = Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
            ConfigAppDomain.GetComponentDisplayName(),
            ConfigAppDomain.GetComponentName());

        public static string GetApplicationDataAndToolFolder()
        {
            InputOutputUtilities.CreateDirectory(Folder);
            return Folder;
        }

        /// <summary>
        /// The full path of the file; its folder is created, so the caller can write there.
        /// </summary>
        public static string GetFileName(string fileName, FileExistsAction action = FileExistsAction.None)
        {
            string path = Path.Combine(GetApplicationDataAndToolFolder(), fileName);
            InputOutputUtilities.CreateDirectory(Path.GetDirectoryName(path));
            if (action == FileExistsAction.Delete)
                InputOutputUtilities.DeleteFile(path);
            return path;
        }

        /// <summary>
        /// True deletes an existing file of that name.
        /// </summary>
        public static string GetFileName(string fileName, bool deleteExisting)
        {
            return GetFileName(fileName, deleteExisting ? FileExistsAction.Delete : FileExistsAction.None);
        }

        public static string GetFilePath(string fileName)
        {
            return GetFileName(fileName);
        }

        public static void DeleteFile(string fileName)
        {
            GetFileName(fileName, FileExistsAction.Delete);
        }

        /// <summary>
        /// Replaces a file that already has the new name; nothing happens when the old file is missing.
        /// </summary>
        public static void RenameFile(string oldFileName, string newFileName)
        {
            InputOutputUtilities.MoveFile(GetFileName(oldFileName), GetFileName(newFileName));
        }

        /// <summary>
        /// Copies a file into the add-in's folder under the given name and returns the copy's path. When
        /// the source is missing, no file is left under that name.
        /// </summary>
        public static string CopyFile2IsolatedStorage(string sourceFilePath, string fileName)
        {
            string path = GetFileName(fileName, FileExistsAction.Delete);
            InputOutputUtilities.CopyFile(sourceFilePath, path);
            return path;
        }

        public static void SerializeXml(object value, string fileName)
        {
            Serializer.SerializeXml(value, GetFileName(fileName));
        }

        public static void SerializeXmlWithPath(object value, string fullPath)
        {
            Serializer.SerializeXml(value, fullPath);
        }

        /// <summary>
        /// A missing file gives null; an unreadable one throws.
        /// </summary>
        public static object DeserializeXml(Type type, string fileName)
        {
            return DeserializeXml(type, fileName, false);
        }

        /// <summary>
        /// A missing file gives null; an unreadable one throws, or gives null when ignoreErrors is true.
        /// </summary>
        public static object DeserializeXml(Type type, string fileName, bool ignoreErrors)
        {
            return Deserialize(type, GetFileName(fileName), ignoreErrors);
        }

        public static object DeserializeXmlFromPath(Type type, string fullPath)
        {
            return Deserialize(type, fullPath, false);
        }

        private static object Deserialize(Type type, string path, bool ignoreErrors)
        {
            if (!File.Exists(path))
                return null;
            return TelveTor.Utilities.SerializationUtils.Serializer.DeserializeXml(type, path, !ignoreErrors);
        }
    }
}
