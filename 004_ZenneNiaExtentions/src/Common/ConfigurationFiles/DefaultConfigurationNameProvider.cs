/*
 * Reads and writes small XML files through the ApplicationData serialize and deserialize helpers,
 * and scans a directory for XML files of one type. DefaultConfigurationNameProvider keeps one
 * configuration name in a fixed file inside a directory; GetDefaultConfigInfo loads it or, if
 * loading fails, returns a fresh instance bound to the same file. ExistingConfigurationsInDir does
 * the same for a list of strings kept in its own file. SerializedTypeProvider deserializes every
 * matching file in its directory, skipping files that fail, and DeserializedObjectFromFile pairs
 * each result with its FileInfo. Errors are swallowed, so callers get empty lists, null or default
 * instances instead of exceptions.
 */
using System.Collections.Generic;
using ZenneNia.Extentions.Utilities;
using System.IO;
using System.Xml.Serialization;

namespace ZenneNia.Extentions.Common.ConfigurationFiles
{
    public class DefaultConfigurationNameProvider
    {
        /// <summary>
        /// Static and settable, so a new value applies to every instance built afterwards and to
        /// later GetDefaultConfigInfo calls; existing instances keep the path they already
        /// combined.
        /// </summary>
        static string _fileName = "_Default_Configuration.xml";
        public static string FileName
        {
            get { return DefaultConfigurationNameProvider._fileName; }
            set { DefaultConfigurationNameProvider._fileName = value; }
        }

        public string ConfigurationName
        {
            get { return _ConfigurationName; }
            set { _ConfigurationName = value; }
        }
        private string _ConfigurationName = "";
        /// <summary>
        /// Private, so XmlSerializer does not write or read it; it is set by the path constructor
        /// or restored by GetDefaultConfigInfo after loading.
        /// </summary>
        string _fullPath;

        /// <summary>
        /// XmlSerializer needs a public parameterless constructor to deserialize; an instance built
        /// this way has no path until GetDefaultConfigInfo sets one.
        /// </summary>
        public DefaultConfigurationNameProvider() { }
        public DefaultConfigurationNameProvider(string path)
        {
            _fullPath = Path.Combine(path, _fileName);
        }
        /// <summary>
        /// Writes the public ConfigurationName; the static FileName is not serialized. Any error
        /// while writing is ignored.
        /// </summary>
        public void Persist()
        {
            try{
                ApplicationData.SerializeXmlWithPath(this, _fullPath); 
            }
            catch { }
        }
        /// <summary>
        /// For path "C:\cfg" the file read is "C:\cfg\_Default_Configuration.xml". A missing or
        /// unreadable file gives a new instance with an empty ConfigurationName that points at the
        /// same file, so the result is never null.
        /// </summary>
        public static DefaultConfigurationNameProvider GetDefaultConfigInfo(string path)
        {
            try
            {
                string fullPath = Path.Combine(path, _fileName);
                DefaultConfigurationNameProvider defConfInfo = ApplicationData.DeserializeXmlFromPath(typeof(DefaultConfigurationNameProvider), fullPath) as DefaultConfigurationNameProvider;
                if (defConfInfo != null)
                {
                    // Needed because _fullPath is not serialized; without it Persist on a loaded
                    // instance would have no target path.
                    defConfInfo._fullPath = fullPath;
                    return defConfInfo;
                }
            }
            catch
            {
            }
            return new DefaultConfigurationNameProvider(path);
        }
    }
    /// <summary>
    /// FileInformation stays null when the file does not exist or building its FileInfo throws.
    /// </summary>
    public class DeserializedObjectFromFile<T>
    {
        string path;
        T item;
        System.IO.FileInfo fileInformation;
        public T Item
        {
            get { return item; }
            set { item = value; }
        }
        public System.IO.FileInfo FileInformation
        {
            get { return fileInformation; }
            set { fileInformation = value; }
        }
        public DeserializedObjectFromFile(T item, string fullPath)
        {
            this.item = item;
            this.path = fullPath;
            if(System.IO.File.Exists(fullPath))
            {
                try
                {
                    fileInformation = new System.IO.FileInfo(fullPath);
                }
                catch
                { }
            }
        }

    }
    /// <summary>
    /// Stored as XML despite the .txt file name; FileName is a public static field, so
    /// XmlSerializer leaves it out of the file.
    /// </summary>
    public class ExistingConfigurationsInDir
    {                
        private List<string> _configurationsGUIDS = new List<string>();
        public List<string> ConfigurationsGUIDS
        {
            get { return this._configurationsGUIDS; }
            set { this._configurationsGUIDS = value; }
        }
        public ExistingConfigurationsInDir() { }
        /// <summary>
        /// Returns the stored list only when the file exists and deserializes to a non-null object;
        /// otherwise an empty instance, never null.
        /// </summary>
        public static ExistingConfigurationsInDir GetFromDirectory(string fullPathToDirectory)
        {
            try
            {
                string path = Path.Combine(fullPathToDirectory, FileName);
                if (File.Exists(path))
                {
                    ExistingConfigurationsInDir _exConf = ApplicationData.DeserializeXmlFromPath(typeof(ExistingConfigurationsInDir), path) as ExistingConfigurationsInDir;
                    if (_exConf != null)
                        return _exConf;
                }
            }
            catch { }
            return new ExistingConfigurationsInDir();
        }
        public static string FileName = "_CopiedConfigs.txt";

