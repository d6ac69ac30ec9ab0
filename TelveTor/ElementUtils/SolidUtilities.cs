/*
 * Gathers an element's solids into a new list by passing it to SolidExtensionUtils.GetSolids with
 * its last flag set to true.
 */
using System.Collections.Generic;
using Autodesk.Revit.DB;
using TelveTor.ElementUtils.GeometryUtils;

namespace TelveTor.ElementUtils
{
    public static class SolidUtilities
    {
        public static List<Solid> GetSolids(Element element)
        {
            List<Solid> solids = new List<Solid>();
            SolidExtensionUtils.GetSolids(element, ref solids, true);
            return solids;
        }
    }
}
