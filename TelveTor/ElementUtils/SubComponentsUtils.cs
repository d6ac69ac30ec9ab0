using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;

namespace TelveTor.ElementUtils
{
    /// <summary>Nested (shared) family instances.</summary>
    public static class SubComponentsUtils
    {
        /// <summary>The instances nested in the instance; null when it has none (its callers test for null).</summary>
        public static List<Element> GetSubComponents(FamilyInstance instance)
        {
            List<Element> found = instance.GetSubComponentIds().Select(id => instance.Document.GetElement(id)).Where(e => e != null).ToList();
            return found.Count == 0 ? null : found;
        }

        /// <summary>The element followed by the instances it is nested in, innermost first.</summary>
        public static void GetAllSuperComponents(Element element, ref List<Element> chain)
        {
            chain = new List<Element>();
            Element current = element;
            while (current != null && !chain.Any(e => e.Id == current.Id))
            {
                chain.Add(current);
                FamilyInstance instance = current as FamilyInstance;
                current = instance == null ? null : instance.SuperComponent;
            }
        }
    }
}
