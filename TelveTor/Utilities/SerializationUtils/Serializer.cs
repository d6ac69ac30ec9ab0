using System;
using System.IO;
using System.Text;
using System.Xml;
using System.Xml.Serialization;

namespace TelveTor.Utilities.SerializationUtils
{
    /// <summary>
    /// Xml serialization of objects to and from files and strings, with XmlSerializer.
    /// </summary>
    public static class Serializer
    {
        /// <summary>
        /// Writes the object to the file (UTF-8), replacing it; the folder is created when missing.
        /// </summary>
        public static void SerializeXMLToFile(object serializationObject, string fileName, XmlSerializer serializer)
        {
            string directory = Path.GetDirectoryName(Path.GetFullPath(fileName));
            if (!Directory.Exists(directory))
                Directory.CreateDirectory(directory);
            using (var writer = new StreamWriter(fileName, false, new UTF8Encoding(false)))
            {
                serializer.Serialize(writer, serializationObject);
            }
        }

        public static string SerializeXmlToString(object serializationObject, XmlSerializer serializer)
        {
            using (var writer = new StringWriter())
            {
                serializer.Serialize(writer, serializationObject);
                return writer.ToString();
            }
        }

        /// <summary>
        /// Reads an object of the given type from Xml text; malformed text throws.
        /// </summary>
        public static object DeserializeXml(string xml, Type type)
        {
            var serializer = new XmlSerializer(type);
            using (var reader = new StringReader(xml))
            {
                return serializer.Deserialize(reader);
            }
        }

        /// <summary>
        /// Reads an object of the given type from a file. A missing or unreadable file throws,
        /// unless throwOnError is false: then null is returned.
        /// </summary>
        public static object DeserializeXml(Type type, string fileName, bool throwOnError = true)
        {
            try
            {
                var serializer = new XmlSerializer(type);
                using (var reader = XmlReader.Create(fileName))
                {
                    return serializer.Deserialize(reader);
                }
            }
            catch
            {
                if (throwOnError)
                    throw;
                return null;
            }
        }
    }
}
