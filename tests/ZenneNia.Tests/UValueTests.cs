/*
 * Runs the U-value command on the house sample and answers its browser form from inside the
 * handlers. With a selection, the grid groups the selected elements' types by category, family and
 * type. The grouping button opens a field chooser whose pick becomes the only grouping. With
 * nothing selected, a category picker comes first and the checked categories decide which types
 * appear. The base class gives each test its own settings folder, so anything the form saves there
 * does not carry over between tests.
 */
using System;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using RevitStandIn;
using Xunit;
using ZenneNia.Extentions.Common.Controls;
using ZenneNia.Extentions.Start;
using ZenneNia.Extentions.UValue;
using ZenneNia.Extentions.Utilities;

namespace ZenneNia.Tests
{
  /// <summary>The U-value browser on the types of the selection, or of the categories picked when nothing is selected.</summary>
  [Collection("Dialogs")]
  public class UValueTests : TempSettingsFolder
  {
    private static ElementBrowserModify2 Browser(Form form)
    {
      // Found by name at any depth of the control tree; Single fails if there is none or several.
      return (ElementBrowserModify2)form.Controls.Find("elementBrowser2", true).Single();
    }

    private static void Click(Form form, string button)
    {
      ((Button)form.Controls.Find(button, true).Single()).PerformClick();
    }

    [Fact]
    public void TheSelectionsTypesAreGroupedByCategoryFamilyAndTypeInAFormThatKeepsItsPlace()
    {
      UIApplication application = TestModel.Open("house.xml");
      Result[] results = new Result[2];
      string[] types = null, groups = null;
      Point shown = Point.Empty;
      // Two runs on one model: the first moves the form and accepts, the second reads where the
      // form opens and cancels.
      for (int run = 0; run < 2; run++)
      {
        // The browser selects its selected rows' elements in the model: the same selection each time.
        application.ActiveUIDocument.Selection.SetElementIds(new[] { new ElementId(701), new ElementId(702), new ElementId(902) });
        OpenDialog.Answer<ModifyForm>(form =>
        {
          try
          {
            BidBrowserModify2 grid = Browser(form).BidBrowser;
            groups = grid.GroupFields.ToArray();
            // Three selected elements give two rows, so a type shared by several elements is
            // listed once. The rows are sorted so grid order does not matter.
            types = grid.DataGridView.Rows.Cast<DataGridViewRow>().Select(r => r.Cells["Family"].Value + " : " + r.Cells["Type"].Value).OrderBy(t => t).ToArray();
            if (run == 0)
              form.Location = new Point(220, 140);
            else
              shown = form.Location;
          }
          finally
          {
            // Clicking in finally closes the form even if a read fails. OK on the first run gives
            // Succeeded and Cancel on the second gives Cancelled.
            Click(form, run == 0 ? "buttonOk" : "buttonCancel");
          }
        });
        string message = "";
        results[run] = new UValueCommand().Execute(Session.CreateCommandData(application), ref message, new ElementSet());
      }

      Assert.Equal(new[] { Result.Succeeded, Result.Cancelled }, results);
      Assert.Equal(new[] { "Category", "Family", "Type" }, groups);
      Assert.Equal(new[] { "Basic Wall : Generic - 200mm", "Fixed : 1200 x 1500mm" }, types);
      // The second run opens the form where the first run left it.
      Assert.Equal(new Point(220, 140), shown);
    }

    [Fact]
    public void TheGroupingButtonOffersDocumentAndLevelAndGroupsByTheChoice()
    {
      UIApplication application = TestModel.Open("house.xml");
      application.ActiveUIDocument.Selection.SetElementIds(new[] { new ElementId(701), new ElementId(902) });
      string[] fields = null, groups = null;
      OpenDialog.Answer<ModifyForm>(form =>
      {
        try
        {
          // Registered before the grouping button is clicked, since the click opens the field
          // chooser; its offered fields are recorded before Level is checked.
          OpenDialog.Answer<FormConfgirueFilterModify2>(dialog =>
          {
            ElementFilterControlModify2 control = dialog.Controls.OfType<ElementFilterControlModify2>().Single();
            fields = control.listViewFields.Items.Cast<ListViewItem>().Select(i => (string)i.Tag).ToArray();
            control.listViewFields.Items.Cast<ListViewItem>().Single(i => (string)i.Tag == "Level").Checked = true;
            ((Button)control.Controls.Find("buttonOK", true)[0]).PerformClick();
          });
          Browser(form).BidBrowser.buttonConfigureGrouping.PerformClick();
          groups = Browser(form).BidBrowser.GroupFields.ToArray();
        }
        finally
        {
          Click(form, "buttonCancel");
        }
      });
      string message = "";

      Assert.Equal(Result.Cancelled, new UValueCommand().Execute(Session.CreateCommandData(application), ref message, new ElementSet()));
      Assert.Equal(new[] { "Document", "Level" }, fields);
      // Only the checked field remains: choosing Level replaces the default Category, Family and
      // Type grouping.
      Assert.Equal(new[] { "Level" }, groups);
    }

    [Fact]
    public void WithNothingSelectedThePickedCategorysTypesAreShown()
    {
      UIApplication application = TestModel.Open("house.xml");
      string[] categories = null, types = null;
      // With no selection the category picker comes first; checking Windows alone limits the grid
      // to window types.
      OpenDialog.Answer<SelectCategoryInh>(picker =>
      {
        var list = (CheckedListBox)picker.Controls.Find("checkedListBoxCategories", true).Single();
        categories = list.Items.Cast<string>().ToArray();
        list.SetItemChecked(list.Items.IndexOf("Windows"), true);
        picker.DialogResult = DialogResult.OK;
      });
      OpenDialog.Answer<ModifyForm>(form =>
      {
        try
        {
          types = Browser(form).BidBrowser.DataGridView.Rows.Cast<DataGridViewRow>().Select(r => (string)r.Cells["Type"].Value).OrderBy(t => t).ToArray();
        }
        finally
        {
          Click(form, "buttonCancel");
        }
      });
      string message = "";

      Assert.Equal(Result.Cancelled, new UValueCommand().Execute(Session.CreateCommandData(application), ref message, new ElementSet()));
      // The picker offers other categories, such as Walls, yet only the two window types appear.
      Assert.Contains("Walls", categories);
      Assert.Equal(new[] { "0600 x 0900mm", "1200 x 1500mm" }, types);
    }
  }
}
