/*
 * Contract for filling element and spatial-element lookups used by interference checks; the
 * selected element list and the element-to-space map are passed by reference, and the document is
 * optional.
 */
using System.Collections.Generic;
using Autodesk.Revit.DB;

namespace ZenneNia.Extentions.Common.InterferenceCheck.WithTable
{
    public interface I_InterferenceElementFillManager
    {
        void FillSpatialElementCategoriesList(Dictionary<int, Dictionary<int, List<Element>>> spatialCategoryElements, 
            Dictionary<int, SpatialElement> spatialElementsDictionary, 
            ref List<Element> selectedElements, 
            ref Dictionary<int, int> elementSpaceDictionary,
            Document doc = null);
    }
}
