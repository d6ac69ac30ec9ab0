/*
 * Declares AnyCategoryBindingController, a public class in the virtual grid binding namespace that
 * has no members and implements no interface.
 */
using System.Windows.Forms;
using Autodesk.Revit.DB;
using ZenneNia.Extentions;
using ZenneNia.Extentions.InsertElements.VirtualGrid;
using ZenneNia.Extentions.InsertElements.Grouping;
using TelveTor.DebugUtilities;


namespace ZenneNia.Extentions.InsertElements.VirtualGrid.Binding
{
    public class AnyCategoryBindingController
    {
    }
}
