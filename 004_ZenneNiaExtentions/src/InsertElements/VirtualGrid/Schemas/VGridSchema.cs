using System;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using TelveTor.Utilities.SerializationUtils;
using ZenneNia.Extentions.InsertElements.Grouping;
using ZenneNia.Extentions.InsertElements.VirtualGrid.Binding;

namespace ZenneNia.Extentions.InsertElements.VirtualGrid.Schemas
{
    /// <summary>
    /// The virtual-grid data on each member of a grid: its group id (GroupID), its cell, the grid's
    /// settings and binding (ElementInfo, a MepSchemaSubclass as XML) and the room or space it was
    /// placed in (SpaceInfo, its unique id).
    /// </summary>
    public static class VGridSchema
    {
        public static readonly Guid SchemaGuid = new Guid("580F22B8-8B8D-4C39-B7D4-88547D14CA57");
        private const string SchemaName = "VirtualGridSubComponentSchema";

        /// <summary>The schema, made on first use.</summary>
        public static Schema GetSchema()
        {
            Schema schema = Schema.Lookup(SchemaGuid);
            if (schema != null)
                return schema;
            SchemaBuilder builder = new SchemaBuilder(SchemaGuid);
            builder.SetReadAccessLevel(AccessLevel.Public);
            builder.SetWriteAccessLevel(AccessLevel.Public);
            builder.SetSchemaName(SchemaName);
            builder.AddSimpleField("GroupID", typeof(string));
            builder.AddSimpleField("ElementInfo", typeof(string));
            builder.AddSimpleField("SpaceInfo", typeof(string));
            return builder.Finish();
        }

        /// <summary>Writes the member's grid data (gridInfo is the grid's settings as XML). Needs an open transaction.</summary>
        public static void SetSchemaFieldsSubComponents(FamilyInstance fi, string groupId, int xIndex, int yIndex, string gridInfo,
            SpatialElement spatialElement, GroupToGroupBinding binding, LockedGroupExtendInfo extendInfo)
        {
            Schema schema = GetSchema();
            VirtualGridInfo info = string.IsNullOrEmpty(gridInfo) ? null : Serializer.DeserializeXml(gridInfo, typeof(VirtualGridInfo)) as VirtualGridInfo;
            MepSchemaSubclass data = new MepSchemaSubclass(xIndex, yIndex, false, info, extendInfo) { binding = binding };
            Entity entity = new Entity(schema);
            entity.Set("GroupID", groupId ?? "");
            entity.Set("ElementInfo", ZenneNia.Extentions.Utilities.Serializer.SerializeXml(data));
            entity.Set("SpaceInfo", spatialElement == null ? "" : spatialElement.UniqueId);
            fi.SetEntity(entity);
        }
    }
}
