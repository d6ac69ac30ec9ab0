/*
 * Reads the part type parameter of the symbol's family as an integer and casts it to PartType; it
 * gives Undefined when the family has no such parameter.
 */
using Autodesk.Revit.DB;

namespace TelveTor.ElementUtils
{
    public static class PartTypeUtils
    {
        public static PartType GetPartType(FamilySymbol symbol)
        {
            Parameter parameter = symbol.Family.get_Parameter(BuiltInParameter.FAMILY_CONTENT_PART_TYPE);
            return parameter == null ? PartType.Undefined : (PartType)parameter.AsInteger();
        }
    }
}
