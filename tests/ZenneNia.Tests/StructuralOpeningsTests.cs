/*
 * Drives the structural openings command on a model with a wall, a door, a window and a linked
 * door. The modeless browser lists the openings needed, the menu action inserts them into the wall
 * and stores a record for each, and a later run after moving the window reports a position change.
 * The browser shows only after the host's idle event, so Inspect raises Idling after Execute.
 * CloseBrowser closes every browser and raises Idling again before the next run. A model with
 * neither windows nor doors gets a message and no browser.
 */
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using RevitStandIn;
using Xunit;
using ZenneNia.Extentions.Common.Controls;
using ZenneNia.Extentions.Common.Openings;
using ZenneNia.Extentions.Common.Openings.Controllers;
using ZenneNia.Extentions.CutOpening.PersistenceData;
using TelveTor.ElementExtentions;
using ZenneNia.Extentions.Start;

namespace ZenneNia.Tests
{
  /// <summary>Openings in the wall 2002 for the door and window of structural-openings.xml and the door of its link.</summary>
  [Collection("Dialogs")]
  public class StructuralOpeningsTests
  {
    /// <summary>Runs the command and shows its modeless browser as the host's idle time does.</summary>
    private static MODIFY2_TEST Inspect(UIApplication application)
    {
      string message = "";
      Assert.Equal(Result.Succeeded, new StructuralOpeningsCommand().Execute(Session.CreateCommandData(application), ref message, new ElementSet()));
      Session.RaiseIdling(application);
      // Single with the name filter fails if the run left no browser or more than one.
      return Application.OpenForms.OfType<MODIFY2_TEST>().Single(f => f.Name == "ModlessInsertUpdate");
    }

    private static void CloseBrowser(UIApplication application)
    {
      // ToList copies the open forms first, since closing one changes Application.OpenForms while
      // it is enumerated.
      foreach (MODIFY2_TEST form in Application.OpenForms.OfType<MODIFY2_TEST>().ToList())
        form.Close();
      Session.RaiseIdling(application);
    }

    private static void InsertAll(MODIFY2_TEST browser)
    {
      // Registered before the insert call, which opens the category browser. The handler picks
      // opening type 601 from the tree's second level.
      OpenDialog.Answer<CategoryBrowserForm>(form =>
      {
        TreeView tree = form.Controls.OfType<TreeView>().Single();
        tree.SelectedNode = tree.Nodes.Cast<TreeNode>().SelectMany(n => n.Nodes.Cast<TreeNode>()).Single(n => n.Tag.Equals(new ElementId(601)));
        form.AcceptButton.PerformClick();
      });
      // No row is left selected here, and the three openings asserted afterwards show that every
      // listed one is inserted.
      browser.elementBrowser.bidBrowser.dataGridView.ClearSelection();
      ((MenuCommandsController)browser.FormController).InsertUpdateSelectedOpenings();
    }

    private static List<FamilyInstance> Openings(Document document)
    {
      // Window-category instances of type 601, with instance 7001 of that type left out of the
      // count.
      return new FilteredElementCollector(document).OfCategory(BuiltInCategory.OST_Windows).OfClass(typeof(FamilyInstance))
        .Cast<FamilyInstance>().Where(i => i.Symbol.Id.IntegerValue == 601 && i.Id.IntegerValue != 7001).ToList();
    }

    private static IEnumerable<TreeNode> Nodes(MODIFY2_TEST browser)
    {
      return Descendants(browser.elementBrowser.bidBrowser.treeView.Nodes[0]);
    }

    private static IEnumerable<TreeNode> Descendants(TreeNode node)
    {
      // Walks the tree depth first, each node before its children, without the node passed in.
      return node.Nodes.Cast<TreeNode>().SelectMany(n => new[] { n }.Concat(Descendants(n)));
    }

    private static XYZ Point(Element element)
    {
      return ((LocationPoint)element.Location).Point;
    }

