using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using TelveTor.Utilities;

namespace ZenneNia.Extentions.ExplodeWall
{
    /// <summary>
    /// Faces of a host wall, floor or beam as found in its geometry.
    /// </summary>
    public static class NewWallInformation
    {
        /// <summary>
        /// One face: the same object, or planar faces in one plane, facing one way and of one area.
        /// </summary>
        public static bool IsFacesEqual(Face face1, Face face2)
        {
            if (ReferenceEquals(face1, face2))
                return true;
            PlanarFace planar1 = face1 as PlanarFace;
            PlanarFace planar2 = face2 as PlanarFace;
            if (planar1 == null || planar2 == null)
                return false;
            return planar1.FaceNormal.IsAlmostEqualTo(planar2.FaceNormal)
                && DoubleUtilities.IsDoublesEqual((planar2.Origin - planar1.Origin).DotProduct(planar1.FaceNormal), 0)
                && DoubleUtilities.IsDoublesEqual(planar1.Area, planar2.Area);
        }

        /// <summary>
        /// The faces as the host's geometry gives them with references, so that an instance can be
        /// placed on them; a face the geometry does not hold stays as it was.
        /// </summary>
        public static List<Face> GetFacesWithReferences(Element host, List<Face> faces)
        {
            List<Face> hostFaces = new List<Face>();
            GeometryElement geometry = host.get_Geometry(new Options { ComputeReferences = true });
            if (geometry != null)
            {
                foreach (Solid solid in geometry.OfType<Solid>())
                {
                    foreach (Face face in solid.Faces)
                    {
                        hostFaces.Add(face);
                    }
                }
            }
            return faces.Select(face => face.Reference != null ? face : hostFaces.FirstOrDefault(f => f.Reference != null && IsFacesEqual(f, face)) ?? face).ToList();
        }
    }
}
