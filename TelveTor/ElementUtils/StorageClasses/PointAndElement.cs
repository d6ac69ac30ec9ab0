using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;

namespace TelveTor.ElementUtils.StorageClasses
{
    /// <summary>A point found on an element, with what it was found on (a face, plane or vector).</summary>
    public class PointAndElement
    {
        public XYZ Point { get; private set; }
        public Element Element { get; private set; }
        public object AdditionalData { get; private set; }

        public PointAndElement(XYZ point, Element element, object additionalData = null)
        {
            Point = point;
            Element = element;
            AdditionalData = additionalData;
        }

        /// <summary>The normal of the face or plane in AdditionalData, a vector given there itself; null otherwise.</summary>
        public XYZ AdditionalDataNormal
        {
            get
            {
                PlanarFace face = AdditionalData as PlanarFace;
                if (face != null) return face.FaceNormal;
                Plane plane = AdditionalData as Plane;
                if (plane != null) return plane.Normal;
                return AdditionalData as XYZ;
            }
        }

        /// <summary>
        /// The points where the line meets the element's faces (planar faces only when planarOnly is true),
        /// each with its face; result is created when null.
        /// </summary>
        public static void FindIntersectionsMethod(Line line, Element element, ref List<PointAndElement> result, bool planarOnly)
        {
            if (result == null) result = new List<PointAndElement>();
            if (line == null || element == null) return;
            foreach (Face face in FaceUtils.GetFacesAll(element))
            {
                if (planarOnly && !(face is PlanarFace)) continue;
                IntersectionResultArray hits;
                if (face.Intersect(line, out hits) != SetComparisonResult.Overlap || hits == null) continue;
                foreach (IntersectionResult hit in hits)
                    result.Add(new PointAndElement(hit.XYZPoint, element, face));
            }
        }

        /// <summary>The entry nearest to the point, or null for an empty list.</summary>
        public static PointAndElement GetNearestPoint(XYZ point, List<PointAndElement> points)
        {
            if (points == null) return null;
            return points.OrderBy(p => p.Point.DistanceTo(point)).FirstOrDefault();
        }
    }
}
