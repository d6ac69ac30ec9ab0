using System;
using Autodesk.Revit.DB;
using TelveTor.Geometry;
using ZenneNia.Extentions.BID.WallJoins.Enums;

namespace ZenneNia.Extentions.BID.WallJoins
{
    public static partial class WallUtilities
    {
        /// <summary>How far beyond its ends LengthenCurve reaches, in feet.</summary>
        private const double Reach = 1000;

        public static Wall GetWall(ElementId id, Document document)
        {
            return document.GetElement(id) as Wall;
        }

        /// <summary>Start and End only; the middle of a wall has no join of its own.</summary>
        public static void AllowWallJoinAtEnd(Wall wall, WallEndType endType)
        {
            if (endType == WallEndType.Start || endType == WallEndType.End)
                WallUtils.AllowWallJoinAtEnd(wall, (int)endType);
        }

        public static void DisallowWallJoinAtEnd(Wall wall, WallEndType endType)
        {
            if (endType == WallEndType.Start || endType == WallEndType.End)
                WallUtils.DisallowWallJoinAtEnd(wall, (int)endType);
        }

        /// <summary>The end point of the wall's location line; null for a wall without one.</summary>
        public static XYZ GetWallEndPoint(Wall wall, int end)
        {
            LocationCurve location = wall.Location as LocationCurve;
            return location == null ? null : location.Curve.GetEndPoint(end);
        }

        /// <summary>
        /// Moves the end (0 start, 1 end) of a straight wall back along its line; returns the new end
        /// point, or null when the wall is not straight or would be too short.
        /// </summary>
        public static XYZ MakeWallShorter(Wall wall, int end, double distance, Document document)
        {
            return MoveEnd(wall, end, -distance);
        }

        /// <summary>Moves the end out along the wall's line; returns the new end point (null when it cannot).</summary>
        public static XYZ MakeWallLonger(Wall wall, int end, double distance, Document document)
        {
            return MoveEnd(wall, end, distance);
        }

        private static XYZ MoveEnd(Wall wall, int end, double outward)
        {
            LocationCurve location = wall.Location as LocationCurve;
            Line line = location == null ? null : location.Curve as Line;
            if (line == null)
                return null;
            XYZ start = line.GetEndPoint(0), finish = line.GetEndPoint(1);
            XYZ moved = end == 0 ? start - line.Direction * outward : finish + line.Direction * outward;
            if ((end == 0 ? finish : start).DistanceTo(moved) < 1e-3 || (end == 0 ? (finish - moved) : (moved - start)).DotProduct(line.Direction) <= 0)
                return null;
            location.Curve = end == 0 ? Line.CreateBound(moved, finish) : Line.CreateBound(start, moved);
            return moved;
        }

        /// <summary>A straight curve lengthened far beyond both ends; other curves as they are.</summary>
        public static Curve LengthenCurve(Curve curve, Document document)
        {
            Line line = curve as Line;
            if (line == null || !line.IsBound)
                return curve;
            return Line.CreateBound(line.GetEndPoint(0) - line.Direction * Reach, line.GetEndPoint(1) + line.Direction * Reach);
        }

        /// <summary>The unbound line of a straight curve (its parameter the distance from the start); other curves as they are.</summary>
        public static Curve MakeCurveUnbound(Curve curve, Document document)
        {
            Line line = curve as Line;
            if (line == null || !line.IsBound)
                return curve;
            return Line.CreateUnbound(line.GetEndPoint(0), line.Direction);
        }

        /// <summary>The planes of the wall's exterior and interior faces.</summary>
        public static void GetWallSideFacesPlanes(Wall wall, out Plane exterior, out Plane interior)
        {
            exterior = SidePlane(wall, ShellLayerType.Exterior);
            interior = SidePlane(wall, ShellLayerType.Interior);
        }

        private static Plane SidePlane(Wall wall, ShellLayerType side)
        {
            foreach (PlanarFace face in GetWallSidePlanarFaces(wall, side))
                return new Plane(face.Normal, face.Origin);
            throw new InvalidOperationException("The wall has no " + side + " face.");
        }
    }
}
