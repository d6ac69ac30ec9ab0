using System;
using System.Collections.Generic;
using Autodesk.Revit.DB;

namespace TelveTor.ElementUtils
{
    /// <summary>Collectors over the elements of a region of the model.</summary>
    public static class FilteredElementCollectorUtils
    {
        /// <summary>Height (internal units) that a vertical search box reaches below and above its points.</summary>
        private const double VerticalReach = 1000;

        public static FilteredElementCollector GetFilteredElementCollectorByClass(Document document, Type type)
        {
            return new FilteredElementCollector(document).OfClass(type);
        }

        /// <summary>
        /// The other elements of the element's document whose bounding boxes meet the element's
        /// (intersect true) or lie inside it (false); null when the element has no bounding box.
        /// </summary>
        public static FilteredElementCollector GetFilteredElementCollectorByBoundingBoxXYZ(Element element, bool intersect)
        {
            BoundingBoxXYZ box = element.get_BoundingBox(null);
            if (box == null) return null;
            return GetFilteredElementCollectorByBoundingBoxXYZ(element.Document, box.Min, box.Max, intersect)
                .Excluding(new List<ElementId> { element.Id });
        }

        /// <summary>Elements whose bounding boxes meet (intersect true) or lie inside (false) the box of the two corners.</summary>
        public static FilteredElementCollector GetFilteredElementCollectorByBoundingBoxXYZ(Document document, XYZ corner1, XYZ corner2, bool intersect)
        {
            Outline outline = NewOutline(corner1, corner2);
            ElementFilter filter = intersect ? (ElementFilter)new BoundingBoxIntersectsFilter(outline) : new BoundingBoxIsInsideFilter(outline);
            return new FilteredElementCollector(document).WherePasses(filter);
        }

        /// <summary>Elements meeting the vertical prism over the two points, reaching far below and above them.</summary>
        public static FilteredElementCollector GetFilteredElementCollectorByOutlinePointsVertical(Document document, XYZ point1, XYZ point2)
        {
            XYZ low = new XYZ(point1.X, point1.Y, Math.Min(point1.Z, point2.Z) - VerticalReach);
            XYZ high = new XYZ(point2.X, point2.Y, Math.Max(point1.Z, point2.Z) + VerticalReach);
            return GetFilteredElementCollectorByBoundingBoxXYZ(document, low, high, true);
        }

        /// <summary>Elements whose bounding boxes contain the point.</summary>
        public static FilteredElementCollector GetFilteredElementCollectorByPointContains(Document document, XYZ point)
        {
            return new FilteredElementCollector(document).WherePasses(new BoundingBoxContainsPointFilter(point));
        }

        /// <summary>Elements whose bounding boxes meet the vertical segment from the point up by height.</summary>
        public static FilteredElementCollector GetFilteredElementCollectorByPoint(this Document document, XYZ point, double height)
        {
            return GetFilteredElementCollectorByBoundingBoxXYZ(document, point, point + XYZ.BasisZ * height, true);
        }

        public static Outline GetOutline(this BoundingBoxXYZ box)
        {
            return new Outline(box.Min, box.Max);
        }

        internal static Outline NewOutline(XYZ corner1, XYZ corner2)
        {
            return new Outline(
                new XYZ(Math.Min(corner1.X, corner2.X), Math.Min(corner1.Y, corner2.Y), Math.Min(corner1.Z, corner2.Z)),
                new XYZ(Math.Max(corner1.X, corner2.X), Math.Max(corner1.Y, corner2.Y), Math.Max(corner1.Z, corner2.Z)));
        }
    }
}
