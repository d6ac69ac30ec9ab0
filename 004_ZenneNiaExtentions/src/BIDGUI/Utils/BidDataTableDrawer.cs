using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.DB;

namespace ZenneNia.Extentions.BIDGUI.Utils
{
    /// <summary>
    /// Draws a grid into a view as a table (the C# form of the VB part's BidInterface.DrawTable): a
    /// text note per header and shown cell, and detail lines around the rows and columns, from the
    /// view's origin down and to the right, row height and column width in millimetres on paper.
    /// </summary>
    public static class BidDataTableDrawer
    {
        private const double MillimetresPerFoot = 304.8;

        /// <summary>Draws in the caller's transaction (the document must be modifiable).</summary>
        public static void DrawTable(DataGridView grid, Autodesk.Revit.DB.View view, double rowHeightMm, double columnWidthMm)
        {
            List<DataGridViewColumn> columns = grid.Columns.Cast<DataGridViewColumn>().Where(c => c.Visible).OrderBy(c => c.DisplayIndex).ToList();
            if (view == null || columns.Count == 0)
                return;
            List<string[]> rows = new List<string[]> { columns.Select(c => c.HeaderText).ToArray() };
            foreach (DataGridViewRow row in grid.Rows)
            {
                if (!row.IsNewRow && row.Visible)
                    rows.Add(columns.Select(c => Convert.ToString(row.Cells[c.Index].FormattedValue)).ToArray());
            }
            Document document = view.Document;
            double rowHeight = rowHeightMm * view.Scale / MillimetresPerFoot;
            double columnWidth = columnWidthMm * view.Scale / MillimetresPerFoot;
            double width = columnWidth * columns.Count;
            double height = rowHeight * rows.Count;
            for (int r = 0; r < rows.Count; r++)
            {
                for (int c = 0; c < columns.Count; c++)
                {
                    XYZ origin = new XYZ(c * columnWidth + rowHeight * 0.2, -r * rowHeight - rowHeight * 0.2, 0);
                    document.Create.NewTextNote(view, origin, XYZ.BasisX, XYZ.BasisY, columnWidth * 0.9, TextAlignFlags.TEF_ALIGN_LEFT | TextAlignFlags.TEF_ALIGN_TOP, rows[r][c]);
                }
            }
            for (int r = 0; r <= rows.Count; r++)
                document.Create.NewDetailCurve(view, Line.CreateBound(new XYZ(0, -r * rowHeight, 0), new XYZ(width, -r * rowHeight, 0)));
            for (int c = 0; c <= columns.Count; c++)
                document.Create.NewDetailCurve(view, Line.CreateBound(new XYZ(c * columnWidth, 0, 0), new XYZ(c * columnWidth, -height, 0)));
        }
    }
}
