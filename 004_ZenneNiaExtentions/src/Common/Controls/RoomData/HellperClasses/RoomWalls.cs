using Autodesk.Revit.DB;
using TelveTor.DebugUtilities;
using TelveTor.Geometry;
using TelveTor.ElementUtils;

namespace ZenneNia.Extentions.Common.Controls.RoomData.HellperClasses
{
    public partial class RoomWalls
    {
    }
}
