/*
 * Contract for collecting the elements that intersect a given element into a list passed by
 * reference, using element-to-space and space-to-elements maps; the sprinkler variant also takes a
 * default radius.
 */
using System.Collections.Generic;
using Autodesk.Revit.DB;

namespace ZenneNia.Extentions.Common.InterferenceCheck.WithTable
{
    public interface I_InterferenceRun
    {
        void RunInterferenceCheckForSelectedSprinkler(Element element,
            ref List<Element> intersectingElements, double defaultRadius, Dictionary<int, int> elementSpaceDictionary, 
            Dictionary<int, List<ElementId>> spaceElementsDictionary);

        void RunInterferenceCheckForElement(Element element,
            ref List<Element> intersectingElements, Dictionary<int, int> elementSpaceDictionary,
            Dictionary<int, List<ElementId>> spaceElementsDictionary);
    }
}
