using Autodesk.Revit.DB;
using Autodesk.Revit.UI.Selection;
using ZenneNia.Extentions.InsertElements.Grouping;

namespace ZenneNia.Extentions.InsertElements.VirtualGrid
{
    /// <summary>
    /// Accepts family instances of any category that belong to a hidden group: a virtual grid (by
    /// its group id) or a group placed on one (by its group name). Only whole elements are picked.
    /// </summary>
    public class HiddenGroupElementSelectionFilter : ISelectionFilter
    {
        public bool AllowElement(Element element)
        {
            FamilyInstance fi = element as FamilyInstance;
            if (fi == null)
                return false;
            try
            {
                return RvtGroup.IsElementBelongingToAnyGroup(fi);
            }
            catch
            {
                return false;
            }
        }

        public bool AllowReference(Reference reference, XYZ position)
        {
            return false;
        }
    }
}
