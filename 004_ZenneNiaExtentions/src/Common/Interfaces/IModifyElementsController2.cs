/*
 * Contract for initializing a controller against a by-reference element browser.
 */
using ZenneNia.Extentions.Common.Controls;

namespace ZenneNia.Extentions.Common.Interfaces
{
    public interface IModifyElementsController2
    {
        void InitController(ref ElementBrowserModify2 elementBrowser);
    }
}
