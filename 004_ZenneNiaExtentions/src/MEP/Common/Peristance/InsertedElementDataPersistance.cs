/*
 * Defines the extensible storage schema that holds inserted-element data: a single
 * string-to-string map field identified by a fixed GUID. GetSchema only looks the schema up, while
 * GetOrCreateSchema builds and registers it on first use. Both log exceptions and return null
 * instead of throwing.
 */
using System;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using TelveTor.DebugUtilities;

namespace ZenneNia.Extentions.MEP.Common.Peristance
{
    public static class InsertedElementDataPersistance
    {
        /// <summary>
        /// Lookup matches the GUID, not the name, so it must stay fixed or data already stored on
        /// elements can no longer be found.
        /// </summary>
        private static Guid _schemaGuid = new Guid("D43525CF-670E-4F88-87F5-EC4AC506DAA6");

        private static string _schemaName = "tools4Revit_InsertedElementInfo";

   
        private static string _documentation = "Schema for SmartHangers/InsertElements Information.";
  
        private static string _fieldName = "InsertedElementData";
        public static string FieldName
        {
            get
            {
                return _fieldName;
            }

        }

        private static Schema CreateSchema()
        {

            SchemaBuilder schemaBuilder = new SchemaBuilder(_schemaGuid);

            // Public read and write levels let any add-in open and modify these entities.
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);

            schemaBuilder.SetVendorId("NORSATIA");

            schemaBuilder.SetSchemaName(_schemaName);
            if (_documentation != null) { schemaBuilder.SetDocumentation(_documentation); }

            // Each value is a whole XML document stored under a key; InsertedElementInfo uses
            // FieldName both as the field name and as the map key.
            FieldBuilder fieldBuilder = schemaBuilder.AddMapField(_fieldName, typeof(string), typeof(string));

            fieldBuilder.SetDocumentation(_documentation);

            Schema extensibleStorageSchema = schemaBuilder.Finish();

            return extensibleStorageSchema;

        }

        public static Schema GetSchema()
        {

            try
            {

                Schema schema = Schema.Lookup(_schemaGuid);
                return schema;
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine("  GetSchema()  ", ex);
            }

            return null;


        }

        public static Schema GetOrCreateSchema()
        {
            try
            {

                Schema schema = Schema.Lookup(_schemaGuid);
                if (schema == null)
                {
                    schema = CreateSchema();
                }
                return schema;
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine("  GetOrCreateSchema()  ", ex);
            }

            return null;
        }
    }
}
