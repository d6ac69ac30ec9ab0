using System;
using Autodesk.Revit.DB;

namespace TelveTor.Geometry
{
    public static class VectorUtils
    {
        /// <summary>
        /// The unit vector from point0 towards point1.
        /// </summary>
        public static XYZ GetVector(XYZ point0, XYZ point1)
        {
            return (point1 - point0).Normalize();
        }

        /// <summary>
        /// The unit vector from the curve's start to its end.
        /// </summary>
        public static XYZ GetVectorOfCurve(this Curve curve)
        {
            return GetVector(curve.GetEndPoint(0), curve.GetEndPoint(1));
        }

        /// <summary>
        /// The curve's start-to-end direction seen in plan: Z dropped, then made unit length.
        /// </summary>
        public static XYZ GetVectorOfCurveByXY(Curve curve)
        {
            XYZ vector = curve.GetEndPoint(1) - curve.GetEndPoint(0);
            return new XYZ(vector.X, vector.Y, 0).Normalize();
        }

        /// <summary>
        /// True when the vectors lie on one line (same or opposite way): the sine of the angle
        /// between them is below tolerance.
        /// </summary>
        public static bool IsCollinearVectors(this XYZ vector0, XYZ vector1, double tolerance)
        {
            return vector0.Normalize().CrossProduct(vector1.Normalize()).GetLength() < tolerance;
        }

        /// <summary>
        /// True for a vector along Z, up or down.
        /// </summary>
        public static bool IsVertical(this XYZ vector)
        {
            return IsCollinearVectors(vector, XYZ.BasisZ, GeometryTolerance.Value);
        }

        public static XYZ GetCrossProduct(XYZ vector0, XYZ vector1)
        {
            return vector0.CrossProduct(vector1);
        }

        /// <summary>
        /// The unit vector pointing straight up the slope of a plane with this normal; null for a
        /// level plane, which has no slope.
        /// </summary>
        public static XYZ GetSlopeVector(XYZ point, XYZ normal)
        {
            XYZ n = normal.Normalize();
            XYZ up = XYZ.BasisZ - n * n.DotProduct(XYZ.BasisZ);
            if (up.GetLength() < GeometryTolerance.Value)
                return null;
            return up.Normalize();
        }

        /// <summary>
        /// The vector turned by angle (radians, counter-clockwise seen from above) about Z.
        /// </summary>
        public static XYZ RotateVectorAroundZ(XYZ vector, double angle)
        {
            double cos = Math.Cos(angle);
            double sin = Math.Sin(angle);
            return new XYZ(vector.X * cos - vector.Y * sin, vector.X * sin + vector.Y * cos, vector.Z);
        }
    }
}
