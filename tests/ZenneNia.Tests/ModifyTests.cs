/*
 * Drives the element browser form through ModifyCommand, which shows it modally, and through
 * ModifyModelessCommand, which leaves it open. Both run on browser.xml with the element ids given
 * to TestModel.Open. Each test reaches into the form's grid, tree and context menu, and answers
 * through OpenDialog the dialogs that buttons and menu items open. It then checks parameters, type
 * ids or the saved model file. The constructor moves the static settings and library folders into
 * a temp folder, and Dispose restores them and removes it.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using RevitStandIn;
using Xunit;
using ZenneNia.Extentions.CalculateValue;
using ZenneNia.Extentions.Common.Controls;
using ZenneNia.Extentions.Common.Forms;
using ZenneNia.Extentions.Start;
using ZenneNia.Extentions.Utilities;

namespace ZenneNia.Tests
{
  /// <summary>The Modify element browser, run from its commands on browser.xml.</summary>
  [Collection("ApplicationData")]
  public class ModifyTests : IDisposable
  {
    /// <summary>
    /// xUnit makes a new instance for each test, so each test gets its own folder.
    /// </summary>
    private readonly string folder = Path.Combine(Path.GetTempPath(), "modify-" + Guid.NewGuid().ToString("N"));
    /// <summary>
    /// Field initializers run before the constructor body, so this holds the folder that was in
    /// force before the test.
    /// </summary>
    private readonly string savedFolder = ApplicationData.Folder;

    public ModifyTests()
    {
      ApplicationData.Folder = folder;
      AddinSettings.LibraryPath = Path.Combine(folder, "Library");
    }

    public void Dispose()
    {
      ApplicationData.Folder = savedFolder;
      AddinSettings.LibraryPath = null;
      if (Directory.Exists(folder))
        Directory.Delete(folder, true);
    }

    /// <summary>Runs the modal Modify command; browse gets the open window and closes it.</summary>
    private static Result Run(UIApplication application, Action<MODIFY2_TEST> browse)
    {
      // The answer is registered before Execute because the modal form opens during Execute. The
      // finally presses Cancel whenever browse leaves the form open, for example after a failed
      // assertion, so Execute is not left waiting.
      OpenDialog.Answer<MODIFY2_TEST>(form =>
      {
        try
        {
          browse(form);
        }
        finally
        {
          if (form.Visible)
            form.buttonCancel.PerformClick();
        }
      });
      string message = "";
      return new ModifyCommand().Execute(Session.CreateCommandData(application), ref message, new ElementSet());
    }

    private static DataGridView Grid(MODIFY2_TEST form)
    {
      return form.elementBrowser.bidBrowser.dataGridView;
    }

    private static DataGridViewRow Row(MODIFY2_TEST form, int id)
    {
      // The hidden element column holds an ElementInfoCS whose Id identifies the row; Single
      // throws when no row, or more than one, carries that id.
      return Grid(form).Rows.Cast<DataGridViewRow>().Single(r => ((TelveTor.ElementExtentions.ElementInfoCS)r.Cells[GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid].Value).Id == id);
    }

    /// <summary>Selects the cells of the column in the rows of the elements.</summary>
    private static void Select(MODIFY2_TEST form, string column, params int[] ids)
    {
      // Clearing first leaves only the given cells selected, whatever an earlier step selected.
      Grid(form).ClearSelection();
      foreach (int id in ids)
        Row(form, id).Cells[column].Selected = true;
    }

    /// <summary>Answers the next pick list with the row whose column holds the value (Cancel where none does).</summary>
    private static void Pick(string column, string value)
    {
      // Must be called before the click that opens the pick list. Rows are matched on the column's
      // text; a match is selected and answered with OK, otherwise nothing is selected and the list
      // is cancelled.
      OpenDialog.Answer<FormShowData>(pick =>
      {
        DataGridViewRow row = pick.dataGrid.Rows.Cast<DataGridViewRow>().FirstOrDefault(r => r.Cells[column].Value as string == value);
        pick.dataGrid.ClearSelection();
        if (row != null)
          row.Selected = true;
        pick.DialogResult = row != null ? DialogResult.OK : DialogResult.Cancel;
      });
    }

    private static ToolStripMenuItem MenuItem(MODIFY2_TEST form, string name)
    {
      // Single runs over the flattened menu tree, so the name must occur only once across all
      // submenus.
      return Items(form.elementBrowser.bidBrowser.GridContextMenu.Items).Single(i => i.Name == name);
    }

    /// <summary>The menu items with those of their submenus (Mono's Find does not search submenus).</summary>
    private static IEnumerable<ToolStripMenuItem> Items(ToolStripItemCollection items)
    {
      // Lists each item followed by the items of its submenu, depth first.
      return items.OfType<ToolStripMenuItem>().SelectMany(i => new[] { i }.Concat(Items(i.DropDownItems)));
    }

    private static string Text(UIApplication application, int id, string parameter)
    {
      // Reads the model's stored value rather than the grid cell, so edits are checked where they
      // landed.
      return TelveTor.ElementUtils.ParameterUtils.GetParameter(application.ActiveUIDocument.Document.GetElement(new ElementId(id)), parameter).AsString();
    }

    [Fact]
    public void TheSelectedElementsCategoryIsGroupedByLevelAndACellEditIsKeptWithOK()
    {
      UIApplication application = TestModel.Open("browser.xml", 911, 912);
      string[] levels = null;
      int rows = 0;
      object panes = null;

      Result result = Run(application, form =>
      {
        // The root's child nodes are the level groups; only Level 1 appears because both elements
        // sit on it.
        levels = form.elementBrowser.bidBrowser.treeView.Nodes[0].Nodes.Cast<TreeNode>().Select(n => n.Text).ToArray();
        rows = Grid(form).Rows.Count;
        // A column added after the grid is built is filled for the existing rows; the Panes cell
        // of 911 holds the number 2.0, not text.
        form.elementBrowser.AddToSelectedParameters("Panes");
        panes = Row(form, 911).Cells["Panes"].Value;
        // OK keeps this edit, so Mark reads "A" after the command has finished.
        Row(form, 911).Cells["Mark"].Value = "A";
        form.buttonOK.PerformClick();
      });

      Assert.Equal(Result.Succeeded, result);
      Assert.Equal(new[] { "Level 1" }, levels);
      Assert.Equal(2, rows);
      Assert.Equal(2.0, panes);
      Assert.Equal("A", Text(application, 911, "Mark"));
    }

    [Fact]
    public void CancelUndoesTheEditsAndAnElementIdColumnIsReadOnly()
    {
      UIApplication application = TestModel.Open("browser.xml", 911);
      bool materialReadOnly = false;

      Result result = Run(application, form =>
      {
        Row(form, 911).Cells["Mark"].Value = "A";
        // The cell edit reaches the model at once, before OK or Cancel is pressed.
        Assert.Equal("A", Text(application, 911, "Mark"));
        form.elementBrowser.AddToSelectedParameters("Frame Material");
        // Frame Material holds an element id (see the AsElementId check in the type and material
        // test), and its column comes up read-only.
        materialReadOnly = Grid(form).Columns["Frame Material"].ReadOnly;
        // Cancel rolls the edit back, so Mark returns to 11, and makes the command return
        // Cancelled.
        form.buttonCancel.PerformClick();
      });

      Assert.Equal(Result.Cancelled, result);
      Assert.Equal("11", Text(application, 911, "Mark"));
      Assert.True(materialReadOnly);
    }

    [Fact]
    public void ChosenGroupingFieldsNestTheTree()
    {
      UIApplication application = TestModel.Open("browser.xml", 911, 912, 913);
      string[] nodes = null;

      Run(application, form =>
      {
        // The grouping dialog is answered before its button is clicked; checking the Type field
        // adds a type node under each level node.
        OpenDialog.Answer<FormConfgirueFilterModify2>(dialog =>
        {
          ElementFilterControlModify2 control = dialog.Controls.OfType<ElementFilterControlModify2>().Single();
          control.listViewFields.Items.Cast<ListViewItem>().Single(i => (string)i.Tag == "Type").Checked = true;
          ((Button)control.Controls.Find("buttonOK", true)[0]).PerformClick();
        });
        form.elementBrowser.bidBrowser.buttonConfigureGrouping.PerformClick();
        // The paths are sorted so the check does not depend on the tree's order.
        nodes = form.elementBrowser.bidBrowser.treeView.Nodes[0].Nodes.Cast<TreeNode>()
          .SelectMany(level => level.Nodes.Cast<TreeNode>().Select(type => level.Text + "/" + type.Text)).OrderBy(t => t).ToArray();
      });

      Assert.Equal(new[] { "Level 1/0600 x 0900mm", "Level 1/1200 x 1500mm" }, nodes);
    }

    [Fact]
    public void ASavedConfigurationBringsBackItsColumnsAndGridFilter()
    {
      UIApplication application = TestModel.Open("browser.xml", 911, 912, 913);
      List<string> columnsAfterLoad = null;
      int rowsBeforeLoad = 0, rowsAfterLoad = 0;

      Run(application, form =>
      {
        // Filtering on the Mark of 912 leaves one row. The name answered next, "Only 12", is the
        // name SaveFileAs gives the configuration file.
        Select(form, "Mark", 912);
        MenuItem(form, "menuItemFilterBySelectedData").PerformClick();
        OpenDialog.Answer<FormGetValue>(name => { name.SetDefaultValueString("Only 12"); ((Button)name.AcceptButton).PerformClick(); });
        form.FormMultiConfigurationController.SaveFileAs();
        // With the filter removed and Note added, the grid shows all three elements and differs
        // from the saved state.
        MenuItem(form, "menuItemRemoveFilter").PerformClick();
        form.elementBrowser.AddToSelectedParameters("Note");
        rowsBeforeLoad = Grid(form).Rows.Count;
        ComboBox configurations = (ComboBox)form.Controls.Find("comboBoxSavedConfiguration", true)[0];
        configurations.SelectedIndex = 0; // the saved configuration stays selected after saving: choose it again
        // The combo items are DataRowViews whose Files field holds the configuration name;
        // choosing "Only 12" loads it, which drops Note and brings back the one-row filter.
        configurations.SelectedIndex = configurations.Items.Cast<DataRowView>().ToList().FindIndex(r => (string)r["Files"] == "Only 12");
        columnsAfterLoad = Grid(form).Columns.Cast<DataGridViewColumn>().Where(c => c.Visible).Select(c => c.Name).ToList();
        rowsAfterLoad = Grid(form).Rows.Count;
      });

      Assert.True(File.Exists(Path.Combine(folder, "MultiConfigurations", "Windows", "sp_Only 12.xml")));
      Assert.Equal(3, rowsBeforeLoad);
      Assert.DoesNotContain("Note", columnsAfterLoad);
      Assert.Equal(1, rowsAfterLoad);
    }

    [Fact]
    public void CopyValueWritesTheChosenColumnsShownTextIntoTheSelectedTextColumn()
    {
      UIApplication application = TestModel.Open("browser.xml", 911, 913);

      Result result = Run(application, form =>
      {
        form.elementBrowser.AddToSelectedParameters("Sill Height");
        form.elementBrowser.AddToSelectedParameters("Note");
        // Sill Height shows in mm; copying it into the text column Note stores that shown text,
        // 914 and 1219.
        Select(form, "Note", 911, 913);
        // The pick list's parameter-name column chooses the source column, and the menu item then
        // copies its value into the selected cells.
        Pick(GlobalConstantsBid.ColumnName_Parameter_Name, "Sill Height");
        MenuItem(form, "menuItemCopyValue").PerformClick();
        form.buttonOK.PerformClick();
      });

      Assert.Equal(Result.Succeeded, result);
      Assert.Equal("914", Text(application, 911, "Note"));
      Assert.Equal("1219", Text(application, 913, "Note"));
    }

    [Fact]
    public void CopyValueIntoANumberColumnKeepsTheSourcesExactValueNotItsShownText()
    {
      UIApplication application = TestModel.Open("browser.xml", 911, 913);

      Run(application, form =>
      {
        form.elementBrowser.AddToSelectedParameters("Sill Height");
        form.elementBrowser.AddToSelectedParameters("Factor");
        // Here the selected cells are Sill Height and the source is Factor, so Sill Height
        // receives Factor's value.
        Select(form, "Sill Height", 911, 913);
        Pick(GlobalConstantsBid.ColumnName_Parameter_Name, "Factor");
        MenuItem(form, "menuItemCopyValue").PerformClick();
        form.buttonOK.PerformClick();
      });

      // Factor is 2 ft and 3.5 ft, shown as 610 and 1067 mm.
      Document document = application.ActiveUIDocument.Document;
      // Going through the shown 610 mm would store 610 / 304.8 ≈ 2.0013 ft, which fails at 9
      // digits; only the exact 2 passes.
      Assert.Equal(2, document.GetElement(new ElementId(911)).get_Parameter(BuiltInParameter.INSTANCE_SILL_HEIGHT_PARAM).AsDouble(), 9);
      Assert.Equal(3.5, document.GetElement(new ElementId(913)).get_Parameter(BuiltInParameter.INSTANCE_SILL_HEIGHT_PARAM).AsDouble(), 9);
    }

    [Fact]
    public void CalculateValueWritesTheFormulaInTheParametersDisplayUnits()
    {
      UIApplication application = TestModel.Open("browser.xml", 911, 913);

      Run(application, form =>
      {
        form.elementBrowser.AddToSelectedParameters("Sill Height");
        Select(form, "Sill Height", 911, 913);
        // The formula dialog is answered before its menu item is clicked.
        OpenDialog.Answer<CalculateValueWithFormulas>(calculator =>
        {
          calculator.TextBoxParametersCalculateFormula.Text = "[Sill Height] + 100";
          ((Button)calculator.AcceptButton).PerformClick();
        });
        MenuItem(form, "miCalculateValue").PerformClick();
        form.buttonOK.PerformClick();
      });

      Document document = application.ActiveUIDocument.Document;
      // [Sill Height] is the value the grid shows (914 and 1219 mm at the project's 1 mm accuracy)
      Assert.Equal((914 + 100) / 304.8, document.GetElement(new ElementId(911)).get_Parameter(BuiltInParameter.INSTANCE_SILL_HEIGHT_PARAM).AsDouble(), 6);
      Assert.Equal((1219 + 100) / 304.8, document.GetElement(new ElementId(913)).get_Parameter(BuiltInParameter.INSTANCE_SILL_HEIGHT_PARAM).AsDouble(), 6);
    }

    [Fact]
    public void TheModelessBrowserShowsTheElementsSelectedInTheModel()
    {
      UIApplication application = TestModel.Open("browser.xml", 911, 912);
      string message = "";
      // The modeless command returns while its form stays open, so the form is found among the
      // open forms afterwards.
      Result result = new ModifyModelessCommand().Execute(Session.CreateCommandData(application), ref message, new ElementSet());
      MODIFY2_TEST form = Application.OpenForms.OfType<MODIFY2_TEST>().Single();
      try
      {
        // The model selection changes after the form has opened; the menu item reads it again, and
        // the grid keeps only 913.
        application.ActiveUIDocument.Selection.SetElementIds(new[] { new ElementId(913) });
        MenuItem(form, "menuItemFilterSelectedElemnts").PerformClick();

        Assert.Equal(Result.Succeeded, result);
        Assert.Equal(new[] { 913 }, Grid(form).Rows.Cast<DataGridViewRow>().Select(r => ((TelveTor.ElementExtentions.ElementInfoCS)r.Cells[GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid].Value).Id));
      }
      finally
      {
        // Closed in finally because nothing else closes a modeless form, and other tests expect a
        // single open browser.
        form.Close();
      }
    }

    [Fact]
    public void ChangeTypeAndChangeMaterialSetTheChosenTypeAndMaterial()
    {
      UIApplication application = TestModel.Open("browser.xml", 911, 912);

      Run(application, form =>
      {
        Select(form, "Mark", 912);
        // Each Pick answers the list opened by the menu click that follows it: the type is chosen
        // by FamilySymbolName, the material by CategoryName.
        Pick("FamilySymbolName", "0600 x 0900mm");
        MenuItem(form, "menuItemChangeType").PerformClick();
        form.elementBrowser.AddToSelectedParameters("Frame Material");
        Select(form, "Frame Material", 911);
        Pick("CategoryName", "Pine");
        MenuItem(form, "menuItemChangeMaterial").PerformClick();
        form.buttonOK.PerformClick();
      });

      Document document = application.ActiveUIDocument.Document;
      Assert.Equal(613, document.GetElement(new ElementId(912)).GetTypeId().IntegerValue);
      Assert.Equal(202, TelveTor.ElementUtils.ParameterUtils.GetParameter(document.GetElement(new ElementId(911)), "Frame Material").AsElementId().IntegerValue);
    }

    [Theory]
    [InlineData(false)]
    [InlineData(true)]
    public void DisallowedWallJoinsAreSavedForBothEnds(bool modeless)
    {
      // Runs once through the modal command and once through the modeless one, checking the same
      // saved result.
      UIApplication application = TestModel.Open("browser.xml", 701);
      string saved = Path.Combine(folder, "walls.xml");
      // Created here because the constructor only sets the path.
      Directory.CreateDirectory(folder);

      if (modeless)
      {
        string message = "";
        new ModifyModelessCommand().Execute(Session.CreateCommandData(application), ref message, new ElementSet());
        MODIFY2_TEST form = Application.OpenForms.OfType<MODIFY2_TEST>().Single();
        try
        {
          Select(form, "Mark", 701);
          MenuItem(form, "menuItemDisallowWallJoinsAtEnd").PerformClick();
        }
        finally
        {
          form.Close();
        }
      }
      else
        Run(application, form =>
        {
          Select(form, "Mark", 701);
          MenuItem(form, "menuItemDisallowWallJoinsAtEnd").PerformClick();
          form.buttonOK.PerformClick();
        });
      // Saving writes the model as XML so that the join flags can be read back from the file.
      application.ActiveUIDocument.Document.SaveAs(saved);

      // Skips to the line holding wall 701's Id and takes the first Location line from there,
      // which must carry both join flags.
      string wall = File.ReadAllLines(saved).SkipWhile(l => !l.Contains("Id=\"701\"")).First(l => l.Contains("<Location"));
      Assert.Contains("NoJoinAtStart=\"true\"", wall);
      Assert.Contains("NoJoinAtEnd=\"true\"", wall);
    }

    [Fact]
    public void FlipStateOrientationAndCoordinatesAreWrittenIntoTheSelectedTextColumn()
    {
      UIApplication doors = TestModel.Open("browser.xml", 901, 902);
      Run(doors, form =>
      {
        form.elementBrowser.AddToSelectedParameters("Note");
        Select(form, "Note", 901, 902);
        // Writes each door's flip state into its Note: 901 gets "Not flipped" and 902 gets
        // "Flipped".
        MenuItem(form, "menuItemWriteHandFlipOrientation").PerformClick();
        form.buttonOK.PerformClick();
      });
      UIApplication windows = TestModel.Open("browser.xml", 911, 912);
      Run(windows, form =>
      {
        form.elementBrowser.AddToSelectedParameters("Note");
        Select(form, "Note", 911, 912);
        MenuItem(form, "menuItemCalculateOrientation").PerformClick();
        // Read before the next menu item overwrites Note with coordinates: 911 gets N and 912 gets
        // E.
        string orientations = Text(windows, 911, "Note") + " " + Text(windows, 912, "Note");
        Select(form, "Note", 911, 912);
        MenuItem(form, "menuItemCalculateCoordinatesSharedStartPoint").PerformClick();
        Assert.Equal("N E", orientations);
        form.buttonOK.PerformClick();
      });

      Assert.Equal("Not flipped", Text(doors, 901, "Note"));
      Assert.Equal("Flipped", Text(doors, 902, "Note"));
      // Only 911's coordinates are checked.
      Assert.Equal("310896; 609600; 31394", Text(windows, 911, "Note"));
    }
  }
}
