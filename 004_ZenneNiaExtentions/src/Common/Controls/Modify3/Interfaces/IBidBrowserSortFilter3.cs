/*
 * Contract exposing a settable SortFilterController3 for a browser's sorting and filtering.
 */
using ZenneNia.Extentions.Common.Controls.Modify3.Controllers;

namespace ZenneNia.Extentions.Common.Controls.Modify3.Interfaces
{
    public interface IBidBrowserSortFilter3
    {
        SortFilterController3 SortFilterController { get; set; }
    }
}
