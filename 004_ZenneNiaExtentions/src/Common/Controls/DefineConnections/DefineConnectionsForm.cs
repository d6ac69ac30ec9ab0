/*
 * Builds a fixed-size dialog entirely in code. It holds a dropdown of SetLoad.Loads with localized
 * captions, a good cooperation checkbox, and OK and Cancel buttons in a two-column table. After OK
 * the caller reads the public combo and checkbox.
 */
using System.Collections.Generic;
using System.Windows.Forms;
using Tallenex.Mui;

namespace ZenneNia.Extentions.Common.Controls.DefineConnections
{
    /// <summary>
    /// Chooses the loads the connections of structural framing are designed for (cbAccordingTo, its
    /// SelectedValue one of SetLoad's load kinds) and whether the connected members cooperate well.
    /// </summary>
    public class DefineConnectionsForm : Form
    {
        /// <summary>
        /// SelectedValue is the untranslated load string, because ValueMember is the pair's Key.
        /// </summary>
        public ComboBox cbAccordingTo;
        public CheckBox checkBoxGoodCooperation;

        public DefineConnectionsForm(string caption)
        {
            Name = "DefineConnectionsForm";
            Text = caption;
            FormBorderStyle = FormBorderStyle.FixedDialog;
            StartPosition = FormStartPosition.CenterScreen;
            // The chained assignment sets all three properties to false.
            MinimizeBox = MaximizeBox = ShowInTaskbar = false;
            AutoSize = true;
            AutoSizeMode = AutoSizeMode.GrowAndShrink;

            List<KeyValuePair<string, string>> loads = new List<KeyValuePair<string, string>>();
            foreach (string load in SetLoad.Loads)
                loads.Add(new KeyValuePair<string, string>(load, Localization.GetString("connectionLoads" + load.Replace(" ", ""), load)));
            // Value is shown and Key is stored, so a translated caption never reaches the written
            // parameter.
            cbAccordingTo = new ComboBox { Name = "cbAccordingTo", DropDownStyle = ComboBoxStyle.DropDownList, Width = 220, DisplayMember = "Value", ValueMember = "Key", DataSource = loads };
            checkBoxGoodCooperation = new CheckBox { Name = "checkBoxGoodCooperation", Text = Localization.GetString("checkBoxGoodCooperation", "Good cooperation"), AutoSize = true };
            // A DialogResult on a button closes the dialog with that result without a click
            // handler.
            Button ok = new Button { Name = "buttonOK", Text = Localization.GetString("buttonOK", "OK"), DialogResult = DialogResult.OK };
            Button cancel = new Button { Name = "buttonCancel", Text = Localization.GetString("buttonCancel", "Cancel"), DialogResult = DialogResult.Cancel };

            // Row 0 holds the label and combo. Row 1 holds the checkbox under the combo. Row 2
            // holds the buttons.
            TableLayoutPanel table = new TableLayoutPanel { Dock = DockStyle.Fill, AutoSize = true, ColumnCount = 2, RowCount = 3, Padding = new Padding(8) };
            table.Controls.Add(new Label { Text = Localization.GetString("labelAccordingTo", "According to"), AutoSize = true, Anchor = AnchorStyles.Left }, 0, 0);
            table.Controls.Add(cbAccordingTo, 1, 0);
            table.Controls.Add(checkBoxGoodCooperation, 1, 1);
            FlowLayoutPanel buttons = new FlowLayoutPanel { AutoSize = true, FlowDirection = FlowDirection.RightToLeft, Anchor = AnchorStyles.Right };
            // Right-to-left flow puts Cancel at the far right with OK to its left.
            buttons.Controls.AddRange(new Control[] { cancel, ok });
            table.Controls.Add(buttons, 1, 2);
            Controls.Add(table);
            // Enter triggers OK and Escape triggers Cancel.
            AcceptButton = ok;
            CancelButton = cancel;
        }
    }
}