    [Fact]
    public void TheBrowserListsNewOpeningsThatTheMenuCutsAndRecordsAndAMovedWindowShowsChanged()
    {
      UIApplication application = TestModel.Open("structural-openings.xml");
      Document document = application.ActiveUIDocument.Document;
      try
      {
        MODIFY2_TEST browser = Inspect(application);
        // Under the change found (Add), each new opening with its wall (a host row) and what it is cut for.
        Assert.Equal(3, Nodes(browser).Count(n => n.Text == "New Opening"));
        Assert.Single(Nodes(browser), n => n.Text == ElementChangeTypeUtils.GetName(ElementChangeType.Add));

        InsertAll(browser);

        List<FamilyInstance> openings = Openings(document);
        Assert.Equal(3, openings.Count);
        Assert.All(openings, o => Assert.Equal(2002, o.Host.Id.IntegerValue));
        FamilyInstance window = openings.Single(o => Point(o).IsAlmostEqualTo(new XYZ(5, -0.7, 3)));
        Assert.Equal(4, window.get_Parameter(BuiltInParameter.INSTANCE_WIDTH_PARAM).AsDouble(), 9);
        Assert.Equal(4, window.get_Parameter(BuiltInParameter.INSTANCE_HEIGHT_PARAM).AsDouble(), 9);
        FamilyInstance linkedDoor = openings.Single(o => Point(o).IsAlmostEqualTo(new XYZ(16, -0.7, 0)));
        Assert.Equal(3, linkedDoor.get_Parameter(BuiltInParameter.INSTANCE_WIDTH_PARAM).AsDouble(), 9);
        Assert.Equal(7, linkedDoor.get_Parameter(BuiltInParameter.INSTANCE_HEIGHT_PARAM).AsDouble(), 9);
        List<ElementPair> records = StructuralElementPairCollection.ReadElementPairCollectionForDocument(document);
        Assert.Equal(3, records.Count);
        // Exactly one of the three records names a linked instance: the one for the door in the
        // link.
        Assert.Single(records, r => !string.IsNullOrEmpty(r.CuttingElement.LinkedDocInstancesGUID));
        // Read again: the three openings, nothing new.
        Assert.DoesNotContain(Nodes(browser), n => n.Text == "New Opening");
        Assert.Equal(3, Nodes(browser).Count(n => n.Text == "Opening"));
        // Built anew as other categories or a saved configuration do: the same openings.
        browser.elementBrowser.RefreshDataHEAVY(false, true);
        Assert.Equal(3, Nodes(browser).Count(n => n.Text == "Opening"));
        // The grid lists the openings, with their wall on request; a row selects its opening in the model.
        DataGridView grid = browser.elementBrowser.bidBrowser.dataGridView;
        Assert.Equal(3, grid.Rows.Count);
        ((ShowOpeningHostControl)browser.FormMultiConfigurationController)._checkBoxShowHideHost.CheckState = CheckState.Checked;
        // Three opening rows; checking the host box adds the one wall row, making four.
        Assert.Equal(4, grid.Rows.Count);
        // The first row whose hidden info cell holds a family instance is an opening, not the
        // wall. Making it current selects that element in the model.
        grid.CurrentCell = grid.Rows.Cast<DataGridViewRow>().First(r => r.Cells["ZALTEZAElementHid"].Value is TelveTor.ElementExtentions.ElementInfoCS
          && ((TelveTor.ElementExtentions.ElementInfoCS)r.Cells["ZALTEZAElementHid"].Value).Element is FamilyInstance).Cells[1];
        ElementId selected = application.ActiveUIDocument.Selection.GetElementIds().Single();
        Assert.Contains(openings, o => o.Id == selected);

        using (Transaction transaction = new Transaction(document, "move"))
        {
          transaction.Start();
          ((LocationPoint)document.GetElement(new ElementId(3002)).Location).Point = new XYZ(7, 0, 3);
          transaction.Commit();
        }
        // Closed and Idling raised first, so Inspect finds exactly one new browser.
        CloseBrowser(application);
        browser = Inspect(application);
        Assert.Single(Nodes(browser), n => n.Text == ElementChangeTypeUtils.GetName(ElementChangeType.ChangePosition));
      }
      finally
      {
        // Runs on failure too, so no browser stays open for later tests in the Dialogs collection.
        CloseBrowser(application);
      }
    }

    [Fact]
    public void AModelWithoutWindowsOrDoorsSaysSoAndShowsNoBrowser()
    {
      UIApplication application = TestModel.Open("pipe-through-wall.xml");
      bool said = false;
      // Any form is answered here. said turns true when that form is not the browser, and the form
      // is closed so Execute can go on.
      OpenDialog.Answer<Form>(form =>
      {
        said = !(form is MODIFY2_TEST);
        form.Close();
      });
      string message = "";
      Assert.Equal(Result.Succeeded, new StructuralOpeningsCommand().Execute(Session.CreateCommandData(application), ref message, new ElementSet()));
      Session.RaiseIdling(application);
      Assert.True(said);
      // The name filter looks only for the insert-update browser.
      Assert.DoesNotContain(Application.OpenForms.OfType<MODIFY2_TEST>(), f => f.Name == "ModlessInsertUpdate");
    }
  }
}
