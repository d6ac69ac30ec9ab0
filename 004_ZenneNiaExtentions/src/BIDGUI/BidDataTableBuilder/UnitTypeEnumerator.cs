/*
 * Groups every ParameterType value except Invalid and FamilyType under a discipline taken from the
 * start of its name. The result is the dictionary the parameter dialog fills its discipline and
 * type combos from.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;

namespace ZenneNia.Extentions.BIDGUI.BidDataTableBuilder
{
    /// <summary>The parameter types a new parameter can have, by discipline (the prefix of the type's name, HVAC, Electrical, Piping ..., else Common).</summary>
    public static class UnitTypeEnumerator
    {
        /// <summary>
        /// Prefixes are matched case-sensitively with StartsWith, and the first match in this order
        /// wins. Names matching none go to Common.
        /// </summary>
        private static readonly string[] Disciplines = { "HVAC", "Electrical", "Piping", "Structural" };

        public static Dictionary<string, List<ParameterType>> GetGroupedParameterTypesByUnitGroup(Document document)
        {
            Dictionary<string, List<ParameterType>> groups = new Dictionary<string, List<ParameterType>>();
            foreach (ParameterType type in Enum.GetValues(typeof(ParameterType)).Cast<ParameterType>()
                .Where(t => t != ParameterType.Invalid && t != ParameterType.FamilyType))
            {
                string group = Disciplines.FirstOrDefault(d => type.ToString().StartsWith(d)) ?? "Common";
                // A group is created when its first type is met, so a discipline with no matching
                // type gets no key.
                if (!groups.ContainsKey(group))
                    groups[group] = new List<ParameterType>();
                groups[group].Add(type);
            }
            return groups;
        }
    }
}
