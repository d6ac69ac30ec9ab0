/*
 * Holds one UIApplication reference in a public field.
 */
using Autodesk.Revit.UI;

namespace ZenneNia.Extentions.Common.Controls.Modify3.Classes
{
  public class WrapeduiApp
  {
    public UIApplication uiApp;
  }
}
