using Autodesk.Revit.DB;

namespace ZenneNia.Extentions.Utilities
{
    public static class Utilities
    {
        /// <summary>
        /// The category's name in the document; a category the document lacks gives its enum name.
        /// </summary>
        public static string GetLabelFor(Document document, BuiltInCategory category)
        {
            Category found = document.Settings.Categories[category];
            return found != null ? found.Name : category.ToString();
        }
    }
}
