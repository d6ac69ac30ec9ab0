using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

namespace TelveTor.Geometry
{
    /// <summary>
    /// Where lines cross planes, other lines and the faces of elements. Point and face lists
    /// come back paired by index.
    /// </summary>
    public static class IntersectionUtils
    {
        /// <summary>
        /// Where the endless line through point0 and point1 crosses the plane given by its normal
        /// and a point on it; null when the line runs parallel to the plane.
        /// </summary>
        public static XYZ LinePlaneIntersection(XYZ planeNormal, XYZ planeOrigin, XYZ point0, XYZ point1)
        {
            XYZ direction = point1 - point0;
            double denominator = planeNormal.DotProduct(direction);
            if (System.Math.Abs(denominator) < GeometryTolerance.Value * planeNormal.GetLength() * direction.GetLength())
                return null;
            double t = planeNormal.DotProduct(planeOrigin - point0) / denominator;
            return point0 + direction * t;
        }

        /// <summary>
        /// Where the line, taken as endless, crosses the plane; null when parallel.
        /// </summary>
        public static XYZ LinePlaneIntersection(Plane plane, Line line)
        {
            XYZ origin = line.IsBound ? line.GetEndPoint(0) : line.Origin;
            return LinePlaneIntersection(plane.Normal, plane.Origin, origin, origin + line.Direction);
        }

        /// <summary>
        /// The point where two lines meet, within the end points of any bound one; null for
        /// parallel lines, lines that pass each other, or a meeting point outside a segment.
        /// </summary>
        public static XYZ GetLinesIntersectionPoint(Line line0, Line line1)
        {
            XYZ p0 = line0.IsBound ? line0.GetEndPoint(0) : line0.Origin;
            XYZ p1 = line1.IsBound ? line1.GetEndPoint(0) : line1.Origin;
            XYZ d0 = line0.Direction.Normalize();
            XYZ d1 = line1.Direction.Normalize();
            XYZ w = p0 - p1;
            double b = d0.DotProduct(d1);
            double denominator = 1 - b * b;
            if (denominator < GeometryTolerance.Value)
                return null;
            double d = d0.DotProduct(w);
            double e = d1.DotProduct(w);
            double s = (b * e - d) / denominator;
            double t = (e - b * d) / denominator;
            XYZ q0 = p0 + d0 * s;
            XYZ q1 = p1 + d1 * t;
            if (q0.DistanceTo(q1) > GeometryTolerance.Value)
                return null;
            if (!IsWithinBounds(line0, s) || !IsWithinBounds(line1, t))
                return null;
            return q0;
        }

        /// <summary>
        /// The first point where the curve meets the line, or null.
        /// </summary>
        public static XYZ GetCurvesIntersectionPoint(Curve curve, Line line)
        {
            if (curve is Line)
                return GetLinesIntersectionPoint((Line)curve, line);
            IntersectionResultArray results;
            if (curve.Intersect(line, out results) != SetComparisonResult.Overlap || results == null)
                return null;
            foreach (IntersectionResult result in results)
            {
                if (result.XYZPoint != null)
                    return result.XYZPoint;
            }
            return null;
        }

        /// <summary>
        /// The points where the line crosses the face.
        /// </summary>
        public static List<XYZ> GetIntersections(Line line, Face face)
        {
            var points = new List<XYZ>();
            IntersectFace(face, line, points, new List<Face>());
            return points;
        }

        /// <summary>
        /// The points where the line crosses the element's faces; faces gets the face of each.
        /// </summary>
        public static List<XYZ> GetIntersections(Line line, Element element, ref List<Face> faces)
        {
            return FindIntersections(line, element, null, out faces);
        }

        public static List<XYZ> FindIntersectionsMethod(Curve curve, Element element)
        {
            List<Face> faces;
            return FindIntersections(curve, element, null, out faces);
        }

        /// <summary>
        /// The points where the curve crosses the element's solids, including those of family
        /// instances; faces gets the face of each point. Read at fine detail.
        /// </summary>
        public static List<XYZ> FindIntersectionsMethod(Curve curve, Element element, ref List<Face> faces, UIApplication uiApplication)
        {
            Autodesk.Revit.Creation.Application creation = uiApplication == null ? null : uiApplication.Application.Create;
            return FindIntersections(curve, element, creation, out faces);
        }

        /// <summary>
        /// The points where the bound line crosses the element, only those between its end points.
        /// </summary>
        public static List<XYZ> FindIntersectionsLineBoundsCurves(Line line, Element element)
        {
            List<Face> faces;
            return FindIntersections(line, element, null, out faces)
                .Where(p => PointUtils.IsPointInBoundLimits(null, p, line)).ToList();
        }