        public void Pesist(string fullPathToDirectory)
        {
            try
            {
                string path = Path.Combine(fullPathToDirectory, FileName);                
                ApplicationData.SerializeXmlWithPath(this, path);
            }
            catch { }
        }


    }
    /// <summary>
    /// Provides functionality to use for iterating over directory containing serialized objects of specific type, that can be serialized and deserialized to xml files
    /// </summary>
    public class SerializedTypeProvider
    {
        string _path;//Directory
        /// <summary>
        /// Directory.GetFiles treats a three-character extension pattern as also matching longer
        /// extensions that start with it.
        /// </summary>
        string _fileFilter = "*.xml";
        public SerializedTypeProvider(string path)
        {
            this._path = path;
        }
        /// <summary>
        /// Provides iteration over directory path to deserialize all T xml files contained in directory
        /// </summary>
        /// <typeparam name="T">type to serialize given form xml</typeparam>
        /// <returns>Collection of deserialized objects, if there are errors, problems with serialization or with nature of files deserialized objects will be omited, returned collection will be empty.</returns>
        public List<T> GetObjectsFromPath<T>()
        {
            List<T> collection = new List<T>();
            try{
            if (System.IO.Directory.Exists(this._path))
            {
                string[] fs = GetFilesFiltered(this._path, _fileFilter);
                if (fs != null)
                {
                    foreach (string file in fs)
                    {
                        try
                        {
                            // Each file has its own try, so a file that does not deserialize as T
                            // is skipped and the rest are still read.
                            T item = (T)Utilities.ApplicationData.DeserializeXmlFromPath(typeof(T), file);
                            if (item != null) collection.Add(item);
                        }
                        catch
                        {
                        }
                    }
                }
            }
            }catch{}
            return collection;
        }
        public List<DeserializedObjectFromFile<T>> GetObjectsAndFileInfoFromPath<T>()
        {
            List<DeserializedObjectFromFile<T>> collection = new List<DeserializedObjectFromFile<T>>();
            try
            {
                if (System.IO.Directory.Exists(this._path))
                {
                    string[] fs = GetFilesFiltered(this._path, this._fileFilter);
                    if (fs != null)
                    {
                        foreach (string file in fs)
                        {
                            try
                            {
                                // Same scan as GetObjectsFromPath, but each item keeps the path it
                                // came from.
                                T item = (T)Utilities.ApplicationData.DeserializeXmlFromPath(typeof(T), file);
                                if (item != null) collection.Add(new DeserializedObjectFromFile<T>(item, file));
                            }
                            catch
                            {
                            }
                        }
                    }
                }
            }
            catch { }
            return collection;
        }
        public static DeserializedObjectFromFile<T> GetObjectAndFileInfoFromFullPath<T>(string fullPath)
        {
            // Stays null when the directory is missing or no file in it deserializes as T.
            DeserializedObjectFromFile<T> dsFile = null;
            
            try
            {
                string path = Path.GetDirectoryName(fullPath);
                if (System.IO.Directory.Exists(path))
                {
                    string[] fs = GetFilesFiltered(path, "*.xml");
                    if (fs != null)
                    {
                        // dsFile is overwritten by each file that deserializes, and the loop stops
                        // only when the file string equals fullPath exactly. With a.xml and b.xml
                        // in the folder and fullPath pointing to a.xml, the result is a.xml if
                        // reached; if no path matches, it is the last file that loaded.
                        foreach (string file in fs)
                        {
                            try
                            {
                                T item = (T)Utilities.ApplicationData.DeserializeXmlFromPath(typeof(T), file);
                                if (item != null)
                                {
                                    dsFile = new DeserializedObjectFromFile<T>(item, file);
                                    if (file == fullPath) break;
                                }
                            }
                            catch
                            {
                            }
                        }
                    }
                }
            }
            catch { }
            return dsFile;
        }
        /// <summary>
        /// Returns null instead of throwing when the directory cannot be listed; every caller
        /// checks for null.
        /// </summary>
        public static string[] GetFilesFiltered(string path,string filter)
        {
            string[] fs = null;
            try
            {
                fs = System.IO.Directory.GetFiles(path, filter);
            }
            catch
            { }
            return fs;
        }
        
    }
}
