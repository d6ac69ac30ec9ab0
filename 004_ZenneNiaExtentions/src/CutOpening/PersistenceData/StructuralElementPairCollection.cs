using System;
using System.Collections.Generic;
using Autodesk.Revit.DB;

namespace ZenneNia.Extentions.CutOpening.PersistenceData
{
    /// <summary>
    /// The structural opening pairs (windows and doors cutting walls) of a model, kept apart from the
    /// other openings on its project information.
    /// </summary>
    public static class StructuralElementPairCollection
    {
        public static string SchemaName = "StructuralOpeningElementPairsSchema";
        public static Guid SchemaGuid = new Guid("0F4B9D27-6E31-4C85-B2A9-8D1E5C3F7A14");
        public static string FieldName = "StructuralOpeningElementPairs";
        public static string Documentation = "Openings cut in walls for windows and doors";

        /// <summary>The stored pairs; an empty list when there are none.</summary>
        public static List<ElementPair> ReadElementPairCollectionForDocument(Document document)
        {
            return ElementPairCollection.Read(document, SchemaName, SchemaGuid, FieldName, Documentation);
        }

        /// <summary>Stores the pairs in place of the earlier ones (inside an open transaction).</summary>
        public static void SaveElementPairs(Document document, List<ElementPair> pairs)
        {
            ElementPairCollection.Save(document, pairs, SchemaName, SchemaGuid, FieldName, Documentation);
        }
    }
}
