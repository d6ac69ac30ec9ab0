using System;
using Autodesk.Revit.DB;

namespace TelveTor.Geometry
{
    public static class CurveUtils
    {
        public static XYZ GetEndPoint(Curve curve, int index)
        {
            return curve.GetEndPoint(index);
        }

        public static XYZ GetMiddlePointOfCurve(Curve curve)
        {
            return curve.Evaluate(0.5, true);
        }

        /// <summary>
        /// True when both curves are lines running the same or the opposite way (parallel), on
        /// the same axis or not.
        /// </summary>
        public static bool IsCollinearCurves(Line line, Curve curve)
        {
            Line other = curve as Line;
            if (line == null || other == null)
                return false;
            return VectorUtils.IsCollinearVectors(line.Direction, other.Direction, GeometryTolerance.Value);
        }

        public static bool IsHorizontal(Line line)
        {
            return line != null && Math.Abs(line.Direction.Z) < GeometryTolerance.Value;
        }
    }
}
