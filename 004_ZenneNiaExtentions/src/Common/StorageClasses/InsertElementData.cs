using Autodesk.Revit.DB;

namespace ZenneNia.Extentions.Common.StorageClasses
{
    /// <summary>
    /// What IfcGeometry reads from an imported (IFC) family instance to rebuild it as a duct or pipe:
    /// its category, section shape, axis end points and section sizes (feet). A rectangular section
    /// keeps its width in Dimention0 and its height in Dimention1, a round one its diameter in
    /// Dimention0. Kept with the opening data (XML).
    /// </summary>
    public class InsertElementData
    {
        public BuiltInCategory Category;
        public Shape Shape;
        public PointsPair LocationPoints;
        public double Dimention0;
        public double Dimention1;
    }
}
