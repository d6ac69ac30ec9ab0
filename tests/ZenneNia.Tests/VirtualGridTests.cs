/*
 * Drives the virtual-grid commands on the virtual-grid.xml model and checks where fixtures land
 * and how they stay grouped and bound. Dialogs are answered in advance through OpenDialog:
 * ChooseType picks the fixture type and SetGridValues fills the grid rows, so each must be queued
 * before the command that shows its dialog runs. Wall picks are queued the same way with
 * Session.SetPickAnswers. Most expected positions come from the space sizes with the grid spacing
 * rounded to 50 mm, converted at 304.8 mm per foot. Each test gets its own temporary
 * ApplicationData folder, so saved grid defaults never leak between tests.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using Autodesk.Revit.UI;
using RevitStandIn;
using Tallenex.Mui;
using Xunit;
using ZenneNia.Extentions.Common.Forms;
using ZenneNia.Extentions.InsertElements.Grouping;
using TelveTor.ElementExtentions;
using ZenneNia.Extentions.InsertElements.VirtualGrid;
using ZenneNia.Extentions.InsertElements.VirtualGrid.Schemas;
using ZenneNia.Extentions.Start;
using ZenneNia.Extentions.Utilities;

namespace ZenneNia.Tests
{
  /// <summary>Fixtures placed on virtual grids in a space from the commands, edited, selected and bound.</summary>
  [Collection("ApplicationData")]
  public class VirtualGridTests : IDisposable
  {
    /// <summary>
    /// xUnit builds a new instance for each test, so every test gets a fresh folder name.
    /// </summary>
    private readonly string folder = Path.Combine(Path.GetTempPath(), "virtual-grid-" + Guid.NewGuid().ToString("N"));
    /// <summary>
    /// Captured before the constructor redirects ApplicationData.Folder, so Dispose can put the
    /// original folder back.
    /// </summary>
    private readonly string savedFolder = ApplicationData.Folder;

    public VirtualGridTests()
    {
      ApplicationData.Folder = folder;
    }

    public void Dispose()
    {
      ApplicationData.Folder = savedFolder;
      // Clears pick answers a failed test left unused, so they cannot answer the next test's
      // picks.
      Session.SetPickAnswers(new int[0]);
      if (Directory.Exists(folder))
        Directory.Delete(folder, true);
    }

    private static Result Run(IExternalCommand command, UIApplication application)
    {
      string message = "";
      return command.Execute(Session.CreateCommandData(application), ref message, new ElementSet());
    }

    /// <summary>Chooses the list entry that contains text.</summary>
    internal static void ChooseType(string text)
    {
      OpenDialog.Answer<FormListSelector>(form =>
      {
        ListBox list = form.Controls.OfType<ListBox>().Single();
        // If no entry contains the text, FindIndex gives -1 and the list ends up with nothing
        // selected.
        list.SelectedIndex = list.Items.Cast<string>().ToList().FindIndex(i => i.Contains(text));
        form.AcceptButton.PerformClick();
      });
    }

    /// <summary>Types the values into the grid dialog's rows of those names and presses OK.</summary>
    internal static void SetGridValues(params string[] nameValues)
    {
      OpenDialog.Answer<FormExtendedRuleParameters>(form =>
      {
        // The arguments are read as name/value pairs. An odd count fails on the missing value, and
        // an empty call only presses OK, keeping the dialog's values.
        for (int i = 0; i < nameValues.Length; i += 2)
          foreach (DataGridViewRow row in form.dgData.Rows)
            if ((string)row.Cells["Name"].Value == nameValues[i])
              row.Cells["Value"].Value = nameValues[i + 1];
        ((Button)form.Controls.Find("buttonOK", true).Single()).PerformClick();
      });
    }

    private static List<FamilyInstance> Members(Document document, BuiltInCategory category)
    {
      // Matched by category id, since one FamilyInstance class covers diffusers, placeholders and
      // sprinklers alike.
      return new FilteredElementCollector(document).OfClass(typeof(FamilyInstance)).Cast<FamilyInstance>()
        .Where(f => f.Category.Id.IntegerValue == (int)category).ToList();
    }

    private static XYZ Location(FamilyInstance instance)
    {
      return ((LocationPoint)instance.Location).Point;
    }

    /// <summary>Places the type (by list text) on a grid in space 811 along wall 701, setting the dialog's values.</summary>
    internal static UIApplication PlaceGrid(string typeText, params string[] nameValues)
    {
      UIApplication application = TestModel.Open("virtual-grid.xml", 811);
      // The pick answer must be queued before the command runs, because the command asks for the
      // wall while it executes.
      Session.SetPickAnswers(new[] { 701 });
      ChooseType(typeText);
      SetGridValues(nameValues);
      Assert.Equal(Result.Succeeded, Run(new VirtualGridInSpaceCommand(), application));
      return application;
    }

    [Fact]
    public void FixturesPlacedOnAGridInASpaceFollowTheCountsTypedInTheGridDialog()
    {
      UIApplication application = PlaceGrid("Supply Diffuser", "Number_X", "3");
      Document document = application.ActiveUIDocument.Document;

      // Worked: 20/3 ft is about 40.6 steps of 50 mm, which rounds to 41, or about 6.726 ft. 7.5
      // ft is about 45.7 steps, which rounds to 46, or about 7.546 ft.
      List<FamilyInstance> members = Members(document, BuiltInCategory.OST_DuctTerminal);
      // 3 by 2 cells centred on the 20 by 15 ft space, their spacing (20/3 and 7.5 ft) rounded to
      // 50 mm, 1.8 m above the level.
      double round = 50 / 304.8, dx = Math.Round(20 / 3.0 / round) * round, dy = Math.Round(7.5 / round) * round;
      Assert.Equal(6, members.Count);
      // Columns sit at about 3.274, 10 and 16.726 ft; rows at 7.5 ± 3.773 ft. Tolerance is 1e-6
      // ft.
      foreach (double x in new[] { 10 - dx, 10, 10 + dx })
        foreach (double y in new[] { 7.5 - dy / 2, 7.5 + dy / 2 })
          Assert.Contains(members, m => Location(m).IsAlmostEqualTo(new XYZ(x, y, 1800 / 304.8), 1e-6));
      string groupId = RvtGroup.GetGroupID(members[0]);
      Assert.All(members, m => Assert.Equal(groupId, RvtGroup.GetGroupID(m)));
      // The group record kept in the project info must list exactly the placed members, no more
      // and no fewer.
      Assert.Equal(members.Select(m => m.Id.IntegerValue).OrderBy(i => i),
        GroupProjectInfoPersistence.Init(document, false).GetGroupIds(groupId).OrderBy(i => i));
    }

    [Fact]
    public void DiffusersPlacedOnAGridPlaceholderAreBoundToItAndFollowItsEdits()
    {
      UIApplication application = PlaceGrid("Diffuser Grid");
      Document document = application.ActiveUIDocument.Document;
      // The diffuser-grid type places generic-model placeholders rather than fixtures; the default
      // dialog values give 2 by 2.
      List<FamilyInstance> placeholders = Members(document, BuiltInCategory.OST_GenericModel);
      Assert.Equal(4, placeholders.Count);

      application.ActiveUIDocument.Selection.SetElementIds(new[] { placeholders[0].Id });
      OpenDialog.Answer<CategoryBrowserForm>(form =>
      {
        TreeView tree = form.Controls.OfType<TreeView>().Single();
        // Family types appear one level below the category nodes; Single fails unless exactly one
        // node carries type 602.
        tree.SelectedNode = tree.Nodes.Cast<TreeNode>().SelectMany(n => n.Nodes.Cast<TreeNode>()).Single(n => n.Tag.Equals(new ElementId(602)));
        form.AcceptButton.PerformClick();
      });
      Assert.Equal(Result.Succeeded, Run(new DiffusersOnVirtualGridCommand(), application));

      List<FamilyInstance> diffusers = Members(document, BuiltInCategory.OST_DuctTerminal);
      Assert.Equal(4, diffusers.Count);
      Assert.All(placeholders, p => Assert.Contains(diffusers, d => Location(d).IsAlmostEqualTo(Location(p), 1e-6)));
      string diffuserGroup = RvtGroup.GetGroup(diffusers[0]);
      // The grid manager is rebuilt from a placeholder to read the binding it stored, which must
      // name the placed diffusers' group.
      var grid = new VirtualGridManager(placeholders[0], new DiffuserInsertManager(), null, true);
      Assert.Equal(diffuserGroup, grid.Binding.BindsToGroup);
      // The distribute-by-throw box was left unticked in the grid dialog.
      Assert.False(grid.GridInfo.Calculate_Array_Distance);

      // A third column on the grid: the bound diffusers follow.
      application.ActiveUIDocument.Selection.SetElementIds(new[] { placeholders[0].Id });
      // Number_X 3 against the default two rows gives 3 by 2, so six placeholders, and the binding
      // must add two diffusers.
      SetGridValues("Number_X", "3");
      Assert.Equal(Result.Succeeded, Run(new VirtualGridEditCommand(), application));
      placeholders = Members(document, BuiltInCategory.OST_GenericModel);
      diffusers = Members(document, BuiltInCategory.OST_DuctTerminal);
      Assert.Equal(6, placeholders.Count);
      Assert.Equal(6, diffusers.Count);
      Assert.All(placeholders, p => Assert.Contains(diffusers, d => Location(d).IsAlmostEqualTo(Location(p), 1e-6)));
    }

    [Fact]
    public void AGridsNewElevationTypedInItsEditReachesItsMembersAndTheAddedOnes()
    {
      UIApplication application = PlaceGrid("Supply Diffuser");
      Document document = application.ActiveUIDocument.Document;
      application.ActiveUIDocument.Selection.SetElementIds(new[] { Members(document, BuiltInCategory.OST_DuctTerminal)[0].Id });
      // Selecting a single member is enough for the edit to find its whole grid.
      SetGridValues("Number_X", "3", "Diffuser_Elevation", "2400");
      Assert.Equal(Result.Succeeded, Run(new VirtualGridEditCommand(), application));
      List<FamilyInstance> members = Members(document, BuiltInCategory.OST_DuctTerminal);
      Assert.Equal(6, members.Count);
      // 2400 mm is about 7.874 ft. The edit must apply it to the four old members and the two new
      // ones, to 6 decimals.
      Assert.All(members, m => Assert.Equal(2400 / 304.8, Location(m).Z, 6));
    }

    [Fact]
    public void FixturesPlacedOnAWallGridFollowTheCountsAlongTheWallFace()
    {
      UIApplication application = TestModel.Open("virtual-grid.xml", 811);
      Session.SetPickAnswers(new[] { 701 });
      ChooseType("Wall Diffuser");
      SetGridValues("Number_X", "4", "Number_Y", "2");
      Assert.Equal(Result.Succeeded, Run(new VirtualGridOnWallCommand(), application));
      List<FamilyInstance> members = Members(application.ActiveUIDocument.Document, BuiltInCategory.OST_DuctTerminal);
      // 4 by 2 cells of the wall-hosted diffuser on the space's face of wall 701 (y = 0): along its
      // 20.66 ft length and up its 9 ft height, centred, their spacing rounded to 50 mm.
      double round = 50 / 304.8, length = 20 + 2 * 0.328083989501312;
      // Worked: 20.656/4 ft is about 31.5 steps of 50 mm, which rounds to 31, or about 5.085 ft.
      // 4.5 ft is about 27.4 steps, which rounds to 27, or about 4.429 ft.
      double dx = Math.Round(length / 4 / round) * round, dz = Math.Round(4.5 / round) * round;
      Assert.Equal(8, members.Count);
      // Offsets of ±0.5 and ±1.5 spacings centre four columns on x = 10, and ±0.5 centres two rows
      // on z = 4.5.
      foreach (double x in new[] { -1.5, -0.5, 0.5, 1.5 })
        foreach (double z in new[] { -0.5, 0.5 })
          Assert.Contains(members, m => Location(m).IsAlmostEqualTo(new XYZ(10 + x * dx, 0, 4.5 + z * dz), 1e-6));
    }

    /// <summary>Places the placeholder grid in space 811 and binds diffusers (type 602) to it.</summary>
    private static UIApplication PlaceBoundDiffusers()
    {
      UIApplication application = PlaceGrid("Diffuser Grid");
      Document document = application.ActiveUIDocument.Document;
      application.ActiveUIDocument.Selection.SetElementIds(new[] { Members(document, BuiltInCategory.OST_GenericModel)[0].Id });
      OpenDialog.Answer<CategoryBrowserForm>(form =>
      {
        TreeView tree = form.Controls.OfType<TreeView>().Single();
        tree.SelectedNode = tree.Nodes.Cast<TreeNode>().SelectMany(n => n.Nodes.Cast<TreeNode>()).Single(n => n.Tag.Equals(new ElementId(602)));
        form.AcceptButton.PerformClick();
      });
      Assert.Equal(Result.Succeeded, Run(new DiffusersOnVirtualGridCommand(), application));
      return application;
    }

    /// <summary>Moves the placeholders and diffusers 25 ft east, into space Meeting.</summary>
    private static void MoveIntoMeeting(Document document)
    {
      // Moving elements needs an open transaction. Placeholders and diffusers move together so the
      // binding's positions still match.
      using (Transaction transaction = new Transaction(document, "Move"))
      {
        transaction.Start();
        foreach (FamilyInstance instance in Members(document, BuiltInCategory.OST_GenericModel).Concat(Members(document, BuiltInCategory.OST_DuctTerminal)))
          ElementTransformUtils.MoveElement(document, instance.Id, new XYZ(25, 0, 0));
        transaction.Commit();
      }
    }

    /// <summary>2 by 2 cells centred on the 20 by 12 ft space Meeting, 10 and 6 ft apart (rounded to 50 mm), each with a placeholder and a diffuser.</summary>
    private static void AssertFittedToMeeting(Document document)
    {
      // Worked: 10 ft is about 61 steps of 50 mm, or about 10.007 ft; 6 ft is about 36.6 steps,
      // rounding to 37, or about 6.070 ft. Meeting is centred on x 35, y 6.
      double round = 50 / 304.8, dx = Math.Round(10 / round) * round, dy = Math.Round(6 / round) * round;
      List<FamilyInstance> placeholders = Members(document, BuiltInCategory.OST_GenericModel);
      List<FamilyInstance> diffusers = Members(document, BuiltInCategory.OST_DuctTerminal);
      foreach (double x in new[] { 35 - dx / 2, 35 + dx / 2 })
        foreach (double y in new[] { 6 - dy / 2, 6 + dy / 2 })
        {
          Assert.Contains(placeholders, p => Location(p).IsAlmostEqualTo(new XYZ(x, y, 1800 / 304.8), 1e-6));
          Assert.Contains(diffusers, d => Location(d).IsAlmostEqualTo(new XYZ(x, y, 1800 / 304.8), 1e-6));
        }
    }

    [Fact]
    public void AGridMovedIntoAnotherSpaceIsFittedToItOnRefreshAndItsBoundDiffusersFollow()
    {
      UIApplication application = PlaceBoundDiffusers();
      Document document = application.ActiveUIDocument.Document;
      MoveIntoMeeting(document);
      // Refresh must both refit the moved grid to Meeting and carry the bound diffusers along.
      Assert.Equal(Result.Succeeded, Run(new VirtualGridRefreshCommand(), application));
      AssertFittedToMeeting(document);
    }

    [Fact]
    public void SprinklersPlacedOnASprinklerGridPlaceholderTakeItsCellsAndAreBoundToIt()
    {
      UIApplication application = PlaceGrid("Sprinkler Grid");
      Document document = application.ActiveUIDocument.Document;
      List<FamilyInstance> placeholders = Members(document, BuiltInCategory.OST_GenericModel);
      application.ActiveUIDocument.Selection.SetElementIds(new[] { placeholders[0].Id });
      OpenDialog.Answer<CategoryBrowserForm>(form =>
      {
        TreeView tree = form.Controls.OfType<TreeView>().Single();
        // Type 622 is the sprinkler type offered under its category node.
        tree.SelectedNode = tree.Nodes.Cast<TreeNode>().SelectMany(n => n.Nodes.Cast<TreeNode>()).Single(n => n.Tag.Equals(new ElementId(622)));
        form.AcceptButton.PerformClick();
      });
      Assert.Equal(Result.Succeeded, Run(new SprinklersOnVirtualGridCommand(), application));

      List<FamilyInstance> sprinklers = Members(document, BuiltInCategory.OST_Sprinklers);
      Assert.Equal(placeholders.Count, sprinklers.Count);
      Assert.All(placeholders, p => Assert.Contains(sprinklers, d => Location(d).IsAlmostEqualTo(Location(p), 1e-6)));
      // A DiffuserInsertManager is passed here too; only the stored binding is compared, against
      // the sprinklers' group.
      Assert.Equal(RvtGroup.GetGroup(sprinklers[0]), new VirtualGridManager(placeholders[0], new DiffuserInsertManager(), null, true).Binding.BindsToGroup);
    }

    [Fact]
    public void ABoundDiffuserDeletedByHandIsPlacedAgainWhenItsGridIsEdited()
    {
      UIApplication application = PlaceBoundDiffusers();
      Document document = application.ActiveUIDocument.Document;
      using (Transaction transaction = new Transaction(document, "Delete"))
      {
        transaction.Start();
        // Deleting one diffuser by hand leaves the grid's binding in place; the edit below must
        // fill the gap again.
        document.Delete(Members(document, BuiltInCategory.OST_DuctTerminal)[0].Id);
        transaction.Commit();
      }
      Assert.Equal(3, Members(document, BuiltInCategory.OST_DuctTerminal).Count);

      application.ActiveUIDocument.Selection.SetElementIds(new[] { Members(document, BuiltInCategory.OST_GenericModel)[0].Id });
      // No values are typed, so the edit keeps the grid as it was and only re-places the bound
      // diffusers.
      SetGridValues();
      Assert.Equal(Result.Succeeded, Run(new VirtualGridEditCommand(), application));
      List<FamilyInstance> placeholders = Members(document, BuiltInCategory.OST_GenericModel);
      List<FamilyInstance> diffusers = Members(document, BuiltInCategory.OST_DuctTerminal);
      Assert.Equal(4, diffusers.Count);
      Assert.All(placeholders, p => Assert.Contains(diffusers, d => Location(d).IsAlmostEqualTo(Location(p), 1e-6)));
    }

    [Fact]
    public void WithTheApplicationStartedTheMoveItselfFitsTheGridAndBringsItsBoundDiffusers()
    {
      UIApplication application = PlaceBoundDiffusers();
      UIControlledApplication controlled = Session.CreateControlledApplication(application);
      ZenneNiaApplication start = new ZenneNiaApplication();
      // OnStartup lets the move alone, with no refresh command, refit the grid; OnShutdown in
      // finally undoes it even if an assertion fails.
      start.OnStartup(controlled);
      try
      {
        MoveIntoMeeting(application.ActiveUIDocument.Document);
        AssertFittedToMeeting(application.ActiveUIDocument.Document);
      }
      finally
      {
        start.OnShutdown(controlled);
      }
    }

    [Fact]
    public void SelectingAMemberSelectsItsWholeGridAndRefreshingWithoutGridsOnlySaysSo()
    {
      UIApplication application = PlaceGrid("Supply Diffuser");
      List<FamilyInstance> members = Members(application.ActiveUIDocument.Document, BuiltInCategory.OST_DuctTerminal);
      application.ActiveUIDocument.Selection.SetElementIds(new[] { members[0].Id });

      Assert.Equal(Result.Succeeded, Run(new VirtualGridSelectCommand(), application));
      // Selection must hold exactly the group's members, compared as sorted ids.
      Assert.Equal(members.Select(m => m.Id.IntegerValue).OrderBy(i => i),
        application.ActiveUIDocument.Selection.GetElementIds().Select(i => i.IntegerValue).OrderBy(i => i));

      // Opened with no grids, refresh shows one message box and still reports Succeeded.
      application = TestModel.Open("virtual-grid.xml");
      List<string> texts = IfcInsertElementsTests.AnswerMessageBoxes(DialogResult.OK);
      Assert.Equal(Result.Succeeded, Run(new VirtualGridRefreshCommand(), application));
      Assert.Single(texts);
    }

    [Fact]
    public void ASpaceTooSmallForACellOrASelectionOutsideSpacesGivesTheirMessages()
    {
      // Grids kept 1 ft from the walls: the 1 ft square Shaft has no room for a cell.
      File.WriteAllText(ApplicationData.GetFileName("VirtualGridDefaultsSpace.xml"),
        "<VirtualGridInfoDefaults><Min_Distance_From_Wall>1</Min_Distance_From_Wall></VirtualGridInfoDefaults>");
      UIApplication application = TestModel.Open("virtual-grid.xml", 813);
      Session.SetPickAnswers(new[] { 701 });
      ChooseType("Supply Diffuser");
      List<string> texts = IfcInsertElementsTests.AnswerMessageBoxes(DialogResult.OK);
      // A space with no room for a cell still gives Succeeded, but with one message and no
      // fixtures.
      Assert.Equal(Result.Succeeded, Run(new VirtualGridInSpaceCommand(), application));
      Assert.Single(texts);
      Assert.Empty(Members(application.ActiveUIDocument.Document, BuiltInCategory.OST_DuctTerminal));

      // The level lies in no space.
      application = TestModel.Open("virtual-grid.xml", 301);
      texts = IfcInsertElementsTests.AnswerMessageBoxes(DialogResult.OK);
      // With a level that lies in no space active, the command fails and shows one message.
      Assert.Equal(Result.Failed, Run(new VirtualGridInSpaceCommand(), application));
      Assert.Single(texts);
    }

    /// <summary>The grid over the 20 by 15 ft space along wall 701, 1 ft from the walls, spacing not rounded.</summary>
    private static VirtualGrid Grid(Action<VirtualGridInfo> settings)
    {
      Document document = TestModel.Open("virtual-grid.xml").ActiveUIDocument.Document;
      Wall wall = (Wall)document.GetElement(new ElementId(701));
      // Distances_Round_To 0 turns rounding off, so expected spacings are exact. The caller's
      // settings run after these values and may override them.
      VirtualGridInfo info = new VirtualGridInfo(wall, false) { Min_Distance_From_Wall = 1, Distances_Round_To = 0 };
      settings(info);
      VirtualGrid grid = new VirtualGrid(document, (SpatialElement)document.GetElement(new ElementId(811)), wall, null);
      // The tests ask for coordinates only after the bounding rectangle has been computed from the
      // settings.
      grid.CalculateBoundingRectangle(document, info);
      return grid;
    }

    [Fact]
    public void GridCellsComeFromTheWantedSpacingOrCountWithinTheSpace()
    {
      // By spacing: at most 6 ft over 18 ft gives 3 columns 6 ft apart, at most 5 ft over 13 ft
      // 3 rows 13/3 ft apart; the counts follow.
      VirtualGrid grid = Grid(info => { info.Use_Predefined_Number = false; info.Distance_X = 6; info.Distance_Y = 5; });
      // Worked: the space minus 1 ft margins is 18 by 13 ft. 18/6 gives 3 columns 6 ft apart, at x
      // 4, 10 and 16. 13/5 is 2.6, so 3 rows 13/3 ft apart, starting 13/6 ft inside y = 1.
      XYZ[,] coords = grid.CalculateCoordinates(true);
      Assert.Equal(new[] { 3, 3 }, new[] { coords.GetLength(0), coords.GetLength(1) });
      Assert.Equal(new[] { 3, 3 }, new[] { grid.Number_X, grid.Number_Y });
      Assert.True(coords[0, 0].IsAlmostEqualTo(new XYZ(4, 1 + 13 / 6.0, 1800 / 304.8)));
      Assert.True(coords[2, 2].IsAlmostEqualTo(new XYZ(16, 14 - 13 / 6.0, 1800 / 304.8)));

      // Shifted 8 ft along X, the last column falls outside the space and stays empty.
      grid.Default_X = 8;
      coords = grid.CalculateCoordinates(true);
      // Cells outside the space are left null instead of being dropped, so the array keeps its 3
      // by 3 shape.
      Assert.Null(coords[2, 0]);
      Assert.NotNull(coords[1, 0]);

      // By count: the wanted count is kept within the maximum; the spacing follows.
      grid = Grid(info => { info.Number_X = 100; info.MaximumCountX = 6; info.Number_Y = 1; });
      coords = grid.CalculateCoordinates(true);
      // The wanted 100 columns are cut to the maximum of 6 over 18 ft, giving 3 ft spacing and a
      // first column at 1 + 1.5 = 2.5. The single row sits on the centre line, y = 7.5.
      Assert.Equal(new[] { 6, 1 }, new[] { coords.GetLength(0), coords.GetLength(1) });
      Assert.Equal(3, grid.Distance_X, 9);
      Assert.True(coords[0, 0].IsAlmostEqualTo(new XYZ(2.5, 7.5, 1800 / 304.8)));
    }
  }
}
