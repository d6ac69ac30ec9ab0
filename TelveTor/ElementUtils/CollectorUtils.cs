/*
 * Looks up Revit elements through overloads that all funnel into the Document-and-ElementId or
 * Document-and-string forms, and gathers element sets with FilteredElementCollector. The
 * UIDocument and integer overloads only unwrap or convert before delegating. A missing document, a
 * null or invalid id or empty text gives null rather than an exception. Class queries go through
 * one HashSet builder, which the type, category and family-name queries then filter further.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

namespace TelveTor.ElementUtils
{
    /// <summary>Finds elements of a document by id, unique id, class, category or place.</summary>
    public static class CollectorUtils
    {
        public static Element GetElement(Document document, ElementId id)
        {
            // InvalidElementId is turned away before the document is asked. A null result can also
            // come from document.GetElement when no element has the id.
            if (document == null || id == null || id == ElementId.InvalidElementId) return null;
            return document.GetElement(id);
        }

        public static Element GetElement(Document document, int id)
        {
            return GetElement(document, new ElementId(id));
        }

        /// <summary>By unique id, or by element id when the text is an integer (as ids are kept in tables).</summary>
        public static Element GetElement(Document document, string id)
        {
            if (document == null || string.IsNullOrEmpty(id)) return null;
            int integerId;
            // With the invariant culture and Integer style, text such as "123" or " -5 " is read
            // as an element id, so "123" becomes GetElement(document, 123). Any other text, such
            // as a unique id, falls through to the string lookup.
            if (int.TryParse(id, NumberStyles.Integer, CultureInfo.InvariantCulture, out integerId))
                return GetElement(document, integerId);
            return document.GetElement(id);
        }

        /// <summary>The element with the id in the first of the documents that has one.</summary>
        public static Element GetElement(List<Document> documents, int id)
        {
            if (documents == null) return null;
            // Select is lazy, so no documents after the first match are queried.
            return documents.Select(d => GetElement(d, id)).FirstOrDefault(e => e != null);
        }

        public static Element GetElement(UIDocument document, ElementId id)
        {
            return document == null ? null : GetElement(document.Document, id);
        }

        public static Element GetElement(UIDocument document, int id)
        {
            return document == null ? null : GetElement(document.Document, id);
        }

        public static Element GetElement(UIDocument document, string id)
        {
            return document == null ? null : GetElement(document.Document, id);
        }

        /// <summary>The instances (not types) of the category.</summary>
        public static List<Element> GetElementsOfCategory(Document document, BuiltInCategory category)
        {
            return new FilteredElementCollector(document).OfCategory(category).WhereElementIsNotElementType().ToElements().ToList();
        }

        public static Element GetElementSingleOfCategory(Document document, Category category)
        {
            if (category == null) return null;
            // FirstElement gives null when the category has no placed element.
            return new FilteredElementCollector(document).OfCategoryId(category.Id).WhereElementIsNotElementType().FirstElement();
        }

        /// <summary>The elements of the class and of its subclasses, instances and types alike.</summary>
        public static List<Element> GetElementsOfClass(Document document, Type type)
        {
            return GetElementsByType(document, type).ToList();
        }

        public static List<Element> GetElementTypesOfClass(Document document, Type type)
        {
            // The type test runs after collection, so a class that has no type elements yields an
            // empty list.
            return GetElementsByType(document, type).Where(e => e is ElementType).ToList();
        }

        public static HashSet<Element> GetElementsByType(UIApplication application, Type type)
        {
            return GetElementsByType(application.ActiveUIDocument.Document, type);
        }

        public static HashSet<Element> GetElementsByType(Document document, Type type)
        {
            HashSet<Element> result = new HashSet<Element>();
            // ElementClassFilter already matches the class and its subclasses, and
            // IsInstanceOfType repeats that test on each element before it is added.
            foreach (Element element in new FilteredElementCollector(document).WherePasses(new ElementClassFilter(type)))
                if (type.IsInstanceOfType(element)) result.Add(element);
            return result;
        }

        public static HashSet<Element> GetElementsByTypeAndCategory(Document document, Type type, BuiltInCategory category)
        {
            HashSet<Element> result = new HashSet<Element>();
            foreach (Element element in GetElementsByType(document, type))
                if (element.Category != null && element.Category.Id.IntegerValue == (int)category) result.Add(element);
            return result;
        }

        public static List<Family> GetFamiliesByNameStart(Document document, string nameStart)
        {
            // A null nameStart becomes an empty prefix, which every non-null name starts with. The
            // comparison is ordinal, so case matters.
            return GetElementsByType(document, typeof(Family)).Cast<Family>()
                .Where(f => f.Name != null && f.Name.StartsWith(nameStart ?? "", StringComparison.Ordinal)).ToList();
        }

        /// <summary>The other elements whose bounding boxes meet the element's (see FilteredElementCollectorUtils).</summary>
        public static List<Element> GetElementsByBoundingBoxXYZ(Element element, bool intersect)
        {
            // A null collector from the helper becomes an empty list, so callers can iterate the
            // result without a check.
            FilteredElementCollector collector = FilteredElementCollectorUtils.GetFilteredElementCollectorByBoundingBoxXYZ(element, intersect);
            return collector == null ? new List<Element>() : collector.ToElements().ToList();
        }
    }
}
