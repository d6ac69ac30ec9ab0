using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using TelveTor.ElementUtils;

namespace ZenneNia.Extentions.Common.Controls.Modify2MenuCommands
{
    /// <summary>
    /// Location marks of line-based elements (structural framing): the names of the two grids whose
    /// crossing is nearest to the element's start, middle or end point in plan, "A-1" (a grid named
    /// with letters first).
    /// </summary>
    public class StructuralFramingGrids
    {
        public enum LocationMarkType
        {
            StartLocationMark,
            LocationMark,
            EndLocationMark
        }

        private readonly Document _document;

        public StructuralFramingGrids(UIApplication uiApp)
        {
            _document = uiApp.ActiveUIDocument.Document;
        }

        /// <summary>
        /// Writes the mark of the point into the text parameter of each element with a location
        /// curve; a parameter that has a value is kept unless overwrite. Returns the elements written.
        /// </summary>
        public List<Element> SetLocationMarks(List<Element> elements, string parameterName, LocationMarkType markType, bool overwrite)
        {
            List<Element> result = new List<Element>();
            List<Grid> grids = new FilteredElementCollector(_document).OfClass(typeof(Grid)).Cast<Grid>().Where(g => g.Curve != null).ToList();
            foreach (Element element in elements)
            {
                LocationCurve location = element.Location as LocationCurve;
                Parameter parameter = element.GetParameter(parameterName);
                if (location == null || parameter == null || parameter.IsReadOnly || parameter.StorageType != StorageType.String)
                    continue;
                if (!overwrite && !string.IsNullOrEmpty(parameter.AsString()))
                    continue;
                string mark = GetLocationMark(grids, GetPoint(location.Curve, markType));
                if (mark != null && parameter.Set(mark))
                    result.Add(element);
            }
            return result;
        }

        private static XYZ GetPoint(Curve curve, LocationMarkType markType)
        {
            switch (markType)
            {
                case LocationMarkType.StartLocationMark:
                    return curve.GetEndPoint(0);
                case LocationMarkType.EndLocationMark:
                    return curve.GetEndPoint(1);
                default:
                    return curve.Evaluate(0.5, true);
            }
        }

        /// <summary>The names of the crossing grids nearest to the point; null when no two grids cross.</summary>
        public static string GetLocationMark(List<Grid> grids, XYZ point)
        {
            string mark = null;
            double nearest = double.MaxValue;
            for (int i = 0; i < grids.Count; i++)
            {
                for (int j = i + 1; j < grids.Count; j++)
                {
                    XYZ crossing = GetCrossing(grids[i].Curve, grids[j].Curve);
                    if (crossing == null)
                        continue;
                    double distance = Math.Sqrt(Math.Pow(crossing.X - point.X, 2) + Math.Pow(crossing.Y - point.Y, 2));
                    if (distance >= nearest)
                        continue;
                    nearest = distance;
                    string[] names = { grids[i].Name, grids[j].Name };
                    mark = string.Join("-", names.OrderBy(n => n.Length > 0 && char.IsLetter(n[0]) ? 0 : 1));
                }
            }
            return mark;
        }

        /// <summary>Where the two grid lines, taken as endless, cross in plan; null for parallel lines.</summary>
        private static XYZ GetCrossing(Curve a, Curve b)
        {
            XYZ p = a.GetEndPoint(0), r = a.GetEndPoint(1) - p;
            XYZ q = b.GetEndPoint(0), s = b.GetEndPoint(1) - q;
            double cross = r.X * s.Y - r.Y * s.X;
            if (Math.Abs(cross) < 1e-9)
                return null;
            double t = ((q.X - p.X) * s.Y - (q.Y - p.Y) * s.X) / cross;
            return new XYZ(p.X + t * r.X, p.Y + t * r.Y, 0);
        }
    }
}
