using System;
using Autodesk.Revit.DB;
using Microsoft.VisualBasic;

namespace TelveTor.Geometry
{
    public static class LineUtils
    {
        public static Line NewLineBound(XYZ start, XYZ end)
        {
            return Line.CreateBound(start, end);
        }

        /// <summary>
        /// An endless line through origin along direction.
        /// </summary>
        public static Line NewLineUnbound(XYZ origin, XYZ direction)
        {
            return Line.CreateUnbound(origin, direction);
        }

        /// <summary>
        /// Bound: the segment from point0 to point1. Unbound: the endless line through point0
        /// along point1 taken as a direction.
        /// </summary>
        public static Line NewLine(XYZ point0, XYZ point1, bool bound = true)
        {
            return bound ? NewLineBound(point0, point1) : NewLineUnbound(point0, point1);
        }

        /// <summary>
        /// The endless line through the line's start along its direction.
        /// </summary>
        public static Line MakeLineUnbound(Line line)
        {
            XYZ origin = line.IsBound ? line.GetEndPoint(0) : line.Origin;
            return NewLineUnbound(origin, line.Direction);
        }

        public static XYZ GetEndPoint(Line line, int index)
        {
            return line.GetEndPoint(index);
        }

        /// <summary>
        /// True for a line along Z, False for any other, UseDefault when there is no line.
        /// </summary>
        public static TriState IsLineVertical(Line line)
        {
            if (line == null)
                return TriState.UseDefault;
            XYZ direction = line.Direction;
            double horizontal = Math.Sqrt(direction.X * direction.X + direction.Y * direction.Y);
            return horizontal < GeometryTolerance.Value * Math.Abs(direction.Z) ? TriState.True : TriState.False;
        }

        /// <summary>
        /// Moves point0 back by distance0 and point1 on by distance1 along the line between them.
        /// </summary>
        public static void LengthenLine(ref XYZ point0, ref XYZ point1, double distance0, double distance1)
        {
            XYZ direction = (point1 - point0).Normalize();
            point0 = point0 - direction * distance0;
            point1 = point1 + direction * distance1;
        }
    }
}
