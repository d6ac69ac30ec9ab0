/*
 * Checks RuleParameterSet in two ways: values edited in its grid table are read back through
 * Refresh, and saved settings files are read back bound to new data. Each test points
 * ApplicationData.Folder at a fresh temp folder. Dispose restores the former folder, clears
 * ConstantsIfc.ParameterSet and deletes the temp folder if a test wrote it.
 */
using System;
using System.Data;
using System.IO;
using Autodesk.Revit.DB;
using Xunit;
using ZenneNia.Extentions.Common.Serializations.RuleParameters;
using ZenneNia.Extentions.IFC;
using ZenneNia.Extentions.Utilities;

namespace ZenneNia.Tests
{
  /// <summary>Rule parameters edited in a grid and kept in the settings files.</summary>
  [Collection("ApplicationData")]
  public class RuleParameterSetTests : IDisposable
  {
    private readonly string folder = Path.Combine(Path.GetTempPath(), "core1-ruleparameters-" + Guid.NewGuid().ToString("N"));
    /// <summary>
    /// Field initializers run before the constructor body, so the former folder is captured before
    /// the constructor replaces it.
    /// </summary>
    private readonly string savedFolder = ApplicationData.Folder;

    public RuleParameterSetTests()
    {
      ApplicationData.Folder = folder;
    }

    public void Dispose()
    {
      ApplicationData.Folder = savedFolder;
      ConstantsIfc.ParameterSet = null; // the IFC settings the test changed are not the next test's
      if (Directory.Exists(folder))
        Directory.Delete(folder, true);
    }

    /// <summary>
    /// A linear search on the Name column that returns null when no row matches. A wrong name then
    /// fails with an exception at the ["Value"] indexer.
    /// </summary>
    private static DataRow Row(DataTable table, string name)
    {
      foreach (DataRow row in table.Rows)
        if ((string)row["Name"] == name)
          return row;
      return null;
    }

    [Fact]
    public void AnInsulationThicknessTypedInTheDisplayUnitIsReadInInternalUnits()
    {
      Document document = TestModel.Open("house.xml").ActiveUIDocument.Document;
      RuleParameterSet set = ConstantsIfc.InitDefault(document);
      DataTable table = set.ToDataTable(null);
      // The grid shows the default as the text "0".
      Assert.Equal("0", Row(table, ConstantsIfc.PipeInsulationThickness_ParameterName)["Value"]);

      // 50 is typed in display units, which are millimetres in house.xml. The round-duct thickness
      // gets text that is not a number.
      Row(table, ConstantsIfc.PipeInsulationThickness_ParameterName)["Value"] = "50";
      Row(table, ConstantsIfc.DuctInsulationThicknessRound_ParameterName)["Value"] = "no number";
      set.Refresh(table, document);

      // 50 mm / 304.8 is about 0.164 ft in internal units, compared to 9 places.
      Assert.Equal(50 / 304.8, set.GetValueDouble(document, UnitType.UT_Length, ConstantsIfc.PipeInsulationThickness_ParameterName, -1), 9);
      // The static ConstantsIfc.ParameterSet reports the same refreshed value.
      Assert.Equal(50 / 304.8, ConstantsIfc.ParameterSet.GetValueDouble1(ConstantsIfc.PipeInsulationThickness_ParameterName, -1), 9);
      // For the unparsable value, GetValueDouble falls back to the given default, -1, while
      // GetValueDouble1 gives 0. A missing name gives the default.
      Assert.Equal(-1, set.GetValueDouble(document, UnitType.UT_Length, ConstantsIfc.DuctInsulationThicknessRound_ParameterName, -1));
      Assert.Equal(0, set.GetValueDouble1(ConstantsIfc.DuctInsulationThicknessRound_ParameterName, -1));
      Assert.Equal(-1, set.GetValueDouble1("missing", -1));
    }

    /// <summary>
    /// Creates one table named RoomParameter with a fresh object in each row. Assert.Same can then
    /// tell rows of one data set from rows of another with equal names.
    /// </summary>
    private static DataSet RoomParameters(params string[] names)
    {
      var dataSet = new DataSet();
      DataTable table = dataSet.Tables.Add("RoomParameter");
      table.Columns.Add("FamilyTypeName");
      table.Columns.Add("Index", typeof(int));
      table.Columns.Add("Element", typeof(object));
      for (int i = 0; i < names.Length; i++)
        table.Rows.Add(names[i], i, new object());
      return dataSet;
    }

    [Fact]
    public void AChoiceSavedFromTheGridIsReadBackBoundToTheNewDataAndAMissingFileGivesTheDefault()
    {
      Document document = TestModel.Open("house.xml").ActiveUIDocument.Document;
      // Starts from an empty list, so only the parameter added here is saved.
      var set = new RuleParameterSet { RuleParameters = new System.Collections.Generic.List<RuleParameter>() };
      set.AddRuleParameter("RoomParameter", "Area parameter", RoomParameters("Area", "Net Area").Tables[0], "FamilyTypeName", "Index", "FamilyTypeName", "Element", "");
      DataTable table = set.ToDataTable(null);
      Assert.Equal("0", Row(table, "RoomParameter")["Value"]);
      // Choosing index 1, Net Area, and refreshing makes it the value saved next.
      Row(table, "RoomParameter")["Value"] = "1";
      set.Refresh(table, null);
      // Written to the temp folder as _AreasCalculator5.xml, as the read by full name below shows.
      set.Serialize("_AreasCalculator5");

      DataSet data = RoomParameters("Area", "Net Area");
      // The new data holds new objects. The read set resolves its choice against this data and
      // returns its row 1 object, not the object the choice was saved from.
      RuleParameterSet read = RuleParameterSet.Deserialize("_AreasCalculator5", null, data, document, null);
      Assert.Same(data.Tables[0].Rows[1]["Element"], read.GetRuleParameter("RoomParameter").DataSource.GetObjectValueBySelectedDisplayName());
      Assert.Equal("1", read.GetValueString("RoomParameter"));
      Assert.NotNull(RuleParameterSet.Deserialize("_AreasCalculator5.xml"));

      // With no file, the set passed as the last argument is returned as is, and the one-argument
      // read gives null.
      Assert.Same(set, RuleParameterSet.Deserialize("_AreasCalculator6", null, data, document, set));
      Assert.Null(RuleParameterSet.Deserialize("_AreasCalculator6.xml"));
    }
  }
}
