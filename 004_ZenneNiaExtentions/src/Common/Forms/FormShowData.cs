using System;
using System.Data;
using System.Drawing;
using System.Windows.Forms;

namespace ZenneNia.Extentions.Common.Forms
{
    /// <summary>
    /// Shows a data view in a grid, with the message above it (also the title) and OK / Cancel:
    /// a pick list (the caller reads dataGrid.SelectedRows after OK) or a report.
    /// </summary>
    public class FormShowData : Form
    {
        public DataGridView dataGrid = new DataGridView
        {
            Dock = DockStyle.Fill,
            ReadOnly = true,
            AllowUserToAddRows = false,
            AllowUserToDeleteRows = false,
            RowHeadersVisible = false,
            AutoGenerateColumns = true,
        };

        private readonly Label labelMessage = new Label { Dock = DockStyle.Top, AutoSize = true, Padding = new Padding(3) };
        private readonly bool[] columnsVisible;
        private readonly int[] columnsWidth;
        private readonly string[] columnsHeader;
        private readonly int selectedRowIndex;

        /// <summary>
        /// A pick list. The arrays go by column position (shorter arrays leave the remaining columns
        /// as they are); the row at selectedRowIndex is selected on opening (-1: none).
        /// </summary>
        public FormShowData(DataView dataView, string message, DataGridViewSelectionMode selectionMode, bool[] columnsVisible, int[] columnsWidth, string[] columnsHeader,
            int selectedRowIndex = 0, Size? size = null, Point? location = null)
        {
            this.columnsVisible = columnsVisible;
            this.columnsWidth = columnsWidth;
            this.columnsHeader = columnsHeader;
            this.selectedRowIndex = selectedRowIndex;

            Text = message;
            labelMessage.Text = message;
            ClientSize = size ?? new Size(400, 300);
            if (location != null)
            {
                SetFormLocationByMouse = false;
                StartPosition = FormStartPosition.Manual;
                Location = location.Value;
            }
            MinimizeBox = false;
            ShowInTaskbar = false;

            dataGrid.SelectionMode = selectionMode;
            dataGrid.DataSource = dataView;
            dataGrid.CellDoubleClick += (s, e) => ShowDataCellDoubleClick?.Invoke(this, e);

            var ok = new Button { Text = "OK", DialogResult = DialogResult.OK };
            var cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel };
            AcceptButton = ok;
            CancelButton = cancel;
            var buttons = new FlowLayoutPanel { FlowDirection = FlowDirection.RightToLeft, Dock = DockStyle.Bottom, AutoSize = true };
            buttons.Controls.Add(cancel);
            buttons.Controls.Add(ok);

            Controls.Add(dataGrid);
            Controls.Add(labelMessage);
            Controls.Add(buttons);
        }

        /// <summary>
        /// A report: all columns, or those columnsVisible marks, no row selected on opening;
        /// read-only unless readOnly is false.
        /// </summary>
        public FormShowData(DataView dataView, string message, DataGridViewSelectionMode selectionMode, bool readOnly, bool[] columnsVisible = null)
            : this(dataView, message, selectionMode, columnsVisible, null, null, -1)
        {
            dataGrid.ReadOnly = readOnly;
        }

        /// <summary>
        /// Raised with the form as sender when a cell is double-clicked.
        /// </summary>
        public event DataGridViewCellEventHandler ShowDataCellDoubleClick;

        /// <summary>
        /// Raised with the form as sender once it is shown and its columns and selection are set.
        /// </summary>
        public event EventHandler ShowDataAfterShown;

        /// <summary>
        /// Opens the form at the mouse pointer (the default); false leaves StartPosition in force.
        /// </summary>
        public bool SetFormLocationByMouse = true;

        /// <summary>
        /// Hides the message above the grid; the title keeps it.
        /// </summary>
        public bool HideMessage
        {
            get { return !labelMessage.Visible; }
            set { labelMessage.Visible = !value; }
        }

        public ContextMenuStrip GridContextMenuStrip { get; private set; }

        /// <summary>
        /// A double click on a row closes the form with OK.
        /// </summary>
        public void EnableDoubleClick()
        {
            dataGrid.CellDoubleClick += (s, e) =>
            {
                if (e.RowIndex >= 0)
                {
                    DialogResult = DialogResult.OK;
                    Close();
                }
            };
        }

        /// <summary>
        /// Gives the form's grid an empty context menu, GridContextMenuStrip, for the caller's items.
        /// </summary>
        public void InitGridContextMenuStrip(FormShowData form)
        {
            form.GridContextMenuStrip = new ContextMenuStrip();
            form.dataGrid.ContextMenuStrip = form.GridContextMenuStrip;
        }

        protected override void OnLoad(EventArgs e)
        {
            if (SetFormLocationByMouse)
            {
                Rectangle screen = Screen.FromPoint(Cursor.Position).WorkingArea;
                StartPosition = FormStartPosition.Manual;
                Location = new Point(Math.Max(screen.Left, Math.Min(Cursor.Position.X, screen.Right - Width)),
                    Math.Max(screen.Top, Math.Min(Cursor.Position.Y, screen.Bottom - Height)));
            }
            base.OnLoad(e);
            foreach (DataGridViewColumn column in dataGrid.Columns)
            {
                int i = column.Index;
                if (columnsVisible != null && i < columnsVisible.Length)
                    column.Visible = columnsVisible[i];
                if (columnsWidth != null && i < columnsWidth.Length)
                    column.Width = columnsWidth[i];
                if (columnsHeader != null && i < columnsHeader.Length)
                    column.HeaderText = columnsHeader[i];
            }
        }

        protected override void OnShown(EventArgs e)
        {
            dataGrid.ClearSelection();
            if (selectedRowIndex >= 0 && selectedRowIndex < dataGrid.Rows.Count)
            {
                DataGridViewColumn first = dataGrid.Columns.GetFirstColumn(DataGridViewElementStates.Visible);
                if (first != null)
                    dataGrid.CurrentCell = dataGrid.Rows[selectedRowIndex].Cells[first.Index];
                dataGrid.Rows[selectedRowIndex].Selected = true;
            }

            base.OnShown(e);
            ShowDataAfterShown?.Invoke(this, e);
        }
    }
}
