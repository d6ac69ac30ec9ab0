using System;
using System.Data;
using System.Linq;

namespace ZenneNia.Extentions.Common.Controls
{
    public static class DataColumnCollectionExtensions
    {
        /// <summary>Whether a column of the name is there, its case ignored or not.</summary>
        public static bool Contains(this DataColumnCollection columns, string name, bool ignoreCase)
        {
            StringComparison comparison = ignoreCase ? StringComparison.OrdinalIgnoreCase : StringComparison.Ordinal;
            return columns.Cast<DataColumn>().Any(column => string.Equals(column.ColumnName, name, comparison));
        }
    }
}
