/*
 * Tests the value dialog for a length parameter: text that cannot be parsed as a number keeps the
 * dialog open, and a plain number is returned in the project's display unit. The returned object
 * is then written to the wall's height inside a transaction.
 */
using System.Windows.Forms;
using Autodesk.Revit.DB;
using TelveTor.ElementUtils;
using Xunit;
using ZenneNia.Extentions.Common.Controls;

namespace ZenneNia.Tests
{
  /// <summary>Changing a parameter value from the grid: the typed value, in the project's display unit.</summary>
  public class FormGetValueTests
  {
    [Fact]
    public void ATypedLengthIsWrittenInTheDisplayUnitAndTextThatIsNoNumberKeepsTheDialogOpen()
    {
      Document document = TestModel.Open("house.xml").ActiveUIDocument.Document;
      Parameter height = document.GetElement(new ElementId(701)).get_Parameter(BuiltInParameter.WALL_USER_HEIGHT_PARAM);
      DataGridView grid = new DataGridView();
      grid.Columns.Add("Height", "Unconnected Height");
      grid.Rows.Add("2700");

      // The form is given the grid cell, the storage type, the document's units and the unit type,
      // so typed text is read in the project's length display unit.
      using (FormGetValue form = new FormGetValue("Change value", grid.Rows[0].Cells[0], StorageType.Double, document.GetUnits(), UnitType.UT_Length))
      {
        form.Show();
        form.SetDefaultValueString("2 700 m");
        ((Button)form.AcceptButton).PerformClick();
        // DialogResult stays None, so "2 700 m" was rejected and the dialog did not close.
        Assert.Equal(DialogResult.None, form.DialogResult);

        form.SetDefaultValueString("3000");
        ((Button)form.AcceptButton).PerformClick();
        Assert.Equal(DialogResult.OK, form.DialogResult);
        // ReturnValueObject is still 3000, in the display unit, before it is written.
        Assert.Equal(3000, (double)form.ReturnValueObject, 6);
        using (Transaction transaction = new Transaction(document, "Change value"))
        {
          transaction.Start();
          Assert.True(ParameterUtils.SetParameterValueNonApi(document, height, form.ReturnValueObject));
          transaction.Commit();
        }
      }
      // The stored value is in feet: 3000 mm / 304.8 is about 9.843 ft, which shows the display
      // unit is millimetres.
      Assert.Equal(3000 / 304.8, height.AsDouble(), 9);
    }
  }
}
