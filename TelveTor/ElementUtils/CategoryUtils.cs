using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;

namespace TelveTor.ElementUtils
{
    public static class CategoryUtils
    {
        public static Category GetCategory(Document document, BuiltInCategory category)
        {
            return GetCategory(document, (int)category);
        }

        public static Category GetCategory(Document document, ElementId categoryId)
        {
            return categoryId == null ? null : GetCategory(document, categoryId.IntegerValue);
        }

        /// <summary>The document's category with the id, or null.</summary>
        public static Category GetCategory(Document document, int categoryId)
        {
            foreach (Category category in document.Settings.Categories)
                if (category.Id.IntegerValue == categoryId) return category;
            return null;
        }

        public static BuiltInCategory GetBuiltInCategory(Category category)
        {
            return category == null ? BuiltInCategory.INVALID : (BuiltInCategory)category.Id.IntegerValue;
        }

        /// <summary>The distinct categories of the elements, in order of first appearance.</summary>
        public static List<Category> ExtractAvailableCategoriesFromElements(List<Element> elements)
        {
            List<Category> result = new List<Category>();
            foreach (Element element in elements)
                if (element != null && element.Category != null && !result.Any(c => c.Id == element.Category.Id))
                    result.Add(element.Category);
            return result;
        }

        /// <summary>Only the categories to which parameters can be bound.</summary>
        public static List<Category> FilterOutCategoriesWHichDoNotAllowBounding(List<Category> categories)
        {
            return categories.Where(c => c.AllowsBoundParameters).ToList();
        }

        /// <summary>True when the element is placed (not a type) and its category is a model category among the document's categories.</summary>
        public static bool IsElementOfModelCategory(Element element, Categories categories)
        {
            if (element == null || element.Category == null || element is ElementType) return false;
            Category category = GetCategory(element.Document, element.Category.Id);
            return category != null && category.CategoryType == CategoryType.Model;
        }
    }
}
