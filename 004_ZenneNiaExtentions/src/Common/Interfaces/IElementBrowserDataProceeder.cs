/*
 * Initializes an element browser from a form, the Revit UI application, the documents, all
 * elements and the selected set, and reports success as a bool; the browser is passed by reference
 * so it can be assigned.
 */
using System.Collections.Generic;
using System.Windows.Forms;
using Autodesk.Revit.UI;
using ZenneNia.Extentions.Common.Controls;
using TelveTor.ElementExtentions;

namespace ZenneNia.Extentions.Common.Interfaces
{
    /// <summary>
    /// Interface to prepare ElementBrowser for work.
    /// </summary>
    public interface IElementBrowserDataProceeder
    {
        bool InitElementBrowserData(Form form, UIApplication uiApp, List<Autodesk.Revit.DB.Document> allDocuments, List<ElementInfoCS> elements, HashSet<ElementInfoCS> selectedElements, ref ElementBrowserModify2 elementBrowser);
    }
}
