/*
 * Null-or-empty tests for collections, written as extension methods so they can also be called on
 * a null reference.
 */
using System.Collections.Generic;
using System.Linq;

namespace TelveTor.ElementUtils
{
    public static class CollectionUtils
    {
        public static bool IsNullOrEmpty<T>(this IEnumerable<T> collection)
        {
            return collection == null || !collection.Any();
        }

        public static bool IsNullOrEmptyIList<T>(this IList<T> list)
        {
            return list == null || list.Count == 0;
        }
    }
}
