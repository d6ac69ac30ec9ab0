using System.Collections.Generic;
using Autodesk.Revit.DB;

namespace TelveTor.Geometry
{
    public static class CurveArrayUtils
    {
        /// <summary>
        /// The curve nearest to point; nearestPoint gets the point of that curve nearest to it.
        /// Null, and nearestPoint unchanged, when there is no curve.
        /// </summary>
        public static Curve GetNearestCurve(List<Curve> curves, XYZ point, ref XYZ nearestPoint)
        {
            Curve nearest = null;
            double distance = double.MaxValue;
            if (curves == null)
                return null;
            foreach (Curve curve in curves)
            {
                XYZ projected = ProjectionUtils.GetPointProjected(curve, point);
                if (projected != null && projected.DistanceTo(point) < distance)
                {
                    distance = projected.DistanceTo(point);
                    nearest = curve;
                    nearestPoint = projected;
                }
            }
            return nearest;
        }
    }
}
