using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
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
        /// Lets the grid's combo box cells that take their items from a data source show the item's
        /// name, open their list at their item and keep the item's key. Mono's grid shows a cell's
        /// value as it is, opens the list at the first item and commits the item's name; under .NET
        /// the cells already do this and the handlers leave them alone. Mono's grid also binds anew,
        /// and moves its current cell, when its form first makes a binding context, which a combo
        /// box cell's list does as it opens; the context is made once the grid is shown instead.
        /// </summary>
        public static void SetComboBoxCellMembers(DataGridView dataGridView)
        {
            dataGridView.HandleCreated += (sender, e) => { var bindingContext = dataGridView.BindingContext; };
            dataGridView.CellFormatting += DataGridViewComboBox_CellFormatting;
            dataGridView.EditingControlShowing += DataGridViewComboBox_EditingControlShowing;
            dataGridView.CellValueChanged += DataGridViewComboBox_CellValueChanged;
        }

        /// <summary>
        /// Shows the name of a combo box cell's item.
        /// </summary>
        public static void DataGridViewComboBox_CellFormatting(object sender, DataGridViewCellFormattingEventArgs e)
        {
            var cell = ComboBoxCell(sender, e.RowIndex, e.ColumnIndex);
            object item = ComboBoxItem(cell, cell?.ValueMember, e.Value);
            if (item == null)
                return;
            e.Value = Convert.ToString(Member(item, cell.DisplayMember));
            e.FormattingApplied = true;
        }

        /// <summary>
        /// Opens the list at the cell's item. Mono's grid parses the committed name as the value's
        /// type, so there a value that is not text is edited as its text: a commit's name becomes
        /// the key again in CellValueChanged, and a cancelled edit gets its value back.
        /// </summary>
        public static void DataGridViewComboBox_EditingControlShowing(object sender, DataGridViewEditingControlShowingEventArgs e)
        {
            var comboBox = e.Control as ComboBox;
            var cell = ((DataGridView)sender).CurrentCell as DataGridViewComboBoxCell;
            object value = cell?.Value;
            if (comboBox == null || ComboBoxItem(cell, cell.ValueMember, value) == null)
                return;
            if (Type.GetType("Mono.Runtime") != null && !(value is string))
            {
                cell.Value = Convert.ToString(value);
                comboBox.Disposed += (o, args) => { if (cell.Value is string && ComboBoxItem(cell, cell.ValueMember, cell.Value) != null) cell.Value = value; };
            }
            if (Convert.ToString(comboBox.SelectedValue) != Convert.ToString(value))
                comboBox.SelectedValue = value;
        }

        /// <summary>
        /// Gives a combo box cell that took its item's name the item's key.
        /// </summary>
        public static void DataGridViewComboBox_CellValueChanged(object sender, DataGridViewCellEventArgs e)
        {
            var cell = ComboBoxCell(sender, e.RowIndex, e.ColumnIndex);
            if (cell == null || ComboBoxItem(cell, cell.ValueMember, cell.Value) != null)
                return;
            object item = ComboBoxItem(cell, cell.DisplayMember, cell.Value);
            if (item != null)
                cell.Value = Member(item, cell.ValueMember);
        }

        private static DataGridViewComboBoxCell ComboBoxCell(object sender, int rowIndex, int columnIndex)
        {
            var dataGridView = sender as DataGridView;
            if (dataGridView == null || rowIndex < 0 || columnIndex < 0)
                return null;
            return dataGridView.Rows[rowIndex].Cells[columnIndex] as DataGridViewComboBoxCell;
        }

        /// <summary>
        /// The item of the cell's data source whose member reads as the value, or null.
        /// </summary>
        private static object ComboBoxItem(DataGridViewComboBoxCell cell, string member, object value)
        {
            if (cell == null || cell.DataSource == null || string.IsNullOrEmpty(member) || value == null)
                return null;
            var items = cell.DataSource is IListSource ? ((IListSource)cell.DataSource).GetList() : (IList)cell.DataSource;
            return items.Cast<object>().FirstOrDefault(item => Convert.ToString(Member(item, member)) == Convert.ToString(value));
        }

        private static object Member(object item, string member)
        {
            return TypeDescriptor.GetProperties(item)[member]?.GetValue(item);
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
