/*
 * Reads, changes and prompts for the user's selection in the active Revit document. Several
 * readers go through GetElementsSelected(UIDocument), which resolves the selected ids to elements;
 * they then filter by category, comparing integer ids. The Select methods write back through
 * Selection.SetElementIds. The pick methods turn a user cancellation into false or null. The
 * skylight checks resolve integer ids to window family instances and read the skylight parameter
 * on each instance's type or family.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;

namespace TelveTor.ElementUtils
{
    /// <summary>The user's current selection and picking in the model.</summary>
    public static class SelectionUtils
    {
        public static List<Element> GetElementsSelected(Document document)
        {
            // Wraps the database document in a new UIDocument so that its selection can be read.
            return GetElementsSelected(new UIDocument(document));
        }

        public static List<Element> GetElementsSelected(UIDocument document)
        {
            // Ids whose element no longer resolves are dropped, so the list can be shorter than
            // the selection.
            return document.Selection.GetElementIds().Select(id => document.Document.GetElement(id)).Where(e => e != null).ToList();
        }

        /// <summary>The selected elements of the category that are of the given class.</summary>
        public static List<Element> GetElementsSelected(UIApplication application, BuiltInCategory category, Type type)
        {
            // Elements without a category never match. A null type accepts any class.
            return GetElementsSelected(application.ActiveUIDocument)
                .Where(e => e.Category != null && e.Category.Id.IntegerValue == (int)category && (type == null || type.IsInstanceOfType(e)))
                .ToList();
        }

        /// <summary>The selected elements whose categories are among categoryIds.</summary>
        public static List<Element> GetElementsFromSelection(UIDocument document, ICollection<int> categoryIds)
        {
            return GetElementsSelected(document)
                .Where(e => e.Category != null && categoryIds.Contains(e.Category.Id.IntegerValue))
                .ToList();
        }

        /// <summary>The first selected element, or null.</summary>
        public static Element GetElementSelected(UIApplication application)
        {
            // This is the first element in the order the selection returns its ids.
            return GetElementsSelected(application.ActiveUIDocument).FirstOrDefault();
        }

        /// <summary>The element the user selected before the command (to find the space it is in), or null.</summary>
        public static Element GetElementInSpace(UIDocument document)
        {
            return GetElementsSelected(document).FirstOrDefault();
        }

        public static bool IsSelectionEmpy(UIDocument document)
        {
            // This counts raw ids rather than resolved elements, so ids that no longer resolve
            // still make the selection non-empty.
            return document.Selection.GetElementIds().Count == 0;
        }

        public static void ClearSelection(UIDocument document)
        {
            document.Selection.SetElementIds(new List<ElementId>());
        }

        public static bool IsMultipleCategoriesSelected(UIDocument document)
        {
            return IsMultipleCategories(GetElementsSelected(document));
        }

        public static bool IsMultipleCategoriesSelected(ElementSet elements)
        {
            // A null set counts as empty and gives false.
            return IsMultipleCategories(elements == null ? new List<Element>() : elements.Cast<Element>());
        }

        private static bool IsMultipleCategories(IEnumerable<Element> elements)
        {
            // An element with no category counts as 0. For example, one uncategorized element and
            // one wall give two distinct values, which gives true. An empty selection gives false.
            return elements.Select(e => e.Category == null ? 0 : e.Category.Id.IntegerValue).Distinct().Count() > 1;
        }

        /// <summary>Selects the elements, replacing the selection (replace true) or adding to it.</summary>
        public static void SelectElements<T>(UIDocument document, List<T> elements, bool replace) where T : Element
        {
            // With replace false the current ids are kept and new ones appended. For example,
            // current {A,B} with elements [B,C] becomes {A,B,C}, while replace true gives {B,C}.
            List<ElementId> ids = replace ? new List<ElementId>() : document.Selection.GetElementIds().ToList();
            foreach (T element in elements)
                if (element != null && !ids.Contains(element.Id)) ids.Add(element.Id);
            document.Selection.SetElementIds(ids);
        }

        /// <summary>Selects the elements of the category, replacing the selection (replace true) or adding to it.</summary>
        public static void SelectElementsByCategory(UIDocument document, Category category, bool replace)
        {
            // This collects every non-type element of the category in the whole document, not only
            // in the active view.
            List<Element> elements = new FilteredElementCollector(document.Document).OfCategoryId(category.Id).WhereElementIsNotElementType().ToElements().ToList();
            SelectElements(document, elements, replace);
        }

        /// <summary>Lets the user pick one element, which becomes the selection; false when cancelled.</summary>
        public static bool PickOne(UIDocument document)
        {
            try
            {
                // Pressing Escape makes PickObject throw OperationCanceledException, which is
                // caught below and turned into false.
                Reference reference = document.Selection.PickObject(ObjectType.Element);
                if (reference == null) return false;
                document.Selection.SetElementIds(new List<ElementId> { reference.ElementId });
                return true;
            }
            catch (Autodesk.Revit.Exceptions.OperationCanceledException)
            {
                return false;
            }
        }

        /// <summary>Lets the user select elements with a rectangle, which become the selection; false when none.</summary>
        public static bool WindowSelect(UIDocument document, string prompt)
        {
            try
            {
                // The selection is replaced even when the rectangle catches nothing, which clears
                // it and returns false.
                IList<Element> elements = document.Selection.PickElementsByRectangle(prompt ?? "");
                document.Selection.SetElementIds(elements.Select(e => e.Id).ToList());
                return elements.Count > 0;
            }
            catch (Autodesk.Revit.Exceptions.OperationCanceledException)
            {
                return false;
            }
        }

        /// <summary>
        /// Lets the user pick one element allowed by filter. A cancelled pick gives null when
        /// nullOnCancel is true, else the cancellation is passed on.
        /// </summary>
        public static Element PromptUserToSelectInModel(UIDocument document, ObjectType objectType, ISelectionFilter filter, string prompt, bool nullOnCancel = true)
        {
            try
            {
                // A null filter uses the unfiltered overload, so any object of the given type can
                // be picked.
                Reference reference = filter == null
                    ? document.Selection.PickObject(objectType, prompt ?? "")
                    : document.Selection.PickObject(objectType, filter, prompt ?? "");
                return reference == null ? null : document.Document.GetElement(reference);
            }
            catch (Autodesk.Revit.Exceptions.OperationCanceledException)
            {
                if (nullOnCancel) return null;
                // A bare throw passes the original cancellation on, so the caller's own handler
                // can stop the command.
                throw;
            }
        }

        /// <summary>As above; clickPoint receives the point where the element was picked.</summary>
        public static Element PromptUserToSelectInModel(UIDocument document, ObjectType objectType, ISelectionFilter filter, string prompt, ref XYZ clickPoint, bool nullOnCancel)
        {
            try
            {
                Reference reference = filter == null
                    ? document.Selection.PickObject(objectType, prompt ?? "")
                    : document.Selection.PickObject(objectType, filter, prompt ?? "");
                if (reference == null) return null;
                // clickPoint is set only on a successful pick; after a cancel it keeps the
                // caller's value.
                clickPoint = reference.GlobalPoint;
                return document.Document.GetElement(reference);
            }
            catch (Autodesk.Revit.Exceptions.OperationCanceledException)
            {
                if (nullOnCancel) return null;
                throw;
            }
        }

        public static bool isAllSelectedSkylights(List<int> elementIds, UIApplication application)
        {
            List<Element> windows = GetWindows(elementIds, application);
            // An empty list gives false because of the Count check. If any id is not a window
            // instance, the counts differ. For example, ids [10,11] where 11 is a door give one
            // window against two ids, which is false.
            return windows.Count > 0 && windows.Count == elementIds.Count && windows.All(IsSkylight);
        }

        public static bool isAtLeastOneSkylightAndOneWindow(List<int> elementIds, UIApplication application)
        {
            List<Element> windows = GetWindows(elementIds, application);
            // Ids that are not windows are ignored here. True needs at least one skylight and at
            // least one ordinary window among the rest.
            return windows.Any(IsSkylight) && windows.Any(w => !IsSkylight(w));
        }

        private static List<Element> GetWindows(List<int> elementIds, UIApplication application)
        {
            Document document = application.ActiveUIDocument.Document;
            // An id that does not resolve fails the FamilyInstance test, so only window family
            // instances remain.
            return elementIds.Select(id => CollectorUtils.GetElement(document, id))
                .Where(e => e is FamilyInstance && e.Category != null && e.Category.Id.IntegerValue == (int)BuiltInCategory.OST_Windows)
                .ToList();
        }

        /// <summary>A window whose family (or type) is marked as a skylight.</summary>
        private static bool IsSkylight(Element window)
        {
            // GetWindows keeps only FamilyInstance elements, so this cast holds for its results.
            FamilySymbol symbol = ((FamilyInstance)window).Symbol;
            if (symbol == null) return false;
            // The type is checked first and then its family. A nonzero value on either marks the
            // window as a skylight.
            return symbol.GetParameterValueAsInteger(BuiltInParameter.FAMILY_TYPE_IS_SKYLIGHT, 0) != 0
                || (symbol.Family != null && symbol.Family.GetParameterValueAsInteger(BuiltInParameter.FAMILY_TYPE_IS_SKYLIGHT, 0) != 0);
        }
    }
}
