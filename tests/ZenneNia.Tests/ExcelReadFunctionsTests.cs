/*
 * Tests reading the first sheet of an Excel workbook into a DataTable, and the report that the
 * static Logger builds from its entries. Each test writes a fresh workbook to a temporary path
 * with WriteSheet, then reads it with ExcelReadFunctions, either from the path or from a workbook
 * opened by Commands.OpenExcel. ShowReport captures what the report shows by hooking
 * Logger.BeforeShow: it reads the form's grid once the form is shown and then closes it. The
 * Logger is static state shared by all tests, so Dispose resets the hook and disposes it after
 * each test.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using ClosedXML.Excel;
using Xunit;
using ZenneNia.ExcelReader;
using ZenneNia.Extentions.Common;
using ZenneNia.Extentions.Common.Controls.DataReader;

namespace ZenneNia.Tests
{
  /// <summary>Reading room/space data from an Excel file and the message/element report it writes to.</summary>
  public class ExcelReadFunctionsTests : IDisposable
  {
    /// <summary>
    /// A new GUID in the name gives each test instance its own workbook, so tests never overwrite
    /// each other's file.
    /// </summary>
    private readonly string path = Path.Combine(Path.GetTempPath(), "rooms-" + Guid.NewGuid().ToString("N") + ".xlsx");

    public void Dispose()
    {
      File.Delete(path);
      // Puts back a no-op hook so the Shown handler that ShowReport attached is not run by later
      // reports.
      Logger.BeforeShow = x => { };
      Logger.Dispose();
    }

    /// <summary>Writes rows of cells from B2 on; a header given as "name|format" gets that number format.</summary>
    private void WriteSheet(params object[][] rows)
    {
      using (var workbook = new XLWorkbook())
      {
        var sheet = workbook.AddWorksheet("Rooms");
        for (int r = 0; r < rows.Length; r++)
          for (int c = 0; c < rows[r].Length; c++)
          {
            // Cells start at B2, not A1: row 0, column 0 goes to B2, and row 1, column 1 goes to
            // C3.
            IXLCell cell = sheet.Cell(r + 2, c + 2);
            // Only the header row is split: "Height|0.00" becomes the name "Height" and the number
            // format "0.00", while a plain header such as "Name" gives one part and no format.
            string[] header = r == 0 ? ((string)rows[r][c]).Split('|') : null;
            if (header != null && header.Length > 1)
              cell.Style.NumberFormat.Format = header[1];
            cell.Value = header != null ? header[0] : rows[r][c];
          }
        workbook.SaveAs(path);
      }
    }

    /// <summary>The report's lines and its form's visible columns, as the report shows them; the form is closed once shown.</summary>
    private static List<string> ShowReport(Action<DataGridView> onShown = null)
    {
      var lines = new List<string>();
      // The grid is read in the Shown handler because it is filled by then, and the form is closed
      // right after so no report stays open.
      Logger.BeforeShow = form => form.Shown += (s, e) =>
      {
        lines.AddRange(form.dataGrid.Rows.Cast<DataGridViewRow>().Select(r => r.Cells[Logger.ColumnName_LogData].Value.ToString()));
        // Runs while the form is still open, so the caller can inspect the grid or select a row.
        onShown?.Invoke(form.dataGrid);
        form.Close();
      };
      // The list is filled only by the Shown handler, so it stays empty if the report never shows.
      Logger.ShowLoggerWithElementSelection("Rooms", Logger.LoggerDataGrid_SelectionChanged);
      return lines;
    }

    [Fact]
    public void ReadsTheFirstSheetIntoATableAndDerivesParameterKinds()
    {
      // Only Height's header cell has a number format, and 3000 is written as an integer.
      WriteSheet(new object[] { "Name", "Height|0.00" }, new object[] { "Office", 2750.5 }, new object[] { "Hall", 3000 });
      List<string> fields = null;
      var info = new Dictionary<string, DataReaderParameterInfo>();

      DataTable table = ExcelReadFunctions.OpenExcelFileAndExtractRequiredDataForDataReader(path, ref fields, ref info);

      // A "guid" column is added after the sheet's columns.
      Assert.Equal(new[] { "Name", "Height", "guid" }, table.Columns.Cast<DataColumn>().Select(c => c.ColumnName));
      Assert.Equal(new[] { "Name", "Height" }, fields);
      Assert.Equal(typeof(double), table.Columns["Height"].DataType);
      Assert.Equal(new object[] { "Office", 2750.5 }, table.Rows[0].ItemArray.Take(2));
      // The integer 3000 comes back as 3000.0 because the Height column is typed double.
      Assert.Equal(new object[] { "Hall", 3000.0 }, table.Rows[1].ItemArray.Take(2));
      // Every row gets its own guid value: two rows give two distinct values.
      Assert.Equal(2, table.Rows.Cast<DataRow>().Select(r => r["guid"]).Distinct().Count());
      Assert.Equal(ParameterType.Text, info["Name"].parameterType);
      Assert.Null(info["Name"].displayUnitType);
      Assert.Equal(ParameterType.Length, info["Height"].parameterType);
      Assert.Equal(UnitType.UT_Length, info["Height"].unitType);
      // A number-formatted column is read as a length shown in millimetres.
      Assert.Equal(DisplayUnitType.DUT_MILLIMETERS, info["Height"].displayUnitType);
      Assert.Equal(new[] { "Name", "Height", "guid" }, info.Keys);
    }

    [Fact]
    public void TheHeaderCellsFormatDecidesTheColumnKindAndAnUnparseableNumberIsZeroWithNothingReported()
    {
      // Count has no format on its header cell, so the numeric 12 is kept as text, while "n/a"
      // sits in the formatted Area column.
      WriteSheet(new object[] { "Area|0.0", "Count" }, new object[] { "n/a", 12 });
      DataTable table = null;
      List<string> fields = null;
      // Init comes first so that HasEntries reflects only this read.
      Logger.Init();

      ExcelReadFunctions.FillDataTableWithData(Commands.OpenExcel(path), ref table, ref fields);

      Assert.Equal(typeof(string), table.Columns["Count"].DataType);
      Assert.Equal(new object[] { 0.0, "12" }, table.Rows[0].ItemArray.Take(2));
      Assert.False(Logger.HasEntries());
    }

    [Fact]
    public void ADuplicateColumnNameIsReportedAndLeavesTheTableWithoutRows()
    {
      WriteSheet(new object[] { "Name", "Level", "Name" }, new object[] { "Office", "L1", "Hall" });
      DataTable table = null;
      List<string> fields = null;
      Logger.Init();

      ExcelReadFunctions.FillDataTableWithData(Commands.OpenExcel(path), ref table, ref fields);

      // Only the first "Name" column is kept, and no rows are added at all.
      Assert.Equal(new[] { "Name", "Level", "guid" }, table.Columns.Cast<DataColumn>().Select(c => c.ColumnName));
      Assert.Empty(table.Rows);
      Assert.Equal(new[] { "Excel file contains dublicated column names - 'Name'" }, ShowReport());
    }

    [Fact]
    public void TheReportShowsItsLinesAndSelectsTheElementOfThePickedLine()
    {
      UIApplication application = TestModel.Open("sample.xml");
      Document document = application.ActiveUIDocument.Document;
      // Starts from a disposed logger, so the report holds only the two lines written below.
      Logger.Dispose();
      Logger.WriteLine("Door without room", document.GetElement(new ElementId(3001)));
      Logger.WriteLine("Wall not joined", document.GetElement(new ElementId(2001)));
      string[] visibleColumns = null;

      List<string> lines = ShowReport(grid =>
      {
        visibleColumns = grid.Columns.Cast<DataGridViewColumn>().Where(c => c.Visible).Select(c => c.Name).ToArray();
        // Selecting the second row runs the SelectionChanged handler passed to the report, which
        // selects wall 2001 in the model.
        grid.Rows[1].Selected = true;
      });

      Assert.Equal(new[] { "Door without room", "Wall not joined" }, lines);
      Assert.Equal(new[] { Logger.ColumnName_LogData }, visibleColumns);
      Assert.Equal(new[] { 2001 }, application.ActiveUIDocument.Selection.GetElementIds().Select(id => id.IntegerValue));
    }
  }
}
