using System;
using Autodesk.Revit.DB;

namespace TelveTor.ElementUtils
{
    public static class AngleUtils
    {
        /// <summary>The slope (radians, 0 to π/2) of the element's location line against the horizontal plane; 0 without one.</summary>
        public static double GetAngleWithHorizontalPlain(Element element)
        {
            Curve curve = element.GetLocationCurveCurve();
            if (curve == null) return 0;
            XYZ direction = (curve.GetEndPoint(1) - curve.GetEndPoint(0));
            if (direction.IsZeroLength()) return 0;
            return Math.Asin(Math.Min(1, Math.Abs(direction.Normalize().Z)));
        }
    }
}
