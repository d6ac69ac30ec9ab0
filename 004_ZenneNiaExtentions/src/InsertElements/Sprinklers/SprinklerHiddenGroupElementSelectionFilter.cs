/*
 * Selection filter that accepts only family instances of one fixed category that the RvtGroup
 * helpers report as grouped, and never accepts a reference.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI.Selection;
using ZenneNia.Extentions.InsertElements.Grouping;

namespace ZenneNia.Extentions.InsertElements.Sprinklers
{
    /// <summary>
    /// Sprinkler element that defines group element for filtration on picking.
    /// </summary>
    public class SprinklerHiddenGroupElementSelectionFilter : ISelectionFilter
    {
        /// <summary>
        /// Allows grouped sprinkler elements into pick pool
        /// </summary>
        public bool AllowElement(Element element)
        {
            if (element != null)
            {
                // Elements with no category are rejected before the category id is read.
                if (element.Category == null)
                {
                    return false;
                }

                if (element.Category.Id.IntegerValue == -2008099)
                {
                    if (element is FamilyInstance)
                    {
                        FamilyInstance fi = element as FamilyInstance;
                        if (fi != null)
                        {
                            // Any exception from the group lookups counts as not grouped.
                            try
                            {
                                // A group id or a group value other than its sentinel string is
                                // enough to accept the element. If both calls return their
                                // sentinels, the element counts as ungrouped and falls to the
                                // final false.
                                if (Grouping.RvtGroup.GetGroupID(fi) != "--INVALID--")
                                {
                                    return true;
                                }

                                if (Grouping.RvtGroup.GetGroup(fi) != "-INVALID_GROUP-")
                                {
                                    return true;
                                }
                            }
                            catch
                            {
                            }
                        }
                    }
                }

                return false;
            }

            return false;
        }

        /// <summary>
        /// Do not allow any model elements selection.
        /// </summary>
        public bool AllowReference(Reference refer, XYZ point)
        {
            // Always false, so no face, edge or point reference can be picked.
            return false;
        }
    }
}
