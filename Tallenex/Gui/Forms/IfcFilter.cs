using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI.Selection;

namespace Tallenex.Gui.Forms
{
    /// <summary>Lets a pick take only elements of the given categories; references are allowed as the caller says.</summary>
    public class IfcFilter : ISelectionFilter
    {
        private readonly BuiltInCategory[] categories;
        private readonly bool allowReference;

        public IfcFilter(BuiltInCategory[] categories, bool allowReference)
        {
            this.categories = categories;
            this.allowReference = allowReference;
        }

        public bool AllowElement(Element elem)
        {
            return elem?.Category != null && categories.Contains((BuiltInCategory)elem.Category.Id.IntegerValue);
        }

        public bool AllowReference(Reference reference, XYZ position)
        {
            return allowReference;
        }
    }
}
