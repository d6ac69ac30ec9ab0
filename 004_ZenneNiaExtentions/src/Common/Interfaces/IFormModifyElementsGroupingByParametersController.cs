/*
 * Contract for initializing a controller against an element browser passed by reference.
 */
using ZenneNia.Extentions.Common.Controls;

namespace ZenneNia.Extentions.Common.Interfaces
{
    public interface IFormModifyElementsGroupingByParametersController
    {
        void InitController(ref ElementBrowserModify2 elementBrowser);
    }
}
