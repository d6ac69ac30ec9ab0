using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

namespace ZenneNia.UnitUtilities
{
    public static class VGSelectionUtilities
    {
        // How far outside a wall's faces a picked point still counts (feet).
        private const double tolerance = 0.1;

        public static Wall PickWallByPoint(UIDocument uiDocument, double elevation, string prompt = "")
        {
            return PickWallByPoint(uiDocument, elevation, out XYZ point, prompt);
        }

        /// <summary>
        /// Asks the user for a point and returns the wall there: the nearest wall whose location line passes
        /// within its half width (in plan) of the point and whose height takes in the elevation. The point,
        /// at that elevation, is given back. Null when the pick is cancelled or no wall is there.
        /// </summary>
        public static Wall PickWallByPoint(UIDocument uiDocument, double elevation, out XYZ point, string prompt = "")
        {
            point = null;
            XYZ picked;
            try
            {
                picked = uiDocument.Selection.PickPoint(prompt);
            }
            catch (Autodesk.Revit.Exceptions.OperationCanceledException)
            {
                return null;
            }
            point = new XYZ(picked.X, picked.Y, elevation);

            Wall nearest = null;
            double nearestDistance = double.MaxValue;
            foreach (Element element in new FilteredElementCollector(uiDocument.Document).OfClass(typeof(Wall)))
            {
                Wall wall = (Wall)element;
                Curve curve = (wall.Location as LocationCurve)?.Curve;
                BoundingBoxXYZ box = wall.get_BoundingBox(null);
                if (curve == null || (box != null && (elevation < box.Min.Z || elevation > box.Max.Z)))
                    continue;
                double distance = curve.Distance(new XYZ(point.X, point.Y, curve.GetEndPoint(0).Z));
                if (distance <= wall.Width / 2 + tolerance && distance < nearestDistance)
                {
                    nearest = wall;
                    nearestDistance = distance;
                }
            }
            return nearest;
        }
    }
}
