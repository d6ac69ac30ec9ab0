using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;

namespace TelveTor.ElementUtils
{
    public static class ScheduleUtils
    {
        /// <summary>The category a schedule of the categories is made for: theirs when there is one, else none (a multi-category schedule).</summary>
        public static ElementId GetCategoryIdForSchedule(IEnumerable<Category> categories)
        {
            List<Category> list = categories == null ? new List<Category>() : categories.Where(c => c != null).ToList();
            return list.Count == 1 ? list[0].Id : ElementId.InvalidElementId;
        }
    }
}
