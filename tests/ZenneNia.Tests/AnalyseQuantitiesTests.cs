/*
 * Runs the quantity analysis command on areas.xml with four elements selected and checks the
 * browser dialog that the command shows. Each test hands OpenDialog.Answer a handler before it
 * calls Execute. The handler copies the tree text, the row counts and the exit code into locals,
 * then closes the form. The asserts read those locals only after Execute has returned. The second
 * test first saves the grouping fields and the parameter columns, so the dialog is built from
 * those settings rather than the defaults.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using RevitStandIn;
using TelveTor.ElementExtentions;
using Xunit;
using ZenneNia.Extentions.BID.AnalyzeQuantities;
using ZenneNia.Extentions.Common.Controls;
using ZenneNia.Extentions.Start;
using ZenneNia.Extentions.Utilities;

namespace ZenneNia.Tests
{
  /// <summary>On areas.xml: the doors and windows (two of each) in the quantity browser.</summary>
  [Collection("Dialogs")]
  public class AnalyseQuantitiesTests : TempSettingsFolder
  {
    [Fact]
    public void TheCategoriesAreGroupedByFamilyAndTypeAndAdjustViewSelectsTheChosenElements()
    {
      // The ids after the file name are the elements selected when the command starts; the last
      // assert shows that 1002 is the window whose Mark is W1.
      UIApplication application = TestModel.Open("areas.xml", 1001, 1002, 1003, 1004);
      string tree = null;
      int windowRows = 0, rows = 0;
      // Undefined is the starting value, so the exit code assert fails if the handler never runs
      // or throws before the click.
      FormAnalyseQuantities1.ExitCodes exitCode = FormAnalyseQuantities1.ExitCodes.Undefined;
      OpenDialog.Answer<FormAnalyseQuantities1>(form =>
      {
        try
        {
          TreeView treeView = form.elementBrowser.bidBrowser.treeView;
          TreeNode root = treeView.Nodes[0];
          // For each category node this joins its text, its first child and that child's first
          // child, giving category > family > type; "; " joins the categories into the one string
          // compared at the end.
          tree = string.Join("; ", root.Nodes.Cast<TreeNode>().Select(c => c.Text + " > " + c.Nodes[0].Text + " > " + c.Nodes[0].Nodes[0].Text));
          // Filtering on the Windows node leaves 2 rows, and both are windows; the unfiltered grid
          // holds all four elements.
          form.SetRowFilter(root.Nodes.Cast<TreeNode>().Single(n => n.Text == "Windows"));
          DataGridView grid = form.elementBrowser.bidBrowser.dataGridView;
          rows = grid.Rows.Count;
          windowRows = grid.Rows.Cast<DataGridViewRow>().Count(r => Convert.ToString(r.Cells["Category"].Value) == "Windows");
          // Clearing first leaves only the W1 row selected, so Adjust View selects just 1002 and
          // not rows the grid selected on its own.
          grid.ClearSelection();
          grid.Rows.Cast<DataGridViewRow>().Single(r => Convert.ToString(r.Cells["Mark"].Value) == "W1").Selected = true;
          ((Button)form.Controls.Find("buttonAdjustView", true).Single()).PerformClick();
          exitCode = form.ExitCode;
        }
        finally
        {
          // Closing in finally keeps the modal dialog from staying open when a lookup above
          // throws, so Execute can still return.
          form.Close();
        }
      });

      string message = "";
      // Execute is where the dialog is shown and the handler above runs; everything asserted below
      // was captured during this call.
      Assert.Equal(Result.Succeeded, new AnalyseQuantitiesCommand().Execute(Session.CreateCommandData(application), ref message, new ElementSet()));

      Assert.Equal("Doors > Single-Flush > 0915 x 2134mm; Windows > Fixed > 1200 x 1500mm", tree);
      Assert.Equal(2, rows);
      Assert.Equal(2, windowRows);
      Assert.Equal(FormAnalyseQuantities1.ExitCodes.AdjustView, exitCode);
      Assert.Equal(new[] { 1002 }, application.ActiveUIDocument.Selection.GetElementIds().Select(id => id.IntegerValue));
    }
      [Fact]
    public void TheConfiguredGroupingAndParameterColumnsAreShownInTheProjectsUnits()
    {
      // Grouping by Category then Type gives the tree only two levels under its root. The Mark and
      // Width columns are written to the default parameter file before the model is opened.
      ElementInfoControlerAQ1.SerializeSelected(new List<string> { "Category", "Type" });
      ApplicationData.SerializeXml(new List<ParameterInfo> { new ParameterInfo("Mark", StorageType.String, "Mark"), new ParameterInfo("Width", StorageType.Double, "Width") },
        GlobalConstantsBid.File_sp_Default);
      UIApplication application = TestModel.Open("areas.xml", 1001, 1002, 1003, 1004);
      string tree = null, widths = null;
      OpenDialog.Answer<FormAnalyseQuantities1>(form =>
      {
        try
        {
          TreeNode root = form.elementBrowser.bidBrowser.treeView.Nodes[0];
          // The count in brackets is the number of children under each type node; the expected
          // "(0)" shows that the types are the tree's leaves with two grouping fields.
          tree = string.Join("; ", root.Nodes.Cast<TreeNode>().Select(c => c.Text + " > " + c.Nodes[0].Text + " (" + c.Nodes[0].Nodes.Count + ")"));
          // The rows are sorted as text, so the grid's row order does not matter. The expected 915
          // and 1200 are the widths in millimetres, the project's units, not in feet.
          widths = string.Join(" ", form.elementBrowser.bidBrowser.dataGridView.Rows.Cast<DataGridViewRow>()
            .Select(r => r.Cells["Mark"].Value + "=" + r.Cells["Width"].Value).OrderBy(t => t));
        }
        finally
        {
          form.Close();
        }
      });

      string message = "";
      Assert.Equal(Result.Succeeded, new AnalyseQuantitiesCommand().Execute(Session.CreateCommandData(application), ref message, new ElementSet()));

      Assert.Equal("Doors > 0915 x 2134mm (0); Windows > 1200 x 1500mm (0)", tree);
      Assert.Equal("D1=915 D2=915 W1=1200 W2=1200", widths);
    }
  }
}
