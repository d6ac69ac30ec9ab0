/*
 * Turns lists and sets of elements into their ids, either as plain integers or as ElementId
 * values.
 */
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;

namespace TelveTor.ElementUtils
{
    public static class GeneralUtils
    {
        public static List<int> GetElementIds(List<Element> elements)
        {
            // Null entries are dropped, so the result can be shorter than the input list.
            return elements.Where(e => e != null).Select(e => e.Id.IntegerValue).ToList();
        }

        public static List<ElementId> ConvertToListOfIds(ElementSet elements)
        {
            return elements.Cast<Element>().Select(e => e.Id).ToList();
        }
    }
}
