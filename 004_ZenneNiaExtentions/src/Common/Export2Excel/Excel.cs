using System;
using System.Linq;
using System.Windows.Forms;
using ClosedXML.Excel;

namespace ZenneNia.Extentions.Common.Export2Excel
{
    /// <summary>
    /// Writes the visible columns of a grid, with their header texts and the cells as shown, to an
    /// Excel workbook (the C# form of the VB part's Export.Excel).
    /// </summary>
    public static class Excel
    {
        /// <summary>Numbers stay numbers; every other value is written as its shown text.</summary>
        public static void ExportToExcel(DataGridView grid, string fileName)
        {
            var columns = grid.Columns.Cast<DataGridViewColumn>().Where(c => c.Visible).OrderBy(c => c.DisplayIndex).ToList();
            using (XLWorkbook workbook = new XLWorkbook())
            {
                IXLWorksheet sheet = workbook.Worksheets.Add("Data");
                for (int c = 0; c < columns.Count; c++)
                {
                    sheet.Cell(1, c + 1).Value = columns[c].HeaderText;
                    sheet.Cell(1, c + 1).Style.Font.Bold = true;
                }
                int r = 2;
                foreach (DataGridViewRow row in grid.Rows)
                {
                    if (row.IsNewRow || !row.Visible)
                        continue;
                    for (int c = 0; c < columns.Count; c++)
                    {
                        object value = row.Cells[columns[c].Index].Value;
                        if (value is double || value is int || value is decimal)
                            sheet.Cell(r, c + 1).Value = Convert.ToDouble(value);
                        else
                            sheet.Cell(r, c + 1).Value = Convert.ToString(row.Cells[columns[c].Index].FormattedValue);
                    }
                    r++;
                }
                workbook.SaveAs(fileName);
            }
        }
    }
}
