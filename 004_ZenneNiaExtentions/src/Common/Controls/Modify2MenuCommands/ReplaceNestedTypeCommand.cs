/*
 * Lets the user swap the family type that elements reference through a FamilyType parameter.
 * IsAvailable checks whether any element has such a parameter. The grid overload gathers the
 * elements and the parameter name from a DataGridView and passes them to the list overload. That
 * overload reads the type currently referenced, asks the user to pick a family symbol of the same
 * category, and writes the new symbol's id to each element's parameter. A failure at any step
 * returns false.
 */
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Tallenex.Mui;
using TelveTor.ElementUtils;
using TelveTor.Geometry;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

namespace ZenneNia.Extentions.Common.Controls.Modify2MenuCommands
{
  public class ReplaceNestedTypeCommand
  {
    public static ToolStripMenuItem GetToolStripItem()
    {
      ToolStripMenuItem item = new ToolStripMenuItem();

      item.Name = "menuItemReplaceNestedType";
      item.Size = new System.Drawing.Size(203, 22);
      item.Text = Localization.GetString("menuItemReplaceNestedType");
      return item;
    }

    /// <summary>
    /// Returns true as soon as one element has the named parameter of type FamilyType, on the
    /// instance or on its type. Null elements, a blank name or an exception give false.
    /// </summary>
    public static bool IsAvailable(List<Element> elements, string parameterName)
    {
      try
      {
        if (elements != null && !string.IsNullOrWhiteSpace(parameterName))
        {
          bool isTypeParameter = false;
          foreach (Element e in elements)
          {
            Parameter par = ParameterUtils.GetParameter_InstanceOrType(e, parameterName, ref isTypeParameter);
            if (par != null && par.Definition.ParameterType == ParameterType.FamilyType)
              return true;
          }
        }

      }
      catch
      {
      }
      return false;
    }

    public static bool ReplaceNestedType(UIApplication uiApp, System.Windows.Forms.DataGridView dg)
    {
      try
      {
        Document doc = uiApp.ActiveUIDocument.Document;

        string parameterName = null;
        List<Element> elements = null;
        bool hasError = false;
        Category category = null;

        if (CopyHostElementMarkCommand.CopyHostElementMarkGetDataFromDataGridREFACTORED(out hasError, ref category, ref parameterName,
          ref elements, ref dg, doc, ParameterType.FamilyType, true, true))
        {
          // A grid error or a blank parameter name stops here, before the user is prompted.
          if (hasError || string.IsNullOrWhiteSpace(parameterName))
            return false;
          return ReplaceNestedType(elements, parameterName, uiApp);
        }
      }
      catch
      {
      }
      return false;
    }

    public static bool ReplaceNestedType(List<Element> elements, string parameterName, UIApplication uiApp)
    {
      try
      {
        #region init
        Document doc = uiApp.ActiveUIDocument.Document;

        bool isTypeParameter = false;

        // Takes the parameter from the first element that has it. First throws when no element
        // does, and the catch turns that into false.
        Parameter par = elements.Select(a => new { a, par = ParameterUtils.GetParameter_InstanceOrType(a, parameterName, ref isTypeParameter) }).
          Where(a => a.par != null).Select(a => a.par).First();




        if (par != null)
        {
          // The current value decides which category to offer: its category id is passed as a
          // BuiltInCategory to the selection prompt.
          Element elementType = ParameterUtils.GetParameterValueAsElement(doc, par);

          if (elementType != null && elementType.Category != null)
          {
            FamilySymbol newFs = Utilities.FamilySymbolSelectionUtils.PromptUserToSelectFamilySymbol(uiApp, (BuiltInCategory)elementType.Category.Id.IntegerValue, Localization.GetString("menuItemReplaceNestedType"));
            if (newFs != null)
            {

              // Becomes true if the parameter was set on at least one element. Elements without
              // the parameter are skipped, and a null selection returns false.
              bool done = false;
              foreach (Element e in elements)
              {
                Parameter newPar = ParameterUtils.GetParameter_InstanceOrType(e, parameterName, ref isTypeParameter);

                if (newPar != null)
                  if (ParameterUtils.SetParameterValue(newPar, newFs.Id))
                    done = true;
              }


              if (done)
                return true;
            }
          }

        }
        #endregion init
      }
      catch
      {

      }
      return false;
    }

  }
}
