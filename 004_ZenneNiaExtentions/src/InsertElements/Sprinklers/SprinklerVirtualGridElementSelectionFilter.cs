/*
 * Selection filter that accepts elements of one fixed category whose family type carries the
 * sprinkler value in the virtual grid sub-component parameter. The check works on a placed
 * FamilyInstance or on a FamilySymbol picked from a panel. All references are rejected.
 */
using System.Collections.Generic;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI.Selection;
using TelveTor.ElementUtils;
using ZenneNia.Extentions.InsertElements.VirtualGrid;

namespace ZenneNia.Extentions.InsertElements.Sprinklers
{
    /// <summary>
    /// Virtual grid element selection filter.
    /// </summary>
    public class SprinklerVirtualGridElementSelectionFilter : ISelectionFilter
    {
        /// <summary>
        /// Allows Virtual grid element into pick pool
        /// </summary>
        public bool AllowElement(Element element)
        {
            if (element != null)
            {
                if (element.Category == null)
                {
                    return false;
                }

                // Two conditions - when we pick mark FamilyInstance and when we pick symbol from floating or catalog panel.
                if (element.Category.Id.IntegerValue == -2000151)
                {
                    // For an instance, only a standalone one qualifies: GetSubComponents must
                    // return null and SuperComponent must be null. Nested family parts and
                    // instances that hold nested parts are therefore both rejected.
                    if (element is FamilyInstance)
                    {
                        FamilyInstance fi = element as FamilyInstance;
                        List<Element> subComponents = SubComponentsUtils.GetSubComponents(fi);

                        if (fi != null && subComponents == null && fi.SuperComponent == null)    // sub components does not counts !!
                        {
                            try
                            {
                                // The parameter is read from the instance's Symbol, not from the
                                // instance itself. Any exception here is caught and the element is
                                // rejected.
                                if (fi.Symbol.GetParameter(GlobalParametersVG.VirtualGridSubComponentParameter).AsString() == GlobalParametersVG.VirtualGridSubComponentParameterValueSprinkler)
                                {
                                    return true;
                                }
                            }
                            catch
                            {
                                // Not mark
                            }
                        }
                    }
                    else if (element is FamilySymbol)
                    {
                        FamilySymbol symbol = element as FamilySymbol;

                        if (symbol != null)
                        {
                            try
                            {
                                // A symbol is checked directly, with the same string comparison
                                // and the same rejection on exception.
                                if (symbol.GetParameter(GlobalParametersVG.VirtualGridSubComponentParameter).AsString() == GlobalParametersVG.VirtualGridSubComponentParameterValueSprinkler)
                                {
                                    return true;
                                }
                            }
                            catch
                            {
                                // Not mark
                            }
                        }
                    }
                }
            }

            // Reached by null elements, other categories, other element types and failed parameter
            // checks.
            return false;
        }
        /// <summary>
        /// Do not allow any model elements selection.
        /// </summary>
        public bool AllowReference(Reference refer, XYZ point)
        {
            return false;
        }
    }
}
