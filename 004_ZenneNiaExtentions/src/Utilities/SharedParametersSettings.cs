/*
 * Shared-parameter options, consisting of a general flag, a file name and a group name, that
 * ApplicationData stores as XML under one fixed file name. OpenSettings never throws: a read
 * failure or a null result yields defaults, with UseGeneral true and both strings empty.
 */
using System.IO;
using System.Windows.Forms;
using System.Xml.Serialization;
using ZenneNia.Extentions.Common.Controls;

namespace ZenneNia.Extentions.Utilities
{
    public class SharedParametersSettings
    {
        public bool UseGeneral = true;
        public string File = string.Empty;
        public string Group = string.Empty;

        public SharedParametersSettings()
        { }

        public SharedParametersSettings(bool useGeneral, string fileName, string groupName)
        {
            UseGeneral = useGeneral;
            File = fileName;
            Group = groupName;
        }

        public static SharedParametersSettings OpenSettings()
        {
            SharedParametersSettings rv = null;
            try
            {
                rv = ApplicationData.DeserializeXml(typeof(SharedParametersSettings), GlobalConstantsBid.File_CreateSharedParametersOptionsFile) as SharedParametersSettings;
            }
            catch
            {
            }
            if (rv == null)
                rv = new SharedParametersSettings();
            return rv;
        }

        /// <summary>
        /// Any write error is swallowed, so a caller gets no signal when the settings were not
        /// stored.
        /// </summary>
        public void Save()
        {
            try
            {
                ApplicationData.SerializeXml(this, GlobalConstantsBid.File_CreateSharedParametersOptionsFile);
            }
            catch
            {
            }
        }
    }
}
