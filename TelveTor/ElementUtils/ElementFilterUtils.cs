using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;

namespace TelveTor.ElementUtils
{
    public static class ElementFilterUtils
    {
        /// <summary>One category filter per category id (to be joined with LogicalOrFilter).</summary>
        public static IList<ElementFilter> GetCategoryFilter(ICollection<int> categoryIds)
        {
            return categoryIds.Select(id => (ElementFilter)new ElementCategoryFilter(new ElementId(id))).ToList();
        }

        /// <summary>The family types of the categories whose families are not placed on a wall (no wall was chosen to place them on).</summary>
        public static List<FamilySymbol> FilterOutByFamilyHostingBehaviour(HashSet<ElementId> categoryIds, Document document)
        {
            return GetSymbols(categoryIds, document).Where(s => HostUtils.GetFamilyHostingBehavior(s) != FamilyHostingBehavior.Wall).ToList();
        }

        /// <summary>The family types of the categories whose families are placed in one of the allowed ways.</summary>
        public static List<FamilySymbol> FilterOutByFamilyHostingBehaviour(HashSet<ElementId> categoryIds, Document document, List<FamilyHostingBehavior> allowed)
        {
            return GetSymbols(categoryIds, document).Where(s => allowed.Contains(HostUtils.GetFamilyHostingBehavior(s))).ToList();
        }

        private static IEnumerable<FamilySymbol> GetSymbols(HashSet<ElementId> categoryIds, Document document)
        {
            return new FilteredElementCollector(document).OfClass(typeof(FamilySymbol)).Cast<FamilySymbol>()
                .Where(s => s.Category != null && categoryIds.Contains(s.Category.Id));
        }
    }

    /// <summary>Elements are equal when they are the same element of the same document.</summary>
    public class ElementComparer<T> : IEqualityComparer<T> where T : Element
    {
        public static readonly ElementComparer<T> Instance = new ElementComparer<T>();

        public bool Equals(T x, T y)
        {
            if (ReferenceEquals(x, y)) return true;
            if (x == null || y == null) return false;
            return x.UniqueId == y.UniqueId && x.Document.Equals(y.Document);
        }

        public int GetHashCode(T element)
        {
            return element == null || element.UniqueId == null ? 0 : element.UniqueId.GetHashCode();
        }
    }
}
