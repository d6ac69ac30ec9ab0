/*
 * Runs the BID data command on small models with some elements selected, drives the browser's grid
 * context menu inside Browse, and then checks the model's elements through the Document. Each test
 * gets its own settings folder and library path under a temporary folder, and both are restored or
 * cleared in Dispose. A 50 ms WinForms timer closes each message box as it appears and keeps its
 * text in messages, so commands that report something do not block. A dialog that a menu item
 * opens is answered by registering OpenDialog.Answer before the Click that opens it.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Mechanical;
using Autodesk.Revit.UI;
using RevitStandIn;
using Xunit;
using ZenneNia.Extentions.BIDGUI.Forms;
using ZenneNia.Extentions.BIDGUI.UserControls;
using ZenneNia.Extentions.Common.Controls;
using ZenneNia.Extentions.Start;
using ZenneNia.Extentions.Utilities;

namespace ZenneNia.Tests
{
  /// <summary>The BID data browser's context menu commands, run on browser.xml through the BID data command.</summary>
  [Collection("Dialogs")]
  public class BidDataCommandsTests : IDisposable
  {
    /// <summary>
    /// The three windows selected in most tests; the asserts show that their marks are 11, 12 and
    /// 13 in this order.
    /// </summary>
    private static readonly int[] Windows = { 911, 912, 913 };
    private readonly string folder = Path.Combine(Path.GetTempPath(), "calc-bidcommands-" + Guid.NewGuid().ToString("N"));
    private readonly string savedFolder = ApplicationData.Folder;
    private readonly List<string> messages = new List<string>();
    /// <summary>
    /// A WinForms timer ticks on the UI thread, so it still runs while a modal dialog or message
    /// box is pumping messages.
    /// </summary>
    private readonly Timer boxes = new Timer { Interval = 50 };

    public BidDataCommandsTests()
    {
      ApplicationData.Folder = Path.Combine(folder, "settings");
      AddinSettings.LibraryPath = Path.Combine(folder, "Library");
      // Mono's message box keeps its text in its msgbox_text field; each is read and closed.
      boxes.Tick += (s, e) =>
      {
        // Message boxes are matched by their form's type name; the first visible one is taken on
        // each tick.
        Form box = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.GetType().Name == "MessageBoxForm" && f.Visible);
        if (box == null)
          return;
        messages.Add((string)box.GetType().GetField("msgbox_text", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).GetValue(box));
        // Setting DialogResult on a modal form closes it, as if OK had been clicked.
        box.DialogResult = DialogResult.OK;
      };
      boxes.Start();
    }

    public void Dispose()
    {
      boxes.Dispose();
      // Modal forms left open by a failed test are closed so that the next test starts with none.
      // ToList copies the list first, because closing a form changes OpenForms while it is being
      // enumerated.
      foreach (Form form in Application.OpenForms.Cast<Form>().Where(f => f.Modal).ToList())
        form.Close();
      ApplicationData.Folder = savedFolder;
      AddinSettings.LibraryPath = null;
      if (Directory.Exists(folder))
        Directory.Delete(folder, true);
    }

    /// <summary>Runs the modal BID data command; act drives the shown browser, then OK closes it (Cancel when act throws).</summary>
    private static Result Browse(UIApplication application, Action<UcBidData> act)
    {
      // act runs inside the dialog's handler, where an exception would not reach the test. It is
      // kept here and rethrown after Execute returns, and the Cancel click lets the command end.
      Exception failure = null;
      OpenDialog.Answer<FormBidData>(form =>
      {
        try
        {
          act(form.bidData);
          // OK is clicked only when act finishes without an exception.
          form.bidData.ButtonOK.PerformClick();
        }
        catch (Exception e)
        {
          failure = e;
          form.bidData.ButtonCancel.PerformClick();
        }
      });
      string message = "";
      Result result = new BidDataCommand().Execute(Session.CreateCommandData(application), ref message, new ElementSet());
      if (failure != null)
        throw new Xunit.Sdk.XunitException(failure.ToString());
      return result;
    }

    /// <summary>Selects the column's cells (whole rows when column is null) of the rows whose marks (or ids) are given (every row when none is), then clicks the menu item.</summary>
    private static void Click(UcBidData bidData, string item, string column, params string[] marks)
    {
      DataGridView grid = bidData.dataGridView;
      grid.ClearSelection();
      // Rows match on Mark or on Id text. With no marks, every row matches. A null column selects
      // whole rows, which the delete command uses.
      foreach (DataGridViewRow row in grid.Rows)
        if (marks.Length == 0 || marks.Contains(Convert.ToString(row.Cells["Mark"].Value)) || marks.Contains(Convert.ToString(row.Cells["Id"].Value)))
          if (column == null)
            row.Selected = true;
          else
            row.Cells[column].Selected = true;
      ToolStripItemCollection items = bidData.CommandsController.GridContextMenu.Items;
      // Mono's Find does not look into submenus.
      items.Cast<ToolStripItem>().Concat(items.OfType<ToolStripMenuItem>().SelectMany(m => m.DropDownItems.Cast<ToolStripItem>()))
        .Single(i => i.Name == item).PerformClick();
    }

    /// <summary>Shows the elements' parameters of those names as columns, as the parameter selection does.</summary>
    private static void Show(UcBidData bidData, params string[] parameters)
    {
      // Every element in the holder gets the parameter added, then the grid is refreshed so the
      // new column exists before Click selects its cells.
      List<Element> elements = bidData.BidDataHolder.AllElements.Select(i => i.Element).ToList();
      foreach (string parameter in parameters)
        bidData.AddToSelectedAndAllParametersIfNotExist(parameter, elements);
      bidData.RefreshAllDataByUpdatingInfoAndSavedParameters();
    }

    /// <summary>Chooses the type in the type browser and clicks OK.</summary>
    private static void ChooseType(Form browser, int typeId)
    {
      TreeView tree = browser.Controls.OfType<TreeView>().Single();
      // Types are the second-level nodes under their family nodes, and each type node's Tag is its
      // ElementId; Single throws if the type id is not offered.
      tree.SelectedNode = tree.Nodes.Cast<TreeNode>().SelectMany(f => f.Nodes.Cast<TreeNode>()).Single(n => ((ElementId)n.Tag).IntegerValue == typeId);
      ((Button)browser.AcceptButton).PerformClick();
    }

    private static int TypeOf(Document document, int id)
    {
      return document.GetElement(new ElementId(id)).GetTypeId().IntegerValue;
    }

    private static double Number(Document document, int id, string parameter)
    {
      return document.GetElement(new ElementId(id)).get_Parameter(parameter).AsDouble();
    }

    private static string Text(Document document, int id, string parameter)
    {
      return document.GetElement(new ElementId(id)).get_Parameter(parameter).AsString();
    }

    [Fact]
    public void ChangeValueWritesTheTypedTextToTheSelectedRows()
    {
      UIApplication application = TestModel.Open("browser.xml", Windows);
      Document document = application.ActiveUIDocument.Document;
      Result result = Browse(application, bidData =>
      {
        OpenDialog.Answer<FormGetValue>(dialog =>
        {
          dialog.SetDefaultValueString("south");
          ((Button)dialog.AcceptButton).PerformClick();
        });
        Show(bidData, "Note");
        // Only the Note cells of 12 and 13 are selected, so 911 keeps the "north" it had.
        Click(bidData, "menuItemChangeValue", "Note", "12", "13");
      });

      Assert.Equal(Result.Succeeded, result);
      Assert.Equal(new[] { "north", "south", "south" }, Windows.Select(id => Text(document, id, "Note")));
    }

    [Fact]
    public void AFormulaIsCalculatedForTheSelectedRowsAndKeptToBeRecalculated()
    {
      UIApplication application = TestModel.Open("browser.xml", Windows);
      Document document = application.ActiveUIDocument.Document;
      Result result = Browse(application, bidData =>
      {
        OpenDialog.Answer<ZenneNia.Extentions.CalculateValue.CalculateValueWithFormulas>(dialog =>
        {
          // A parameter is named in square brackets; keeping the formula lets it be run again
          // later.
          dialog.TextBoxParametersCalculateFormula.Text = "[Sill Height] + 300";
          dialog.CheckBoxKeepFormula.Checked = true;
          ((Button)dialog.AcceptButton).PerformClick();
        });
        Show(bidData, "Sill Height");
        // Trace in millimetres: 911 goes 914 → 1214 when calculated → 1514 when recalculated; 912
        // goes 914 → 1214 only when recalculated; 913 goes 1219 → 1519 → 1819.
        Click(bidData, "menuItemCalculateValue", "Sill Height", "11", "13");
        bidData.RecalculateAllFormulas();
      });

      Assert.Equal(Result.Succeeded, result);
      // 914 mm and 1219 mm as the project shows them (to 1 mm), 300 mm more on each run; the kept formula runs on all three windows.
      double[] sills = Windows.Select(id => document.GetElement(new ElementId(id)).get_Parameter(BuiltInParameter.INSTANCE_SILL_HEIGHT_PARAM).AsDouble() * 304.8).ToArray();
      // Feet times 304.8 gives millimetres; rounding to three places absorbs floating-point error
      // from the conversion.
      Assert.Equal(new[] { 1514.0, 1214.0, 1819.0 }, sills.Select(v => Math.Round(v, 3)));
    }

    [Fact]
    public void AFormulaKeptWithItsBoxTickedIsRecalculatedWhenTheBrowserOpensAgain()
    {
      UIApplication application = TestModel.Open("browser.xml", Windows);
      Document document = application.ActiveUIDocument.Document;
      Func<UcBidData, CheckBox> box = bidData => (CheckBox)bidData.Controls.Find("checkBoxUpdateParametersByFormulas", true).Single();
      Browse(application, bidData =>
      {
        OpenDialog.Answer<ZenneNia.Extentions.CalculateValue.CalculateValueWithFormulas>(dialog =>
        {
          dialog.TextBoxParametersCalculateFormula.Text = "[Sill Height] + 100";
          dialog.CheckBoxKeepFormula.Checked = true;
          ((Button)dialog.AcceptButton).PerformClick();
        });
        Show(bidData, "Sill Height");
        Click(bidData, "menuItemCalculateValue", "Sill Height", "11");
        // The box is ticked in the first run and the browser is closed with OK.
        box(bidData).Checked = true;
      });
      bool ticked = false;

      // The second run only reads the box, so any change to the sills here comes from opening the
      // browser again.
      Result result = Browse(application, bidData => ticked = box(bidData).Checked);

      Assert.Equal(Result.Succeeded, result);
      Assert.True(ticked);
      // 914 mm and 1219 mm to start with: 100 mm more on 11 when calculated, on all three when opened again.
      Assert.Equal(new[] { 1114.0, 1014.0, 1319.0 }, Windows.Select(id => Math.Round(Number(document, id, "Sill Height") * 304.8, 3)));
    }

    [Fact]
    public void DeleteRowsDeletesTheSelectedRowsElements()
    {
      UIApplication application = TestModel.Open("browser.xml", Windows);
      Document document = application.ActiveUIDocument.Document;
      int rows = 0, raised = 0;
      Result result = Browse(application, bidData =>
      {
        // The event is counted to show it is raised once for the two rows deleted together, not
        // once per row.
        bidData.AfterDelete += (sender, e) => raised++;
        Click(bidData, "menuItemDeleteRows", null, "11", "13");
        // One row is left, which belongs to 912, the row that was not selected.
        rows = bidData.dataGridView.Rows.Count;
      });

      Assert.Equal(Result.Succeeded, result);
      Assert.Equal(1, rows);
      Assert.Equal(1, raised);
      Assert.Equal(new[] { false, true, false }, Windows.Select(id => document.GetElement(new ElementId(id)) != null));
    }

    [Fact]
    public void ReplaceTypeGivesTheSelectedRowsTheChosenType()
    {
      UIApplication application = TestModel.Open("browser.xml", Windows);
      Document document = application.ActiveUIDocument.Document;
      Result result = Browse(application, bidData =>
      {
        OpenDialog.Answer<TelveTor.ElementExtentions.CategoryBrowserForm>(browser => ChooseType(browser, 613));
        // Only rows 11 and 12 are clicked; the assert also expects type 613 for 913.
        Click(bidData, "menuItemReplaceType", "Type", "11", "12");
      });

      Assert.Equal(Result.Succeeded, result);
      Assert.Equal(new[] { 613, 613, 613 }, Windows.Select(id => TypeOf(document, id)));
    }

    [Fact]
    public void CalculateAreasWritesTheWindowsOpeningsIntoTheSelectedAreaColumn()
    {
      UIApplication application = TestModel.Open("bid-commands.xml", Windows);
      Document document = application.ActiveUIDocument.Document;
      Result result = Browse(application, bidData =>
      {
        Show(bidData, "Opening Area");
        Click(bidData, "menuItemCalculateAreas", "Opening Area", "11", "13");
      });

      Assert.Equal(Result.Succeeded, result);
      // 912 is not selected, so its Opening Area stays 0.
      Assert.Equal(new[] { 20.0, 0, 6 }, Windows.Select(id => Number(document, id, "Opening Area")));
    }

    [Fact]
    public void HostMarksOrientationsAndFlipStatesAreWrittenIntoTheSelectedTextColumn()
    {
      UIApplication application = TestModel.Open("bid-commands.xml", Windows);
      Document document = application.ActiveUIDocument.Document;
      var written = new List<string[]>();
      Result result = Browse(application, bidData =>
      {
        Show(bidData, "Note");
        foreach (string item in new[] { "menuItemCopyHostElementMark", "menuItemCalculateOrientation", "menuItemWriteHandFlipOrientation" })
        {
          // written.Count is read before each Add. The first two items go to rows 11 and 12, and
          // the third to rows 12 and 13. A snapshot of the notes is taken after each item.
          Click(bidData, item, "Note", written.Count < 2 ? new[] { "11", "12" } : new[] { "12", "13" });
          written.Add(Windows.Select(id => Text(document, id, "Note")).ToArray());
        }
      });

      Assert.Equal(Result.Succeeded, result);
      Assert.Equal(new[] { "W-01", "W-02", "" }, written[0]);
      Assert.Equal(new[] { "N", "E", "" }, written[1]);
      // The flip texts replace 912 and 913, while 911 keeps the "N" written by the orientation
      // step.
      Assert.Equal(new[] { "N", "Not flipped", "Flipped" }, written[2]);
    }

    [Fact]
    public void ElevationsAndCoordinatesAreWrittenIntoTheSelectedColumns()
    {
      UIApplication application = TestModel.Open("bid-commands.xml", Windows);
      Document document = application.ActiveUIDocument.Document;
      var levelTops = new double[0];
      Result result = Browse(application, bidData =>
      {
        Show(bidData, "Note", "Top Elevation");
        Click(bidData, "menuItemCalculateElevationsLevelTop", "Top Elevation", "11", "13");
        // The level-based values are captured before the shared-top item overwrites the same
        // cells.
        levelTops = Windows.Select(id => Number(document, id, "Top Elevation")).ToArray();
        Click(bidData, "menuItemCalculateElevationsSharedTop", "Top Elevation", "11", "13");
        Click(bidData, "menuItemCalculateCoordinatesSharedByMiddlePoint", "Note", "11", "12");
      });

      Assert.Equal(Result.Succeeded, result);
      Assert.Equal(new[] { 8.0, 0, 7 }, levelTops);
      // The shared top is the level top plus 100 ft for 911 and 913; 912 is not selected and stays
      // 0.
      Assert.Equal(new[] { 108.0, 0, 117 }, Windows.Select(id => Number(document, id, "Top Elevation")));
      // Millimetres from the survey point: 1000 ft east, 2000 ft north and 100 ft up of the internal origin.
      Assert.Equal(new[] { "310896; 609600; 31394", "313944; 612648; 34442", "" }, Windows.Select(id => Text(document, id, "Note")));
    }

    [Fact]
    public void FramingLocationMarksAreWrittenFromTheGridLinesTheBeamsLieOn()
    {
      UIApplication application = TestModel.Open("framing.xml", 31, 32);
      Document document = application.ActiveUIDocument.Document;
      var marks = new List<string>();
      Result result = Browse(application, bidData =>
      {
        Show(bidData, "Location Mark");
        foreach (string item in new[] { "menuItemSetFramingLocationMarkStart", "menuItemSetFramingLocationMark", "menuItemSetFramingLocationMarkEnd" })
        {
          // B1 and B2 are the marks of beams 31 and 32. Each item adds both beams' marks in id
          // order, so the list holds start, middle and end.
          Click(bidData, item, "Location Mark", "B1", "B2");
          marks.AddRange(new[] { 31, 32 }.Select(id => Text(document, id, "Location Mark")));
        }
      });

      Assert.Equal(Result.Succeeded, result);
      // Start, middle (nearest crossing: the start one) and end of the beams along grids 1 and 2 from A to B.
      Assert.Equal(new[] { "A-1", "A-2", "A-1", "A-2", "B-1", "B-2" }, marks);
    }

    [Fact]
    public void AreaBoundariesAreDrawnFromTheSelectedLines()
    {
      UIApplication application = TestModel.Open("framing.xml", 41, 42);
      Document document = application.ActiveUIDocument.Document;
      int rows = -1;
      Result result = Browse(application, bidData =>
      {
        // With no marks given, the Id cells of every row are selected; messages.Single also shows
        // that exactly one box was shown.
        Click(bidData, "menuItemDrawAreaBoundaries", "Id");
        rows = bidData.dataGridView.Rows.Count;
      });

      Assert.Equal(Result.Succeeded, result);
      Assert.Contains("2 area boundary lines have been added.", messages.Single());
      // The deleted lines' rows leave the grid.
      Assert.Equal(0, rows);
      Assert.Null(document.GetElement(new ElementId(41)));
      Assert.Equal(2, new FilteredElementCollector(document).OfCategory(BuiltInCategory.OST_AreaSchemeLines).ToElements().Count);
    }

    [Fact]
    public void TheSelectedSpacesGoIntoANewZoneAndTheEmptiedZoneIsDeleted()
    {
      UIApplication application = TestModel.Open("rooms.xml", 811, 812);
      Document document = application.ActiveUIDocument.Document;
      Result result = Browse(application, bidData =>
      {
        // The list selector is answered first. Inside it, the name answer is registered before the
        // accept click, which is what leads to the name dialog.
        OpenDialog.Answer<Tallenex.Mui.FormListSelector>(list =>
        {
          ListBox zones = list.Controls.OfType<ListBox>().Single();
          zones.SelectedIndex = zones.Items.Count - 1;
          OpenDialog.Answer<FormGetValue>(name =>
          {
            name.SetDefaultValueString("Zone B");
            ((Button)name.AcceptButton).PerformClick();
          });
          ((Button)list.AcceptButton).PerformClick();
        });
        Click(bidData, "menuItemSetZone", "Id");
      });

      Assert.Equal(Result.Succeeded, result);
      Assert.Equal(new[] { "Zone B", "Zone B" }, new[] { 811, 812 }.Select(id => ((Space)document.GetElement(new ElementId(id))).Zone.Name));
      // Zone 902 is gone once both spaces have been moved out of it.
      Assert.Null(document.GetElement(new ElementId(902)));
    }

    /// <summary>Right-clicks the tree's selected node and clicks the item of that text in the menu it shows.</summary>
    private static void TreeMenu(TreeView tree, string item)
    {
      // OnMouseClick is protected, so a right click at 0,0 is raised through reflection on the
      // tree's selected node.
      typeof(Control).GetMethod("OnMouseClick", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance)
        .Invoke(tree, new object[] { new MouseEventArgs(MouseButtons.Right, 1, 0, 0, 0) });
      // The menu is held by no field: Mono's ToolStripManager lists every tool strip.
      var strips = (List<WeakReference>)typeof(ToolStripManager).GetField("toolstrips", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Static).GetValue(null);
      // The last visible context menu in the manager's list is taken as the one just shown.
      // Closing it in finally keeps it from staying open when the item is not found.
      ContextMenuStrip menu = strips.Select(w => w.Target).OfType<ContextMenuStrip>().Last(m => m.Visible);
      try
      {
        menu.Items.Cast<ToolStripItem>().Single(i => i.Text == item).PerformClick();
      }
      finally
      {
        menu.Close();
      }
    }

    [Fact]
    public void HeatGainTypedOnAPhaseNodeIsWrittenToItsSpaces()
    {
      UIApplication application = TestModel.Open("rooms.xml", 811, 812);
      Document document = application.ActiveUIDocument.Document;
      Result result = Browse(application, bidData =>
      {
        // The root named as the setting's phase node: its level nodes get the heat-gain menu.
        bidData.TreeViewRootName = "Phase";
        // UpdateTree rebuilds the nodes under the new root name before a level node is selected
        // below.
        bidData.UpdateTree();
        bidData.treeView.SelectedNode = bidData.treeView.Nodes[0].Nodes[0];
        OpenDialog.Answer<FormGetValue>(dialog =>
        {
          dialog.SetDefaultValueString("12.5");
          ((Button)dialog.AcceptButton).PerformClick();
        });
        TreeMenu(bidData.treeView, "Set max heat gain per sq ft");
        // No space has a per-cfm parameter.
        TreeMenu(bidData.treeView, "Set max heat gain per cfm");
      });

      Assert.Equal(Result.Succeeded, result);
      Assert.Equal(new[] { 12.5, 12.5 }, new[] { 811, 812 }.Select(id => Number(document, id, "MaxHeatGainPerSqFt")));
      // The minimum heat gain is not written, so it keeps 0.
      Assert.Equal(0, Number(document, 811, "MinHeatGainPerSqFt"));
      Assert.Equal("No elements are selected in the table.", messages.Single());
    }

    [Fact]
    public void RoomWallDataShowsTheWallsAroundTheSelectedRooms()
    {
      UIApplication application = TestModel.Open("rooms.xml", 801, 802);
      var walls = new List<string>();
      Browse(application, bidData =>
      {
        OpenDialog.Answer<ZenneNia.Extentions.Common.Controls.RoomData.Forms.FormShowRoomsData>(form =>
        {
          foreach (DataRow row in ((DataTable)form.dataGrid.DataSource).Rows)
            walls.Add(row["RoomId"] + "/" + row["WallId"]);
          form.Close();
        });
        Click(bidData, "menuItemShowRoomDataLessWall", "Id");
      });

      // The list is sorted so that the order of the table's rows is not part of the result.
      Assert.Equal(new[] { "801/701", "801/702", "801/704", "801/705", "802/702", "802/703", "802/704", "802/705" }, walls.OrderBy(w => w));
    }

    [Fact]
    public void AScheduleIsMadeForTheSavedConfigurationAndUpdatedLater()
    {
      UIApplication application = TestModel.Open("bid-commands.xml", Windows);
      Document document = application.ActiveUIDocument.Document;
      bool updaterOn = false;
      Result result = Browse(application, bidData =>
      {
        // This first click comes before any configuration is saved and only shows the message
        // asserted below.
        Click(bidData, "menuItemCreateUpdateSchedule", "Id");
        // This answer gives the name "Windows" to the dialog that SaveFileAs, the next call,
        // shows.
        OpenDialog.Answer<FormGetValue>(name =>
        {
          name.SetDefaultValueString("Windows");
          ((Button)name.AcceptButton).PerformClick();
        });
        // The configuration groups by level, as by default; the tree's node of Level 2 is chosen.
        bidData.FormMultiConfigurationController.SaveFileAs();
        Click(bidData, "menuItemCreateUpdateSchedule", "Id");
        bidData.treeView.SelectedNode = bidData.treeView.Nodes[0].Nodes.Cast<TreeNode>().Single(n => n.Text == "Level 2");
        // The third click comes after Level 2 is chosen. Only one schedule exists afterwards, and
        // its filter holds the chosen level's name.
        Click(bidData, "menuItemCreateUpdateSchedule", "Id");
        updaterOn = bidData.ExecuteUpdater;
      });

      Assert.Equal(Result.Succeeded, result);
      Assert.Equal("Save the configuration first: a schedule is made for a saved configuration.", messages.Single());
      ViewSchedule schedule = new FilteredElementCollector(document).OfClass(typeof(ViewSchedule)).Cast<ViewSchedule>().Single();
      Assert.Equal("Windows", schedule.Name);
      Assert.Equal(new[] { "Level" }, Enumerable.Range(0, schedule.Definition.GetFieldCount()).Select(i => schedule.Definition.GetField(i).GetName()));
      Assert.Equal(1, schedule.Definition.GetSortGroupFieldCount());
      Assert.Equal("Level 2", schedule.Definition.GetFilter(0).GetStringValue());
      Assert.True(updaterOn);
    }

    [Fact]
    public void ASharedParameterIsAddedToTheFileAndBoundToTheSelectedRowsCategories()
    {
      UIApplication application = TestModel.Open("bid-commands.xml", 701, 911, 912);
      Document document = application.ActiveUIDocument.Document;
      Result result = Browse(application, bidData =>
      {
        OpenDialog.Answer<ZenneNia.Extentions.BIDGUI.BidDataTableBuilder.FormAddSharedParameter>(form =>
        {
          form.textBoxName.Text = "Fire Rating";
          form.checkBoxUseGeneral.Checked = true;
          form.buttonOK.PerformClick();
        });
        Click(bidData, "menuItemCreateSharedParameters", "Id");
        // A second time the name is taken: the form says so and stays open.
        OpenDialog.Answer<ZenneNia.Extentions.BIDGUI.BidDataTableBuilder.FormAddSharedParameter>(form =>
        {
          form.textBoxName.Text = "Fire Rating";
          // The name is taken this time, so the form stays open after OK and has to be closed
          // here.
          form.buttonOK.PerformClick();
          form.Close();
        });
        Click(bidData, "menuItemCreateSharedParameters", "Id");
      });

      Assert.Equal(Result.Succeeded, result);
      Assert.Equal(2, messages.Count);
      Assert.Contains("Parameters created:\nFire Rating", messages[0]);
      Assert.Equal("Parameters that exist already:\nFire Rating", messages[1]);
      // 913 is not selected, but it shares the windows' category, so it gets the parameter as
      // well.
      Assert.All(new[] { 701, 911, 913 }, id => Assert.NotNull(document.GetElement(new ElementId(id)).get_Parameter("Fire Rating")));
      // The shared parameter file is found by its name anywhere under the test's temporary folder.
      string file = Directory.GetFiles(folder, ZenneNia.Extentions.Utilities.SharedParameters.tools4RevitSharedFile, SearchOption.AllDirectories).Single();
      Assert.Contains("Fire Rating", File.ReadAllText(file));
    }

    [Fact]
    public void CreateParametersBindsTheChosenStandardsParametersToTheSelectedRowsCategory()
    {
      // The library as the build ships it, beside the add-in.
      AddinSettings.LibraryPath = Path.Combine(TestModel.HostBin, "Addins", "Library");
      UIApplication application = TestModel.Open("bid-commands.xml", Windows);
      Document document = application.ActiveUIDocument.Document;
      Result result = Browse(application, bidData =>
      {
        OpenDialog.Answer<ZenneNia.Extentions.Common.Forms.FormShowData>(standards =>
        {
          standards.dataGrid.ClearSelection();
          standards.dataGrid.Rows.Cast<DataGridViewRow>().Single(r => (string)r.Cells["Directories"].Value == "EN").Selected = true;
          standards.DialogResult = DialogResult.OK;
        });
        // Only row 11 is clicked, yet every window gets PV_M_U and wall 701 does not, because the
        // parameters are bound by category.
        Click(bidData, "menuItemShowGeneralParameterCreationForm", "Id", "11");
      });

      Assert.Equal(Result.Succeeded, result);
      Assert.Empty(messages);
      Assert.All(Windows, id => Assert.NotNull(document.GetElement(new ElementId(id)).get_Parameter("PV_M_U")));
      Assert.Null(document.GetElement(new ElementId(701)).get_Parameter("PV_M_U"));
    }

    [Fact]
    public void SortMarkNumbersTheSelectedRowsInTheChosenOrder()
    {
      UIApplication application = TestModel.Open("marks.xml", 31, 32, 33, 34);
      Document document = application.ActiveUIDocument.Document;
      Result result = Browse(application, bidData =>
      {
        OpenDialog.Answer<ZenneNia.Extentions.Common.Controls.SortMark.Forms.FormSortMark>(form =>
        {
          // Rows are numbered by PositionX, with the prefix D and two digits.
          form.listBoxParameters.SelectedItem = form.listBoxParameters.Items.Cast<ZenneNia.Extentions.Common.Controls.SortMark.Config.SMParameter>().Single(p => p.InternalName == "PositionX");
          form.buttonAddSort.PerformClick();
          form.textBoxPrefix.Text = "D";
          form.numericDigits.Value = 2;
          form.buttonOK.PerformClick();
        });
        Show(bidData, "Door Number");
        Click(bidData, "menuItemSortMark", "Door Number", "31", "32", "34");
      });

      Assert.Equal(Result.Succeeded, result);
      // 32 has the smallest X among the clicked doors and gets D01, then 34 and 31. Door 33 was
      // not selected and stays empty.
      Assert.Equal(new[] { "D03", "D01", "", "D02" }, new[] { 31, 32, 33, 34 }.Select(id => Text(document, id, "Door Number")));
    }

    [Fact]
    public void ReplaceWindowOffersNoSkylightFamilyForWindowsAndGivesThemTheChosenType()
    {
      UIApplication application = TestModel.Open("bid-commands.xml", Windows);
      Document document = application.ActiveUIDocument.Document;
      string[] families = null;
      Result result = Browse(application, bidData =>
      {
        OpenDialog.Answer<TelveTor.ElementExtentions.CategoryBrowserForm>(browser =>
        {
          families = browser.Controls.OfType<TreeView>().Single().Nodes.Cast<TreeNode>().Select(n => n.Text).ToArray();
          ChooseType(browser, 613);
        });
        Click(bidData, "menuItemReplaceWindow", "Type", "11", "12");
      });

      Assert.Equal(Result.Succeeded, result);
      // The browser offers only the Fixed family for windows.
      Assert.Equal(new[] { "Fixed" }, families);
      Assert.Equal(new[] { 613, 613, 613 }, new FilteredElementCollector(document).OfCategory(BuiltInCategory.OST_Windows).WhereElementIsNotElementType().ToElements().Select(w => w.GetTypeId().IntegerValue));
    }

    [Fact]
    public void ANestedTypeIsReplacedFromItsMenuItemAndFromChangeValue()
    {
      UIApplication application = TestModel.Open("bid-commands.xml", Windows);
      Document document = application.ActiveUIDocument.Document;
      Result result = Browse(application, bidData =>
      {
        Show(bidData, "Panel");
        OpenDialog.Answer<TelveTor.ElementExtentions.CategoryBrowserForm>(browser => ChooseType(browser, 633));
        Click(bidData, "menuItemReplaceNestedType", "Panel", "11");
        OpenDialog.Answer<TelveTor.ElementExtentions.CategoryBrowserForm>(browser => ChooseType(browser, 633));
        // Change Value on the Panel column opens the type browser answered above rather than a
        // text dialog.
        Click(bidData, "menuItemChangeValue", "Panel", "12", "13");
      });

      Assert.Equal(Result.Succeeded, result);
      Assert.Equal(new[] { 633, 633, 633 }, Windows.Select(id => document.GetElement(new ElementId(id)).get_Parameter("Panel").AsElementId().IntegerValue));
    }

    [Fact]
    public void CopiedCellsArePastedDownAColumnAndAParameterIsCopiedIntoAnother()
    {
      UIApplication application = TestModel.Open("bid-commands.xml", Windows);
      Document document = application.ActiveUIDocument.Document;
      string[] pasted = null;
      Result result = Browse(application, bidData =>
      {
        Show(bidData, "Note", "Sill Height");
        // Rows are sorted by Mark so the copied cells and the paste target keep a known order.
        bidData.dataGridView.Sort(bidData.dataGridView.Columns["Mark"], System.ComponentModel.ListSortDirection.Ascending);
        Click(bidData, "menuItemCopy", "Mark", "11", "12");
        // Pasting the two copied marks from row 12 down puts "11" on 912 and "12" on 913; 911
        // keeps its empty note.
        Click(bidData, "menuItemPaste", "Note", "12");
        pasted = Windows.Select(id => Text(document, id, "Note")).ToArray();
        bidData.dataGridView.ClearSelection();
        // With no row selected, this click only shows the "No elements are selected" message. The
        // data dialog answer below is for the click at the end.
        bidData.CommandsController.GridContextMenu.Items["menuItemCopyValue"].PerformClick();
        OpenDialog.Answer<ZenneNia.Extentions.Common.Forms.FormShowData>(form =>
        {
          try
          {
            form.dataGrid.Rows.Cast<DataGridViewRow>().Single(r => ((Parameter)r.Cells["Parameter"].Value).Definition.Name == "Sill Height").Selected = true;
          }
          finally
          {
            // OK is set in finally so the dialog closes even if no Sill Height row is found.
            form.DialogResult = DialogResult.OK;
          }
        });
        Click(bidData, "menuItemCopyValue", "Note", "11", "13");
      });

      Assert.Equal(Result.Succeeded, result);
      Assert.Equal(new[] { "", "11", "12" }, pasted);
      Assert.Equal("No elements are selected in the table.", messages.Single());
      // Sill Height is copied as text in millimetres into the notes of 911 and 913, while 912
      // keeps the "11" pasted earlier.
      Assert.Equal(new[] { "914", "11", "1219" }, Windows.Select(id => Text(document, id, "Note")));
    }
  }
}
