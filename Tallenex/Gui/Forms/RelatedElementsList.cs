using System.Collections.Generic;
using Autodesk.Revit.DB;

namespace Tallenex.Gui.Forms
{
    /// <summary>An element with the elements related to it (e.g. a room and its doors) and a tag of the caller's.</summary>
    public class RelatedElementsList
    {
        public RelatedElementsList(Element mainElement)
        {
            MainElement = mainElement;
        }

        public Element MainElement { get; }

        public List<Element> RelatedElements { get; } = new List<Element>();

        public object AdditionalObject { get; set; }

        public void AddRelatedElement(Element element)
        {
            RelatedElements.Add(element);
        }
    }
}
