using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;

namespace TelveTor.Utilities
{
    /// <summary>
    /// DataGridView helpers: what the user selected, a row counter label, one-click combo boxes
    /// and jumping to a row by typing its first letter.
    /// </summary>
    public class DgvUtils
    {
        /// <summary>
        /// The column whose values DataGridView_SetCurrentCell searches.
        /// </summary>
        public string KeyFieldName { get; set; }

        /// <summary>
        /// Rows that are selected whole or hold a selected cell, in grid order, without the new row.
        /// </summary>
        public static List<DataGridViewRow> GetSelectedRows(DataGridView dataGridView)
        {
            var rows = new List<DataGridViewRow>();
            if (dataGridView == null)
                return rows;
            rows.AddRange(dataGridView.SelectedRows.Cast<DataGridViewRow>());
            rows.AddRange(dataGridView.SelectedCells.Cast<DataGridViewCell>().Select(c => c.OwningRow));
            return rows.Where(r => r != null && !r.IsNewRow).Distinct().OrderBy(r => r.Index).ToList();
        }

        /// <summary>
        /// Columns that are selected whole or hold a selected cell, in display order.
        /// </summary>
        public static List<DataGridViewColumn> GetSelectedColumns(DataGridView dataGridView)
        {
            var columns = new List<DataGridViewColumn>();
            if (dataGridView == null)
                return columns;
            columns.AddRange(dataGridView.SelectedColumns.Cast<DataGridViewColumn>());
            columns.AddRange(dataGridView.SelectedCells.Cast<DataGridViewCell>().Select(c => c.OwningColumn));
            return columns.Where(c => c != null).Distinct().OrderBy(c => c.DisplayIndex).ToList();
        }

        public static List<string> GetSelectedColumnsNames(DataGridView dataGridView)
        {
            return GetSelectedColumns(dataGridView).Select(c => c.Name).ToList();
        }

        public static bool IsSelectedCellsOnSameRow(DataGridViewSelectedCellCollection cells)
        {
            return cells != null && cells.Count > 0 && cells.Cast<DataGridViewCell>().Select(c => c.RowIndex).Distinct().Count() == 1;
        }

        public static bool IsSelectedCellsOnSameColumn(DataGridViewSelectedCellCollection cells)
        {
            return cells != null && cells.Count > 0 && cells.Cast<DataGridViewCell>().Select(c => c.ColumnIndex).Distinct().Count() == 1;
        }

        /// <summary>
        /// Shows the number of visible rows, the new row left out, in the label.
        /// </summary>
        public static void SetDataGridViewRowCount(DataGridView dataGridView, Label label)
        {
            if (dataGridView == null || label == null)
                return;
            int count = dataGridView.Rows.Cast<DataGridViewRow>().Count(r => r.Visible && !r.IsNewRow);
            label.Text = count.ToString();
        }

        /// <summary>
        /// Opens a combo box cell's list on the first click.
        /// </summary>
        public static void DataGridViewComboBox_CellClick(object sender, DataGridViewCellEventArgs e)
        {
            var dataGridView = sender as DataGridView;
            if (dataGridView == null || e.RowIndex < 0 || e.ColumnIndex < 0)
                return;
            if (!(dataGridView.Columns[e.ColumnIndex] is DataGridViewComboBoxColumn) || dataGridView.Columns[e.ColumnIndex].ReadOnly)
                return;
            dataGridView.BeginEdit(true);
            var comboBox = dataGridView.EditingControl as ComboBox;
            if (comboBox != null)
                comboBox.DroppedDown = true;
        }

        /// <summary>
        /// Commits a combo box choice at once, so the value changes without leaving the cell.
        /// </summary>
        public static void DataGridViewComboBox_CurrentCellDirtyStateChanged(object sender, EventArgs e)
        {
            var dataGridView = sender as DataGridView;
            if (dataGridView != null && dataGridView.IsCurrentCellDirty && dataGridView.CurrentCell is DataGridViewComboBoxCell)
                dataGridView.CommitEdit(DataGridViewDataErrorContexts.Commit);
        }

        /// <summary>
        /// KeyPress handler: moves to the next row, after the current one and wrapping round,
        /// whose KeyFieldName value starts with the typed character (case-insensitive).
        /// </summary>
        public void DataGridView_SetCurrentCell(object sender, KeyPressEventArgs e)
        {
            var dataGridView = sender as DataGridView;
            if (dataGridView == null || string.IsNullOrEmpty(KeyFieldName) || !dataGridView.Columns.Contains(KeyFieldName) || char.IsControl(e.KeyChar))
                return;
            int columnIndex = dataGridView.Columns[KeyFieldName].Index;
            int start = dataGridView.CurrentCell != null ? dataGridView.CurrentCell.RowIndex : -1;
            int count = dataGridView.Rows.Count;
            string typed = e.KeyChar.ToString();
            for (int i = 1; i <= count; i++)
            {
                DataGridViewRow row = dataGridView.Rows[(start + i) % count];
                if (row.IsNewRow || !row.Visible)
                    continue;
                object value = row.Cells[columnIndex].Value;
                if (value != null && value.ToString().StartsWith(typed, StringComparison.CurrentCultureIgnoreCase))
                {
                    int currentColumn = dataGridView.CurrentCell != null ? dataGridView.CurrentCell.ColumnIndex : columnIndex;
                    dataGridView.CurrentCell = row.Cells[currentColumn];
                    e.Handled = true;
                    return;
                }
            }
        }
    }
}
