using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Architecture;
using Autodesk.Revit.DB.Mechanical;

namespace TelveTor.ElementUtils
{
    /// <summary>Rooms and spaces (spatial elements): finding them by point, their bounds and heights.</summary>
    public static class SpatialElementUtils
    {
        /// <summary>Height above a spatial element's level at which points are tested when the level alone counts.</summary>
        private const double TestHeight = 0.5;

        /// <summary>
        /// The space (roomFirst false) or room (true) at the point in the phase, else the other kind;
        /// null when there is none. A null phase means the document's last phase.
        /// </summary>
        public static SpatialElement GetSpatialElementAtPoint(Document document, Phase phase, XYZ point, bool roomFirst)
        {
            if (document == null || point == null) return null;
            SpatialElement space = phase == null ? document.GetSpaceAtPoint(point) : document.GetSpaceAtPoint(point, phase);
            SpatialElement room = phase == null ? document.GetRoomAtPoint(point) : document.GetRoomAtPoint(point, phase);
            return roomFirst ? room ?? space : space ?? room;
        }

        /// <summary>As above at the point, else at the point lowered and then raised by searchDistance.</summary>
        public static SpatialElement GetSpatialElementAtPoint(Document document, XYZ point, bool roomFirst, double searchDistance)
        {
            foreach (XYZ candidate in new[] { point, point - XYZ.BasisZ * searchDistance, point + XYZ.BasisZ * searchDistance })
            {
                SpatialElement found = GetSpatialElementAtPoint(document, null, candidate, roomFirst);
                if (found != null) return found;
            }
            return null;
        }

        /// <summary>True when the point lies in the room or space; atLevel tests it at the element's level instead of its own height.</summary>
        public static bool IsPointInSpatialElement(SpatialElement spatialElement, XYZ point, bool atLevel)
        {
            if (spatialElement == null || point == null) return false;
            if (atLevel)
            {
                LocationPoint location = spatialElement.Location as LocationPoint;
                double z = location != null ? location.Point.Z : (spatialElement.Level != null ? spatialElement.Level.Elevation : point.Z);
                point = new XYZ(point.X, point.Y, z + TestHeight);
            }
            Room room = spatialElement as Room;
            if (room != null) return room.IsPointInRoom(point);
            Space space = spatialElement as Space;
            return space != null && space.IsPointInSpace(point);
        }

        public static double GetUnboundedHeight(SpatialElement spatialElement)
        {
            Room room = spatialElement as Room;
            if (room != null) return room.UnboundedHeight;
            Space space = spatialElement as Space;
            if (space != null) return space.UnboundedHeight;
            return ParameterUtils.GetParameterValueAsDoubleNotNullable(spatialElement, BuiltInParameter.ROOM_HEIGHT);
        }

        /// <summary>True when the room or space is enclosed (it has boundary segments and an area).</summary>
        public static bool SpatialElementHasBounds(SpatialElement spatialElement)
        {
            if (spatialElement == null || spatialElement.Area <= 0) return false;
            IList<IList<BoundarySegment>> loops = spatialElement.GetBoundarySegments(new SpatialElementBoundaryOptions());
            return loops != null && loops.Any(loop => loop.Count > 0);
        }

        /// <summary>The curves of all boundary loops, in order.</summary>
        public static List<Curve> GetBoundaryCurveList(SpatialElement spatialElement, SpatialElementBoundaryOptions options)
        {
            List<Curve> result = new List<Curve>();
            IList<IList<BoundarySegment>> loops = spatialElement.GetBoundarySegments(options ?? new SpatialElementBoundaryOptions());
            if (loops == null) return result;
            foreach (IList<BoundarySegment> loop in loops)
                foreach (BoundarySegment segment in loop)
                    result.Add(segment.GetCurve());
            return result;
        }

        /// <summary>Of direction and its opposite (horizontal, unit length), the one that leads from point into the room or space.</summary>
        public static XYZ GetVector2SpaceElement(SpatialElement spatialElement, XYZ point, XYZ direction)
        {
            XYZ vector = new XYZ(direction.X, direction.Y, 0).Normalize();
            XYZ probe = point + vector * TestHeight;
            return IsPointInSpatialElement(spatialElement, probe, true) ? vector : vector.Negate();
        }
    }
}
