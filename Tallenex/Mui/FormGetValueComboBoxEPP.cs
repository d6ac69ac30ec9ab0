/*
 * Builds a modal dialog with a labelled text box above a labelled drop-down list, and OK and
 * Cancel buttons below, laid out in a two-column table. The labels and the combo box are public
 * fields, and no text or items are set on them here. Clicking OK, or pressing Enter, copies the
 * text box into ReturnValue and closes with DialogResult.OK; Cancel closes without setting it.
 */
using System;
using System.Windows.Forms;

namespace Tallenex.Mui
{
    /// <summary>
    /// Asks for a value (text box) and a choice (combo box). OK returns the typed text in ReturnValue;
    /// the choice is read from comboBoxValues.
    /// </summary>
    public class FormGetValueComboBoxEPP : Form
    {
        public Label labelValue = new Label { AutoSize = true, Dock = DockStyle.Fill, TextAlign = System.Drawing.ContentAlignment.MiddleLeft };
        public TextBox tbValue = new TextBox { Dock = DockStyle.Fill };
        public Label labelValueSelectComboBox = new Label { AutoSize = true, Dock = DockStyle.Fill, TextAlign = System.Drawing.ContentAlignment.MiddleLeft };
        /// <summary>
        /// DropDownList style lets the user pick only an existing item and not type one.
        /// </summary>
        public ComboBox comboBoxValues = new ComboBox { Dock = DockStyle.Fill, DropDownStyle = ComboBoxStyle.DropDownList };

        /// <summary>The text typed into tbValue when the dialog was closed with OK.</summary>
        public string ReturnValue { get; private set; }

        public FormGetValueComboBoxEPP(string caption, Type valueType)
        {
            Text = caption;
            StartPosition = FormStartPosition.CenterParent;
            MinimizeBox = false;
            MaximizeBox = false;
            // Any value type other than string right-aligns the typed text, e.g. typeof(int) or
            // typeof(double); strings keep the default left alignment.
            if (valueType != typeof(string))
                tbValue.TextAlign = HorizontalAlignment.Right;

            var ok = new Button { Text = "OK", DialogResult = DialogResult.OK, Anchor = AnchorStyles.Right };
            var cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel, Anchor = AnchorStyles.Right };
            // The Click handler runs before ShowDialog returns, so ReturnValue is already set when
            // the caller sees DialogResult.OK.
            ok.Click += (s, e) => ReturnValue = tbValue.Text;
            AcceptButton = ok;
            CancelButton = cancel;

            // With right-to-left flow the first control added sits rightmost, so Cancel ends up to
            // the right of OK.
            var buttons = new FlowLayoutPanel { FlowDirection = FlowDirection.RightToLeft, Dock = DockStyle.Fill, AutoSize = true };
            buttons.Controls.Add(cancel);
            buttons.Controls.Add(ok);

            // Column 0 sizes itself to the wider label and column 1 takes the remaining width; the
            // third row holds the buttons, spanning both columns.
            var layout = new TableLayoutPanel { Dock = DockStyle.Fill, ColumnCount = 2, RowCount = 3, Padding = new Padding(6) };
            layout.ColumnStyles.Add(new ColumnStyle(SizeType.AutoSize));
            layout.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100));
            layout.Controls.Add(labelValue, 0, 0);
            layout.Controls.Add(tbValue, 1, 0);
            layout.Controls.Add(labelValueSelectComboBox, 0, 1);
            layout.Controls.Add(comboBoxValues, 1, 1);
            layout.Controls.Add(buttons, 0, 2);
            layout.SetColumnSpan(buttons, 2);
            Controls.Add(layout);
            ClientSize = new System.Drawing.Size(300, 110);
        }
    }
}
