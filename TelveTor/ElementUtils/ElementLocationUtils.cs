using Autodesk.Revit.DB;

namespace TelveTor.ElementUtils
{
    public static class ElementLocationUtils
    {
        /// <summary>The curve of a curve-located element (wall, beam, duct ...), else null.</summary>
        public static Curve GetLocationCurveCurve(this Element element)
        {
            LocationCurve location = element == null ? null : element.Location as LocationCurve;
            return location == null ? null : location.Curve;
        }
    }
}
