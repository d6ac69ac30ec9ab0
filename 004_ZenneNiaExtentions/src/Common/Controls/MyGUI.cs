using System;
using System.Drawing;
using System.Windows.Forms;

namespace ZenneNia.Extentions.Common.Controls
{
    /// <summary>
    /// Placement and sizing of the add-in's dialogs.
    /// </summary>
    public static class MyGUI
    {
        /// <summary>
        /// Puts the form's top left corner at the mouse, kept inside the screen's working area. The form
        /// keeps the location only with StartPosition Manual.
        /// </summary>
        public static void SetFormLocationByMouse(this Form form)
        {
            Point mouse = Cursor.Position;
            Rectangle screen = Screen.FromPoint(mouse).WorkingArea;
            form.Location = new Point(Math.Max(screen.Left, Math.Min(mouse.X, screen.Right - form.Width)),
                Math.Max(screen.Top, Math.Min(mouse.Y, screen.Bottom - form.Height)));
        }

        /// <summary>
        /// Widens each column whose header text does not fit; wider columns keep their width.
        /// </summary>
        public static void SetDataGridViewColumnsWidthByText(DataGridView grid)
        {
            foreach (DataGridViewColumn column in grid.Columns)
            {
                int width = TextRenderer.MeasureText(column.HeaderText ?? "", grid.ColumnHeadersDefaultCellStyle.Font ?? grid.Font).Width + 24;
                if (column.Width < width)
                    column.Width = width;
            }
        }
    }
}
