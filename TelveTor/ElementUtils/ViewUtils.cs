using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

namespace TelveTor.ElementUtils
{
    /// <summary>Hiding, unhiding and showing elements in views.</summary>
    public static class ViewUtils
    {
        /// <summary>Hides in the view those elements that can be hidden and are visible.</summary>
        public static void HideElements(View view, ElementSet elements)
        {
            List<ElementId> ids = elements.Cast<Element>().Where(e => e.CanBeHidden(view) && !e.IsHidden(view)).Select(e => e.Id).ToList();
            if (ids.Count > 0) view.HideElements(ids);
        }

        /// <summary>Shows again in the view those elements that are hidden there.</summary>
        public static void UnHideElements(View view, ElementSet elements)
        {
            List<ElementId> ids = elements.Cast<Element>().Where(e => e.IsHidden(view)).Select(e => e.Id).ToList();
            if (ids.Count > 0) view.UnhideElements(ids);
        }

        /// <summary>Zooms the user's view to the elements.</summary>
        public static void ShowElements(UIDocument document, ElementSet elements)
        {
            if (elements.Size > 0) document.ShowElements(elements);
        }

        /// <summary>Selects the elements (of the first one's document) and zooms to them.</summary>
        public static void ShowAndSelectElements(List<Element> elements)
        {
            List<Element> present = elements.Where(e => e != null).ToList();
            if (present.Count == 0) return;
            UIDocument document = new UIDocument(present[0].Document);
            ElementSet shown = new ElementSet();
            foreach (Element element in present.Where(e => e.Document.Equals(document.Document))) shown.Insert(element);
            document.Selection.SetElementIds(shown.Cast<Element>().Select(e => e.Id).ToList());
            document.ShowElements(shown);
        }
    }
}
