/*
 * Folds the groups of a saved grouping's fields into one ElementFieldGroups flag value: each field
 * name is looked up in the filter, and each of its group names is mapped to a flag and OR-ed in.
 */
using TelveTor.Global;

namespace ZenneNia.Extentions.Common.Controls.DataSerializations
{
    public static class GroupUtils
    {
        /// <summary>
        /// The field groups of the selected fields, for a grouping saved without groups: each
        /// selected field adds the flags of the groups it belongs to in the filter.
        /// </summary>
        public static ElementFieldGroups GetAgregattedGroupsFromFields(ElementFilterSelected filterSelected, ElementFilter filter)
        {
            // Starting at zero means an empty field list yields no groups.
            ElementFieldGroups groups = 0;
            foreach (string fieldName in filterSelected.Fields)
            {
                Field field = filter.GetField(fieldName);
                // Names the filter does not know, and fields without groups, add nothing.
                if (field == null || field.GroupCollection == null)
                    continue;
                // OR-ing keeps a group shared by several fields set once; fields in Common and in
                // Host give Common | Host.
                foreach (string group in field.GroupCollection)
                    groups |= GetFieldGroup(group);
            }
            return groups;
        }

        private static ElementFieldGroups GetFieldGroup(string group)
        {
            switch (group)
            {
                case GlobalConstantsBid.GroupingCategory_Architectural: return ElementFieldGroups.Architectural;
                case GlobalConstantsBid.GroupingCategory_Common: return ElementFieldGroups.Common;
                case GlobalConstantsBid.GroupingCategory_Host: return ElementFieldGroups.Host;
                case GlobalConstantsBid.GroupingCategory_Mechanical: return ElementFieldGroups.Mechanical;
                case GlobalConstantsBid.GroupingCategory_Costs: return ElementFieldGroups.Costs;
                case GlobalConstantsBid.GroupingCategory_Assembly: return ElementFieldGroups.Assembly;
            }
            // An unknown group name gives zero, which leaves the accumulated flags unchanged.
            return 0;
        }
    }
}
