/*
 * Selection filters that decide what the user may pick in the model. One filters by built-in
 * category, optionally to family instances only. One allows only family instances. One combines
 * filters, so an element or reference passes only when every inner filter accepts it. As written,
 * the category and instance filters return true for every reference, so they judge by element
 * alone.
 */
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI.Selection;

namespace TelveTor.ElementUtils.SelectionFilter
{
    /// <summary>Lets the user pick only elements of the given categories (only family instances when checkIfElementIsInstance).</summary>
    public class ElementCategoryFilter : ISelectionFilter
    {
        protected BuiltInCategory[] _allowedCategories = new BuiltInCategory[0];
        protected bool _checkIfElementIsInstance;

        /// <summary>
        /// This leaves the empty default array in place, so a subclass that never fills it allows
        /// nothing unless it overrides AllowElement.
        /// </summary>
        protected ElementCategoryFilter()
        {
        }

        public ElementCategoryFilter(BuiltInCategory[] allowedCategories, bool checkIfElementIsInstance)
        {
            _allowedCategories = allowedCategories ?? new BuiltInCategory[0];
            _checkIfElementIsInstance = checkIfElementIsInstance;
        }

        public virtual bool AllowElement(Element element)
        {
            // Types are rejected first, so only placed elements with a category can pass.
            if (element == null || element.Category == null || element is ElementType) return false;
            if (_checkIfElementIsInstance && !(element is FamilyInstance)) return false;
            // Categories are compared as integers: a BuiltInCategory value against the element's
            // category id. An empty list allows nothing.
            return _allowedCategories.Any(c => (int)c == element.Category.Id.IntegerValue);
        }

        public virtual bool AllowReference(Reference reference, XYZ position)
        {
            return true;
        }
    }

    /// <summary>Allows what every one of the filters allows.</summary>
    public class LogicalAndSelectionFilter : ISelectionFilter
    {
        private readonly List<ISelectionFilter> _filters;

        public LogicalAndSelectionFilter(List<ISelectionFilter> filters)
        {
            _filters = filters ?? new List<ISelectionFilter>();
        }

        public bool AllowElement(Element element)
        {
            // All() on an empty list is true, so a combined filter built from null or no filters
            // allows every element and reference.
            return _filters.All(f => f.AllowElement(element));
        }

        public bool AllowReference(Reference reference, XYZ position)
        {
            return _filters.All(f => f.AllowReference(reference, position));
        }
    }

    /// <summary>Allows family instances only.</summary>
    public class FamilyInstanceFilter : ISelectionFilter
    {
        public bool AllowElement(Element element)
        {
            return element is FamilyInstance;
        }

        public bool AllowReference(Reference reference, XYZ position)
        {
            return true;
        }
    }
}
