using System.Collections.Generic;
using Autodesk.Revit.DB;

namespace TelveTor.ElementExtentions
{
    /// <summary>Grouping of elements into a tree by fields, and the categories each kind of table takes.</summary>
    public class ElementsFilter
    {
        /// <summary>One level of a grouping tree: the field grouped by, and the level below it (null at the last).</summary>
        public class GroupingNodeInfo
        {
            public string filterTypeString;
            public GroupingNodeInfo NextLevelInfo;
        }

        public static class MyCategories
        {
            public enum CategorySetType
            {
                /// <summary>Categories of model elements that are counted in quantity (BID) tables.</summary>
                BID
            }

            /// <summary>Categories that are no countable building elements: spatial, datum, annotation and data categories.</summary>
            private static readonly HashSet<int> NotCounted = new HashSet<int>
            {
                (int)BuiltInCategory.OST_Rooms, (int)BuiltInCategory.OST_Areas, (int)BuiltInCategory.OST_MEPSpaces,
                (int)BuiltInCategory.OST_Lines, (int)BuiltInCategory.OST_CLines, (int)BuiltInCategory.OST_Grids,
                (int)BuiltInCategory.OST_Views, (int)BuiltInCategory.OST_Materials, (int)BuiltInCategory.OST_ProjectInformation,
                (int)BuiltInCategory.OST_RvtLinks, (int)BuiltInCategory.OST_IOSModelGroups, (int)BuiltInCategory.OST_GenericAnnotation,
                (int)BuiltInCategory.OST_DetailComponents, (int)BuiltInCategory.OST_LegendComponents
            };

            public static bool IsCategoryAllowed(int categoryId, CategorySetType type)
            {
                return categoryId != (int)BuiltInCategory.INVALID && !NotCounted.Contains(categoryId);
            }
        }
    }
}
