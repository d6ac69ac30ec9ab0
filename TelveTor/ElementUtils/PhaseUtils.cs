using System.Linq;
using Autodesk.Revit.DB;

namespace TelveTor.ElementUtils
{
    public static class PhaseUtils
    {
        /// <summary>The phase the element was created in (a room's or space's own phase), else the document's last phase.</summary>
        public static Phase GetPhase(this Element element)
        {
            if (element == null) return null;
            Document document = element.Document;
            Parameter parameter = element.get_Parameter(BuiltInParameter.ROOM_PHASE_ID) ?? element.get_Parameter(BuiltInParameter.PHASE_CREATED);
            Phase phase = parameter != null && parameter.StorageType == StorageType.ElementId ? document.GetElement(parameter.AsElementId()) as Phase : null;
            return phase ?? new FilteredElementCollector(document).OfClass(typeof(Phase)).Cast<Phase>().LastOrDefault();
        }
    }
}
