using Autodesk.Revit.DB;

namespace TelveTor.Geometry
{
    public static class ProjectionUtils
    {
        /// <summary>
        /// The point of the curve nearest to point: on a bound line the perpendicular foot, held
        /// to the end points; on an endless line the foot itself. Null when there is none.
        /// </summary>
        public static XYZ GetPointProjected(Curve curve, XYZ point)
        {
            if (curve == null || point == null)
                return null;
            Line line = curve as Line;
            if (line != null)
            {
                XYZ origin = line.IsBound ? line.GetEndPoint(0) : line.Origin;
                double along = (point - origin).DotProduct(line.Direction);
                if (line.IsBound)
                {
                    double length = origin.DistanceTo(line.GetEndPoint(1));
                    if (along < 0)
                        along = 0;
                    if (along > length)
                        along = length;
                }
                return origin + line.Direction * along;
            }
            IntersectionResult result = curve.Project(point);
            return result == null ? null : result.XYZPoint;
        }

        /// <summary>
        /// The point of the face nearest to point, or null when it projects outside the face.
        /// </summary>
        public static XYZ GetPointProjected(Face face, XYZ point)
        {
            if (face == null || point == null)
                return null;
            IntersectionResult result = face.Project(point);
            return result == null ? null : result.XYZPoint;
        }

        /// <summary>
        /// The perpendicular foot of point on the line, or null when it falls outside a bound
        /// line's end points.
        /// </summary>
        public static XYZ GetPointProjectedPerpendicular(Line line, XYZ point)
        {
            if (line == null || point == null)
                return null;
            XYZ origin = line.IsBound ? line.GetEndPoint(0) : line.Origin;
            double along = (point - origin).DotProduct(line.Direction);
            if (line.IsBound)
            {
                double length = origin.DistanceTo(line.GetEndPoint(1));
                if (along < -GeometryTolerance.Value || along > length + GeometryTolerance.Value)
                    return null;
            }
            return origin + line.Direction * along;
        }

        /// <summary>
        /// The perpendicular foot of point on the plane.
        /// </summary>
        public static XYZ PointProjectionOnPlane(Plane plane, XYZ point)
        {
            XYZ normal = plane.Normal.Normalize();
            return point - normal * normal.DotProduct(point - plane.Origin);
        }
    }
}