        /// <summary>
        /// Like FindIntersectionsMethod, but a family instance's faces are read in the family's
        /// own coordinates: transform gets the instance's transform, which takes those faces into
        /// the model. Points are in model coordinates.
        /// </summary>
        public static List<XYZ> FindIntersectionsMethodEPP(Line line, Element element, ref List<Face> faces, Application application, ref Transform transform)
        {
            var points = new List<XYZ>();
            faces = new List<Face>();
            GeometryElement geometry = GeometryObjectUtils.GetGeometryElement(element, application == null ? null : application.Create,
                null, true, false, ViewDetailLevel.Fine);
            if (geometry == null)
                return points;
            foreach (GeometryObject geometryObject in geometry)
            {
                if (geometryObject is Solid)
                {
                    IntersectSolid((Solid)geometryObject, line, points, faces);
                }
                else if (geometryObject is GeometryInstance)
                {
                    GeometryInstance instance = (GeometryInstance)geometryObject;
                    Transform instanceTransform = instance.Transform;
                    Line localLine = line.CreateTransformed(instanceTransform.Inverse) as Line;
                    var localPoints = new List<XYZ>();
                    IntersectGeometry(instance.GetSymbolGeometry(), localLine, localPoints, faces);
                    if (localPoints.Count > 0)
                        transform = instanceTransform;
                    points.AddRange(localPoints.Select(p => instanceTransform.OfPoint(p)));
                }
            }
            return points;
        }

        public static List<XYZ> FindIntersectionsMethodEPP(Line line, Element element, ref List<Face> faces, ref Transform transform, Application application)
        {
            return FindIntersectionsMethodEPP(line, element, ref faces, application, ref transform);
        }

        /// <summary>
        /// The points where a line given in a family instance's own coordinates crosses the
        /// family's solids, in those coordinates; faces gets the face of each.
        /// </summary>
        public static List<XYZ> GetIntersectionsGeometryInstanceLocal(Line localLine, Element element, ref List<Face> faces)
        {
            var points = new List<XYZ>();
            faces = new List<Face>();
            GeometryElement geometry = GeometryObjectUtils.GetGeometryElement(element, null, null, true, false, ViewDetailLevel.Fine);
            if (geometry == null)
                return points;
            foreach (GeometryInstance instance in geometry.OfType<GeometryInstance>())
                IntersectGeometry(instance.GetSymbolGeometry(), localLine, points, faces);
            return points;
        }

        private static List<XYZ> FindIntersections(Curve curve, Element element, Autodesk.Revit.Creation.Application creation, out List<Face> faces)
        {
            var points = new List<XYZ>();
            faces = new List<Face>();
            GeometryElement geometry = GeometryObjectUtils.GetGeometryElement(element, creation, null, true, false, ViewDetailLevel.Fine);
            if (geometry != null)
            {
                foreach (GeometryObject geometryObject in geometry)
                {
                    if (geometryObject is Solid)
                        IntersectSolid((Solid)geometryObject, curve, points, faces);
                    else if (geometryObject is GeometryInstance)
                        IntersectGeometry(GeometryObjectUtils.GetInstanceGeometryElementFromGeometryInstance(geometryObject), curve, points, faces);
                }
            }
            return points;
        }

        private static void IntersectGeometry(GeometryElement geometry, Curve curve, List<XYZ> points, List<Face> faces)
        {
            if (geometry == null || curve == null)
                return;
            foreach (Solid solid in geometry.OfType<Solid>())
                IntersectSolid(solid, curve, points, faces);
        }

        private static void IntersectSolid(Solid solid, Curve curve, List<XYZ> points, List<Face> faces)
        {
            if (solid.Faces == null)
                return;
            foreach (Face face in solid.Faces)
                IntersectFace(face, curve, points, faces);
        }

        private static void IntersectFace(Face face, Curve curve, List<XYZ> points, List<Face> faces)
        {
            IntersectionResultArray results;
            if (face.Intersect(curve, out results) != SetComparisonResult.Overlap || results == null)
                return;
            foreach (IntersectionResult result in results)
            {
                if (result.XYZPoint != null)
                {
                    points.Add(result.XYZPoint);
                    faces.Add(face);
                }
            }
        }

        private static bool IsWithinBounds(Line line, double along)
        {
            if (!line.IsBound)
                return true;
            double length = line.GetEndPoint(0).DistanceTo(line.GetEndPoint(1));
            return along > -GeometryTolerance.Value && along < length + GeometryTolerance.Value;
        }
    }
}
