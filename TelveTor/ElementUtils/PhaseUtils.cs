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
            Phase phase = null;
            Parameter parameter = element.get_Parameter(BuiltInParameter.ROOM_PHASE_ID) ?? element.get_Parameter(BuiltInParameter.PHASE_CREATED);
            if (parameter != null && parameter.StorageType == StorageType.ElementId)
                phase = document.GetElement(parameter.AsElementId()) as Phase;
            if (phase == null) phase = document.GetElement(element.CreatedPhaseId) as Phase;
            if (phase == null && document.Phases.Size > 0) phase = document.Phases.Cast<Phase>().Last();
            return phase;
        }
    }
}
