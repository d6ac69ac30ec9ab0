/*
 * Turns a wall's side-face references into its planar faces for SidePlane.
 */
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;

namespace ZenneNia.Extentions.BID.WallJoins
{
    public static partial class WallUtilities
    {
        /// <summary>The planar faces of the wall's exterior or interior side.</summary>
        public static List<PlanarFace> GetWallSidePlanarFaces(HostObject wall, ShellLayerType side)
        {
            // Non-planar faces are dropped, so the list can be empty and SidePlane then throws.
            return HostObjectUtils.GetSideFaces(wall, side)
                .Select(reference => wall.GetGeometryObjectFromReference(reference) as PlanarFace)
                .Where(face => face != null)
                .ToList();
        }
    }
}
