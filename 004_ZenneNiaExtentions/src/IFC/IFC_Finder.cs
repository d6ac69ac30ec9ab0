using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using ZenneNia.Extentions.Common.Openings;

namespace ZenneNia.Extentions.IFC
{
    /// <summary>
    /// Finds the elements that an IFC import brought in as family instances of the run categories.
    /// </summary>
    public static class IFC_Finder
    {
        /// <summary>The family instances of the cutting categories that carry an IFC shape, in every document.</summary>
        public static List<Element> GetIfcElements(List<Document> documents)
        {
            List<Element> elements = new List<Element>();
            foreach (Document document in documents.Where(d => d != null))
            {
                elements.AddRange(new FilteredElementCollector(document).OfClass(typeof(FamilyInstance))
                    .Where(ElementChecker.IsElementIFCElement));
            }
            return elements;
        }
    }
}
