using System;
using System.Collections.Generic;
using System.Xml.Serialization;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using TelveTor.ElementUtils.ExtensibleStorageUtils;
using TelveTor.Utilities.SerializationUtils;

namespace ZenneNia.Extentions.CutOpening.PersistenceData
{
    /// <summary>
    /// The opening pairs of a model, kept as XML in an extensible-storage entity on its project
    /// information.
    /// </summary>
    public static class ElementPairCollection
    {
        public static string SchemaName = "CutOpeningElementPairsSchema";
        public static Guid SchemaGuid = new Guid("6C8E3F52-1B7A-4D0E-9A43-2F5D8B1C7E60");
        public static string FieldName = "CutOpeningElementPairs";
        public static string Documentation = "Openings cut for ducts, pipes and other elements";

        /// <summary>The stored pairs; an empty list when there are none.</summary>
        public static List<ElementPair> ReadElementPairCollectionForDocument(Document document)
        {
            return Read(document, SchemaName, SchemaGuid, FieldName, Documentation);
        }

        /// <summary>Stores the pairs in place of the earlier ones (inside an open transaction).</summary>
        public static void SaveElementPairs(Document document, List<ElementPair> pairs)
        {
            Save(document, pairs, SchemaName, SchemaGuid, FieldName, Documentation);
        }

        /// <summary>
        /// Puts each updated pair in place of the entry with the same pair GUID, or adds it when there
        /// is none.
        /// </summary>
        public static void UpdateElementPairEntries(List<ElementPair> updatedPairs, ref List<ElementPair> entries)
        {
            if (entries == null)
                entries = new List<ElementPair>();
            if (updatedPairs == null)
                return;
            foreach (ElementPair pair in updatedPairs)
            {
                if (pair == null)
                    continue;
                int index = entries.FindIndex(x => x != null && x.PairGuid == pair.PairGuid);
                if (index >= 0)
                    entries[index] = pair;
                else
                    entries.Add(pair);
            }
        }

        internal static List<ElementPair> Read(Document document, string schemaName, Guid guid, string fieldName, string documentation)
        {
            Schema schema = SchemaUtils.GetOrCreateSchema(schemaName, guid, fieldName, documentation);
            string xml = SchemaUtils.GetEntityValueString(schema, document.ProjectInformation, fieldName);
            if (string.IsNullOrWhiteSpace(xml))
                return new List<ElementPair>();
            return (List<ElementPair>)Serializer.DeserializeXml(xml, typeof(List<ElementPair>));
        }

        internal static void Save(Document document, List<ElementPair> pairs, string schemaName, Guid guid, string fieldName, string documentation)
        {
            Schema schema = SchemaUtils.GetOrCreateSchema(schemaName, guid, fieldName, documentation);
            string xml = Serializer.SerializeXmlToString(pairs ?? new List<ElementPair>(), new XmlSerializer(typeof(List<ElementPair>)));
            SchemaUtils.SetSchemaEntity(schema, document.ProjectInformation, fieldName, xml);
        }
    }
}
