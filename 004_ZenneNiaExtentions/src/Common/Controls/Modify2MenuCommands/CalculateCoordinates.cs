/*
 * Turns an element's location into the text "X; Y; Z". GetPoint picks the point: the location
 * point when there is one, otherwise the start, middle or end of the location curve.
 * CalculateCoordinatess can then map that point to shared coordinates through the document's
 * active project location. Format writes each axis either as the raw internal value or converted
 * to display units and rounded. CalculateProjectElevationBottom uses the model bounding box and
 * falls back to GetPoint.
 */
using System;
using System.Globalization;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using ZenneNia.UnitUtilities;

namespace ZenneNia.Extentions.Common.Controls.Modify2MenuCommands
{
    /// <summary>
    /// An element's coordinates as text: the start, middle or end of its location curve (a point
    /// element's location point for all three), in project (internal) or shared coordinates, as
    /// "X; Y; Z" in the document's length units (feet when displayUnits is false).
    /// </summary>
    public class CalculateCoordinates
    {
        public enum CurveCalculationtype
        {
            SharedStartPoint,
            SharedMiddlePoint,
            SharedEndPoint,
            ProjectStartPoint,
            ProjectMiddlePoint,
            ProjectEndPoint
        }

        private readonly UIApplication _uiApp;
        private readonly bool _displayUnits;

        public CalculateCoordinates(UIApplication uiApp, bool displayUnits)
        {
            _uiApp = uiApp;
            _displayUnits = displayUnits;
        }

        /// <summary>
        /// Returns null when the element has neither a location point nor a location curve. Only
        /// the three Shared values convert the point; the Project values keep internal coordinates
        /// unchanged.
        /// </summary>
        public string CalculateCoordinatess(Element element, CurveCalculationtype pointType)
        {
            XYZ point = GetPoint(element, pointType);
            if (point == null)
                return null;
            if (pointType == CurveCalculationtype.SharedStartPoint || pointType == CurveCalculationtype.SharedMiddlePoint || pointType == CurveCalculationtype.SharedEndPoint)
            {
                // Only the EastWest, NorthSouth and Elevation offsets become X, Y and Z; the
                // position's Angle is not used.
                ProjectPosition position = element.Document.ActiveProjectLocation.GetProjectPosition(point);
                point = new XYZ(position.EastWest, position.NorthSouth, position.Elevation);
            }
            return Format(element.Document, point.X) + "; " + Format(element.Document, point.Y) + "; " + Format(element.Document, point.Z);
        }

        /// <summary>The project elevation of the bottom of the element's box (of its location point when it has none), in feet.</summary>
        public double CalculateProjectElevationBottom(Element element)
        {
            // Passing null asks for the model box, not a view's box; the box is null for an
            // element without geometry.
            BoundingBoxXYZ box = element.get_BoundingBox(null);
            if (box != null)
                return box.Min.Z;
            XYZ point = GetPoint(element, CurveCalculationtype.ProjectStartPoint);
            // An element with neither a box nor a location reads as elevation 0.
            return point == null ? 0 : point.Z;
        }

        private static XYZ GetPoint(Element element, CurveCalculationtype pointType)
        {
            // A location point wins over pointType, so all six values give the same point for such
            // an element.
            LocationPoint locationPoint = element.Location as LocationPoint;
            if (locationPoint != null)
                return locationPoint.Point;
            LocationCurve locationCurve = element.Location as LocationCurve;
            if (locationCurve == null)
                return null;
            switch (pointType)
            {
                case CurveCalculationtype.SharedStartPoint:
                case CurveCalculationtype.ProjectStartPoint:
                    return locationCurve.Curve.GetEndPoint(0);
                case CurveCalculationtype.SharedEndPoint:
                case CurveCalculationtype.ProjectEndPoint:
                    return locationCurve.Curve.GetEndPoint(1);
                default:
                    // Both Middle values land here: the point at half the normalized parameter
                    // range of the curve.
                    return locationCurve.Curve.Evaluate(0.5, true);
            }
        }

        private string Format(Document document, double value)
        {
            // Internal feet are written unrounded with invariant culture, so 3.5 is written as
            // "3.5" in any locale, keeping the "; " separators unambiguous.
            if (!_displayUnits)
                return value.ToString(CultureInfo.InvariantCulture);
            double shown = MyUnit.CovertFromAPI(document, UnitType.UT_Length, value);
            return Math.Round(shown, MyUnit.GetDispalyUnitRounding(UnitType.UT_Length, document)).ToString(CultureInfo.InvariantCulture);
        }
    }
}
