/*
 * Edits a RuleParameterSet in a grid bound to a DataTable made from the set. The hidden Name and
 * RuleParameter columns stay in the table beside the shown Caption and Value. The constructor
 * builds the controls and binds. Each binding then sets the columns up. Load swaps each Value cell
 * for the kind its parameter needs and places the form at the mouse. RefreshParameterSet ends any
 * open edit and writes the table back into the set. OK does this, saves the set when it has a
 * serialization name and returns DialogResult.OK. Cancel only closes. Derived forms hook in by
 * overriding gOK_Click and dgData_CellValueChanged.
 */
using System;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Tallenex.Mui;
using ZenneNia.Extentions.Common.Controls;
using ZenneNia.Extentions.Common.Serializations.RuleParameters;
using ZenneNia.Extentions.Utilities;

namespace ZenneNia.Extentions.Common.Forms
{
    /// <summary>
    /// The rule parameters of a set as a caption/value grid (the C# form of the VB
    /// FormRuleParameters): booleans as check boxes, key values and data sources as choice lists,
    /// unit values in the document's display units. OK takes the values into the set (and saves it
    /// under its serialization name); Cancel leaves the set as it was.
    /// </summary>
    public class FormRuleParameters : Form, F1Help
    {
        public RuleParameterSet ParameterSet;
        public DataGridView dgData;
        protected Button buttonOK;
        protected Button buttonCancel;
        protected bool _isLoaded;
        protected DataTable _data;
        protected readonly Document _document;
        private readonly bool _keyValueReadOnly;

        public FormRuleParameters(RuleParameterSet parameterSet, string formText = null, bool columnHeadersVisible = true, Document document = null, bool keyValueReadOnly = false)
        {
            InitializeComponent();
            Localization.SetControlsText(this);
            HelpRequested += OpenHelp;

            _document = document;
            _keyValueReadOnly = keyValueReadOnly;
            dgData.ColumnHeadersVisible = columnHeadersVisible;
            // Binding comes before formText because BindData sets the localized title; a given
            // formText then replaces it.
            BindData(parameterSet);
            if (formText != null)
                Text = formText;
        }

        private void InitializeComponent()
        {
            dgData = new DataGridView
            {
                AllowUserToAddRows = false,
                AllowUserToDeleteRows = false,
                AllowUserToResizeRows = false,
                Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right,
                ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize,
                Location = new Point(12, 12),
                Name = "dgData",
                RowHeadersVisible = false,
                Size = new Size(336, 215)
            };
            buttonOK = new Button { Anchor = AnchorStyles.Bottom | AnchorStyles.Right, Location = new Point(191, 233), Name = "buttonOK", Size = new Size(75, 23), Text = "gOK" };
            buttonCancel = new Button { Anchor = AnchorStyles.Bottom | AnchorStyles.Right, Location = new Point(272, 233), Name = "buttonCancel", Size = new Size(75, 23), Text = "gCancel" };
            buttonOK.Click += gOK_Click;
            buttonCancel.Click += gCancel_Click;
            dgData.CellValueChanged += dgData_CellValueChanged;
            dgData.DataBindingComplete += dgData_DataBindingComplete;
            TelveTor.Utilities.DgvUtils.SetComboBoxCellMembers(dgData);
            Load += fRuleParameters_Load;

            ClientSize = new Size(360, 268);
            Controls.Add(buttonOK);
            Controls.Add(buttonCancel);
            Controls.Add(dgData);
            Name = "FormRuleParameters";
            ShowIcon = false;
            StartPosition = FormStartPosition.Manual;
            Text = "Rule Parameters";
        }

        /// <summary>Shows the set's parameters (the set becomes the form's set).</summary>
        public void BindData(RuleParameterSet parameterSet)
        {
            // The set and the table are replaced together, so RefreshParameterSet later writes
            // into the set that was bound last.
            ParameterSet = parameterSet;
            _data = ParameterSet.ToDataTable(_document);
            dgData.DataSource = _data;
            SetMultilanguage();
        }

