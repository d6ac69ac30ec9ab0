using System.Collections.Generic;
using System.Linq;
using System.Xml.Serialization;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using TelveTor.Utilities;

namespace TelveTor.ElementExtentions.StorageClasses
{
    /// <summary>The two end points of a location line, kept in a form that serializes to XML.</summary>
    public class LinePoints
    {
        public XYZPoint P0;
        public XYZPoint P1;

        public LinePoints()
        {
        }

        public LinePoints(XYZ p0, XYZ p1)
        {
            P0 = new XYZPoint(p0);
            P1 = new XYZPoint(p1);
        }

        public Line GetGeometryLine(UIApplication uiApp)
        {
            return Line.CreateBound(P0.XYZ, P1.XYZ);
        }
    }

    /// <summary>The control points of a Hermite spline (flexible duct or pipe), kept for XML.</summary>
    public class HermiteSplineLine
    {
        public List<XYZPoint> ControlPoints = new List<XYZPoint>();

        public HermiteSplineLine()
        {
        }

        public HermiteSplineLine(HermiteSpline spline)
        {
            ControlPoints = spline.ControlPoints.Select(p => new XYZPoint(p)).ToList();
        }
    }
}
