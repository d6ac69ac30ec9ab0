using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;
using ZenneNia.Extentions.Utilities;

namespace ZenneNia.Extentions.Common.Controls.DataSerializations
{
    /// <summary>
    /// The grouping fields and groups a browser offers. The chosen grouping is kept in the
    /// application data file SerializationName; the full field list of the configure dialog, in
    /// its order, beside it under the prefix "all_".
    /// </summary>
    public class ElementFilter
    {
        public List<Field> Fields;
        public List<Group> Groups;
        public string SerializationName;

        public Field GetField(string name)
        {
            return Fields == null ? null : Fields.Find(x => x.Name == name);
        }

        public Group GetGroup(string name)
        {
            return Groups == null ? null : Groups.Find(x => x.Name == name);
        }

        /// <summary>
        /// The saved grouping; null when none is saved yet.
        /// </summary>
        public ElementFilterSelected DeserializeSelected()
        {
            return ApplicationData.DeserializeXml(typeof(ElementFilterSelected), SerializationName) as ElementFilterSelected;
        }

        public void SerializeSelected(ElementFilterSelected filterSelected)
        {
            ApplicationData.SerializeXml(filterSelected, SerializationName);
        }

        /// <summary>
        /// Saves the checked fields (item Tag holds the field name) in list order with their rows,
        /// and the checked groups; the saved configuration's name and UID are kept.
        /// </summary>
        public void SerializeSelected(ListView listViewFields, ListView listViewGroups)
        {
            ElementFilterSelected selected = DeserializeSelected() ?? new ElementFilterSelected();
            selected.Fields = new List<string>();
            selected.Indexes = new List<int>();
            foreach (ListViewItem item in listViewFields.Items)
            {
                if (!item.Checked)
                    continue;
                selected.Fields.Add(item.Tag.ToString());
                selected.Indexes.Add(item.Index);
            }
            selected.Groups = GetTags(listViewGroups, true);
            SerializeSelected(selected);
        }

        /// <summary>
        /// The full field list of the configure dialog, in its order, with every group.
        /// </summary>
        public ElementFilterSelected DeserializeAllFields()
        {
            return ApplicationData.DeserializeXml(typeof(ElementFilterSelected), GetAllFieldsFileName()) as ElementFilterSelected;
        }

        public void SerializeAllFields(ListView listViewFields, ListView listViewGroups)
        {
            ElementFilterSelected all = new ElementFilterSelected();
            all.Fields = GetTags(listViewFields, false);
            all.Groups = GetTags(listViewGroups, false);
            ApplicationData.SerializeXml(all, GetAllFieldsFileName());
        }

        private string GetAllFieldsFileName()
        {
            return Path.Combine(Path.GetDirectoryName(SerializationName), "all_" + Path.GetFileName(SerializationName));
        }

        private static List<string> GetTags(ListView listView, bool checkedOnly)
        {
            List<string> tags = new List<string>();
            foreach (ListViewItem item in listView.Items)
            {
                if (!checkedOnly || item.Checked)
                    tags.Add(item.Tag.ToString());
            }
            return tags;
        }
    }
}
