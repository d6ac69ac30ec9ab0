/*
 * Runs CalculationStandardCommand against a temporary normatives library and checks what it writes
 * into the model and into the shared parameter file. Each test gets its own temp folder, and the
 * constructor points ApplicationData.Folder and AddinSettings.LibraryPath at it. Dispose restores
 * the saved settings folder, clears the library path and deletes the folder. The command's dialog
 * is answered through OpenDialog.Answer before Execute is called. The "Dialogs" collection keeps
 * these tests from running in parallel with others in that collection, which also set these static
 * settings.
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
using ZenneNia.Extentions.Common.Normatives;
using ZenneNia.Extentions.Start;
using ZenneNia.Extentions.Utilities;

namespace ZenneNia.Tests
{
  /// <summary>The calculation standard chosen from the library's normatives folders, kept on Project Information.</summary>
  [Collection("Dialogs")]
  public class CalculationStandardTests : IDisposable
  {
    /// <summary>
    /// A new GUID per test instance keeps the folders of separate tests apart.
    /// </summary>
    private readonly string folder = Path.Combine(Path.GetTempPath(), "calc-standard-" + Guid.NewGuid().ToString("N"));
    /// <summary>
    /// Read when the test instance is built, before the constructor body replaces it, so Dispose
    /// can put it back.
    /// </summary>
    private readonly string savedFolder = ApplicationData.Folder;

    public CalculationStandardTests()
    {
      ApplicationData.Folder = Path.Combine(folder, "settings");
      AddinSettings.LibraryPath = Path.Combine(folder, "Library");
      // "_old" is created next to EN and DIN but is not expected among the listed choices.
      foreach (string name in new[] { "EN", "DIN", "_old" })
        Directory.CreateDirectory(Path.Combine(folder, "Library", "Normatives", name));
    }

    public void Dispose()
    {
      ApplicationData.Folder = savedFolder;
      AddinSettings.LibraryPath = null;
      Directory.Delete(folder, true);
    }

    /// <summary>
    /// The answer has to be registered before Execute, because the command opens its dialog and
    /// waits inside Execute.
    /// </summary>
    private static Result Run(UIApplication application, Action<FormShowData> answer)
    {
      OpenDialog.Answer(answer);
      string message = "";
      return new CalculationStandardCommand().Execute(Session.CreateCommandData(application), ref message, new ElementSet());
    }

    [Fact]
    public void TheChosenFolderIsWrittenToANewSharedParameterOnProjectInformation()
    {
      UIApplication application = TestModel.Open("house.xml");
      string[] listed = null;

      Result result = Run(application, form =>
      {
        // The rows are read before anything is selected, to record the order the dialog lists them
        // in.
        listed = form.dataGrid.Rows.Cast<DataGridViewRow>().Select(r => (string)r.Cells["Directories"].Value).ToArray();
        form.dataGrid.ClearSelection();
        // Row 1 holds "EN", since the rows are listed as DIN then EN.
        form.dataGrid.Rows[1].Selected = true;
        form.DialogResult = DialogResult.OK;
      });

      Assert.Equal(Result.Succeeded, result);
      Assert.Equal(new[] { "DIN", "EN" }, listed);
      Document document = application.ActiveUIDocument.Document;
      Parameter parameter = document.ProjectInformation.get_Parameter(CalculationStandard.CalculationStandard_ParameterName);
      Assert.Equal("EN", parameter.AsString());
      // The command creates a shared parameter file in the settings folder, with a text-typed
      // "Calculation Standard" definition.
      Assert.Contains("\tCalculation Standard\tTEXT\t", File.ReadAllText(ApplicationData.GetFileName("CalculationStandard.txt")));
    }

    [Fact]
    public void TheStoredChoiceIsPreselectedAndReturnedAndCancelWritesNothing()
    {
      UIApplication application = TestModel.Open("house.xml");
      Document document = application.ActiveUIDocument.Document;
      string libraryPath = CalculationStandard.GetNormativeLibraryPath(AddinSettings.LibraryPath);
      // Before any choice has been made the stored value is absent, so null comes back.
      Assert.Null(CalculationStandard.GetDirectory(document, libraryPath, true, false, true));
      Run(application, form => { form.dataGrid.ClearSelection(); form.dataGrid.Rows[1].Selected = true; form.DialogResult = DialogResult.OK; });

      int current = -1;
      // The dialog opens with the stored choice as its current row, and the cancel then leaves
      // that choice as it was.
      Result cancelled = Run(application, form => { current = form.dataGrid.CurrentCell.RowIndex; form.DialogResult = DialogResult.Cancel; });

      Assert.Equal(Result.Cancelled, cancelled);
      Assert.Equal(1, current);
      Assert.Equal("EN", CalculationStandard.GetDirectory(document, libraryPath, true, false));
    }
  }
}
