/*
 * Tests two context menu items of the Modify browser, run through ModifyCommand with its dialogs
 * answered by OpenDialog. ClickMenu selects all grid rows or none, then clicks one menu item by
 * name. Defining connections writes load choices to the selected beams and reopens the browser.
 * Drawing area boundaries reports in message boxes, whose texts a timer reads from Mono's message
 * box through reflection.
 */
using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using RevitStandIn;
using Xunit;
using ZenneNia.Extentions.Common.Controls;
using ZenneNia.Extentions.Common.Controls.DefineConnections;
using ZenneNia.Extentions.Start;
using ZenneNia.Extentions.Utilities;

namespace ZenneNia.Tests
{
  /// <summary>Connection loads set on structural framing, and area boundaries drawn from lines, from the Modify browser's menu.</summary>
  [Collection("Dialogs")]
  public class FramingConnectionsTests : TempSettingsFolder
  {
    /// <summary>Clicks the browser's context menu item with its rows selected or not.</summary>
    private static void ClickMenu(MODIFY2_TEST form, string item, bool selectRows)
    {
      // The menu items act on this grid's selected rows, so the selection is set before each
      // click.
      DataGridView grid = form.elementBrowser.bidBrowser.dataGridView;
      if (selectRows)
        grid.SelectAll();
      else
        grid.ClearSelection();
      // Find does not search sub-items, and Single throws if the item is missing or appears twice.
      form.elementBrowser.bidBrowser.GridContextMenu.Items.Find(item, false).Single().PerformClick();
    }

    private static Result RunModify(UIApplication application)
    {
      string message = "";
      return new ModifyCommand().Execute(Session.CreateCommandData(application), ref message, new ElementSet());
    }

    [Fact]
    public void TheChosenLoadsAreSetOnTheSelectedBeamsAndTheBrowserReloads()
    {
      UIApplication application = TestModel.Open("framing.xml", 31, 32);
      Document document = application.ActiveUIDocument.Document;
      int reloaded = 0;
      OpenDialog.Answer<MODIFY2_TEST>(form =>
      {
        // The handler is registered before the click, so the dialog that the menu item opens is
        // answered.
        OpenDialog.Answer<DefineConnectionsForm>(dialog =>
        {
          // Index 1 is the choice that the asserts below read back as "Shear force and moment".
          dialog.cbAccordingTo.SelectedIndex = 1;
          dialog.checkBoxGoodCooperation.Checked = true;
          dialog.DialogResult = DialogResult.OK;
        });
        ClickMenu(form, "menuItemDefineConnections", true);
        // The form closes to be reloaded: its next one is answered.
        OpenDialog.Answer<MODIFY2_TEST>(again =>
        {
          // The reopened browser still lists both beams, so 2 rows are expected.
          reloaded = again.elementBrowser.bidBrowser.DataTable.Rows.Count;
          again.buttonOK.PerformClick();
        });
      });

      Assert.Equal(Result.Succeeded, RunModify(application));
      Assert.Equal(2, reloaded);
      foreach (int id in new[] { 31, 32 })
      {
        Element beam = document.GetElement(new ElementId(id));
        Assert.Equal("Shear force and moment", beam.get_Parameter("Connection Loads").AsString());
        Assert.Equal(1, beam.get_Parameter("Good Cooperation").AsInteger());
      }
    }

    [Fact]
    public void AreaBoundariesAreDrawnFromTheSelectedLinesAndNoneSelectedIsTold()
    {
      UIApplication application = TestModel.Open("framing.xml", 41, 42);
      Document document = application.ActiveUIDocument.Document;
      var texts = new System.Collections.Generic.List<string>();
      // A Windows Forms timer ticks on the UI thread while the message box runs its loop, so it
      // can find and close the box.
      var timer = new Timer { Interval = 50 };
      timer.Tick += (s, e) =>
      {
        // Mono's message box draws its text, kept in its msgbox_text field.
        Form box = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.GetType().Name == "MessageBoxForm" && f.Visible);
        if (box == null)
          return;
        // Reads the private field by reflection; GetField returns null and the call throws if the
        // field does not exist.
        texts.Add((string)box.GetType().GetField("msgbox_text", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).GetValue(box));
        box.DialogResult = DialogResult.OK;
      };
      timer.Start();
      OpenDialog.Answer<MODIFY2_TEST>(form =>
      {
        try
        {
          ClickMenu(form, "menuItemDrawAreaBoundaries", false);
          // The first click, with no rows selected, gives the "No lines selected." text; this one,
          // with all rows selected, draws the boundaries.
          ClickMenu(form, "menuItemDrawAreaBoundaries", true);
        }
        finally
        {
          // Cancel is clicked only if the form is still open, so a failed click still ends the
          // command.
          if (form.Visible)
            form.buttonCancel.PerformClick();
        }
      });

      Result result = RunModify(application);
      // Disposed once the command returns, so it does not answer message boxes from later tests.
      timer.Dispose();

      Assert.Equal(Result.Succeeded, result);
      Assert.Contains("No lines selected.", texts[0]);
      Assert.Contains("2 area boundary lines have been added.", texts[1]);
      Assert.Null(document.GetElement(new ElementId(41)));
      Assert.Equal(2, new FilteredElementCollector(document).OfCategory(BuiltInCategory.OST_AreaSchemeLines).ToElements().Count);
    }
  }
}
