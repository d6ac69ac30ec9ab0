using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;

namespace TelveTor.ElementUtils.ExtensibleStorageUtils
{
    /// <summary>Schemas of one text field, used to keep serialized data on elements.</summary>
    public static class SchemaUtils
    {
        public static Schema GetSchema(Guid guid)
        {
            return Schema.Lookup(guid);
        }

        /// <summary>The schema with the guid; when it is not known yet, it is made with one public string field.</summary>
        public static Schema GetOrCreateSchema(string schemaName, Guid guid, string fieldName, string documentation)
        {
            Schema schema = Schema.Lookup(guid);
            if (schema != null) return schema;
            SchemaBuilder builder = new SchemaBuilder(guid);
            builder.SetReadAccessLevel(AccessLevel.Public);
            builder.SetWriteAccessLevel(AccessLevel.Public);
            builder.SetSchemaName(schemaName);
            if (!string.IsNullOrEmpty(documentation)) builder.SetDocumentation(documentation);
            FieldBuilder field = builder.AddSimpleField(fieldName, typeof(string));
            if (!string.IsNullOrEmpty(documentation)) field.SetDocumentation(documentation);
            return builder.Finish();
        }

        /// <summary>The text in the field of the element's entity of the schema; null when there is none.</summary>
        public static string GetEntityValueString(Schema schema, Element element, string fieldName)
        {
            if (schema == null || element == null || schema.GetField(fieldName) == null) return null;
            Entity entity = element.GetEntity(schema);
            if (entity == null || !entity.IsValid()) return null;
            return entity.Get<string>(fieldName);
        }

        /// <summary>Stores the text in the field of the element's entity of the schema (replacing the entity).</summary>
        public static void SetSchemaEntity(Schema schema, Element element, string fieldName, string value)
        {
            Entity entity = new Entity(schema);
            entity.Set<string>(fieldName, value ?? "");
            element.SetEntity(entity);
        }

        /// <summary>Removes the schema with the guid (text form) and its data from every open document.</summary>
        public static void EraseSchemaAndAllEntities(string guid)
        {
            Schema schema = Schema.Lookup(new Guid(guid));
            if (schema != null) Schema.EraseSchemaAndAllEntities(schema, false);
        }

        /// <summary>The element's entities of all known schemas.</summary>
        public static List<Entity> GetAllEntities(this Element element)
        {
            List<Entity> result = new List<Entity>();
            foreach (Schema schema in Schema.ListSchemas())
            {
                Entity entity = element.GetEntity(schema);
                if (entity != null && entity.IsValid()) result.Add(entity);
            }
            return result;
        }
    }

    public static class EntityUtils
    {
        /// <summary>Stores on every instance those entities whose schema guid is among schemaGuids.</summary>
        public static void SetEntities(List<FamilyInstance> instances, List<Entity> entities, List<string> schemaGuids)
        {
            List<Entity> chosen = entities.Where(e => schemaGuids.Any(g => new Guid(g) == e.Schema.GUID)).ToList();
            foreach (FamilyInstance instance in instances)
                foreach (Entity entity in chosen)
                    instance.SetEntity(entity);
        }
    }
}
