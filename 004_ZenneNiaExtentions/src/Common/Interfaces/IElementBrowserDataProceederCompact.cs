/*
 * Same signature as IElementBrowserDataProceeder: it returns a success flag and takes the browser
 * by reference, so an implementation can create or replace it.
 */
using System.Collections.Generic;
using System.Windows.Forms;
using Autodesk.Revit.UI;
using ZenneNia.Extentions.Common.Controls;
using TelveTor.ElementExtentions;

namespace ZenneNia.Extentions.Common.Interfaces
{
    public interface IElementBrowserDataProceederCompact
    {
        bool InitElementBrowserData(Form form, UIApplication uiApp, List<Autodesk.Revit.DB.Document> allDocuments, List<ElementInfoCS> elements, HashSet<ElementInfoCS> selectedElements, ref ElementBrowserModify2 elementBrowser);
    }
}
