/*
 * Runs KeyboardShortcutsCommand against a KeyboardShortcuts.xml written into a throwaway settings
 * folder and reads the shortcut grid that the command shows. The constructor points
 * XDG_CONFIG_HOME at a fresh temp folder, which is where Environment.GetFolderPath resolves
 * ApplicationData on Mono. Dispose restores the variable and deletes the folder.
 */
using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using RevitStandIn;
using Xunit;
using ZenneNia.Extentions.Common.Forms;
using ZenneNia.Extentions.Start;

namespace ZenneNia.Tests
{
  /// <summary>The shortcuts of the user's Revit keyboard shortcuts file, per command.</summary>
  [Collection("Dialogs")]
  public class KeyboardShortcutsTests : IDisposable
  {
    private readonly string home = Path.Combine(Path.GetTempPath(), "calc-shortcuts-" + Guid.NewGuid().ToString("N"));
    private readonly string savedHome = Environment.GetEnvironmentVariable("XDG_CONFIG_HOME");

    public KeyboardShortcutsTests()
    {
      Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", home);
    }

    public void Dispose()
    {
      Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", savedHome);
      if (Directory.Exists(home))
        Directory.Delete(home, true);
    }

    /// <summary>
    /// The answer is registered before Execute because the command shows its form while Execute
    /// runs; the answer closes the form so that Execute can return.
    /// </summary>
    private static Result Run(UIApplication application, ref string message, Action<FormShowData> answer = null)
    {
      if (answer != null)
        OpenDialog.Answer(answer);
      return new KeyboardShortcutsCommand().Execute(Session.CreateCommandData(application), ref message, new ElementSet());
    }

    [Fact]
    public void EachCommandsShortcutsAreListedFromTheUsersFile()
    {
      UIApplication application = TestModel.Open("sample.xml");
      // The file goes under ApplicationData/Autodesk\Revit/<VersionName>, which is where the
      // command looks for it.
      string folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Autodesk\\Revit", application.Application.VersionName);
      Directory.CreateDirectory(folder);
      File.WriteAllText(Path.Combine(folder, "KeyboardShortcuts.xml"),
        "<?xml version=\"1.0\" encoding=\"utf-8\"?>\n<Shortcuts>\n" +
        "  <ShortcutItem CommandName=\"Wall\" CommandId=\"ID_OBJECTS_WALL\" Shortcuts=\"WA#WW\" />\n" +
        "  <ShortcutItem CommandName=\"Door\" CommandId=\"ID_OBJECTS_DOOR\" />\n</Shortcuts>\n");
      string[] rows = null;
      string message = "";

      Result result = Run(application, ref message, form =>
      {
        // Each row pairs the command id in column 0 with the shortcuts in column 1: '#'-separated
        // shortcuts such as WA#WW show as "WA, WW", and an item with no Shortcuts attribute shows
        // an empty cell.
        rows = form.dataGrid.Rows.Cast<DataGridViewRow>().Select(r => r.Cells[0].Value + "=" + r.Cells[1].Value).ToArray();
        form.Close();
      });

      Assert.Equal(Result.Succeeded, result);
      Assert.Equal(new[] { "ID_OBJECTS_WALL=WA, WW", "ID_OBJECTS_DOOR=" }, rows);
    }

    [Fact]
    public void WithoutAShortcutsFileTheCommandFails()
    {
      string message = "";

      // Nothing was written into the fresh folder, so reading the file fails and the command
      // returns Failed with this message.
      Result result = Run(TestModel.Open("sample.xml"), ref message);

      Assert.Equal(Result.Failed, result);
      Assert.Equal("The keyboard shortcuts file could not be read.", message);
    }
  }
}
