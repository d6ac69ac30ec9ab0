/*
 * Contract exposing a settable SortFilterController2 for sorting and filtering.
 */
using ZenneNia.Extentions.Common.Controls.Modify2.Controllers;

namespace ZenneNia.Extentions.Common.Interfaces
{
    public interface IBidBrowserSortFilter2
    {
        SortFilterController2 SortFilterController { get; set; }
    }
}
