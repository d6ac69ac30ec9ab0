using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using RevitStandIn;
using Xunit;
using ZenneNia.Extentions.Common.Controls;
using ZenneNia.Extentions.Common.Forms;
using ZenneNia.Extentions.Start;

namespace ZenneNia.Tests
{
  /// <summary>The hangers grid writes each hanger's elevation above its host's level; smart hangers are brought in line with their hosts.</summary>
  [Collection("Dialogs")]
  public class SmartHangersTests
  {
    [Fact]
    public void TheHangersGridWritesTheElevationAboveTheHostLevelIntoTheChosenParameter()
    {
      UIApplication application = TestModel.Open("hangers.xml", 8001);
      Document document = application.ActiveUIDocument.Document;
      string message = "";
      Assert.Equal(Result.Succeeded, new SmartHangersCommand().Execute(Session.CreateCommandData(application), ref message, new ElementSet()));
      MODIFY2_TEST form = Application.OpenForms.OfType<MODIFY2_TEST>().Single();
      try
      {
        DataGridView grid = form.elementBrowser.bidBrowser.dataGridView;
        ContextMenuStrip menu = form.elementBrowser.bidBrowser.GridContextMenu;
        grid.SelectAll();
        // No column chosen: the length parameter is asked for.
        OpenDialog.Answer<FormShowData>(dialog =>
        {
          dialog.dataGrid.Rows.Cast<DataGridViewRow>().Single(r => (string)r.Cells["Name"].Value == "Elevation From Host Level").Selected = true;
          dialog.DialogResult = DialogResult.OK;
        });
        typeof(ContextMenuStrip).GetMethod("SetSourceControl", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(menu, new object[] { grid });
        menu.Show(grid, 0, 0);
        Assert.False(menu.Items["menuItemCalculateElevations"].Visible);
        menu.Items["menuItemCalcElevationFromHostLevel"].PerformClick();
      }
      finally
      {
        form.Close();
      }
      // The pipes run 9 ft and 7 ft above their level at 3 ft.
      Assert.Equal(9, document.GetElement(new ElementId(8001)).get_Parameter("Elevation From Host Level").AsDouble(), 9);
      Assert.Equal(7, document.GetElement(new ElementId(8002)).get_Parameter("Elevation From Host Level").AsDouble(), 9);
    }

    [Fact]
    public void UpdateHangersLeavesTheHangerOfTheLengthenedPipeToItsRuleAndAttachesTheMovedOneAgain()
    {
      UIApplication application = TestModel.Open("hangers.xml");
      Document document = application.ActiveUIDocument.Document;
      string message = "";
      Assert.Equal(Result.Succeeded, new UpdateHangersCommand().Execute(Session.CreateCommandData(application), ref message, new ElementSet()));
      // 8001's pipe is longer than its record holds: it is deleted for its rule to place anew.
      // 8002's pipe was moved down: it now hangs 4 ft below the deck.
      Assert.Null(document.GetElement(new ElementId(8001)));
      Assert.Equal(4, document.GetElement(new ElementId(8002)).get_Parameter("Distance To Deck").AsDouble(), 9);
    }
  }
}
