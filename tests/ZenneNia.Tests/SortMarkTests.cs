/*
 * Exercises the sort-mark command and its numbering engine on the marks sample. It covers choosing
 * the target parameter, sort keys in the dialog, saving and reopening named setups, mark parts
 * with sub-numbers, ordering along a picked line, and renaming grids. ApplicationData.Folder and
 * AddinSettings.LibraryPath are static, so the constructor points them at a per-test temporary
 * folder and Dispose puts them back. Dialog handlers are registered before Run because the command
 * opens them while it executes: first the parameter picker, then the sort-mark form.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using RevitStandIn;
using Xunit;
using ZenneNia.Extentions.Common.Controls;
using ZenneNia.Extentions.Common.Controls.SortGrids;
using ZenneNia.Extentions.Common.Controls.SortMark.Config;
using ZenneNia.Extentions.Common.Controls.SortMark.Controllers;
using ZenneNia.Extentions.Common.Controls.SortMark.Forms;
using ZenneNia.Extentions.Common.Forms;
using ZenneNia.Extentions.Start;
using ZenneNia.Extentions.Utilities;

namespace ZenneNia.Tests
{
  /// <summary>Numbering elements with the sort-mark dialog and its saved setups; naming grid lines in sequence.</summary>
  [Collection("Dialogs")]
  public class SortMarkTests : IDisposable
  {
    /// <summary>
    /// xunit builds a new instance for each test, so each test gets its own folder and saved setups
    /// never reach another test.
    /// </summary>
    private readonly string folder = Path.Combine(Path.GetTempPath(), "calc-sortmark-" + Guid.NewGuid().ToString("N"));
    /// <summary>
    /// Captured before the constructor overwrites the static value, so Dispose can restore it.
    /// </summary>
    private readonly string savedFolder = ApplicationData.Folder;

    public SortMarkTests()
    {
      ApplicationData.Folder = Path.Combine(folder, "settings");
      AddinSettings.LibraryPath = Path.Combine(folder, "Library");
    }

    public void Dispose()
    {
      ApplicationData.Folder = savedFolder;
      AddinSettings.LibraryPath = null;
      // Clears any pick answers a test queued, so the next test starts with none.
      Session.SetPickAnswers(new int[0]);
      if (Directory.Exists(folder))
        Directory.Delete(folder, true);
    }

    private static Result Run(UIApplication application, ref string message)
    {
      return new SortMarkCommand().Execute(Session.CreateCommandData(application), ref message, new ElementSet());
    }

    /// <summary>
    /// Answers the picker the command shows first, choosing Door Number as the parameter to write.
    /// </summary>
    private static void PickDoorNumber()
    {
      OpenDialog.Answer<FormShowData>(form =>
      {
        form.dataGrid.Rows.Cast<DataGridViewRow>().Single(r => (string)r.Cells["Name"].Value == "Door Number").Selected = true;
        form.DialogResult = DialogResult.OK;
      });
    }

    /// <summary>
    /// Adds each named parameter to the sort list in the given order. ClearSelected leaves only the
    /// one parameter selected when Add is clicked.
    /// </summary>
    private static void SortBy(FormSortMark form, params string[] names)
    {
      foreach (string name in names)
      {
        form.listBoxParameters.ClearSelected();
        form.listBoxParameters.SelectedItem = form.listBoxParameters.Items.Cast<SMParameter>().Single(p => p.InternalName == name);
        form.buttonAddSort.PerformClick();
      }
    }

    private static string Number(Document document, int id)
    {
      return document.GetElement(new ElementId(id)).get_Parameter("Door Number").AsString();
    }

    private static SMConfig Config(Document document)
    {
      // The setup the engine tests share: the door category, Door Number as the target, prefix D
      // and a dash between mark parts.
      SMConfig config = new SMConfig(document.Settings.Categories[BuiltInCategory.OST_Doors], "Door Number") { Prefix = "D", Separator = "-" };
      config.PredefinedParameters.ParameterSortMark.Exists = true;
      return config;
    }

    [Fact]
    public void TheSelectedDoorsAreNumberedInTheChosenOrderIntoTheChosenParameter()
    {
      // Doors 31, 32 and 34 are selected; 33 is not, so it is expected to keep an empty number.
      UIApplication application = TestModel.Open("marks.xml", 31, 32, 34);
      PickDoorNumber();
      OpenDialog.Answer<FormSortMark>(form =>
      {
        SortBy(form, "PositionX");
        form.textBoxPrefix.Text = "D";
        form.numericDigits.Value = 2;
        form.buttonOK.PerformClick();
      });
      string message = "";

      Result result = Run(application, ref message);

      Assert.Equal(Result.Succeeded, result);
      Document document = application.ActiveUIDocument.Document;
      // Sorted by X with two digits, 32 becomes D01, 34 D02 and 31 D03, while the unselected 33
      // stays empty.
      Assert.Equal(new[] { "D03", "D01", "", "D02" }, new[] { 31, 32, 33, 34 }.Select(id => Number(document, id)));
    }

    [Fact]
    public void ASetupSavedUnderANewNameIsTheDefaultNextTimeAndThePresetStaysBeside()
    {
      UIApplication application = TestModel.Open("marks.xml", 31, 32, 33, 34);
      // A library preset for doors, sorted by level elevation; the first run asserts the dialog
      // opens on it.
      string presets = Path.Combine(AddinSettings.LibraryPath, "Configurations", "Common", "OST_Doors");
      Directory.CreateDirectory(presets);
      SMConfig preset = Config(application.ActiveUIDocument.Document);
      preset.ConfigurationName = "By level";
      preset.SortParameters.Add(preset.PredefinedParameters.ParameterLevelElevation);
      preset.Save(Path.Combine(presets, "By level.xml"));
      string[] offered = null;
      PickDoorNumber();
      OpenDialog.Answer<FormSortMark>(form =>
      {
        offered = form.configurationControl.comboBoxConfigurations.Items.Cast<object>().Select(x => form.configurationControl.comboBoxConfigurations.GetItemText(x)).ToArray();
        Assert.Equal("By level", form.SelectedConfiguration.Item.ConfigurationName);
        Assert.Equal(new[] { "LevelElevation" }, form.listBoxSortParameters.Items.Cast<SMParameter>().Select(p => p.InternalName));
        SortBy(form, "PositionY");
        form.textBoxSeparator.Text = "/";
        // The name prompt is answered before Save As is clicked, since the click opens it.
        OpenDialog.Answer<FormGetValue>(name => { name.SetDefaultValueString("By level and Y"); ((Button)name.AcceptButton).PerformClick(); });
        form.configurationControl.buttonSaveAs.PerformClick();
        // Cancelling after Save As makes the run return Cancelled, yet the second run shows the
        // new setup was kept.
        form.buttonCancel.PerformClick();
      });
      string message = "";
      Assert.Equal(Result.Cancelled, Run(application, ref message));

      PickDoorNumber();
      OpenDialog.Answer<FormSortMark>(form =>
      {
        // The second run opens on the setup saved last, with level elevation and then Y as its
        // keys.
        Assert.Equal("By level and Y", form.SelectedConfiguration.Item.ConfigurationName);
        Assert.Equal(new[] { "LevelElevation", "PositionY" }, form.listBoxSortParameters.Items.Cast<SMParameter>().Select(p => p.InternalName));
        form.buttonOK.PerformClick();
      });
      Assert.Equal(Result.Succeeded, Run(application, ref message));

      Assert.Contains("By level", offered);
      Document document = application.ActiveUIDocument.Document;
      // With the saved setup the order is 31, 32, 34, 33, so 34 gets D3 and 33 gets D4.
      Assert.Equal(new[] { "D1", "D2", "D4", "D3" }, new[] { 31, 32, 33, 34 }.Select(id => Number(document, id)));
      // Save As wrote to the user settings folder under the same category path, while the library
      // preset stays where it was and is still offered.
      Assert.True(File.Exists(Path.Combine(ApplicationData.Folder, "Configurations", "Common", "OST_Doors", "By level.xml")));
    }

    [Fact]
    public void MarksCountPerMarkTextAndEqualSortValuesShareTheirNumberWithSubNumbers()
    {
      Document document = TestModel.Open("marks.xml").ActiveUIDocument.Document;
      SMConfig config = Config(document);
      config.SortParameters.Add(config.PredefinedParameters.ParameterPositionY);
      config.MarkParameters.Add(config.PredefinedParameters.ParameterLevelNumber);
      config.SubNumbering = true;
      List<Element> doors = new[] { 31, 32, 33, 34 }.Select(id => document.GetElement(new ElementId(id))).ToList();

      List<Element> sorted;
      // SortMarkElements writes the Door Number parameter, so it runs inside a started
      // transaction.
      using (Transaction transaction = new Transaction(document, "Sort mark"))
      {
        transaction.Start();
        SMNumbering.SortMarkElements(doors, config, out sorted);
        transaction.Commit();
      }

      // Each mark reads as prefix, level number, dash, number and sub-number. Doors 31 and 32 are
      // on level 1 with equal Y, so they share number 1 with sub-numbers 1 and 2. Door 34 on level
      // 1 comes next as 2. Door 33 is alone on level 2, so its count starts again at 1.
      Assert.Equal(new[] { "D1-1.1", "D1-1.2", "D2-1.1", "D1-2.1" }, new[] { 31, 32, 33, 34 }.Select(id => Number(document, id)));
      // The sorted list comes back in the order 31, 32, 33, 34.
      Assert.Equal(new[] { 31, 32, 33, 34 }, sorted.Select(e => e.Id.IntegerValue));
    }

    [Fact]
    public void ElementsAreOrderedAlongThePickedSortingLine()
    {
      UIApplication application = TestModel.Open("marks.xml");
      Document document = application.ActiveUIDocument.Document;
      SMConfig config = Config(document);
      config.SortParameters.Add(config.PredefinedParameters.ParameterByModelLines);
      config.SetData(application);
      // The answer is queued before SortMarkElements, where the line is picked; element 41 is the
      // line the doors are ordered along.
      Session.SetPickAnswers(new[] { 41 });
      List<Element> doors = new[] { 31, 32, 33, 34 }.Select(id => document.GetElement(new ElementId(id))).ToList();

      using (Transaction transaction = new Transaction(document, "Sort mark"))
      {
        transaction.Start();
        SMNumbering.SortMarkElements(doors, config, out List<Element> sorted);
        transaction.Commit();
      }

      Assert.Equal(new[] { "D4", "D1", "D3", "D2" }, new[] { 31, 32, 33, 34 }.Select(id => Number(document, id)));
    }

    [Fact]
    public void SelectedGridsRenameAllGridsInSequenceAcrossTheirLines()
    {
      // Grid 51 is selected and no dialog is answered; the run still succeeds and renames the
      // grids.
      UIApplication application = TestModel.Open("marks.xml", 51);
      string message = "";

      Assert.Equal(Result.Succeeded, Run(application, ref message));

      Document document = application.ActiveUIDocument.Document;
      // Grids 51 and 52 get numbers and 53 and 54 get letters, each set counting from its own
      // start.
      Assert.Equal(new[] { "1", "2", "A", "B" }, new[] { 51, 52, 53, 54 }.Select(id => document.GetElement(new ElementId(id)).Name));
      // Counting from 0 for A, index 26 is AA and 27 is AB, so names run past Z in two letters.
      Assert.Equal("AB", SortGrids.GetName(SymbolType.Upper, new AlphabetInfo(), 27));
      // The alphabet is taken from the Cyrillic а, so index 1 gives its second lower-case letter
      // б.
      Assert.Equal("б", SortGrids.GetName(SymbolType.Lower, AlphabetInfo.GetAlphabetInfoFromCharacter("а"), 1));
    }
  }
}
