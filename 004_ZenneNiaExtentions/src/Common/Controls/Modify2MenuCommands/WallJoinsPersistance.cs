/*
 * Keeps a wall's WallEnds as an XML string in the single field of an extensible-storage entity on
 * the wall. One lazily built serializer skips the Lc and Id members. On reading, those members are
 * restored from the wall itself. Writing creates the schema on first use; reading only looks it up
 * and returns null when it is absent. SetWallJoinInformation changes the document, so it must run
 * inside the caller's transaction.
 */
using System;
using System.IO;
using System.Xml.Serialization;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using ZenneNia.Extentions.BID.WallJoins;

namespace ZenneNia.Extentions.Common.Controls.Modify2MenuCommands
{
    /// <summary>
    /// Keeps a wall's disjoined ends (WallEnds) on the wall, as XML in an extensible-storage entity.
    /// The wall's id and location curve are the wall's own, so they are not stored.
    /// </summary>
    public static class WallJoinsPersistance
    {
        private static readonly Guid SchemaGuid = new Guid("5f0c93a1-2b7e-4d1a-9c64-7a3e2d8b1f05");
        private const string FieldName = "WallEnds";

        /// <summary>
        /// Cached because an XmlSerializer built with attribute overrides generates a new
        /// serialization assembly on each construction.
        /// </summary>
        private static XmlSerializer _serializer;

        private static XmlSerializer Serializer
        {
            get
            {
                if (_serializer == null)
                {
                    XmlAttributeOverrides overrides = new XmlAttributeOverrides();
                    // The Lc and Id members are left out of the XML; GetWallJoinInformation sets
                    // them again from the wall after deserializing.
                    overrides.Add(typeof(WallEnds), "Lc", new XmlAttributes { XmlIgnore = true });
                    overrides.Add(typeof(WallEnds), "Id", new XmlAttributes { XmlIgnore = true });
                    _serializer = new XmlSerializer(typeof(WallEnds), overrides);
                }
                return _serializer;
            }
        }

        /// <summary>
        /// The schema is built only when lookup finds none, so its GUID is registered once.
        /// </summary>
        private static Schema GetOrCreateSchema()
        {
            Schema schema = Schema.Lookup(SchemaGuid);
            if (schema != null)
                return schema;
            SchemaBuilder builder = new SchemaBuilder(SchemaGuid);
            // Public read and write access lets any code read and change the entity without a
            // vendor check.
            builder.SetReadAccessLevel(AccessLevel.Public);
            builder.SetWriteAccessLevel(AccessLevel.Public);
            builder.SetVendorId("ZNIA");
            builder.SetSchemaName("ZenneNia_WallEnds");
            builder.AddSimpleField(FieldName, typeof(string));
            return builder.Finish();
        }

        /// <summary>The wall's stored ends; null when it has none.</summary>
        public static WallEnds GetWallJoinInformation(Wall wall)
        {
            // Reading never creates the schema; when the schema has not been created yet, no wall
            // can have data.
            Schema schema = Schema.Lookup(SchemaGuid);
            if (wall == null || schema == null)
                return null;
            Entity entity = wall.GetEntity(schema);
            string xml = entity.IsValid() ? entity.Get<string>(FieldName) : null;
            // A cleared entry holds "", which reads back here as null, the same as no entry.
            if (string.IsNullOrEmpty(xml))
                return null;
            WallEnds wallEnds;
            using (StringReader reader = new StringReader(xml))
                wallEnds = (WallEnds)Serializer.Deserialize(reader);
            wallEnds.Id = wall.Id;
            wallEnds.SetLocationCurve(TelveTor.Geometry.LocationUtils.GetLocationCurveCurve(wall));
            return wallEnds;
        }

        /// <summary>Stores the ends on the wall (null clears them); the caller holds the transaction.</summary>
        public static void SetWallJoinInformation(Wall wall, WallEnds wallEnds)
        {
            // SetEntity replaces any earlier entity of this schema on the wall.
            Entity entity = new Entity(GetOrCreateSchema());
            // A null wallEnds stores "", so clearing keeps the entity with an empty field.
            string xml = "";
            if (wallEnds != null)
            {
                using (StringWriter writer = new StringWriter())
                {
                    Serializer.Serialize(writer, wallEnds);
                    xml = writer.ToString();
                }
            }
            entity.Set(FieldName, xml);
            wall.SetEntity(entity);
        }
    }
}
