using Autodesk.Revit.DB;

namespace TelveTor.Geometry
{
    public static class CurvePointUtils
    {
        /// <summary>True when the point lies on the curve (within 1e-6 ft).</summary>
        public static bool IsOnCurve(this Curve curve, XYZ point)
        {
            return curve.Distance(point) < 1e-6;
        }
    }
}
