using Autodesk.Revit.DB;
using ZenneNia.Extentions.BID.WallJoins.Enums;

namespace ZenneNia.Extentions.BID.WallJoins
{
    /// <summary>
    /// Two joined walls: the end of each at the join (Invalid for the wall whose side the other's end
    /// meets), the join point and, for a T-join, which wall's end (Connector) meets which wall's side
    /// (ConnectsTo).
    /// </summary>
    public class WallsToConnectJoin
    {
        public Wall Wall0;
        public Wall Wall1;
        public WallEndType Wall0End;
        public WallEndType Wall1End;
        public XYZ Point;
        public WallConnectionType ConnectionType;
        public Wall Connector;
        public Wall ConnectsTo;

        public WallsToConnectJoin(Wall wall0, Wall wall1, WallEndType wall0End, WallEndType wall1End, XYZ point,
            WallConnectionType connectionType, Wall connector, Wall connectsTo)
        {
            Wall0 = wall0;
            Wall1 = wall1;
            Wall0End = wall0End;
            Wall1End = wall1End;
            Point = point;
            ConnectionType = connectionType;
            Connector = connector;
            ConnectsTo = connectsTo;
        }

        public WallsToConnectJoin(Wall wall0, Wall wall1, int wall0End, int wall1End, XYZ point,
            WallConnectionType connectionType, Wall connector, Wall connectsTo)
            : this(wall0, wall1, (WallEndType)wall0End, (WallEndType)wall1End, point, connectionType, connector, connectsTo)
        {
        }

        public int Wall0Id
        {
            get { return Wall0.Id.IntegerValue; }
        }

        public int Wall1Id
        {
            get { return Wall1.Id.IntegerValue; }
        }

        /// <summary>Whether the join is of these two walls, in either order.</summary>
        public bool IsConnectionEqualTo(Wall wall0, Wall wall1)
        {
            return (Wall0Id == wall0.Id.IntegerValue && Wall1Id == wall1.Id.IntegerValue) || (Wall0Id == wall1.Id.IntegerValue && Wall1Id == wall0.Id.IntegerValue);
        }

        /// <summary>The other wall of the join and the end of it at the join (Midlle when this wall's end meets its side).</summary>
        public IdWallEndType GetOther(Wall wall)
        {
            bool first = Wall0Id == wall.Id.IntegerValue;
            Wall other = first ? Wall1 : Wall0;
            WallEndType end = first ? Wall1End : Wall0End;
            return new IdWallEndType(other.Id, end == WallEndType.Invalid ? WallEndType.Midlle : end);
        }
    }

    public static class XYZExt
    {
        public static XYZ Zero
        {
            get { return XYZ.Zero; }
        }
    }
}