        /// <summary>
        /// Sets the columns up after each binding: the grid also makes its columns anew once it is shown.
        /// </summary>
        private void dgData_DataBindingComplete(object sender, DataGridViewBindingCompleteEventArgs e)
        {
            // Name and RuleParameter are only hidden, not removed, so they stay in the bound table
            // that goes back to the set.
            dgData.Columns["Name"].Visible = false;
            dgData.Columns["RuleParameter"].Visible = false;
            dgData.Columns["Caption"].ReadOnly = true;
            dgData.Columns["Value"].ReadOnly = false;
            // Widths of 10 or less count as unset.
            if (ParameterSet.CaptionWidth > 10)
                dgData.Columns["Caption"].Width = ParameterSet.CaptionWidth;
            if (ParameterSet.ValueWidth > 10)
                dgData.Columns["Value"].Width = ParameterSet.ValueWidth;
            dgData.Columns["Caption"].HeaderText = Localization.GetString("labelCaption");
            dgData.Columns["Value"].HeaderText = Localization.GetString("labelValue");
        }

        /// <summary>Takes the grid's values into the set.</summary>
        public void RefreshParameterSet()
        {
            // Commits the cell still being edited, so a value typed but not yet confirmed is not
            // missing when the set reads the table.
            dgData.EndEdit();
            ParameterSet.Refresh(_data, _document);
        }

        private void SetMultilanguage()
        {
            Text = Localization.GetString("labelRuleParameters");
        }

        /// <summary>
        /// Buttons for button parameters, check boxes for booleans, choice lists for key values (read-only when asked) and data
        /// sources; hidden parameters' rows are hidden (their values still go back to the set).
        /// </summary>
        public void InitalizeGridLook()
        {
            if (dgData.Rows.Count > 0)
                dgData.CurrentCell = dgData.Rows[0].Cells["Value"];
            // Row r is taken to show parameter r, so the rows must keep the set's order. The bound
            // on both counts stops a shorter grid from being overrun: with 5 parameters and 4
            // rows, only the first 4 are handled.
            for (int r = 0; r < ParameterSet.RuleParameters.Count && r < dgData.Rows.Count; r++)
            {
                RuleParameter parameter = ParameterSet.RuleParameters[r];
                DataGridViewCell cell = dgData.Rows[r].Cells["Value"];
                if (parameter.DataType == typeof(DataGridViewButtonCell))
                {
                    // The bound value becomes the button's text.
                    dgData.Rows[r].Cells["Value"] = new DataGridViewButtonCell { Value = cell.Value };
                }
                else if (parameter.DataType == typeof(bool))
                {
                    // The value is read before the cell is replaced, since the new cell starts
                    // empty.
                    object value = cell.Value;
                    dgData.Rows[r].Cells["Value"] = new DataGridViewCheckBoxCell { Value = value };
                }
                else if (parameter.KeyValues != null && parameter.KeyValues.Count > 0)
                {
                    // SetDataSource may hand back a different cell through ref. That cell is then
                    // put in the row, and the read-only flag is set on the cell placed there.
                    parameter.SetDataSource(ref cell);
                    dgData.Rows[r].Cells["Value"] = cell;
                    if (_keyValueReadOnly)
                        cell.ReadOnly = true;
                }
                else if (parameter.DataSource != null && parameter.DataSource.DataTable != null)
                {
                    parameter.SetDataSource1(ref cell);
                    dgData.Rows[r].Cells["Value"] = cell;
                }
                // This comes after any replacement, because a new cell would not keep a flag set
                // on the old one.
                if (parameter.ReadOnly)
                    dgData.Rows[r].Cells["Value"].ReadOnly = true;
                // Hidden rows stay in the table, so their values still go back to the set.
                if (parameter.Hidden)
                    dgData.Rows[r].Visible = false;
            }
        }

        private void gCancel_Click(object sender, EventArgs e)
        {
            Close();
        }

        /// <summary>
        /// Virtual so a derived form can check or refresh the values before this runs.
        /// </summary>
        protected virtual void gOK_Click(object sender, EventArgs e)
        {
            RefreshParameterSet();
            if (!string.IsNullOrEmpty(ParameterSet.SerializationName))
                ParameterSet.Serialize(ParameterSet.SerializationName);
            DialogResult = DialogResult.OK;
            Close();
        }

        private void fRuleParameters_Load(object sender, EventArgs e)
        {
            // Cells are fitted on Load, after binding has set the columns up, and before the form
            // is placed at the mouse.
            InitalizeGridLook();
            MyGUI.SetFormLocationByMouse(this);
            _isLoaded = true;
        }

        /// <summary>
        /// Empty hook that derived forms override to react to edits.
        /// </summary>
        protected virtual void dgData_CellValueChanged(object sender, DataGridViewCellEventArgs e)
        {
        }

        public void OpenHelp(object sender, HelpEventArgs hlpevent)
        {
            ConfigAppDomain.ShowHelp();
        }
    }
}
