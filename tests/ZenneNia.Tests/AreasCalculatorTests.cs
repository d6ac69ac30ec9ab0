/*
 * Runs the area commands on areas.xml and reads their results back from the rooms' parameters, in
 * feet and square feet. A test calls Configure before any command, because without saved rules the
 * commands fail, as the next-to-last test shows. Configure answers the Area settings dialog, lets
 * the test edit the rules, clicks OK, and then runs AreaSettingsCommand, which is the call that
 * shows the dialog. PickList and Choose change rule cells as a user would: PickList registers the
 * answer for the selection dialog before the cell click that opens it.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using RevitStandIn;
using Tallenex.Gui.Forms;
using Xunit;
using ZenneNia.Extentions.Common.Forms;
using ZenneNia.Extentions.Start;
using ZenneNia.Extentions.Utilities;

namespace ZenneNia.Tests
{
  /// <summary>
  /// On areas.xml: Office 801 (window W1 out, door D1 to Meeting), Meeting 802 (window W2 and
  /// door D2 out, no floor), Store 803 (no opening); the rules set in the Area settings dialog.
  /// </summary>
  [Collection("Dialogs")]
  public class AreasCalculatorTests : TempSettingsFolder
  {
    /// <summary>
    /// 1200 mm by 1500 mm in feet (1200 / 304.8 and 1500 / 304.8), which is the window type's width
    /// times height, about 19.375 sq ft.
    /// </summary>
    private const double Window = 3.9370078740157481 * 4.9212598425196852;
    /// <summary>
    /// 915 mm by 2134 mm in feet, which is the door type's width times height, about 21.02 sq ft.
    /// </summary>
    private const double Door = 3.0019685039370079 * 7.0013123359580054;
    /// <summary>
    /// 3000 mm in feet; FloorElevationsCommand writes it as the finished floor level of rooms 801
    /// and 803.
    /// </summary>
    private const double Level = 9.8425196850393704;

    private static Result Run(IExternalCommand command, UIApplication application)
    {
      string message = "";
      return command.Execute(Session.CreateCommandData(application), ref message, new ElementSet());
    }

    private static DataGridViewRow Row(FormExtendedRuleParameters form, string name)
    {
      // Single throws if no row or more than one row has the rule's name, so a renamed rule fails
      // the test here rather than in an assert.
      return form.dgData.Rows.Cast<DataGridViewRow>().Single(r => (string)r.Cells["Name"].Value == name);
    }

    /// <summary>Picks the named rows of a list rule in the selection dialog its cell opens.</summary>
    private static void PickList(FormExtendedRuleParameters form, string name, params string[] picked)
    {
      OpenDialog.Answer<SelectForm>(select =>
      {
        try
        {
          // The first DataGridView on the dialog's first control is the source list whose rows are
          // picked.
          DataGridView source = select.Controls[0].Controls.OfType<DataGridView>().First();
          source.ClearSelection();
          foreach (DataGridViewRow row in source.Rows)
            row.Selected = picked.Contains(row.Cells["FamilyTypeName"].Value);
          // OnDoubleClick is protected, so it is raised through reflection on the source grid with
          // the picked rows selected.
          typeof(Control).GetMethod("OnDoubleClick", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(source, new object[] { EventArgs.Empty });
          select.AcceptButton.PerformClick();
        }
        finally
        {
          select.Close();
        }
      });
      // The answer above is registered first because this click is what opens the selection
      // dialog. CurrentCell is set so the grid's click lands on the rule's Value cell; OnCellClick
      // is protected and is also invoked through reflection.
      DataGridViewCell cell = Row(form, name).Cells["Value"];
      form.dgData.CurrentCell = cell;
      typeof(DataGridView).GetMethod("OnCellClick", BindingFlags.NonPublic | BindingFlags.Instance)
        .Invoke(form.dgData, new object[] { new DataGridViewCellEventArgs(cell.ColumnIndex, cell.RowIndex) });
    }

    /// <summary>Picks an item of a rule's choice list in its cell's drop-down, as the user does.</summary>
    private static void Choose(FormExtendedRuleParameters form, string name, string item)
    {
      form.dgData.CurrentCell = Row(form, name).Cells["Value"];
      // BeginEdit(true) creates the combo box editing control. FindStringExact gives -1 for an
      // item that is not listed, which leaves nothing chosen. EndEdit commits the choice to the
      // cell.
      form.dgData.BeginEdit(true);
      ComboBox list = (ComboBox)form.dgData.EditingControl;
      list.SelectedIndex = list.FindStringExact(item);
      form.dgData.EndEdit();
    }

    /// <summary>Runs Area settings: the dialog's rules are changed by edit and kept with OK.</summary>
    private static void Configure(UIApplication application, Action<FormExtendedRuleParameters> edit = null)
    {
      OpenDialog.Answer<FormExtendedRuleParameters>(form =>
      {
        try
        {
          // OK is clicked in finally, so the rules are kept even when edit throws; the exception
          // still propagates after the form is closed.
          edit?.Invoke(form);
        }
        finally
        {
          ((Button)form.Controls.Find("buttonOK", true).Single()).PerformClick();
          form.Close();
        }
      });
      Assert.Equal(Result.Succeeded, Run(new AreaSettingsCommand(), application));
    }

    private static Parameter Value(UIApplication application, int room, string name)
    {
      // Rooms are looked up by id and their parameter by name; HasValue tells a parameter that was
      // never written from one set to 0.
      return application.ActiveUIDocument.Document.GetElement(new ElementId(room)).get_Parameter(name);
    }

    [Fact]
    public void OpeningAreasOfEachRoomAreItsDoorsAndWindowsToTheOutsideByWidthAndHeight()
    {
      UIApplication application = TestModel.Open("areas.xml");
      Configure(application);

      Assert.Equal(Result.Succeeded, Run(new OpeningAreasCommand(), application));

      // D1 joins two counted rooms and counts for neither; Store has no opening and gets 0.
      Assert.Equal(Window, Value(application, 801, "Opening Area").AsDouble(), 6);
      // Meeting has its own window W2 and door D2, while the door between the two rooms counts for
      // neither.
      Assert.Equal(Window + Door, Value(application, 802, "Opening Area").AsDouble(), 6);
      Assert.True(Value(application, 803, "Opening Area").HasValue);
      // Store is calculated and written as 0, unlike a room that was not calculated, which stays
      // without a value.
      Assert.Equal(0, Value(application, 803, "Opening Area").AsDouble());
    }

    [Fact]
    public void ChangedRulesAreSavedAndGiveTheFloorElevationsOfTheNextRun()
    {
      UIApplication application = TestModel.Open("areas.xml");
      Configure(application); // the first rules kept: both floor levels to Finished Floor Level
      Configure(application, form =>
      {
        // The rule's value is the boolean true itself, not a string.
        Assert.Equal(true, Row(form, "IncludedDoors").Cells["Value"].Value); // the rule is on: its box shows ticked
        Choose(form, "RoomParameter4FloorAltitudeRough", "Rough Floor Level");
        PickList(form, "FloorsMaterial", "Concrete");
      });
      // OK writes the rules to _AreasCalculator5.xml in the settings folder; the chosen display
      // name and the picked material are stored as text.
      string saved = File.ReadAllText(Path.Combine(folder, "_AreasCalculator5.xml"));
      Assert.Contains("<SelectedDisplayName>Rough Floor Level</SelectedDisplayName>", saved);
      Assert.Contains("<string>Concrete</string>", saved);

      Assert.Equal(Result.Succeeded, Run(new FloorElevationsCommand(), application));

      // The slab's top, and the top of its concrete under 10 mm of tiles and 50 mm of screed.
      foreach (int room in new[] { 801, 803 })
      {
        Assert.Equal(Level, Value(application, room, "Finished Floor Level").AsDouble(), 6);
        // 10 mm of tiles plus 50 mm of screed is 60 mm, or 0.19685 ft, so the rough level is about
        // 9.6457 ft.
        Assert.Equal(Level - 60 / 304.8, Value(application, room, "Rough Floor Level").AsDouble(), 6);
      }
      // Meeting has no floor: it keeps what it had.
      Assert.False(Value(application, 802, "Finished Floor Level").HasValue);
      Assert.False(Value(application, 802, "Rough Floor Level").HasValue);
    }

    [Fact]
    public void TheRulesGridHidesItsNameColumnsAndItsChoiceListsShowTheChosenName()
    {
      UIApplication application = TestModel.Open("areas.xml");
      bool[] shown = null;
      object rough = null;
      Configure(application, form =>
      {
        shown = new[] { form.dgData.Columns["Name"].Visible, form.dgData.Columns["RuleParameter"].Visible };
        rough = Row(form, "RoomParameter4FloorAltitudeRough").Cells["Value"].FormattedValue;
      });

      Assert.Equal(new[] { false, false }, shown);
      // The default rough floor level is the first room parameter, kept by its index.
      Assert.Equal("Finished Floor Level", rough);
    }

    [Fact]
    public void AnOpeningToAnExcludedRoomCountsForTheOtherRoomAndTheExcludedRoomGetsNone()
    {
      UIApplication application = TestModel.Open("areas.xml");
      // Excluding Meeting turns D1 into an opening between Office and a room that is not counted,
      // so Office gets W1 plus D1 and Meeting gets 0.
      Configure(application, form => PickList(form, "RoomsNameExcluded", "Meeting"));

      Assert.Equal(Result.Succeeded, Run(new OpeningAreasCommand(), application));

      Assert.Equal(Window + Door, Value(application, 801, "Opening Area").AsDouble(), 6);
      Assert.Equal(0, Value(application, 802, "Opening Area").AsDouble());
    }

    [Fact]
    public void OpeningsLeftOutOrMeasuredByMaterialAddTheirFacesOfThatMaterialOrNothing()
    {
      UIApplication application = TestModel.Open("areas.xml");
      Configure(application, form =>
      {
        Row(form, "IncludedDoors").Cells["Value"].Value = false;
        Row(form, "WidthHeightWindows").Cells["Value"].Value = false;
        // With doors off and windows no longer measured by width and height, only the window's
        // faces of Glass are added.
        PickList(form, "WindowsMaterial", "Glass");
      });

      Assert.Equal(Result.Succeeded, Run(new OpeningAreasCommand(), application));

      // All faces of the glass window's box (1200 x 200 x 1500 mm, 200 mm the wall's width); no door.
      double w = 3.9370078740157481, d = 0.65616797900262469, h = 4.9212598425196852;
      // In millimetres: 2 × (1200 × 200 + 1200 × 1500 + 200 × 1500) = 4,680,000 mm², that is 4.68
      // m², or about 50.375 sq ft.
      double faces = 2 * (w * d + w * h + d * h);
      Assert.Equal(faces, Value(application, 801, "Opening Area").AsDouble(), 6);
      // Each room has one window and doors are left out, so both rooms get the same total.
      Assert.Equal(faces, Value(application, 802, "Opening Area").AsDouble(), 6);
    }

    [Fact]
    public void OnlyTheSelectedRoomsAreCalculated()
    {
      // Only room 802 is selected, so room 801 must stay unwritten.
      UIApplication application = TestModel.Open("areas.xml", 802);
      Configure(application);

      Assert.Equal(Result.Succeeded, Run(new OpeningAreasCommand(), application));

      Assert.Equal(Window + Door, Value(application, 802, "Opening Area").AsDouble(), 6);
      Assert.False(Value(application, 801, "Opening Area").HasValue);
    }

    [Fact]
    public void WithoutSavedRulesTheCommandsFailWithAMessageAndWriteNothing()
    {
      UIApplication application = TestModel.Open("areas.xml");
      // Two OK answers, one for each command's message box; the list collects the boxes' texts.
      List<string> messages = IfcInsertElementsTests.AnswerMessageBoxes(DialogResult.OK, DialogResult.OK);

      Assert.Equal(Result.Failed, Run(new OpeningAreasCommand(), application));
      Assert.Equal(Result.Failed, Run(new FloorElevationsCommand(), application));

      Assert.Equal(2, messages.Count);
      // Nothing was written even though the command ran against the same rooms.
      Assert.False(Value(application, 801, "Opening Area").HasValue);
    }

    [Fact]
    public void RulesLoadedFromAFileAreSavedAndShownAgain()
    {
      UIApplication application = TestModel.Open("areas.xml");
      Configure(application, form => Row(form, "IncludedWindows").Cells["Value"].Value = false);
      string file = Path.Combine(folder, "other.xml");
      // A copy of the saved rules with windows off, taken before the next Configure saves again.
      File.Copy(Path.Combine(folder, "_AreasCalculator5.xml"), file);
      Configure(application); // windows included again

      string shownAgain = null;
      OpenDialog.Answer<FormExtendedRuleParameters>(form =>
      {
        // The inner answer is registered inside the outer handler, before LoadFromFile shows the
        // second dialog with the loaded rules. That dialog's OK is what saves them.
        OpenDialog.Answer<FormExtendedRuleParameters>(again =>
        {
          shownAgain = Convert.ToString(Row(again, "IncludedWindows").Cells["Value"].Value);
          ((Button)again.Controls.Find("buttonOK", true).Single()).PerformClick();
          again.Close();
        });
        form.LoadFromFile(file);
      });
      Assert.Equal(Result.Succeeded, Run(new AreaSettingsCommand(), application));

      // The loaded file had windows off, so the dialog shows False. The next run then gives room
      // 802 only its door D2.
      Assert.Equal("False", shownAgain);
      Assert.Equal(Result.Succeeded, Run(new OpeningAreasCommand(), application));
      Assert.Equal(Door, Value(application, 802, "Opening Area").AsDouble(), 6);
    }
  }
}
