using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using TelveTor.ElementUtils.GeometryUtils;

namespace TelveTor.ElementUtils
{
    public static class FaceUtils
    {
        /// <summary>All faces of the element's solids, in model coordinates.</summary>
        public static List<Face> GetFacesAll(Element element)
        {
            List<Solid> solids = new List<Solid>();
            SolidExtensionUtils.GetSolids(element, ref solids, true);
            return solids.SelectMany(GetFacesAll).ToList();
        }

        public static List<Face> GetFacesAll(Solid solid)
        {
            List<Face> faces = new List<Face>();
            if (solid != null)
                foreach (Face face in solid.Faces) faces.Add(face);
            return faces;
        }

        /// <summary>
        /// Of the host's faces that are square to direction, the one nearest to point (ties: nearest to
        /// referencePoint); null when there is none.
        /// </summary>
        public static Face GetFaceNearest2Point(Element host, XYZ point, XYZ referencePoint, XYZ direction)
        {
            Face best = null;
            double bestDistance = double.MaxValue, bestReference = double.MaxValue;
            foreach (Face face in GetFacesAll(host))
            {
                PlanarFace planar = face as PlanarFace;
                if (planar != null && Math.Abs(Math.Abs(planar.FaceNormal.Normalize().DotProduct(direction.Normalize())) - 1) > 1e-6) continue;
                IntersectionResult onFace = face.Project(point);
                if (onFace == null) continue;
                IntersectionResult onReference = referencePoint == null ? null : face.Project(referencePoint);
                double reference = onReference == null ? 0 : onReference.Distance;
                if (onFace.Distance < bestDistance - 1e-9 || (Math.Abs(onFace.Distance - bestDistance) <= 1e-9 && reference < bestReference))
                {
                    best = face;
                    bestDistance = onFace.Distance;
                    bestReference = reference;
                }
            }
            return best;
        }

        /// <summary>The point of the face at the middle of its parameter box.</summary>
        public static XYZ GetMiddlePointOfFace(Face face)
        {
            BoundingBoxUV box = face.GetBoundingBox();
            return face.Evaluate((box.Min + box.Max) / 2);
        }
    }
}
