/*
 * Manages SortMark configurations for one Revit category as files in a folder named after the
 * built-in category. ReLoad reads every SMConfig there and keeps those whose category id matches.
 * It adds a "please select" entry with GUID "-1" that has no file, sorts by name and stamps each
 * entry with the parameter name. Save, New, Rename and Delete act on disk, and Configurations
 * reflects them only after ReLoad. The default configuration is remembered by name through
 * DefaultConfigurationNameProvider. Almost all failures are swallowed.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;

using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

using ZenneNia.Extentions.Common.ConfigurationFiles;
using TelveTor.ElementUtils;

using ZenneNia.Extentions.Common.Controls.SortMark.Config;
using Mui = Tallenex.Mui;

namespace ZenneNia.Extentions.Common.Controls.SortMark.MultiConfig
{
    public class SMConfigRepository : IConfigurationFilesRepository<SMConfig>
    {
        private string _path;
        private string _parameterName;
        private Category _category;
        /// <summary>
        /// The constructor does not set this field, so the first ReLoad passes null to SetData.
        /// </summary>
        public UIApplication _uiApp;

        private IEnumerable<DeserializedObjectFromFile<SMConfig>> _configurations;

        private DefaultConfigurationNameProvider _defaultConfigInfo;

        /// <summary>
        /// If anything here throws, _configurations stays null and Configurations returns null.
        /// </summary>
        public SMConfigRepository(String path, Category category, String parameterName)
        {
            try
            {
                _parameterName = parameterName;
                _category = category;

                _path = Path.Combine(path, CategoryUtils.GetBuiltInCategory(category).ToString());
                Directory.CreateDirectory(_path);

                _defaultConfigInfo = DefaultConfigurationNameProvider.GetDefaultConfigInfo(_path);

                ReLoad();
            }
            catch { }
        }

        public void ReLoad()
        {
            var directoryProvider = new SerializedTypeProvider(_path);
            _configurations = directoryProvider.GetObjectsAndFileInfoFromPath<SMConfig>();

            // Where, Concat and OrderBy are deferred, so the field holds a query that is
            // re-evaluated on each enumeration, not a list.
            _configurations = _configurations.Where(x => x.Item.CategoryId == _category.Id.IntegerValue);

            SMConfig tempCon = new SMConfig(_category, _parameterName);
            tempCon.ConfigurationName = Mui.Localization.GetString("globalCaptionPleaseSelectConfiguration");
            tempCon.ConfigurationGUID = "-1";

            var configs = new List<DeserializedObjectFromFile<SMConfig>>();
            configs.Add(new DeserializedObjectFromFile<SMConfig>(tempCon, ""));

            // The placeholder is sorted by its localized caption like any other entry, so it is
            // not necessarily first.
            this._configurations = _configurations.Concat(configs).OrderBy(x => x.Item.ConfigurationName);

            foreach (var config in _configurations)
            {
                config.Item.PredefinedParameters.ParameterSortMark.InternalName = _parameterName;

                try { config.Item.SetData(_uiApp); }
                catch { }
            }
        }

        public IEnumerable<DeserializedObjectFromFile<SMConfig>> Configurations
        {
            get { return _configurations; }
        }

        public void Save(DeserializedObjectFromFile<SMConfig> item)
        {
            try
            {
                // The target path comes from the item's current name, not from its loaded file, so
                // a changed name writes a different file.
                if ((item != null) && (item.FileInformation != null))
                    item.Item.Save(GetFullPath(item.Item.GetConfigurationFileName()));
            }
            catch { }
        }

        public void Delete(DeserializedObjectFromFile<SMConfig> item)
        {
            try
            {
                // Only the file is removed. The entry stays in Configurations until ReLoad.
                if ((item != null) && (item.FileInformation != null))
                    item.FileInformation.Delete();
            }
            catch { }
        }

        /// <summary>
        /// The source is saved under the new file name and read back as a separate object. That
        /// object gets the name, the parameter name and a fresh GUID, then is saved again so its
        /// GUID differs from the source's. On any failure, itemFrom is returned.
        /// </summary>
        public DeserializedObjectFromFile<SMConfig> New(DeserializedObjectFromFile<SMConfig> itemFrom, String configurationName)
        {
            try
            {
                if (itemFrom != null)
                {
                    string newConfigurationFile = GetFullPath(itemFrom.Item.GetConfigurationFileName(configurationName));
                    itemFrom.Item.Save(newConfigurationFile);
                    var newConfig = SerializedTypeProvider.GetObjectAndFileInfoFromFullPath<SMConfig>(newConfigurationFile);
                    if (newConfig != null)
                    {
                        newConfig.Item.ConfigurationName = configurationName;
                        newConfig.Item.PredefinedParameters.ParameterSortMark.InternalName = itemFrom.Item.PredefinedParameters.ParameterSortMark.InternalName;
                        newConfig.Item.ConfigurationGUID = Guid.NewGuid().ToString();
                        newConfig.Item.Save(newConfigurationFile);
                        return newConfig;
                    }
                }
            }
            catch { }

            return itemFrom;
        }

        public String GetFullPath(String fileName)
        {
            return Path.Combine(_path, fileName);
        }

        /// <summary>
        /// A stored name matching no entry, or a failed lookup, falls back to the first
        /// non-placeholder entry in name order. If there is none, the result is null.
        /// </summary>
        public DeserializedObjectFromFile<SMConfig> GetDefaultConfig()
        {
            try
            {
                var config = Configurations.FirstOrDefault(x => x.Item.ConfigurationName == _defaultConfigInfo.ConfigurationName);
                if (config != null)
                    return config;
            }
            catch { }

            return Configurations.FirstOrDefault(x => x.Item.ConfigurationGUID != "-1");
        }

        /// <summary>
        /// The default is stored by name, so renaming that configuration makes GetDefaultConfig
        /// fall back until it is set again.
        /// </summary>
        public void SetDefaultConfig(DeserializedObjectFromFile<SMConfig> item)
        {
            try
            {
                _defaultConfigInfo.ConfigurationName = item.Item.ConfigurationName;
                _defaultConfigInfo.Persist();
            }
            catch { }
        }

        /// <summary>
        /// The new file is written before the old one is deleted. If the save fails, the old file
        /// is kept.
        /// </summary>
        public void Rename(DeserializedObjectFromFile<SMConfig> itemFrom, String newName)
        {
            try
            {
                if (itemFrom != null)
                {
                    // The name changes in memory before the save, so it stays changed even if the
                    // save fails.
                    itemFrom.Item.ConfigurationName = newName;

                    string newConfigurationFile = GetFullPath(itemFrom.Item.GetConfigurationFileName());
                    itemFrom.Item.Save(newConfigurationFile);

                    try
                    {
                        // Case-insensitive comparison keeps the just-saved file when the new path
                        // equals the old one. FileInformation still names the old path until
                        // ReLoad.
                        if (!String.Equals(itemFrom.FileInformation.FullName, Path.GetFullPath(newConfigurationFile), StringComparison.OrdinalIgnoreCase))
                            itemFrom.FileInformation.Delete();
                    }
                    catch { }
                }
            }
            catch { }
        }
    }
}
