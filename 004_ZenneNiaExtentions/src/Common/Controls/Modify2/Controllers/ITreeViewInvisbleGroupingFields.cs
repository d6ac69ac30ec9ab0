/*
 * Declares a settable list of grouping field names kept invisible.
 */
using System.Collections.Generic;

namespace ZenneNia.Extentions.Common.Controls.Modify2.Controllers
{
    internal interface ITreeViewInvisbleGroupingFields
    {
        List<string> InvisibleGroupingFields { get; set; }
    }
}
