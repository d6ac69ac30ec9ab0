using System.Xml.Serialization;
using Autodesk.Revit.DB;

namespace TelveTor.Utilities
{
    /// <summary>
    /// A point or vector kept as three numbers, so it can be written to Xml and turned back into
    /// an XYZ.
    /// </summary>
    public class XYZPoint
    {
        public double X;
        public double Y;
        public double Z;

        public XYZPoint()
        {
        }

        public XYZPoint(XYZ point)
        {
            if (point != null)
            {
                X = point.X;
                Y = point.Y;
                Z = point.Z;
            }
        }

        [XmlIgnore]
        public XYZ XYZ
        {
            get { return GetXYZ(); }
        }

        public XYZ GetXYZ()
        {
            return new XYZ(X, Y, Z);
        }
    }
}
