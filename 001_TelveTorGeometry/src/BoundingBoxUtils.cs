using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;

namespace TelveTor.Geometry
{
    public static partial class BoundingBoxUtils
    {
        public static XYZ GetBoundingBoxMidPoint(BoundingBoxXYZ box)
        {
            return box == null ? null : (box.Min + box.Max) / 2;
        }

        /// <summary>
        /// The middle of the element's bounding box in the model; null when it has none.
        /// </summary>
        public static XYZ GetBoundingBoxMidPoint(this Element element)
        {
            return element == null ? null : GetBoundingBoxMidPoint(element.get_BoundingBox(null));
        }

        /// <summary>
        /// Sorts each coordinate so that min holds the smaller and max the larger value.
        /// </summary>
        public static void FixBBoxMinMax(ref XYZ min, ref XYZ max)
        {
            XYZ a = min;
            XYZ b = max;
            min = new XYZ(Math.Min(a.X, b.X), Math.Min(a.Y, b.Y), Math.Min(a.Z, b.Z));
            max = new XYZ(Math.Max(a.X, b.X), Math.Max(a.Y, b.Y), Math.Max(a.Z, b.Z));
        }

        /// <summary>
        /// Grows the outline along direction by its own depth in that direction, so the depth
        /// doubles. A direction from a linked model is taken into this model by the link's
        /// transform.
        /// </summary>
        public static void ExpandBBoxTwoTimes(ref Outline outline, XYZ direction, Instance linkInstance)
        {
            XYZ d = direction.Normalize();
            if (linkInstance != null)
                d = linkInstance.GetTransform().OfVector(d);
            XYZ size = outline.MaximumPoint - outline.MinimumPoint;
            double depth = Math.Abs(size.X * d.X) + Math.Abs(size.Y * d.Y) + Math.Abs(size.Z * d.Z);
            XYZ shift = d * depth;
            XYZ min = outline.MinimumPoint;
            XYZ max = outline.MaximumPoint;
            XYZ shiftedMin = min + shift;
            XYZ shiftedMax = max + shift;
            XYZ newMin = new XYZ(Math.Min(min.X, shiftedMin.X), Math.Min(min.Y, shiftedMin.Y), Math.Min(min.Z, shiftedMin.Z));
            XYZ newMax = new XYZ(Math.Max(max.X, shiftedMax.X), Math.Max(max.Y, shiftedMax.Y), Math.Max(max.Z, shiftedMax.Z));
            outline = new Outline(newMin, newMax);
        }

        /// <summary>
        /// The points where the line enters and leaves the element's bounding box (within a bound
        /// line's end points); empty when it misses the box.
        /// </summary>
        public static List<XYZ> GetBoundingBoxPointsOnCurve(Element element, Line line)
        {
            var points = new List<XYZ>();
            BoundingBoxXYZ box = element == null ? null : element.get_BoundingBox(null);
            if (box == null || line == null)
                return points;
            XYZ origin = line.IsBound ? line.GetEndPoint(0) : line.Origin;
            XYZ direction = line.Direction.Normalize();
            double tMin = double.MinValue;
            double tMax = double.MaxValue;
            double[] o = { origin.X, origin.Y, origin.Z };
            double[] d = { direction.X, direction.Y, direction.Z };
            double[] lo = { box.Min.X, box.Min.Y, box.Min.Z };
            double[] hi = { box.Max.X, box.Max.Y, box.Max.Z };
            for (int i = 0; i < 3; i++)
            {
                if (Math.Abs(d[i]) < GeometryTolerance.Value)
                {
                    if (o[i] < lo[i] - GeometryTolerance.Value || o[i] > hi[i] + GeometryTolerance.Value)
                        return points;
                    continue;
                }
                double t0 = (lo[i] - o[i]) / d[i];
                double t1 = (hi[i] - o[i]) / d[i];
                tMin = Math.Max(tMin, Math.Min(t0, t1));
                tMax = Math.Min(tMax, Math.Max(t0, t1));
            }
            if (tMin > tMax + GeometryTolerance.Value)
                return points;
            foreach (double t in tMax - tMin > GeometryTolerance.Value ? new[] { tMin, tMax } : new[] { tMin })
            {
                XYZ point = origin + direction * t;
                if (PointUtils.IsPointInBoundLimits(null, point, line))
                    points.Add(point);
            }
            return points;
        }
    }
}
