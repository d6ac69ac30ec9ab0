/*
 * Checks DataSourceData on a table of four name and value rows, where "Twin" appears twice and one
 * name contains a quote. Lookups go both ways, and picked rows move into a second table.
 */
using System.Collections.Generic;
using System.Data;
using Xunit;
using ZenneNia.Extentions.Common;

namespace ZenneNia.Tests
{
  /// <summary>A rule parameter's list of choices, looked up through row filters.</summary>
  public class DataSourceDataTests
  {
    private static DataTable Choices()
    {
      DataTable table = new DataTable("Choices");
      table.Columns.Add("Name");
      table.Columns.Add("Value");
      // The apostrophe has to be escaped in a row filter, so this row tests that quoting.
      table.Rows.Add("O'Neil", "1");
      table.Rows.Add("Twin", "2");
      table.Rows.Add("Twin", "3");
      table.Rows.Add("Plain", "4");
      return table;
    }

    [Fact]
    public void ANameWithAQuoteIsFoundAndOnlyASingleMatchGivesAValue()
    {
      DataSourceData data = new DataSourceData(Choices(), "Name", "Value", "", "Value");

      data.SelectedDisplayName = "O'Neil";
      Assert.Equal("1", data.GetValueByDisplayName());
      data.SelectedDisplayName = "Twin";
      // Two rows share "Twin", so this lookup gives null, while the lookup by name below returns
      // the first row's value, "2".
      Assert.Null(data.GetValueByDisplayName());
      Assert.Equal("2", data.GetObjectValueByName("Twin"));

      // This maps back from value "4" to its display name "Plain".
      data.SetSelectedDisplayName("4");
      Assert.Equal("Plain", data.SelectedDisplayName);
    }

    [Fact]
    public void PickedRowsMoveIntoTheSelectedTable()
    {
      DataSet set = new DataSet();
      set.Tables.Add(Choices());
      DataSourceData data = new DataSourceData(set, "Name", "Value", "Name", "Value");
      // "Missing" matches no row and is skipped. The other two move in the order given here, not
      // the table's order.
      data.ValueStrings = new List<string> { "Plain", "O'Neil", "Missing" };

      // The picked rows leave "Choices" and land in a new table named "Selected", which leaves the
      // two "Twin" rows behind.
      data.SetData(set.Tables[0], "Selected");

      Assert.Equal(new[] { "Twin", "Twin" }, Names(data.DataSet.Tables["Choices"]));
      Assert.Equal(new[] { "Plain", "O'Neil" }, Names(data.DataSet.Tables["Selected"]));
    }

    private static List<string> Names(DataTable table)
    {
      List<string> names = new List<string>();
      foreach (DataRow row in table.Rows)
        names.Add((string)row["Name"]);
      return names;
    }
  }
}
