using System.Data;
using System.Linq;
using System.Windows.Forms;

namespace Tallenex.Gui.Forms
{
    /// <summary>
    /// Picks rows of a data set's source table into its selected table: the two tables side by side,
    /// rows moved between them by a double click or with the arrow buttons of the move panel.
    /// OK keeps the moves in the data set; Cancel undoes them.
    /// </summary>
    public class SelectForm : Form
    {
        private readonly DataSet dataSet;
        private readonly DataTable source;
        private readonly DataTable selected;
        private readonly DataGridView gridSource = NewGrid();
        private readonly DataGridView gridSelected = NewGrid();
        private readonly FlowLayoutPanel panelMove = new FlowLayoutPanel { FlowDirection = FlowDirection.TopDown, AutoSize = true, Anchor = AnchorStyles.None };

        public SelectForm(ref DataSet dataSet, string sourceTableName, string selectedTableName)
        {
            this.dataSet = dataSet;
            source = dataSet.Tables[sourceTableName];
            selected = dataSet.Tables[selectedTableName];
            StartPosition = FormStartPosition.CenterParent;
            ClientSize = new System.Drawing.Size(620, 420);
            MinimizeBox = false;

            gridSource.DataSource = source;
            gridSelected.DataSource = selected;
            gridSource.DoubleClick += (s, e) => MoveRows(gridSource, selected);
            gridSelected.DoubleClick += (s, e) => MoveRows(gridSelected, source);

            panelMove.Controls.Add(NewButton(">", (s, e) => MoveRows(gridSource, selected)));
            panelMove.Controls.Add(NewButton("<", (s, e) => MoveRows(gridSelected, source)));

            var ok = new Button { Text = "OK", DialogResult = DialogResult.OK };
            var cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel };
            AcceptButton = ok;
            CancelButton = cancel;
            var buttons = new FlowLayoutPanel { FlowDirection = FlowDirection.RightToLeft, Dock = DockStyle.Fill, AutoSize = true };
            buttons.Controls.Add(cancel);
            buttons.Controls.Add(ok);

            var layout = new TableLayoutPanel { Dock = DockStyle.Fill, ColumnCount = 3, RowCount = 2 };
            layout.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 50));
            layout.ColumnStyles.Add(new ColumnStyle(SizeType.AutoSize));
            layout.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 50));
            layout.RowStyles.Add(new RowStyle(SizeType.Percent, 100));
            layout.RowStyles.Add(new RowStyle(SizeType.AutoSize));
            layout.Controls.Add(gridSource, 0, 0);
            layout.Controls.Add(panelMove, 1, 0);
            layout.Controls.Add(gridSelected, 2, 0);
            layout.Controls.Add(buttons, 0, 1);
            layout.SetColumnSpan(buttons, 3);
            Controls.Add(layout);
        }

        /// <summary>The columns shown in both tables (all when not set).</summary>
        public string[] VisibleColumns { get; set; }

        /// <summary>The header texts of VisibleColumns, in the same order.</summary>
        public string[] VisibleColumnsHeaders { get; set; }

        public DataGridViewAutoSizeColumnsMode AutoSizeColumnsMode
        {
            get => gridSource.AutoSizeColumnsMode;
            set
            {
                gridSource.AutoSizeColumnsMode = value;
                gridSelected.AutoSizeColumnsMode = value;
            }
        }

        /// <summary>Hides the arrow buttons; rows are then moved by a double click.</summary>
        public void HidePanelMove()
        {
            panelMove.Visible = false;
        }

        protected override void OnLoad(System.EventArgs e)
        {
            base.OnLoad(e);
            ShowColumns(gridSource);
            ShowColumns(gridSelected);
        }

        protected override void OnFormClosed(FormClosedEventArgs e)
        {
            if (DialogResult == DialogResult.OK)
                dataSet.AcceptChanges();
            else
                dataSet.RejectChanges();
            base.OnFormClosed(e);
        }

        private void ShowColumns(DataGridView grid)
        {
            if (VisibleColumns == null)
                return;
            foreach (DataGridViewColumn column in grid.Columns)
            {
                int i = System.Array.IndexOf(VisibleColumns, column.DataPropertyName);
                column.Visible = i >= 0;
                if (i >= 0 && VisibleColumnsHeaders != null && i < VisibleColumnsHeaders.Length)
                    column.HeaderText = VisibleColumnsHeaders[i];
            }
        }

        private static void MoveRows(DataGridView from, DataTable to)
        {
            var rows = from.SelectedRows.Cast<DataGridViewRow>()
                .Select(r => (r.DataBoundItem as DataRowView)?.Row).Where(r => r != null).OrderBy(r => r.Table.Rows.IndexOf(r)).ToList();
            foreach (DataRow row in rows)
            {
                to.Rows.Add(row.ItemArray);
                row.Delete();
            }
        }

        private static DataGridView NewGrid()
        {
            return new DataGridView
            {
                Dock = DockStyle.Fill,
                ReadOnly = true,
                AllowUserToAddRows = false,
                AllowUserToDeleteRows = false,
                RowHeadersVisible = false,
                SelectionMode = DataGridViewSelectionMode.FullRowSelect
            };
        }

        private static Button NewButton(string text, System.EventHandler click)
        {
            var button = new Button { Text = text, Width = 50 };
            button.Click += click;
            return button;
        }
    }
}
