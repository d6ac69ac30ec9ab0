/*
 * Calculate collects the wall-hosted family instances once, then GetArea tries its rules in order
 * for each element and returns the first that applies. Results of zero or less are dropped. Wall
 * openings are subtracted with the same RoomWalls.GetWidthAndHeight helper that sizes a standalone
 * door or window.
 */
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using TelveTor.ElementUtils;
using TelveTor.ElementUtils.StorageClasses;
using ZenneNia.Extentions.Common.Controls.RoomData.HellperClasses;

namespace ZenneNia.Extentions.BID.ModifyElementsMenuItems
{
    /// <summary>
    /// The area of each element (square feet): a wall's side (length by height) less the openings
    /// of the doors and windows in it, a door's or window's opening, a room's or space's area, else
    /// the element's computed area, else its extent in plan.
    /// </summary>
    public class CalculateAreas
    {
        private readonly Document _document;

        public CalculateAreas(UIApplication uiApp)
        {
            _document = uiApp.ActiveUIDocument.Document;
        }

        /// <summary>The elements with their areas; elements without an area are left out.</summary>
        public List<ElementAndObject> Calculate(List<Element> elements)
        {
            // Collected once per call rather than per wall, because every wall is matched against
            // this list by host id.
            List<FamilyInstance> inserts = new FilteredElementCollector(_document).OfClass(typeof(FamilyInstance)).Cast<FamilyInstance>()
                .Where(i => i.Host is Wall).ToList();
            List<ElementAndObject> result = new List<ElementAndObject>();
            foreach (Element element in elements)
            {
                double area = GetArea(element, inserts);
                // A wall whose openings exceed its side area comes out negative and is dropped
                // with the zero results.
                if (area > 0)
                    result.Add(new ElementAndObject(element, area));
            }
            return result;
        }

        private static double GetArea(Element element, List<FamilyInstance> inserts)
        {
            double width = 0, height = 0;
            Wall wall = element as Wall;
            if (wall != null)
            {
                LocationCurve location = wall.Location as LocationCurve;
                double wallHeight = ParameterUtils.GetParameterValueAsDoubleNotNullable(wall, BuiltInParameter.WALL_USER_HEIGHT_PARAM);
                // A wall without a location curve or a positive height returns 0 at once, without
                // trying the later rules.
                if (location == null || wallHeight <= 0)
                    return 0;
                // For example, a 20 ft wall 10 ft high with one 3 by 7 ft door gives 200 - 21 =
                // 179.
                double area = location.Curve.Length * wallHeight;
                foreach (FamilyInstance insert in inserts.Where(i => i.Host.Id == wall.Id))
                {
                    RoomWalls.GetWidthAndHeight(insert, ref width, ref height);
                    area -= width * height;
                }
                return area;
            }
            FamilyInstance instance = element as FamilyInstance;
            if (instance != null)
            {
                RoomWalls.GetWidthAndHeight(instance, ref width, ref height);
                // A zero-sized instance falls through to the spatial, computed-area and
                // bounding-box rules.
                if (width * height > 0)
                    return width * height;
            }
            SpatialElement spatial = element as SpatialElement;
            if (spatial != null)
                return spatial.Area;
            double computed = ParameterUtils.GetParameterValueAsDoubleNotNullable(element, BuiltInParameter.HOST_AREA_COMPUTED);
            if (computed > 0)
                return computed;
            BoundingBoxXYZ box = element.get_BoundingBox(null);
            // Plan extent only: X by Y of the model bounding box, ignoring height, and no box
            // gives 0.
            return box == null ? 0 : (box.Max.X - box.Min.X) * (box.Max.Y - box.Min.Y);
        }
    }
}
