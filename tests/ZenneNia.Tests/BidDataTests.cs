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
using ZenneNia.Extentions.BIDGUI.Forms;
using ZenneNia.Extentions.BIDGUI.UserControls;
using ZenneNia.Extentions.Start;
using ZenneNia.Extentions.Utilities;

namespace ZenneNia.Tests
{
  /// <summary>B1-B5, B20: the BID data browser as its ribbon commands start it, over browser.xml (walls, doors, windows on two levels).</summary>
  [Collection("Dialogs")]
  public class BidDataTests : IDisposable
  {
    private static readonly int[] All = { 701, 702, 703, 901, 902, 911, 912, 913 };
    private readonly string folder = Path.Combine(Path.GetTempPath(), "calc-biddata-" + Guid.NewGuid().ToString("N"));
    private readonly string savedFolder = ApplicationData.Folder;

    public BidDataTests()
    {
      ApplicationData.Folder = Path.Combine(folder, "settings");
      AddinSettings.LibraryPath = Path.Combine(folder, "Library");
    }

    public void Dispose()
    {
      foreach (FormBidData form in Application.OpenForms.OfType<FormBidData>().ToList())
        form.Close();
      ApplicationData.Folder = savedFolder;
      AddinSettings.LibraryPath = null;
      if (Directory.Exists(folder))
        Directory.Delete(folder, true);
    }

    private static Result Run(IExternalCommand command, UIApplication application)
    {
      string message = "";
      return command.Execute(Session.CreateCommandData(application), ref message, new ElementSet());
    }

    /// <summary>Runs the modal command; look sees the shown form, then OK closes it (Cancel when look throws).</summary>
    private static Result RunModal(UIApplication application, Action<UcBidData> look)
    {
      Exception failure = null;
      OpenDialog.Answer<FormBidData>(form =>
      {
        try
        {
          look(form.bidData);
          form.bidData.ButtonOK.PerformClick();
        }
        catch (Exception e)
        {
          failure = e;
          form.bidData.ButtonCancel.PerformClick();
        }
      });
      Result result = Run(new BidDataCommand(), application);
      if (failure != null)
        throw new Xunit.Sdk.XunitException(failure.ToString());
      return result;
    }

    private static string[] Children(TreeNode node)
    {
      return node.Nodes.Cast<TreeNode>().Select(n => n.Text).ToArray();
    }

    private static string[] Column(UcBidData bidData, string name)
    {
      return bidData.dataGridView.Rows.Cast<DataGridViewRow>().Select(r => Convert.ToString(r.Cells[name].Value)).ToArray();
    }

    [Fact]
    public void TheModalBrowserGroupsTheSelectedElementsByLevelWithTheirMarks()
    {
      UIApplication application = TestModel.Open("browser.xml", All);
      string[] levels = null, marks = null;

      Result result = RunModal(application, bidData =>
      {
        levels = Children(bidData.treeView.Nodes[0]);
        marks = Column(bidData, "Mark");
      });

      Assert.Equal(Result.Succeeded, result);
      Assert.Equal(new[] { "Level 1", "Level 2" }, levels);
      Assert.Equal(new[] { "1", "11", "12", "13", "2", "W-01", "W-02", "W-03" }, marks.OrderBy(m => m, StringComparer.Ordinal));
    }
  }
}
