/*
 * Reads how a family, or a symbol's family, is hosted, and gives the host of an instance.
 */
using Autodesk.Revit.DB;

namespace TelveTor.ElementUtils
{
    public static class HostUtils
    {
        public static FamilyHostingBehavior GetFamilyHostingBehavior(FamilySymbol symbol)
        {
            // A null symbol gives None, the same as a family that lacks the parameter.
            return symbol == null ? FamilyHostingBehavior.None : GetFamilyHostingBehavior(symbol.Family);
        }

        /// <summary>What the family is placed on (its "Host" setting); None when unknown.</summary>
        public static FamilyHostingBehavior GetFamilyHostingBehavior(Family family)
        {
            if (family == null) return FamilyHostingBehavior.None;
            Parameter parameter = family.get_Parameter(BuiltInParameter.FAMILY_HOSTING_BEHAVIOR);
            // The stored integer is cast straight to the enum.
            return parameter == null ? FamilyHostingBehavior.None : (FamilyHostingBehavior)parameter.AsInteger();
        }

        public static Element GetHost(FamilyInstance instance)
        {
            // A null instance gives null instead of throwing.
            return instance == null ? null : instance.Host;
        }
    }
}
