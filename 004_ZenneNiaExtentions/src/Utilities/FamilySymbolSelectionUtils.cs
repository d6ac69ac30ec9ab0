using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Tallenex.Mui;
using TelveTor.ElementExtentions;

namespace ZenneNia.Extentions.Utilities
{
    /// <summary>
    /// Asks the user for a family type; each returns null when the user cancels.
    /// </summary>
    public static class FamilySymbolSelectionUtils
    {
        /// <summary>
        /// One of the given types, listed as "category: family: type" in that order.
        /// </summary>
        public static FamilySymbol PromptToSelectFamilySymbol(UIApplication uiApp, string caption, List<FamilySymbol> symbols)
        {
            List<KeyValuePair<string, object>> items = symbols
                .Select(s => new KeyValuePair<string, object>(
                    (s.Category != null ? s.Category.Name + ": " : "") + s.Family.Name + ": " + s.Name, s))
                .OrderBy(i => i.Key)
                .ToList();
            using (FormListSelector form = new FormListSelector(items) { Text = caption })
            {
                if (form.ShowDialog() != DialogResult.OK)
                    return null;
                return form.SelectedId as FamilySymbol;
            }
        }

        /// <summary>
        /// A type of the category, chosen among its families.
        /// </summary>
        public static FamilySymbol PromptUserToSelectFamilySymbol(UIApplication uiApp, BuiltInCategory category, string caption)
        {
            using (CategoryBrowserForm form = new CategoryBrowserForm())
            {
                form.InitializeForTypeChange(uiApp, new ElementId(category), null);
                return Prompt(uiApp, form, caption);
            }
        }

        /// <summary>
        /// A type of the category for an opening; the controller keeps the type name pattern the form
        /// lets the user edit.
        /// </summary>
        public static FamilySymbol PromptUserToSelectFamilySymbolOpening(UIApplication uiApp, BuiltInCategory category, string caption, CategoryBrowserController controller)
        {
            using (CategoryBrowserForm form = new CategoryBrowserForm())
            {
                form.Initialize(uiApp, new ElementId(category), null, null, controller);
                return Prompt(uiApp, form, caption);
            }
        }

        private static FamilySymbol Prompt(UIApplication uiApp, CategoryBrowserForm form, string caption)
        {
            form.SetFormCaption(caption);
            if (form.ShowDialog() != DialogResult.OK || form.SelectedElementId == null)
                return null;
            return uiApp.ActiveUIDocument.Document.GetElement(form.SelectedElementId) as FamilySymbol;
        }
    }
}
