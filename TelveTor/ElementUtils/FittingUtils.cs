using Autodesk.Revit.DB;

namespace TelveTor.ElementUtils
{
    public static class FittingUtils
    {
        /// <summary>Joins the two connectors with a union fitting.</summary>
        public static FamilyInstance NewUnionFitting(Document document, Connector connector1, Connector connector2, XYZ direction)
        {
            return document.Create.NewUnionFitting(connector1, connector2);
        }
    }
}
