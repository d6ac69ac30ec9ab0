using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;

namespace TelveTor.Geometry
{
    public static partial class SpecialGrid
    {
        /// <summary>
        /// A floor of the first floor type over the outer boundary of the room or space, raised
        /// elevation above its level; null when the space has no boundary or level.
        /// </summary>
        public static Floor CreateFloors(SpatialElement spatialElement, double elevation)
        {
            Document document = spatialElement.Document;
            IList<IList<BoundarySegment>> loops = spatialElement.GetBoundarySegments(new SpatialElementBoundaryOptions());
            if (loops == null || loops.Count == 0 || spatialElement.Level == null)
                return null;
            var profile = new CurveArray();
            foreach (BoundarySegment segment in loops[0])
                profile.Append(segment.Curve);
            FloorType floorType = new FilteredElementCollector(document).OfClass(typeof(FloorType)).Cast<FloorType>().FirstOrDefault();
            if (floorType == null)
                return null;
            Floor floor = document.Create.NewFloor(profile, floorType, spatialElement.Level, false);
            if (floor != null && elevation != 0)
                ElementTransformUtils.MoveElement(document, floor.Id, new XYZ(0, 0, elevation));
            return floor;
        }
    }
}
