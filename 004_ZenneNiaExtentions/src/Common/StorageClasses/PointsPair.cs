using System;
using System.Xml.Serialization;
using Autodesk.Revit.DB;
using TelveTor.Utilities;

namespace ZenneNia.Extentions.Common.StorageClasses
{
    /// <summary>Two points: an edge of an element's geometry or the ends of its axis, kept for XML.</summary>
    public class PointsPair
    {
        public XYZPoint P0;
        public XYZPoint P1;

        public PointsPair()
        {
        }

        public PointsPair(XYZ point0, XYZ point1)
        {
            P0 = new XYZPoint(point0);
            P1 = new XYZPoint(point1);
        }

        [XmlIgnore]
        public XYZ Point0
        {
            get { return P0.XYZ; }
        }

        [XmlIgnore]
        public XYZ Point1
        {
            get { return P1.XYZ; }
        }

        /// <summary>The distance between the points along X (0), Y (1), Z (2) or in space (any other).</summary>
        public double GetDistance(int axis)
        {
            switch (axis)
            {
                case 0: return Math.Abs(Point1.X - Point0.X);
                case 1: return Math.Abs(Point1.Y - Point0.Y);
                case 2: return Math.Abs(Point1.Z - Point0.Z);
            }
            return Point0.DistanceTo(Point1);
        }

        /// <summary>The unit vector from the first point to the second.</summary>
        public XYZ GetVector()
        {
            return (Point1 - Point0).Normalize();
        }

        /// <summary>The line from the first point to the second; null when they are too close for the document to hold a line.</summary>
        public Line ToLine(Document document)
        {
            return ToLine(document, Point0, Point1);
        }

        /// <summary>As ToLine, drawn upward (from the lower point).</summary>
        public Line ToLinePositiveZ(Document document)
        {
            return Point1.Z < Point0.Z ? ToLine(document, Point1, Point0) : ToLine(document, Point0, Point1);
        }

        private static Line ToLine(Document document, XYZ start, XYZ end)
        {
            if (start.DistanceTo(end) <= document.Application.ShortCurveTolerance)
                return null;
            return Line.CreateBound(start, end);
        }
    }
}
