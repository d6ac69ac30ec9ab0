/*
 * Persists window layout per form type in FormSettingsManager.xml through a single lazily created
 * manager. The manager loads the file on first use and falls back to an empty dictionary when
 * loading fails. SaveFormData stores a FormData under the form type's full name and rewrites the
 * whole file at once. LoadFormData applies a stored entry only if one exists.
 * SerializableDictionary gives the dictionary an item/key/value XML layout, which the XML
 * serializer otherwise cannot produce for a Dictionary. Errors in these paths are logged rather
 * than thrown.
 */
using ZenneNia.Extentions.Common.Forms;
using TelveTor.DebugUtilities;
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;
using ZenneNia.Extentions.Utilities;

namespace ZenneNia.Extentions.Common.FormSettings
{
    /// <summary>
    /// Form settings manager
    /// </summary>
    public class FormSettingsManager : IDisposable
    {
        #region Static

        private static FormSettingsManager _instance;

        /// <summary>
        /// Created on first use by either static method. Every later call shares this one instance
        /// and its Items.
        /// </summary>
        private static FormSettingsManager Instance { get { if (_instance == null) _instance = new FormSettingsManager(); return _instance; } }

        #endregion


        #region Private fields

        /// <summary>
        /// Data for each form
        /// </summary>
        public SerializableDictionary<string, FormData> Items = new SerializableDictionary<string, FormData>();

        #endregion

        #region Constructors

        private FormSettingsManager()
        {
            // A failed read is swallowed. A null result, or a result of another type, leaves Items
            // null and is replaced by an empty dictionary on the next line.
            try { Items = ApplicationData.DeserializeXml(Items.GetType(), "FormSettingsManager.xml") as SerializableDictionary<string, FormData>; }
            catch { }
            if (Items == null) Items = new SerializableDictionary<string, FormData>();
        }

        #endregion

        #region Methods

        /// <summary>
        /// Writes all stored form data back to the same file. Exceptions are logged rather than
        /// rethrown.
        /// </summary>
        public void Dispose()
        {
            try
            {
                ApplicationData.SerializeXml(Items, "FormSettingsManager.xml");
            }
            catch (Exception e)
            {
                DebugUtils.WriteLine(" Dispose()  ", e);
            }
        }

        /// <summary>
        /// Save form data
        /// </summary>
        /// <param name="form">Form</param>
        public static void SaveFormData(Form form)
        {
            try
            {
                // Keyed by the form's full type name, so all instances of one form class share and
                // overwrite a single entry.
                Instance.Items[form.GetType().FullName] = new FormData(form);
                ApplicationData.SerializeXml(Instance.Items, "FormSettingsManager.xml");
            }
            catch (Exception e)
            {
                DebugUtils.WriteLine(" SaveFormData(System.Windows.Forms.Form form)  ", e);
            }
        }

        /// <summary>
        /// Load form data
        /// </summary>
        /// <param name="form">Form</param>
        public static void LoadFormData(Form form)
        {
            try
            {
                // Forms with no saved entry keep their designer size and position.
                if (Instance.Items.ContainsKey(form.GetType().FullName))
                {
                    FormData data = Instance.Items[form.GetType().FullName];
                    if (data != null)
                        data.SetData(form);
                }
            }
            catch (Exception e)
            {
                DebugUtils.WriteLine(" LoadFormData(System.Windows.Forms.Form form)  ", e);
            }
        }

        #endregion

        #region IDisposable Members

        /// <summary>
        /// Explicit interface implementation that delegates to the public Dispose and logs anything
        /// that escapes it.
        /// </summary>
        void IDisposable.Dispose()
        {
            try
            {
                Dispose();
            }
            catch (Exception e)
            {
                DebugUtils.WriteLine(" IDisposable.Dispose()  ", e);
            }
        }

        #endregion
    }




    #region Serializable dictionary

    /// <summary>
    /// Serializable dictionary
    /// </summary>
    /// <typeparam name="TKey"></typeparam>
    /// <typeparam name="TValue"></typeparam>
    [XmlRoot("dictionary")]
    public class SerializableDictionary<TKey, TValue> : Dictionary<TKey, TValue>, IXmlSerializable
    {
        #region IXmlSerializable Members

        /// <summary>
        /// Returns null, so no schema is provided for this type.
        /// </summary>
        public XmlSchema GetSchema()
        {
            return null;
        }

        /// <summary>
        /// Expects a sequence of item elements, each holding a key and a value element. Entries are
        /// added with Add, so a key that appears twice in the file throws.
        /// </summary>
        public void ReadXml(XmlReader reader)
        {
            XmlSerializer keySerializer = new XmlSerializer(typeof(TKey));
            XmlSerializer valueSerializer = new XmlSerializer(typeof(TValue));

            bool wasEmpty = reader.IsEmptyElement;

            reader.Read();

            // An empty wrapper element such as <dictionary/> has already been consumed by the Read
            // above, so the method returns with no entries.
            if (wasEmpty) return;

            while (reader.NodeType != System.Xml.XmlNodeType.EndElement)
            {
                reader.ReadStartElement("item");
                reader.ReadStartElement("key");
                TKey key = (TKey)keySerializer.Deserialize(reader);
                reader.ReadEndElement();
                reader.ReadStartElement("value");
                TValue value = (TValue)valueSerializer.Deserialize(reader);
                reader.ReadEndElement();
                this.Add(key, value);
                reader.ReadEndElement();
                // Skips whitespace, so the loop next sees either another item or the wrapper's end
                // element.
                reader.MoveToContent();
            }
            // Consumes the wrapper's end tag so the enclosing reader can continue after the
            // dictionary.
            reader.ReadEndElement();
        }

        /// <summary>
        /// Writes only the item elements. The surrounding wrapper element is written by the caller,
        /// named by the XmlRoot attribute when this is the root object.
        /// </summary>
        public void WriteXml(XmlWriter writer)
        {
            XmlSerializer keySerializer = new XmlSerializer(typeof(TKey));
            XmlSerializer valueSerializer = new XmlSerializer(typeof(TValue));

            foreach (TKey key in this.Keys)
            {
                writer.WriteStartElement("item");

                writer.WriteStartElement("key");
                keySerializer.Serialize(writer, key);
                writer.WriteEndElement();

                writer.WriteStartElement("value");
                TValue value = this[key];
                valueSerializer.Serialize(writer, value);
                writer.WriteEndElement();
                writer.WriteEndElement();

            }
        }

        #endregion
    }

    #endregion

}
