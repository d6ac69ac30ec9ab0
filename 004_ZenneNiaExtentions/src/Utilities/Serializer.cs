using System.IO;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using System.Xml.Serialization;
using Mui = Tallenex.Mui;

namespace ZenneNia.Extentions.Utilities
{

    /// <summary>
    /// The class provides Serialization of business objects to the Xml
    /// </summary>
    public class Serializer
    {
        /// <summary>
        /// Method serializes business object to the file
        /// </summary>
        /// <param name="oSerializationObject">Serializing object</param> 
        /// <param name="sFileName">File name for serializing to</param>
        public static void SerializeXml(object oSerializationObject, string sFileName)
        {
            XmlSerializer serialize = null;
            try
            {
                // The serializer is built for the runtime type, not the declared object parameter,
                // so derived types are written with all their members; a null object throws
                // NullReferenceException here, which the catch below does not handle.
                serialize = new XmlSerializer(oSerializationObject.GetType());
            }
            catch (ExternalException)
            {
                // Only ExternalException is caught; other construction failures propagate to the
                // caller.
                GlobalErrorHandler.SetLastSerializationError();
                MessageBoxUtilities.ShowTextError(Mui.Localization.GetString("message055"));
                // Nothing is written to the file when the serializer cannot be created.
                return;
            }
            TelveTor.Utilities.SerializationUtils.Serializer.SerializeXMLToFile(oSerializationObject, sFileName, serialize);
        }

        /// <summary>
        /// Method serializes business object to the string
        /// </summary>
        /// <param name="oSerializationObject">Serializing object</param> 
        public static string SerializeXml(object oSerializationObject)
        {
            XmlSerializer serialize = null;
            try
            {
                serialize = new XmlSerializer(oSerializationObject.GetType());
            }
            catch (ExternalException)
            {
                GlobalErrorHandler.SetLastSerializationError();
                MessageBoxUtilities.ShowTextError(Mui.Localization.GetString("message055"));
                // Callers receive an empty string on failure, so an empty result must be treated
                // as an error rather than valid XML.
                return string.Empty;
            }
           return TelveTor.Utilities.SerializationUtils.Serializer.SerializeXmlToString(oSerializationObject, serialize);
        }
    }
}
