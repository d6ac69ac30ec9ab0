using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using RevitStandIn;
using Xunit;
using ZenneNia.Extentions.Calculate.Heating;
using ZenneNia.Extentions.Common.Controls;
using ZenneNia.Extentions.InsertElements.ByCategory;
using ZenneNia.Extentions.Start;
using ZenneNia.Extentions.Utilities;

namespace ZenneNia.Tests
{
  /// <summary>Radiators placed under windows by the power rule from the insert-by-category command.</summary>
  [Collection("ApplicationData")]
  public class InsertByCategoryTests : IDisposable
  {
    private readonly string folder = Path.Combine(Path.GetTempPath(), "by-category-" + Guid.NewGuid().ToString("N"));
    private readonly string savedFolder = ApplicationData.Folder;

    public InsertByCategoryTests()
    {
      ApplicationData.Folder = folder;
      Directory.CreateDirectory(folder);
      File.Copy(TestModel.Sample("radiator-rules.xml"), Path.Combine(folder, "_RulesConfiguration1.xml"));
    }

    public void Dispose()
    {
      ApplicationData.Folder = savedFolder;
      Directory.Delete(folder, true);
    }

    private static List<FamilyInstance> Radiators(Document document)
    {
      return new FilteredElementCollector(document).OfClass(typeof(FamilyInstance)).Cast<FamilyInstance>()
        .Where(f => f.Category.Id.IntegerValue == (int)BuiltInCategory.OST_MechanicalEquipment).ToList();
    }

    [Fact]
    public void RadiatorsOfTheTypesThePowerRuleChoosesArePlacedUnderBothWindows()
    {
      UIApplication application = TestModel.Open("radiators-by-rules.xml", 1002, 1003);
      Document document = application.ActiveUIDocument.Document;
      List<string> symbolRows = null, headers = null;
      Exception failure = null;
      OpenDialog.Answer<MODIFY2_TEST>(form =>
      {
        try
        {
          ElementBrowser4Symbols symbols = (ElementBrowser4Symbols)form.Controls.Find("elementBrowser4Symbols", true).Single();
          symbols.bidBrowser.dataGridView.ClearSelection();
          symbolRows = symbols.GetSelectedElementInfoCSList(true).Select(i => i.Element.Name).ToList();
          headers = symbols.bidBrowser.dataGridView.Columns.Cast<DataGridViewColumn>().Where(c => c.Visible).Select(c => c.HeaderText).ToList();
          form.elementBrowser.bidBrowser.dataGridView.SelectAll();
          symbols.bidBrowser.dataGridView.Rows[0].Selected = true;
          symbols.bidBrowser.btGeneric.PerformClick();
          form.buttonOK.PerformClick();
        }
        catch (Exception exception)
        {
          failure = exception;
          form.Close();
        }
      });
      string message = "";
      Result result = new InsertByCategoryCommand().Execute(Session.CreateCommandData(application), ref message, new ElementSet());
      Assert.Null(failure);
      Assert.Equal(Result.Succeeded, result);

      // Only the radiator types have a rule for windows.
      Assert.Equal(4, symbolRows.Count);
      Assert.All(symbolRows, n => Assert.StartsWith("Type 22", n));
      // The computed columns show their texts, not their resource keys.
      Assert.Equal(new[] { "Family", "Type", "Host type", "Insert rule" }, headers);
      // W1 (1200 mm) takes 1000 W of the room's 1500 W, W2 (600 mm) 500 W: the narrowest types
      // that cover them and are at least 75 % of their windows' widths, on the room's side of the
      // wall under each window, 150 mm above the level.
      List<FamilyInstance> radiators = Radiators(document);
      Assert.Equal(2, radiators.Count);
      double wallFace = 0.328083989501312, elevation = 150 / 304.8;
      FamilyInstance under1 = radiators.Single(r => ((LocationPoint)r.Location).Point.IsAlmostEqualTo(new XYZ(wallFace, 6, elevation), 1e-6));
      FamilyInstance under2 = radiators.Single(r => ((LocationPoint)r.Location).Point.IsAlmostEqualTo(new XYZ(wallFace, 14, elevation), 1e-6));
      Assert.Equal("Type 22 600x1000", under1.Symbol.Name);
      Assert.Equal("Type 22 600x600", under2.Symbol.Name);
      // The flow carries the share at a 20 K difference: 1000 W is 11.95 l/min.
      Assert.Equal(1000 / (1000 * 4186 * 20.0) * 35.314666721488592, under1.get_Parameter(RadiatorParameters.Flow_ParameterName).AsDouble(), 9);
      Assert.True(under2.get_Parameter(RadiatorParameters.PressureDropV_ParameterName).AsDouble() > 0);
      // Both are recorded with their windows.
      var records = InsertedRadiatorDataPersistence.Init(document, new List<TelveTor.ElementExtentions.DocumentInfo>(), false);
      Assert.Equal(2, records.GetDataTableMain().Rows.Count);
    }
  }
}
