using System;
using System.Collections.Generic;
using TelveTor.DebugUtilities;
using ZenneNia.Extentions.Utilities;

namespace ZenneNia.Extentions.Common.Controls.DataSerializations
{
    /// <summary>
    /// The grouping chosen in a browser, as kept in its grouping file: the selected fields in
    /// grouping order, their rows in the configure dialog (Indexes, one per field), the checked
    /// groups, and the name and UID of the saved configuration the file belongs to.
    /// </summary>
    public class ElementFilterSelected
    {
        public List<string> Fields;
        public List<string> Groups;
        public List<int> Indexes;
        public string ConfigurationName;
        public string UID;

        /// <summary>
        /// The depth of the grouping tree: one level per selected field.
        /// </summary>
        public int GetMaxSelectedByDeep()
        {
            return Fields == null ? 0 : Fields.Count;
        }

        /// <summary>
        /// Reads a grouping file by its full path; null when it is missing or unreadable.
        /// </summary>
        public static ElementFilterSelected DeserializeXml(string filePath)
        {
            try
            {
                return ApplicationData.DeserializeXmlFromPath(typeof(ElementFilterSelected), filePath) as ElementFilterSelected;
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(" ElementFilterSelected.DeserializeXml  ", ex);
            }
            return null;
        }

        /// <summary>
        /// Writes the configuration name into an existing grouping file (full path); a missing or
        /// unreadable file is left as it is.
        /// </summary>
        public static void SetConfigurationName(string filePath, string configurationName)
        {
            Update(filePath, selected => selected.ConfigurationName = configurationName);
        }

        public static void SetConfigurationUID(string filePath, string uid)
        {
            Update(filePath, selected => selected.UID = uid);
        }

        private static void Update(string filePath, Action<ElementFilterSelected> change)
        {
            ElementFilterSelected selected = DeserializeXml(filePath);
            if (selected == null)
                return;
            change(selected);
            ApplicationData.SerializeXmlWithPath(selected, filePath);
        }
    }
}
