using Autodesk.Revit.DB;
using TelveTor.Utilities;

namespace ZenneNia.Extentions.Common.Openings.Serialization
{
    /// <summary>
    /// A model point of the openings' records, kept as XYZPoint keeps it.
    /// </summary>
    public class PelreLiaCutPoint : XYZPoint
    {
        public PelreLiaCutPoint()
        {
        }

        public PelreLiaCutPoint(XYZ point) : base(point)
        {
        }
    }
}
