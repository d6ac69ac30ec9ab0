using System;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Mechanical;
using Autodesk.Revit.DB.Plumbing;

namespace TelveTor.ElementUtils.GeometryUtils
{
    /// <summary>Element locations as the model has them now, and splitting of MEP curves.</summary>
    public static class LocationExtensionUtils
    {
        /// <summary>
        /// The element's location curve; for a duct or pipe the line between its two end connectors,
        /// which follows the element after fittings have trimmed it.
        /// </summary>
        public static Curve GetLocationCurveCurveRecalculated(this Element element)
        {
            MEPCurve mepCurve = element as MEPCurve;
            if (mepCurve != null && mepCurve.ConnectorManager != null)
            {
                var ends = mepCurve.ConnectorManager.Connectors.Cast<Connector>()
                    .Where(c => c.ConnectorType == ConnectorType.End).Select(c => c.Origin).ToList();
                if (ends.Count == 2 && ends[0].DistanceTo(ends[1]) > 1e-9)
                {
                    Line line = Line.CreateBound(ends[0], ends[1]);
                    Curve located = element.GetLocationCurveCurve();
                    // Keep the direction of the location curve.
                    if (located != null && line.Direction.DotProduct(located.GetEndPoint(1) - located.GetEndPoint(0)) < 0)
                        line = Line.CreateBound(ends[1], ends[0]);
                    return line;
                }
            }
            return element.GetLocationCurveCurve();
        }

        /// <summary>Splits a duct or pipe at the point; returns the new part (from the point to the old end), or null.</summary>
        public static Element SplitElement(Element element, XYZ point)
        {
            ElementId newId = null;
            if (element is Duct) newId = MechanicalUtils.BreakCurve(element.Document, element.Id, point);
            else if (element is Pipe) newId = PlumbingUtils.BreakCurve(element.Document, element.Id, point);
            return newId == null ? null : element.Document.GetElement(newId);
        }

        /// <summary>The point of the curve nearest to point (the curve taken as unbounded for a line).</summary>
        public static XYZ GetPointProjected(this Curve curve, XYZ point)
        {
            Line line = curve as Line;
            if (line != null)
            {
                XYZ origin = line.GetEndPoint(0);
                XYZ direction = line.Direction;
                return origin + direction * (point - origin).DotProduct(direction);
            }
            IntersectionResult result = curve.Project(point);
            return result == null ? null : result.XYZPoint;
        }
    }
}
