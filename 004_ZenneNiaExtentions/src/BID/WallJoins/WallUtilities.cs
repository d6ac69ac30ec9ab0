using Autodesk.Revit.DB;
using ZenneNia.Extentions.BID.WallJoins.Enums;

namespace ZenneNia.Extentions.BID.WallJoins
{
    /// <summary>Walls' ends and lines.</summary>
    public static partial class WallUtilities
    {
        /// <summary>The end of the wall's location line nearer the point (Start when there is no point).</summary>
        public static WallEndType GetWallEndFromClickedPoint(Wall wall, XYZ clickedPoint)
        {
            LocationCurve location = wall == null ? null : wall.Location as LocationCurve;
            if (location == null)
                return WallEndType.Invalid;
            if (clickedPoint == null)
                return WallEndType.Start;
            return location.Curve.GetEndPoint(0).DistanceTo(clickedPoint) <= location.Curve.GetEndPoint(1).DistanceTo(clickedPoint)
                ? WallEndType.Start
                : WallEndType.End;
        }
    }
}
