/*
 * Draws an area boundary line into an area plan, first making a sketch plane when the plan lacks
 * one.
 */
using Autodesk.Revit.DB;

namespace TelveTor.ElementUtils
{
    public static class DrawUtils
    {
        /// <summary>Draws the curve as an area boundary line in the area plan.</summary>
        public static ModelCurve DrawAreaBoundaryCurve(Document document, Curve curve, ViewPlan areaPlan)
        {
            SketchPlane sketchPlane = areaPlan.SketchPlane;
            if (sketchPlane == null)
            {
                // Without a level, the horizontal plane takes the curve's start height instead of
                // the level elevation.
                double z = areaPlan.GenLevel != null ? areaPlan.GenLevel.Elevation : curve.GetEndPoint(0).Z;
                sketchPlane = SketchPlane.Create(document, Plane.CreateByNormalAndOrigin(XYZ.BasisZ, new XYZ(0, 0, z)));
            }
            return document.Create.NewAreaBoundaryLine(sketchPlane, curve, areaPlan);
        }
    }
}
