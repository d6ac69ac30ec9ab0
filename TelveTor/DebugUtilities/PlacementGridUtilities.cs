using System.Collections.Generic;
using Autodesk.Revit.DB;
using TelveTor.ElementUtils;

namespace TelveTor.DebugUtilities
{
    /// <summary>
    /// Stands in this assembly, not in TelveTor.DebugUtilities', because it moves the
    /// InsertedElement of TelveTor.ElementUtils.
    /// </summary>
    public static class PlacementGridUtilities
    {
        /// <summary>
        /// Moves each element in plan onto the grid point of its cell (1-based XIndex, YIndex);
        /// its height is kept unless withElevation. Elements without a location point or whose
        /// cell is empty stay.
        /// </summary>
        public static void MoveXYElementsToPoints(List<InsertedElement> elements, XYZ[,] coords, bool withElevation = false)
        {
            if (elements == null || coords == null)
                return;
            foreach (InsertedElement element in elements)
            {
                if (element == null || element.Fi == null)
                    continue;
                int x = element.XIndex - 1;
                int y = element.YIndex - 1;
                if (x < 0 || y < 0 || x >= coords.GetLength(0) || y >= coords.GetLength(1) || coords[x, y] == null)
                    continue;
                LocationPoint location = element.Fi.Location as LocationPoint;
                if (location == null)
                    continue;
                XYZ translation = new XYZ(coords[x, y].X - location.Point.X, coords[x, y].Y - location.Point.Y, withElevation ? coords[x, y].Z - location.Point.Z : 0);
                if (!translation.IsZeroLength())
                    ElementTransformUtils.MoveElement(element.Fi.Document, element.Fi.Id, translation);
            }
        }
    }
}
