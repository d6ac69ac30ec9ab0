using Autodesk.Revit.DB;
using ZenneNia.Extentions.BID.WallJoins.Enums;

namespace ZenneNia.Extentions.BID.WallJoins
{
    /// <summary>
    /// A wall by its id, with the end of it that a join concerns (Midlle: the join is on its side).
    /// </summary>
    public class IdWallEndType
    {
        public int IdInt;
        public WallEndType EndType;

        public IdWallEndType()
        {
        }

        public IdWallEndType(ElementId id, WallEndType endType)
        {
            IdInt = id.IntegerValue;
            EndType = endType;
        }

        /// <summary>Null when the id is no longer a wall of the document.</summary>
        public Wall GetWall(Document document)
        {
            return WallUtilities.GetWall(new ElementId(IdInt), document);
        }
    }
}
