/*
 * Contract for initializing this controller against an element browser that is passed by
 * reference.
 */
using ZenneNia.Extentions.Common.Controls;

namespace ZenneNia.Extentions.Common.Interfaces
{
    public interface IFormModifyElementsGroupingByParametersControllerCompact
    {
        void InitController(ref ElementBrowserModify2 elementBrowser);
    }
}
