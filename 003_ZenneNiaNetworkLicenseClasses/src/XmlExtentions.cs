/*
 * Converts objects to and from XML text with XmlSerializer, and callers cast the deserialized
 * object to the type they passed.
 */
using System;
using System.IO;
using System.Xml.Serialization;

namespace ZenneNia.NetworkLicense.ExtentionFunctions
{
    public static class XmlExtentions
    {
        public static string SerializeToXmlString(this object value)
        {
            using (var writer = new StringWriter())
            {
                // value.GetType() means a null value throws and a derived object serializes as its
                // own type.
                new XmlSerializer(value.GetType()).Serialize(writer, value);
                return writer.ToString();
            }
        }

        public static object DeserializeFromXmlString(this string xml, Type type)
        {
            using (var reader = new StringReader(xml))
                return new XmlSerializer(type).Deserialize(reader);
        }
    }
}
