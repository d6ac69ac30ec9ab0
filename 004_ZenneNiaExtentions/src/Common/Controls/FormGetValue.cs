/*
 * Asks for one typed value in a small dialog. The constructors record the expected kind: a plain
 * CLR type, or a parameter storage type together with the project's units. Init lays out a label,
 * a text box and OK and Cancel buttons. OkClick runs TryRead on the text and keeps the window open
 * when the text does not parse. Integers and plain doubles are read in the current culture. A
 * parameter double is read with the project's unit formatting and returned in its display unit.
 */
using System;
using System.Globalization;
using System.Windows.Forms;
using Autodesk.Revit.DB;

namespace ZenneNia.Extentions.Common.Controls
{
    /// <summary>
    /// Asks for one value. OK is taken only when the text reads as the value's kind; then ReturnValue
    /// holds the text and ReturnValueObject the value (a number of a parameter in the project's display
    /// unit, the unit's symbol allowed after it).
    /// </summary>
    public class FormGetValue : Form
    {
        private readonly Label labelValue = new Label { AutoSize = true, Dock = DockStyle.Fill, TextAlign = System.Drawing.ContentAlignment.MiddleLeft };
        private readonly TextBox tbValue = new TextBox { Dock = DockStyle.Fill };
        private readonly Type _valueType;
        /// <summary>
        /// It stays None for the two type-only constructors, so a double asked that way is always
        /// read with double.TryParse and never through the units.
        /// </summary>
        private readonly StorageType _storageType = StorageType.None;
        private readonly Units _units;
        /// <summary>
        /// When this stays UT_Undefined, a parameter double is still parsed with the units but is
        /// kept in internal units, with no conversion back.
        /// </summary>
        private readonly UnitType _unitType = UnitType.UT_Undefined;

        public string ReturnValue { get; private set; }
        /// <summary>
        /// It holds a boxed int for integer kinds, a double for doubles and the raw string
        /// otherwise. Both properties stay null unless OK passed validation.
        /// </summary>
        public object ReturnValueObject { get; private set; }

        public FormGetValue(string caption, Type valueType) : this(caption, valueType, "")
        {
        }

        public FormGetValue(string caption, Type valueType, string label)
        {
            _valueType = valueType;
            Init(caption, label);
        }

        /// <summary>
        /// The value of a parameter shown in the cell: the cell's text is offered, and the text is read
        /// by the parameter's storage type.
        /// </summary>
        public FormGetValue(string caption, DataGridViewCell cell, StorageType storageType, Units units, UnitType unitType)
        {
            _storageType = storageType;
            _units = units;
            _unitType = unitType;
            // Any other storage type, ElementId and None included, is read as plain text.
            _valueType = storageType == StorageType.Double ? typeof(double) : storageType == StorageType.Integer ? typeof(int) : typeof(string);
            Init(caption, cell.OwningColumn != null ? cell.OwningColumn.HeaderText : "");
            // Null and DBNull cells leave the box empty. Otherwise the cell's text is offered
            // fully selected, so typing replaces it.
            if (cell.Value != null && !(cell.Value is DBNull))
                SetDefaultValueString(cell.Value.ToString());
        }

        public void SetDefaultValueString(string value)
        {
            tbValue.Text = value;
            tbValue.SelectAll();
        }

        private void Init(string caption, string label)
        {
            Text = caption;
            labelValue.Text = label;
            StartPosition = FormStartPosition.CenterParent;
            MinimizeBox = false;
            MaximizeBox = false;
            // Only string kinds keep left alignment; numbers are right-aligned.
            if (_valueType != typeof(string))
                tbValue.TextAlign = HorizontalAlignment.Right;

            // The OK button sets the form's DialogResult to OK before its Click handlers run. That
            // is why OkClick can set it back to None to keep the window open.
            var ok = new Button { Text = "OK", DialogResult = DialogResult.OK, Anchor = AnchorStyles.Right };
            var cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel, Anchor = AnchorStyles.Right };
            ok.Click += OkClick;
            // Enter goes through the same OkClick validation as a click, and Esc cancels.
            AcceptButton = ok;
            CancelButton = cancel;

            var buttons = new FlowLayoutPanel { FlowDirection = FlowDirection.RightToLeft, Dock = DockStyle.Fill, AutoSize = true };
            // With RightToLeft flow the first control added sits rightmost, so Cancel ends up at
            // the right and OK to its left.
            buttons.Controls.Add(cancel);
            buttons.Controls.Add(ok);

            var layout = new TableLayoutPanel { Dock = DockStyle.Fill, ColumnCount = 2, RowCount = 2, Padding = new Padding(6) };
            layout.ColumnStyles.Add(new ColumnStyle(SizeType.AutoSize));
            layout.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100));
            layout.Controls.Add(labelValue, 0, 0);
            layout.Controls.Add(tbValue, 1, 0);
            layout.Controls.Add(buttons, 0, 1);
            layout.SetColumnSpan(buttons, 2);
            Controls.Add(layout);
            ClientSize = new System.Drawing.Size(300, 80);
        }

        private void OkClick(object sender, EventArgs e)
        {
            object value;
            if (!TryRead(tbValue.Text, out value))
            {
                // None replaces the OK result the button has already set, so a modal dialog does
                // not close and the user can correct the text.
                DialogResult = DialogResult.None;
                tbValue.Focus();
                tbValue.SelectAll();
                return;
            }
            ReturnValue = tbValue.Text;
            ReturnValueObject = value;
        }

        /// <summary>
        /// For an int kind, "12" gives true and a boxed 12, while "12.5" gives false and 0. For a
        /// string kind the text itself is returned and any text is accepted, the empty one
        /// included.
        /// </summary>
        private bool TryRead(string text, out object value)
        {
            value = text;
            if (_valueType == typeof(int))
            {
                int number;
                // NumberStyles.Integer allows surrounding white space and a leading sign, but no
                // group separators and no decimals.
                bool ok = int.TryParse(text, NumberStyles.Integer, CultureInfo.CurrentCulture, out number);
                // On failure TryParse leaves number at 0, so value is 0 even though false is
                // returned.
                value = number;
                return ok;
            }
            if (_valueType != typeof(double))
                return true;

            double result;
            if (_storageType == StorageType.Double && _units != null)
            {
                // Read in the display unit into internal units, then back to the display unit the caller
                // writes with.
                if (!UnitFormatUtils.TryParse(_units, _unitType, text, out result))
                    return false;
                // For UT_Undefined and UT_Custom the parsed value is returned in internal units as
                // it is.
                if (_unitType != UnitType.UT_Undefined && _unitType != UnitType.UT_Custom)
                {
                    // A length shown in millimetres works like this: "1200" parses to about 3.937
                    // internal feet, and the conversion turns it back into 1200.
                    DisplayUnitType displayUnits = _units.GetFormatOptions(_unitType).DisplayUnits;
                    if (displayUnits != DisplayUnitType.DUT_UNDEFINED)
                        result = UnitUtils.ConvertFromInternalUnits(result, displayUnits);
                }
            }
            else if (!double.TryParse(text, NumberStyles.Float, CultureInfo.CurrentCulture, out result))
            {
                return false;
            }
            value = result;
            return true;
        }
    }
}
