using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using TelveTor.ElementUtils;
using ZenneNia.Extentions.InsertElements.Grouping;
using ZenneNia.Extentions.InsertElements.VirtualGrid.Binding;

namespace ZenneNia.Extentions.InsertElements.VirtualGrid.Schemas
{
    /// <summary>
    /// The grouping data of an element placed on a grid placeholder: its group (GroupName), its
    /// cell and binding (TypeName, a MepSchemaSubclass as XML) and the room or space it was placed
    /// in (SpaceInfo). The schema is the one RvtGroup reads.
    /// </summary>
    public static class GroupingSchema
    {
        private const string SchemaName = "VirtualGridGroupingSchema";

        /// <summary>The schema, made on first use.</summary>
        public static Schema GetSchema()
        {
            Schema schema = RvtGroup.GetSchema();
            if (schema != null)
                return schema;
            SchemaBuilder builder = new SchemaBuilder(new System.Guid("AC2D1A6E-012E-487D-A751-B81D63F92ADC"));
            builder.SetReadAccessLevel(AccessLevel.Public);
            builder.SetWriteAccessLevel(AccessLevel.Public);
            builder.SetSchemaName(SchemaName);
            builder.AddSimpleField("GroupName", typeof(string));
            builder.AddSimpleField("TypeName", typeof(string));
            builder.AddSimpleField("SpaceInfo", typeof(string));
            return builder.Finish();
        }

        /// <summary>
        /// Writes the element's grouping data; with a parameter name, the element's parameter of
        /// that name gets the cell's X index. The grid's settings go along when vgManager is given.
        /// Needs an open transaction.
        /// </summary>
        public static void SetSchemaFieldsXY(FamilyInstance fi, string xParameterName, int xIndex, int yIndex, GroupToGroupBinding binding,
            SpatialElement spatialElement, string groupName, IVirtualGridManager vgManager)
        {
            MepSchemaSubclass data = new MepSchemaSubclass(xIndex, yIndex, false, vgManager == null ? null : vgManager.GridInfo) { binding = binding };
            Entity entity = new Entity(GetSchema());
            entity.Set("GroupName", groupName ?? "");
            entity.Set("TypeName", ZenneNia.Extentions.Utilities.Serializer.SerializeXml(data));
            entity.Set("SpaceInfo", spatialElement == null ? "" : spatialElement.UniqueId);
            fi.SetEntity(entity);
            if (!string.IsNullOrEmpty(xParameterName))
                ParameterUtils.SetParameterValue(fi, xParameterName, xIndex);
        }
    }
}
