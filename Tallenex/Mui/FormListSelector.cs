/*
 * Shows the keys of a list of key/value pairs in a list box. The OK button, Enter or a
 * double-click stores the selected pair's key and value and closes the dialog with OK. A list box
 * index is used directly as an index into items, because the entries are added in the same order.
 * This lookup holds only while the list is not changed after construction.
 */
using System.Collections.Generic;
using System.Windows.Forms;

namespace Tallenex.Mui
{
    /// <summary>
    /// Lets the user pick one entry of a list of (text, object) pairs. After OK, SelectedText is the
    /// entry's text and SelectedId its object (which may be null).
    /// </summary>
    public class FormListSelector : Form
    {
        /// <summary>
        /// With IntegralHeight off the list fills the docked area exactly instead of snapping to
        /// whole rows.
        /// </summary>
        private readonly ListBox listBox = new ListBox { Dock = DockStyle.Fill, IntegralHeight = false };
        private readonly List<KeyValuePair<string, object>> items;

        public object SelectedId { get; private set; }
        public string SelectedText { get; private set; }

        public FormListSelector(List<KeyValuePair<string, object>> items)
        {
            this.items = items;
            StartPosition = FormStartPosition.CenterParent;
            MinimizeBox = false;
            MaximizeBox = false;
            ClientSize = new System.Drawing.Size(300, 320);

            foreach (var item in items)
                listBox.Items.Add(item.Key);
            // The first entry is preselected so OK works at once; an empty list leaves the index
            // at -1.
            if (listBox.Items.Count > 0)
                listBox.SelectedIndex = 0;

            // OK has no DialogResult of its own, so the form stays open until Accept sets one.
            var ok = new Button { Text = "OK", Anchor = AnchorStyles.Right };
            var cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel, Anchor = AnchorStyles.Right };
            ok.Click += (s, e) => Accept();
            listBox.DoubleClick += (s, e) => Accept();
            AcceptButton = ok;
            CancelButton = cancel;

            var buttons = new FlowLayoutPanel { FlowDirection = FlowDirection.RightToLeft, Dock = DockStyle.Bottom, AutoSize = true };
            buttons.Controls.Add(cancel);
            buttons.Controls.Add(ok);
            // The last control added is docked first, so the bottom button panel takes its strip
            // before the list fills the rest.
            Controls.Add(listBox);
            Controls.Add(buttons);
        }

        private void Accept()
        {
            // With nothing selected, OK or a double-click on blank space does nothing and the form
            // stays open.
            if (listBox.SelectedIndex < 0)
                return;
            SelectedText = items[listBox.SelectedIndex].Key;
            SelectedId = items[listBox.SelectedIndex].Value;
            // Setting DialogResult on a modal form closes it.
            DialogResult = DialogResult.OK;
        }
    }
}
