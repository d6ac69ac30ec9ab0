using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

namespace TelveTor.ElementUtils
{
    /// <summary>The open document, its linked documents (DocumentUtils.Links.cs), and deletion of elements.</summary>
    public static partial class DocumentUtils
    {
        /// <summary>True when document is the one open in the user interface.</summary>
        public static bool IsActiveUIDocument(UIApplication application, Document document)
        {
            if (application == null || application.ActiveUIDocument == null) return false;
            return IsActiveUIDocument(application.ActiveUIDocument.Document, document);
        }

        /// <summary>True when both are the same document (an element of one can be used in the other).</summary>
        public static bool IsActiveUIDocument(Document activeDocument, Document document)
        {
            if (activeDocument == null || document == null) return false;
            return activeDocument.Equals(document);
        }

        /// <summary>True when the element belongs to another document than document (a linked model).</summary>
        public static bool IsElementLinked(Element element, Document document)
        {
            return element != null && !IsActiveUIDocument(document, element.Document);
        }

        public static void DeleteElement(Element element)
        {
            if (element != null) DeleteElement(element.Document, element.Id);
        }

        public static void DeleteElement(this Document document, Element element)
        {
            if (element != null) DeleteElement(document, element.Id);
        }

        public static void DeleteElement(this Document document, ElementId id)
        {
            if (document != null && id != null && id != ElementId.InvalidElementId && document.GetElement(id) != null)
                document.Delete(id);
        }

        public static void DeleteElement(this Document document, ElementSet elements)
        {
            if (elements == null) return;
            List<ElementId> ids = new List<ElementId>();
            foreach (Element element in elements) ids.Add(element.Id);
            foreach (ElementId id in ids) DeleteElement(document, id);
        }

        /// <summary>Deletes the elements with the given unique ids (or ids); missing ones are skipped.</summary>
        public static void DeleteElements(Document document, IEnumerable<string> ids)
        {
            foreach (string id in ids.ToList())
            {
                Element element = CollectorUtils.GetElement(document, id);
                if (element != null) DeleteElement(document, element.Id);
            }
        }
    }
}
