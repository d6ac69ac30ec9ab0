using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;

namespace TelveTor.ElementUtils
{
    /// <summary>Nested (shared) family instances.</summary>
    public static class SubComponentsUtils
    {
        public static List<Element> GetSubComponents(FamilyInstance instance)
        {
            return instance.GetSubComponentIds().Select(id => instance.Document.GetElement(id)).Where(e => e != null).ToList();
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
