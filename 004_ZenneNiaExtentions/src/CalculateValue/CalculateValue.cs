/*
 * A dialog where the user types a formula over named parameters and gets one value per row. A
 * DataTable expression column does the calculation. The constructors keep only the parameter names
 * and list them; double-clicking a name inserts "[name]" into the formula box. OK runs Calculate,
 * which calls the static Evaluate and records the exception message if it throws; the dialog
 * closes with OK only when no error was recorded. Evaluate builds one typed column per name and
 * one row per position in the value lists, then adds a result column whose expression is the
 * formula.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Tallenex.Mui;
using Form = System.Windows.Forms.Form;

namespace ZenneNia.Extentions.CalculateValue
{
    /// <summary>
    /// The calculator: a formula over the parameters offered (written as [name], with + - * /,
    /// parentheses and the functions of a DataColumn expression, e.g. IIF, LEN) gives one value per
    /// element. values holds, per parameter, its value for each element, in the same element order;
    /// the results (SelectedCalculatedValues) follow that order.
    /// </summary>
    public class CalculateValue : Form
    {
        public TextBox TextBoxParametersCalculateFormula;
        /// <summary>
        /// Calculate assigns a new list here each time rather than clearing the old one, so a
        /// reference taken earlier keeps the earlier results.
        /// </summary>
        public List<object> SelectedCalculatedValues = new List<object>();

        private readonly List<string> _names;
        private readonly List<List<object>> _values;
        private readonly StorageType _storageType;
        private readonly ListBox _listBoxParameters;
        /// <summary>
        /// Holds the message of the last failed Calculate and is null after a success;
        /// buttonOK_Click reads it right after calling Calculate.
        /// </summary>
        private string _error;

        public CalculateValue(List<KeyValuePair<string, object>> parameters, List<List<object>> values, StorageType storageType)
            : this(parameters.Select(p => p.Key).ToList(), values, storageType)
        {
        }

        public CalculateValue(Dictionary<string, object> parameters, List<List<object>> values, StorageType storageType)
            : this(parameters.Keys.ToList(), values, storageType)
        {
        }

        /// <summary>
        /// Both public constructors end here with the keys only, and the parameters' own values are
        /// dropped. names[i] is matched to values[i] purely by position.
        /// </summary>
        private CalculateValue(List<string> names, List<List<object>> values, StorageType storageType)
        {
            _names = names;
            _values = values;
            _storageType = storageType;
            Text = Localization.GetString("menuItemCalculateValue", "Calculate value");
            ClientSize = new System.Drawing.Size(420, 360);
            ShowIcon = false;
            StartPosition = FormStartPosition.CenterParent;
            _listBoxParameters = new ListBox { Dock = DockStyle.Fill };
            _listBoxParameters.Items.AddRange(names.Cast<object>().ToArray());
            // SelectedItem is null when nothing is selected; InsertParameter ignores that case.
            _listBoxParameters.DoubleClick += (s, e) => InsertParameter(_listBoxParameters.SelectedItem as string);
            TextBoxParametersCalculateFormula = new TextBox { Dock = DockStyle.Top };
            Button ok = new Button { Text = Localization.GetString("buttonOK", "OK") };
            ok.Click += buttonOK_Click;
            Button cancel = new Button { Text = Localization.GetString("buttonCancel", "Cancel"), DialogResult = DialogResult.Cancel };
            // With RightToLeft flow, the first control added (Cancel) sits rightmost and OK sits
            // to its left.
            FlowLayoutPanel buttons = new FlowLayoutPanel { Dock = DockStyle.Bottom, FlowDirection = FlowDirection.RightToLeft, AutoSize = true };
            buttons.Controls.Add(cancel);
            buttons.Controls.Add(ok);
            Controls.Add(_listBoxParameters);
            Controls.Add(TextBoxParametersCalculateFormula);
            Controls.Add(buttons);
            // Enter runs OK's Click handler, so it calculates. Escape or Cancel closes through the
            // button's DialogResult without calculating.
            AcceptButton = ok;
            CancelButton = cancel;
        }

        private void InsertParameter(string name)
        {
            if (name == null)
                return;
            // Setting SelectedText replaces the selection, or inserts at the caret when nothing is
            // selected. The brackets let DataColumn expressions use names that contain spaces.
            TextBoxParametersCalculateFormula.SelectedText = "[" + name + "]";
            TextBoxParametersCalculateFormula.Focus();
        }

        /// <summary>Calculates the formula's values; a formula that does not calculate leaves them empty.</summary>
        public void Calculate()
        {
            _error = null;
            try
            {
                SelectedCalculatedValues = Evaluate(TextBoxParametersCalculateFormula.Text, _names, _values, _storageType);
            }
            catch (Exception ex)
            {
                // This can be the empty-formula ArgumentException from Evaluate, or a DataTable
                // parse or conversion error; the user sees this text.
                _error = ex.Message;
                SelectedCalculatedValues = new List<object>();
            }
        }

        private void buttonOK_Click(object sender, EventArgs e)
        {
            Calculate();
            if (_error != null)
            {
                MessageBox.Show(this, _error, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                // The dialog stays open so the user can correct the formula.
                return;
            }
            DialogResult = DialogResult.OK;
            Close();
        }

        /// <summary>
        /// The formula's value for each row: values holds, per name, the row values (missing ones
        /// count as none). A name whose values are all numbers is a number in the formula, else a text.
        /// </summary>
        public static List<object> Evaluate(string formula, IList<string> names, List<List<object>> values, StorageType storageType)
        {
            if (string.IsNullOrWhiteSpace(formula))
                throw new ArgumentException(Localization.GetString("messageEnterFormula", "Enter a formula."));
            // The row count is the longest value list. With lists of 3 and 5 entries there are 5
            // rows, and rows 3 and 4 of the shorter list get DBNull. If values is null or empty
            // there is one row, so a formula such as "2*3" still gives one value.
            int rows = values != null && values.Count > 0 ? values.Max(v => v == null ? 0 : v.Count) : 1;
            DataTable table = new DataTable();
            for (int index = 0; index < names.Count; index++)
            {
                // A repeated name gets no second column.
                if (table.Columns.Contains(names[index]))
                    continue;
                List<object> column = values != null && index < values.Count && values[index] != null ? values[index] : new List<object>();
                // All() is true for an empty list, so a name with no values becomes numeric. A
                // single string among numbers makes the whole column text.
                bool numeric = column.All(v => v == null || v is DBNull || v is double || v is int || v is float || v is decimal || v is long);
                table.Columns.Add(names[index], numeric ? typeof(double) : typeof(string));
            }
            for (int row = 0; row < rows; row++)
            {
                DataRow dataRow = table.NewRow();
                for (int index = 0; index < names.Count && index < table.Columns.Count; index++)
                {
                    List<object> column = values != null && index < values.Count ? values[index] : null;
                    object value = column != null && row < column.Count ? column[row] : null;
                    // Both a null entry and an entry past the end of its list are stored as
                    // DBNull.
                    dataRow[index] = value ?? DBNull.Value;
                }
                table.Rows.Add(dataRow);
            }
            // Double maps to double and Integer to int; any other storage type, such as String or
            // ElementId, calculates as text.
            Type type = storageType == StorageType.Double ? typeof(double) : storageType == StorageType.Integer ? typeof(int) : typeof(string);
            // Adding the expression column parses the formula, so bad syntax or an unknown [name]
            // throws here. Calculate catches it.
            DataColumn result = table.Columns.Add("__result", type, formula);
            // A DBNull result becomes null. The list follows the row order, which is the order of
            // the values in each inner list.
            return table.Rows.Cast<DataRow>().Select(r => r[result] is DBNull ? null : r[result]).ToList();
        }
    }
}
