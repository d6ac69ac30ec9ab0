using Autodesk.Revit.DB;

namespace TelveTor.Geometry
{
    /// <summary>
    /// An element's location; null when the element has no location of the asked kind.
    /// </summary>
    public static class LocationUtils
    {
        public static XYZ GetLocationPointPoint(Element element)
        {
            LocationPoint location = element == null ? null : element.Location as LocationPoint;
            return location == null ? null : location.Point;
        }

        public static LocationCurve GetLocationCurve(this Element element)
        {
            return element == null ? null : element.Location as LocationCurve;
        }

        public static Curve GetLocationCurveCurve(Element element)
        {
            LocationCurve location = GetLocationCurve(element);
            return location == null ? null : location.Curve;
        }
    }
}
