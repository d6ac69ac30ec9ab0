/*
 * Builds a Revit plane through the origin with the given normal, using
 * Plane.CreateByNormalAndOrigin.
 */
using Autodesk.Revit.DB;

namespace TelveTor.ElementUtils
{
    public static class PlaneUtils
    {
        public static Plane NewPlane(Autodesk.Revit.Creation.Application application, XYZ normal, XYZ origin)
        {
            return Plane.CreateByNormalAndOrigin(normal, origin);
        }
    }
}
