/*
 * Tests that form bounds and an element browser's splitter position are saved and restored. The
 * constructor points ApplicationData.Folder and AddinSettings.LibraryPath at a temporary folder so
 * saved settings land there, and Dispose restores the folder value and deletes the temporary
 * folder. One test runs the sort mark command twice and answers its dialogs through OpenDialog;
 * the other calls FormSettingsManager directly.
 */
using System;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using RevitStandIn;
using Xunit;
using ZenneNia.Extentions.Common.Controls;
using ZenneNia.Extentions.Common.Controls.SortMark.Forms;
using ZenneNia.Extentions.Common.Forms;
using ZenneNia.Extentions.Common.FormSettings;
using ZenneNia.Extentions.Start;
using ZenneNia.Extentions.Utilities;

namespace ZenneNia.Tests
{
  /// <summary>Forms open where and as large as they were closed, with their browser's splitter.</summary>
  [Collection("Dialogs")]
  public class FormSettingsTests : IDisposable
  {
    private readonly string folder = Path.Combine(Path.GetTempPath(), "calc-formsettings-" + Guid.NewGuid().ToString("N"));
    /// <summary>
    /// Read when the field is initialised, before the constructor replaces it, so Dispose can put
    /// it back.
    /// </summary>
    private readonly string savedFolder = ApplicationData.Folder;

    public FormSettingsTests()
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

    [Fact]
    public void TheSortMarkDialogOpensWhereAndAsLargeAsItWasClosed()
    {
      UIApplication application = TestModel.Open("marks.xml", 31, 32);
      Rectangle shown = Rectangle.Empty;
      // On run 0 the dialog is moved and resized before closing; on run 1 the bounds it reopened
      // with are recorded.
      for (int run = 0; run < 2; run++)
      {
        // The command first shows a FormShowData; its first row is chosen and confirmed so the
        // sort mark dialog opens.
        OpenDialog.Answer<FormShowData>(form => { form.dataGrid.Rows[0].Selected = true; form.DialogResult = DialogResult.OK; });
        OpenDialog.Answer<FormSortMark>(form =>
        {
          if (run == 0)
            form.Bounds = new Rectangle(40, 50, 700, 480);
          else
            shown = form.Bounds;
          // The dialog is closed with Cancel, and its bounds are still kept for the next opening.
          form.buttonCancel.PerformClick();
        });
        string message = "";
        new SortMarkCommand().Execute(Session.CreateCommandData(application), ref message, new ElementSet());
      }

      Assert.Equal(new Rectangle(40, 50, 700, 480), shown);
    }

    [Fact]
    public void TheElementBrowsersSplitterIsKeptWithTheForm()
    {
      using (var form = new Form { StartPosition = FormStartPosition.Manual, Bounds = new Rectangle(10, 20, 900, 500) })
      {
        var browser = new ElementBrowserModify2 { Dock = DockStyle.Fill };
        form.Controls.Add(browser);
        form.Show();
        browser.GetBidBrowser().splitContainer1.SplitterDistance = 310;
        FormSettingsManager.SaveFormData(form);
        // Both the bounds and the splitter are changed after saving, so the asserts below can only
        // pass if LoadFormData restores them.
        form.Bounds = new Rectangle(0, 0, 800, 450);
        browser.GetBidBrowser().splitContainer1.SplitterDistance = 150;

        FormSettingsManager.LoadFormData(form);

        Assert.Equal(new Rectangle(10, 20, 900, 500), form.Bounds);
        Assert.Equal(310, browser.GetBidBrowser().splitContainer1.SplitterDistance);
      }
    }
  }
}
