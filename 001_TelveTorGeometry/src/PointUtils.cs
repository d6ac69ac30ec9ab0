using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.DB;

namespace TelveTor.Geometry
{
    public static class PointUtils
    {
        public static XYZ GetMiddlePoint(XYZ point0, XYZ point1)
        {
            return (point0 + point1) / 2;
        }

        /// <summary>The point with its Z replaced, e.g. a vector flattened onto the plan.</summary>
        public static XYZ GetXYZWithZ(this XYZ point, double z)
        {
            return new XYZ(point.X, point.Y, z);
        }

        public static bool IsTwoPointsEqual(XYZ point0, XYZ point1)
        {
            return point0.DistanceTo(point1) < GeometryTolerance.Value;
        }

        /// <summary>
        /// True when the point's perpendicular foot on the line falls between the line's end
        /// points (an endless line has no limits).
        /// </summary>
        public static bool IsPointInBoundLimits(Application application, XYZ point, Line line)
        {
            if (!line.IsBound)
                return true;
            XYZ start = line.GetEndPoint(0);
            XYZ end = line.GetEndPoint(1);
            double length = start.DistanceTo(end);
            double along = (point - start).DotProduct((end - start).Normalize());
            return along > -GeometryTolerance.Value && along < length + GeometryTolerance.Value;
        }
    }
}
